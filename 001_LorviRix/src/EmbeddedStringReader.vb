' Stand-in: the real reader decodes strings hidden in a resource that is not in the source; this one decodes nothing and returns an empty string.
Namespace Global.EmbeddedResources
    Public NotInheritable Class EmbeddedStringReader
        Public Shared Function ReadString(ByVal index As Integer) As String
            Return ""
        End Function
    End Class
End Namespace
