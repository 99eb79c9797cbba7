''' <summary>
''' Contract for a keyed entity that can receive email. It gives its identifying text and its email
''' containers, and it works out, for each container, the relationship description and the email
''' source.
''' </summary>
Public Interface IEmailRecipient
    Inherits Foundation.IDataKey

    ReadOnly Property IdentifyingString As String

    Function CalculateEmailRecipientRelationshipDescription(emailContainer As EmailRecipient) As String

    Function CalculateEmailRecipientEmailSource(emailContainer As EmailRecipient) As EmailRecipient.EmailSource

    Function GetEmailContainers() As IEnumerable(Of EmailRecipient)

End Interface
