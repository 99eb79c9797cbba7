''' <summary>
''' Names the permission that work on an entity of type TType needs.
''' </summary>
Public Interface IPermissionRetriever(Of TType)

    ''' <summary>
    ''' Returns the ID of the permission needed, or Nothing (or empty) when no permission is needed.
    ''' </summary>
    Function GetPermissionID(thisUser As User, requestedWork As UserWorkRequestDeclaration, toEntity As TType) As String

End Interface
