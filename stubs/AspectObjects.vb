' Stand-in for the plant control system's core libraries (ABB.xA.Core, ABB.xA.Core.AspectObjects), which are
' not rebuilt. Only the members that the programs call are here. With no system on the machine there is no
' current system to connect to, so GetCurrent fails as the real one does and no object manager is made.
Namespace ABB.xA.Core

    Public NotInheritable Class System800xA
        ' What every call that needs a running system throws with.
        Friend Const NotRunning As String = "No plant control system is running on this machine."

        Private Sub New()
        End Sub

        Public Shared Function GetCurrent() As System800xA
            Throw New InvalidOperationException(NotRunning)
        End Function
    End Class

End Namespace

Namespace ABB.xA.Core.AspectObjects

    Public NotInheritable Class ObjectManagerFactory
        Private Sub New()
        End Sub

        Public Shared Function CreateObjectManager(ByVal system As System800xA) As IDisposableObjectManager
            Throw New InvalidOperationException(System800xA.NotRunning)
        End Function
    End Class

    Public Interface IDisposableObjectManager
        Inherits IDisposable
        ReadOnly Property Context As Object
        ReadOnly Property AspectObjectsOperations As IAspectObjectsOperations
    End Interface

    Public Interface IAspectObjectsOperations
        Function GetAspect(ByVal objectId As String, ByVal aspectId As String) As IAspect
    End Interface

    Public Interface IAspect
        ReadOnly Property Id As String
    End Interface

    ''' <summary>
    ''' Names one aspect of one object.
    ''' </summary>
    Public Class AspectRef
        Public Sub New(ByVal objectId As String, ByVal aspectId As String)
            Me.ObjectId = objectId
            Me.AspectId = aspectId
        End Sub

        Public ReadOnly Property ObjectId As String
        Public ReadOnly Property AspectId As String
    End Class

End Namespace
