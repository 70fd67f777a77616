' Stand-in: the real reader decodes numbers hidden in a resource that is not in the source; this one decodes nothing and returns 0.
Namespace App.Security
Friend NotInheritable Class Constants
    Protected Friend Shared Function GetInteger(ByVal index As Integer) As Integer
        Return 0
    End Function
End Class
End Namespace
