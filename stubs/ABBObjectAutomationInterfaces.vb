' Stand-in for the plant control system's COM interop (Afw.Interop.ABBObjectAutomationInterfaces), which is
' not rebuilt. Only the types and members that the programs call are here, as interfaces: the objects come
' from the system through COM activation, which fails on a machine without it, so nothing here makes plant data.
Namespace Afw.Interop.ABBObjectAutomationInterfaces

    Public Interface ABBSystems
        ReadOnly Property DefaultSystem As ABBSystem
    End Interface

    Public Interface IABBSystem
        ReadOnly Property Item(ByVal name As String) As Object
    End Interface

    Public Interface ABBSystem
        Inherits IABBSystem
        ReadOnly Property StructureCursor As ABBStructureCursor
        ReadOnly Property AspectCategories As ABBAspectCategories
    End Interface

    Public Interface IABBStructureCursor
        Sub SetCursor(ByVal structureName As String, ByVal objectName As String)
    End Interface

    Public Interface ABBStructureCursor
        Inherits IABBStructureCursor
        Sub MarkSubtree()
        Sub CursorNext()
        ReadOnly Property [Object] As ABBObject
    End Interface

    Public Interface ABBObjects
        ReadOnly Property Count As Integer
        ReadOnly Property Item(ByVal index As Integer) As ABBObject
    End Interface

    Public Interface ABBObject
        ReadOnly Property Name As String
        ReadOnly Property id As String
        ReadOnly Property ObjectType As ABBObjectType
    End Interface

    Public Interface ABBObjectType
        ReadOnly Property name As String
    End Interface

    Public Interface ABBAspectCategories
        ReadOnly Property Item(ByVal key As String) As ABBAspectCategory
    End Interface

    Public Interface ABBAspectCategory
        ReadOnly Property Name As String
        ReadOnly Property Aspects As ABBAspects
    End Interface

    Public Interface ABBAspects
        Sub IncludeInheritedAspects(ByVal include As Boolean)
        ReadOnly Property Count As Integer
        ReadOnly Property Item(ByVal index As Integer) As ABBAspect
    End Interface

    Public Interface ABBAspect
        ReadOnly Property Name As String
        ReadOnly Property id As String
        ReadOnly Property [Object] As ABBObject
        ReadOnly Property AspectCategory As ABBAspectCategory
        ReadOnly Property ModificationTime As Date
    End Interface

End Namespace
