' Pairs an email address with the IEmailRecipient that owns it, and exposes that owner's
' identifier, relationship text and source type. The owner works out the relationship text and the
' source lazily, through callbacks that receive this recipient, and each answer is kept for the
' life of the instance. Identity comes from a composite data key made of the owner's key and the
' address, so two recipients match only when both parts agree.
Imports FenvoRix.Foundation

''' <summary>
''' Contains the email to be used and a descriptor for who is is and how we contact them
''' </summary>
Public Class EmailRecipient
    Implements IDataKey

    ''' <summary>
    ''' Shared descriptors that label the two parts of the composite key built in DataKey.
    ''' </summary>
    Private Shared ReadOnly ParentObjectPropertyDescriptor As New BusinessEntityPropertyDescriptor("ParentObject")
    Private Shared ReadOnly EmailPropertyDescriptor As New BusinessEntityPropertyDescriptor("Email")

    Enum EmailSource As Integer
        Person = 1
        ClientContact = 2
        JobContact = 3
        ExpressionsOfInterest = 4
        ServiceProviderContact = 5
        User = 6
        CustomField = 7

        ''' <summary>
        ''' Highest possible value, set apart from the numbered sources; EmailRecipientWithContainer
        ''' reads it as the container having no answer.
        ''' </summary>
        NoContactType = Integer.MaxValue
    End Enum


    Private ReadOnly m_EmailableObject As IEmailRecipient
    Private ReadOnly m_Email As String

    Public Sub New(ByVal parentObject As IEmailRecipient, ByVal email As String)
        m_EmailableObject = parentObject
        m_Email = email
    End Sub

    ''' <summary>
    ''' Whether two emailable objects are the same entity (the same instance or equal data keys).
    ''' Nothing equals only Nothing.
    ''' </summary>
    Public Shared Function ObjectEquality(x As IEmailRecipient, y As IEmailRecipient) As Boolean
        Return IDataKeySupport.Equivalent(x, y)
    End Function

    Public ReadOnly Property ParentObject As IEmailRecipient
        Get
            Return m_EmailableObject
        End Get
    End Property

    Public ReadOnly Property PrimaryIdentifier As String
        Get
            Return m_EmailableObject.IdentifyingString
        End Get
    End Property

    Public ReadOnly Property RelationshipDescription As String
        Get
            ' A Static local in an instance property is kept per instance, so the owner is asked
            ' only once; coalescing to String.Empty keeps a Nothing reply from causing another
            ' call.
            Static returnString As String = Nothing

            If returnString Is Nothing Then
                returnString = If(ParentObject.CalculateEmailRecipientRelationshipDescription(Me), String.Empty)
            End If

            Return returnString
        End Get
    End Property

    Private m_RelationshipType As EmailSource?
    Public ReadOnly Property RelationshipType As EmailSource
        Get
            If Not m_RelationshipType.HasValue Then
                m_RelationshipType = ParentObject.CalculateEmailRecipientEmailSource(Me)
            End If

            Return m_RelationshipType.Value
        End Get
    End Property


    Public ReadOnly Property Email As String
        Get
            Return m_Email
        End Get
    End Property

    Public Function GetStringIdentifiers() As IEnumerable(Of String)
        Return {PrimaryIdentifier}
    End Function

    Public Property DataKey As DataKey Implements IDataKey.DataKey
        Get
            ' Built once per instance on first read and then reused; the setter below throws, so
            ' the key cannot be replaced.
            Static returnDataKey As DataKey(Of DataKey, String)

            If returnDataKey Is Nothing Then
                returnDataKey = New DataKey(Of DataKey, String) With {
                    .Element1 = .GetNewElement(Of DataKey)(ParentObjectPropertyDescriptor, ParentObject.DataKey),
                    .Element2 = .GetNewElement(Of String)(EmailPropertyDescriptor, Email)
                }
            End If

            Return returnDataKey
        End Get
        Set(value As DataKey)
            Throw New NotImplementedException("EmailRecipient does not implement setting it's IDataKey")
        End Set
    End Property
End Class
