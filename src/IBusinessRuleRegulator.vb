''' <summary>
''' Holds the business rules for work on an entity of type TType, apart from the permission group.
''' </summary>
Public Interface IBusinessRuleRegulator(Of TType)

    ''' <summary>
    ''' Returns True when the business rules allow <paramref name="thisUser"/> to do <paramref name="requestedWork"/> to <paramref name="toEntity"/>.
    ''' </summary>
    Function DoBusinessRulesSupport(thisUser As User, requestedWork As UserWorkRequestDeclaration, toEntity As TType) As Boolean

End Interface
