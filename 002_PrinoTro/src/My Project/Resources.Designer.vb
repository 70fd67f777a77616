' The strongly typed access to Resources.resx, as My.Resources.
Namespace My.Resources

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property PathSeparator() As String
            Get
                Return ResourceManager.GetString("PathSeparator")
            End Get
        End Property

        Friend ReadOnly Property SpecialCrF() As String
            Get
                Return ResourceManager.GetString("SpecialCrF")
            End Get
        End Property

        Friend ReadOnly Property SpecialCrT() As String
            Get
                Return ResourceManager.GetString("SpecialCrT")
            End Get
        End Property

        Friend ReadOnly Property SpecialBSL() As String
            Get
                Return ResourceManager.GetString("SpecialBSL")
            End Get
        End Property

        Friend ReadOnly Property SpecialSSL() As String
            Get
                Return ResourceManager.GetString("SpecialSSL")
            End Get
        End Property

        Friend ReadOnly Property SpecialCLN() As String
            Get
                Return ResourceManager.GetString("SpecialCLN")
            End Get
        End Property

        Friend ReadOnly Property SpecialDOT() As String
            Get
                Return ResourceManager.GetString("SpecialDOT")
            End Get
        End Property

        Friend ReadOnly Property SpecialWTR() As String
            Get
                Return ResourceManager.GetString("SpecialWTR")
            End Get
        End Property

        Friend ReadOnly Property SpecialSSPC() As String
            Get
                Return ResourceManager.GetString("SpecialSSPC")
            End Get
        End Property

        Friend ReadOnly Property Copyright() As String
            Get
                Return ResourceManager.GetString("Copyright")
            End Get
        End Property

        Friend ReadOnly Property GraphicError() As String
            Get
                Return ResourceManager.GetString("GraphicError")
            End Get
        End Property

        Friend ReadOnly Property DecryptError() As String
            Get
                Return ResourceManager.GetString("DecryptError")
            End Get
        End Property

        Friend ReadOnly Property packUriPrefix() As String
            Get
                Return ResourceManager.GetString("packUriPrefix")
            End Get
        End Property

        Friend ReadOnly Property RepError() As String
            Get
                Return ResourceManager.GetString("RepError")
            End Get
        End Property

        Friend ReadOnly Property Streaming() As String
            Get
                Return ResourceManager.GetString("Streaming")
            End Get
        End Property

        Friend ReadOnly Property Timer() As String
            Get
                Return ResourceManager.GetString("Timer")
            End Get
        End Property

        Friend ReadOnly Property ReplayDefaultObject() As String
            Get
                Return ResourceManager.GetString("ReplayDefaultObject")
            End Get
        End Property

        Friend ReadOnly Property ReplayDefaultAspect() As String
            Get
                Return ResourceManager.GetString("ReplayDefaultAspect")
            End Get
        End Property

        Friend ReadOnly Property ReplayDefaultObjectId() As String
            Get
                Return ResourceManager.GetString("ReplayDefaultObjectId")
            End Get
        End Property

        Friend ReadOnly Property ReplayDefaultAspectId() As String
            Get
                Return ResourceManager.GetString("ReplayDefaultAspectId")
            End Get
        End Property

        Friend ReadOnly Property ReplayDefaultCategory() As String
            Get
                Return ResourceManager.GetString("ReplayDefaultCategory")
            End Get
        End Property

        Friend ReadOnly Property ReplayDefaultCustomView() As String
            Get
                Return ResourceManager.GetString("ReplayDefaultCustomView")
            End Get
        End Property

        Friend ReadOnly Property ReplayDefaultPresMode() As String
            Get
                Return ResourceManager.GetString("ReplayDefaultPresMode")
            End Get
        End Property

        Friend ReadOnly Property ReplayDefaultObjAware() As String
            Get
                Return ResourceManager.GetString("ReplayDefaultObjAware")
            End Get
        End Property

        Friend ReadOnly Property ReplayDefaultWidth() As String
            Get
                Return ResourceManager.GetString("ReplayDefaultWidth")
            End Get
        End Property

        Friend ReadOnly Property ReplayDefaultHeight() As String
            Get
                Return ResourceManager.GetString("ReplayDefaultHeight")
            End Get
        End Property

        Friend ReadOnly Property ReplayDefaultPrecision() As String
            Get
                Return ResourceManager.GetString("ReplayDefaultPrecision")
            End Get
        End Property

        Friend ReadOnly Property ReplayDefaultSFactor() As String
            Get
                Return ResourceManager.GetString("ReplayDefaultSFactor")
            End Get
        End Property

        Friend ReadOnly Property ReplayDefaultResolution() As String
            Get
                Return ResourceManager.GetString("ReplayDefaultResolution")
            End Get
        End Property

        Friend ReadOnly Property ReplayDefaultHasVAIC() As String
            Get
                Return ResourceManager.GetString("ReplayDefaultHasVAIC")
            End Get
        End Property

        Friend ReadOnly Property ReplayDefaultExpressionVariable() As String
            Get
                Return ResourceManager.GetString("ReplayDefaultExpressionVariable")
            End Get
        End Property

        Friend ReadOnly Property ReplayDefaultEVariable() As String
            Get
                Return ResourceManager.GetString("ReplayDefaultEVariable")
            End Get
        End Property

        Friend ReadOnly Property ReplayDefaultView() As String
            Get
                Return ResourceManager.GetString("ReplayDefaultView")
            End Get
        End Property

        Friend ReadOnly Property ReplayDefaultType() As String
            Get
                Return ResourceManager.GetString("ReplayDefaultType")
            End Get
        End Property

        Friend ReadOnly Property ReplayDefaultProp() As String
            Get
                Return ResourceManager.GetString("ReplayDefaultProp")
            End Get
        End Property

    End Module
End Namespace
