''' <summary>
''' The container first produces recipients paired with itself, then classifies each one by
''' description, source and category suffixes.
''' </summary>
Public Interface IEmailRecipientContainer
    Inherits Foundation.IDataKey
    Inherits Foundation.IAlias

    ''' <summary>
    ''' The name that identifies the container to the user, e.g. in a recipient's description.
    ''' </summary>
    ReadOnly Property IdentifyingString As String

    Function GenerateEmailRecipientsWithContainer() As IEnumerable(Of EmailRecipientWithContainer)

    Function CalculateEmailRecipientRelationshipDescription(emailRecipient As EmailRecipientWithContainer) As String

    ''' <summary>
    ''' Returns EmailRecipient.EmailSource, the same type as the IEmailRecipient source
    ''' calculation.
    ''' </summary>
    Function CalculateEmailRecipientRelationshipType(emailRecipient As EmailRecipientWithContainer) As EmailRecipient.EmailSource

    Function CalculateAssignedCategorySuffixes(emailRecipient As EmailRecipientWithContainer) As EmailRecipientWithContainer.CategorySuffixType

End Interface
