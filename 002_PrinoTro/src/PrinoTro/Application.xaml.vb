Imports System.Windows
Imports System.Windows.Threading
Imports App.Security

Namespace PrinoTro
Partial Public Class Application
    Inherits System.Windows.Application

    Public Sub New()
        StartupUri = New Uri(App.Security.Resources.GetString(2313), CType(Constants.GetInteger(776), UriKind))
    End Sub

    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        AppLogging.Log.WriteEntry(App.Security.Resources.GetString(2033), CType(Constants.GetInteger(760), TraceEventType))
    End Sub

    Private Sub Application_DispatcherUnhandledException(sender As Object, e As DispatcherUnhandledExceptionEventArgs) Handles Me.DispatcherUnhandledException
        MessageBox.Show(e.Exception.ToString())
        AppLogging.Log.WriteEntry(App.Security.Resources.GetString(2100), CType(Constants.GetInteger(764), TraceEventType))
        AppLogging.Log.WriteException(e.Exception)
        AppLogging.Log.WriteEntry(App.Security.Resources.GetString(2157) & e.Exception.Message)
        AppLogging.Log.WriteEntry(App.Security.Resources.GetString(2232) & e.Exception.StackTrace)
        e.Handled = CBool(Constants.GetInteger(768))
    End Sub

End Class
End Namespace
