' The strongly typed access to Settings.settings, as My.Settings.
Namespace My

    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        ''' <summary>
        ''' Written before the aspect's modification time in each description file.
        ''' </summary>
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("Modified: ")>
        Public ReadOnly Property ReplayDefaultUMF() As String
            Get
                Return CType(Me("ReplayDefaultUMF"), String)
            End Get
        End Property

        ''' <summary>
        ''' The subfolder of the data and snapshot folders that holds the previous run's files.
        ''' </summary>
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("Archive\")>
        Public ReadOnly Property ReplayFileName() As String
            Get
                Return CType(Me("ReplayFileName"), String)
            End Get
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.My.MySettings
            Get
                Return Global.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
