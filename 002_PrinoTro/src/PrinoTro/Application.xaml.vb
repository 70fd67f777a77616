Imports System.Windows
Imports System.Windows.Threading
Imports App.Security

Namespace PrinoTro
Partial Public Class Application
    Inherits System.Windows.Application

    Public Sub New()
        ' The start page URI text comes from resource string 2313. Its UriKind comes from a
        ' constant.
        StartupUri = New Uri(App.Security.Resources.GetString(2313), CType(Constants.GetInteger(776), UriKind))
    End Sub

    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        ' Writes a startup log entry at a trace level taken from a constant.
        My.Application.Log.WriteEntry(App.Security.Resources.GetString(2033), CType(Constants.GetInteger(760), TraceEventType))
    End Sub

    Private Sub Application_DispatcherUnhandledException(sender As Object, e As DispatcherUnhandledExceptionEventArgs) Handles Me.DispatcherUnhandledException
        ' The full exception text is shown to the user before anything is logged.
        MessageBox.Show(e.Exception.ToString())
        My.Application.Log.WriteEntry(App.Security.Resources.GetString(2100), CType(Constants.GetInteger(764), TraceEventType))
        ' Logs the exception itself, then its message and stack trace as separate entries, each
        ' with a resource-string prefix.
        My.Application.Log.WriteException(e.Exception)
        My.Application.Log.WriteEntry(App.Security.Resources.GetString(2157) & e.Exception.Message)
        My.Application.Log.WriteEntry(App.Security.Resources.GetString(2232) & e.Exception.StackTrace)
        ' When this constant converts to True, WPF treats the exception as handled and the
        ' application keeps running.
        e.Handled = CBool(Constants.GetInteger(768))
    End Sub

End Class
End Namespace
