''' <summary>
''' Permission retriever that always returns Nothing, so no permission is required.
''' </summary>
Public Class SimplePermissionRetriever(Of TType As {New})
  Implements IPermissionRetriever(Of TType)

  Public Function GetPermissionID(ByVal thisUser As User, ByVal requestedWork As UserWorkRequestDeclaration, ByVal toEntity As TType) As String Implements IPermissionRetriever(Of TType).GetPermissionID
    ' Returning Nothing makes UserWarden skip the permission group check and decide by business
    ' rules alone.
    Return Nothing
  End Function
End Class
