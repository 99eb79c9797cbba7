''' <summary>
''' Describes a tree of TType entities for dynamic permissions: how to sort the entities, which ones
''' are roots, what their children are, and how to create a permission at a given sequence.
''' </summary>
Public Interface IDynamicPermissionLoader(Of TType)

    Function GetPermissionSort() As Foundation.SortingSupporter(Of TType)

    Function IsRootNode(entity As TType) As Boolean

    Function CreateNewDynamicPermission(sequence As Integer, entity As TType) As OscDynamicPermission(Of TType)

    Function GetChildEntities(entity As TType) As IEnumerable(Of TType)

End Interface
