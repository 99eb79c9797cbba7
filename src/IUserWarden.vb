''' <summary>
''' Decides whether a user may do the requested work on an entity of type TType.
''' </summary>
Public Interface IUserWarden(Of TType)

    ''' <summary>
    ''' Returns True when <paramref name="thisUser"/> may do <paramref name="requestedWork"/> to <paramref name="toEntity"/>.
    ''' </summary>
    Function CanUserDoAction(thisUser As User, requestedWork As UserWorkRequestDeclaration, toEntity As TType) As Boolean

End Interface
