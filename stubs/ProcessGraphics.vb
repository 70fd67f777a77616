' Stand-in for the plant control system's process graphics libraries (ABB.xA.ProcessGraphics.Design,
' .Adapter.Implementation, .Types and .GDLSupport), which are not rebuilt. Only the members that the programs
' call are here. Elements and the system access adapter are read from a running system; with none on the
' machine they fail as the real ones do, and no graphic data is made up.
Imports ABB.xA.Core.AspectObjects
Imports ABB.xA.ProcessGraphics.Adapter.Implementation
Imports AfwDynamicGraphics

Namespace ABB.xA.ProcessGraphics.Types

    Public Interface IElementInstanceReference
    End Interface

    Public Interface IGenericElementId
    End Interface

End Namespace

Namespace ABB.xA.ProcessGraphics.Design

    ''' <summary>
    ''' Reads the graphic elements of aspects through an object manager.
    ''' </summary>
    Public Class ElementStorage
        Implements IDisposable

        Public Sub New(ByVal objectManager As IDisposableObjectManager)
        End Sub

        Public Function GetElement(ByVal aspect As IAspect) As Element
            Throw New InvalidOperationException(ABB.xA.Core.System800xA.NotRunning)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Interface Element
        ReadOnly Property Width As Double
        ReadOnly Property Height As Double
        ReadOnly Property PresentationMode As String
        ReadOnly Property ObjectAware As Boolean
        ReadOnly Property NumberOfViews As Integer
        Property CurrentView As Integer
        ReadOnly Property ExpressionVariables As IList(Of ExpressionVariable)
        ReadOnly Property GraphicItems As IList
        Function GetCustomViewSelection() As Expression
    End Interface

    Public Interface Expression
        Function GetPresentation(ByVal flag1 As Boolean, ByVal flag2 As Boolean, ByVal flag3 As Boolean, ByVal flag4 As Boolean) As String
    End Interface

    Public Interface ExpressionVariable
        ReadOnly Property Name As String
        ReadOnly Property Expression As Expression
    End Interface

    Public Interface DynamicPropertiesItem
        Function Name() As String
        Function TypeName() As String
        ReadOnly Property Properties As IList(Of DynamicProperty)
    End Interface

    Public Interface DynamicProperty
        Function Name() As String
        ReadOnly Property Value As Expression
    End Interface

End Namespace

Namespace ABB.xA.ProcessGraphics.Adapter.Implementation

    Public Enum OperationalMode
        Runtime
    End Enum

    ''' <summary>
    ''' Connects a graphic aspect to the running system.
    ''' </summary>
    Public Class SystemAccessAdapter
        Implements IDisposable

        Public Sub New(ByVal context As Object, ByVal aspectId As String, ByVal mode As OperationalMode, ByVal options As Object)
            Throw New InvalidOperationException(ABB.xA.Core.System800xA.NotRunning)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace

Namespace ABB.xA.ProcessGraphics.GDLSupport

    Public Class Special

        ''' <summary>
        ''' Hands back through viewerControl a viewer for the element that the adapter reads.
        ''' </summary>
        Public Sub GetGraphicsViewerControl(ByVal adapter As SystemAccessAdapter, ByRef viewerControl As GraphicsViewerControl, ByVal element As Object, ByVal displayMessage As DisplayMessageHandler)
            viewerControl = New GraphicsViewerControl()
        End Sub

    End Class

End Namespace
