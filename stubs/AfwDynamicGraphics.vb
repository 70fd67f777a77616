' Stand-in for the plant control system's graphics viewer (AfwDynamicGraphics), a renderer that is not
' rebuilt. The viewer is a plain WPF control that draws nothing of its own, so that the programs can place,
' size and dispose of it.
Imports System.Windows
Imports System.Windows.Controls

Namespace AfwDynamicGraphics

    Public Enum DisplayMessageType
        Information
    End Enum

    Public Delegate Sub DisplayMessageHandler(ByVal messageType As DisplayMessageType, ByVal componentName As String, ByVal aspectName As String, ByVal showIcon As Boolean, ByVal overwriteEntry As Boolean)

    ''' <summary>
    ''' What a window that hosts a viewer answers to it.
    ''' </summary>
    Public Interface IViewPanelHost
        Function DewHost() As Window
        Sub OnZoomFactorChanged(ByVal zoomFactor As Single)
        Function IsActiveForm() As Boolean
        Function IsIconic() As Boolean
        Function IsVisible() As Boolean
        Sub ActivateForm()
    End Interface

    Public Class Context
    End Class

    Public Class GraphicsViewerControl
        Inherits UserControl
        Implements IDisposable

        Public ReadOnly Property Context As Context

        Public Sub SetHost(ByVal host As IViewPanelHost)
        End Sub

        Public Sub Resize(ByVal size As Size)
            Width = size.Width
            Height = size.Height
        End Sub

        Public Sub ActionTopOfTabs()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
