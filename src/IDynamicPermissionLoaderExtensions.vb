' Extension methods that turn an entity tree into a matching tree of dynamic permissions through
' an IDynamicPermissionLoader. ConvertEntity recurses over child entities in the order given by
' TryOrderNodes. It reuses permissions already present in the given dictionary and reconciles each
' permission's child list with the current entities.
Imports FenvoRix.Foundation

<HideModuleName>
Public Module IDynamicPermissionLoaderExtensions
    <Runtime.CompilerServices.Extension()>
    Public Function ConvertEntity(Of TType)(thisDynamicPermissionLoader As IDynamicPermissionLoader(Of TType), sequence As Integer, entityToConvert As TType,
                                            existingPermissions As IDictionary(Of String, CsPermission)) As OscDynamicPermission(Of TType)

        Dim permission = thisDynamicPermissionLoader.CreateNewDynamicPermission(sequence, entityToConvert)
        Dim existingPermission As CsPermission
        ' When a permission with the same PermissionId already exists, that instance is kept and
        ' the freshly created one is dropped, so repeated loads hand back the same objects.
        If existingPermissions.ContainsKey(permission.PermissionId) Then
            existingPermission = Nothing
            existingPermissions.TryGetValue(permission.PermissionId, existingPermission)
            permission = DirectCast(existingPermission, OscDynamicPermission(Of TType))
        End If

        ' Children get their sequence from their position after sorting, starting at 0, unlike
        ' roots, which start at the caller's increment.
        Dim allChildren = thisDynamicPermissionLoader.TryOrderNodes(thisDynamicPermissionLoader.GetChildEntities(entityToConvert)).
            Select(Function(x, i) thisDynamicPermissionLoader.ConvertEntity(i, x, existingPermissions)).ToList

        Dim addChildren = allChildren.Except(permission.ChildrenPermissions.OfType(Of OscDynamicPermission(Of TType))).ToList
        Dim removeChildren = permission.ChildrenPermissions.OfType(Of OscDynamicPermission(Of TType)).Except(allChildren).ToList

        ' Only children still in the New state are attached to this parent, each inside a
        ' BeginLoadEntity/EndLoadEntity pair.
        For Each dynamicPermission In addChildren.Where(Function(x) x.PersistenceState = Foundation.IPersistenceState.PersistenceStateEnum.[New])
            dynamicPermission.BeginLoadEntity()
            dynamicPermission.ParentPermission = permission
            permission.AddChildPermission(dynamicPermission)
            dynamicPermission.EndLoadEntity()
        Next

        removeChildren.ForEach(Sub(x) permission.RemoveChildPermission(x))


        Return permission

    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function TryOrderNodes(Of TType)(thisDynamicPermissionLoader As IDynamicPermissionLoader(Of TType), nodes As IEnumerable(Of TType)) As IEnumerable(Of TType)
        If thisDynamicPermissionLoader.GetPermissionSort IsNot Nothing Then
            Return nodes.OrderBy(thisDynamicPermissionLoader.GetPermissionSort)
        End If
        Return nodes
    End Function
End Module
