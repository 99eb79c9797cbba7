''' <summary>
''' Turns a permission ID string into a Foundation.CsPermission.
''' </summary>
Public Interface IPermissionIdConverter
    Function ConvertPermissionId(permissionID As String) As Foundation.CsPermission

End Interface
