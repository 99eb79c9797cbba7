Imports FenvoRix.Foundation

''' <summary>
''' Implementation of an IPermissionIdConverter that looks up the permission by its code.
''' </summary>
Public Class SystemSingletonPermissionIdConverter
  Implements IPermissionIdConverter

  Public Function ConvertPermissionId(permissionID As String) As CsPermission Implements IPermissionIdConverter.ConvertPermissionId
    ' UserWarden calls this only with a non-empty permission code.
    Return CsPermission.GetPermissionFromCode(permissionID)
  End Function

End Class
