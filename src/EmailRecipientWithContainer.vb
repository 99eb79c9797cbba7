' Places an EmailRecipient in the context of the container that produced it. The relationship
' description, source type and category suffixes are asked of the container first, through
' callbacks that receive this wrapper. For the description and the source, the recipient's owner
' is asked when the container gives no answer. Results are cached on first read, except the data
' key, which joins the container's key with the recipient's key and is rebuilt on each read.
Imports FenvoRix.Foundation

''' <summary>
''' Represents an email and the parent that contains it.
''' </summary>
Public Class EmailRecipientWithContainer
    Implements IDataKey

    Private ReadOnly m_EmailRecipient As EmailRecipient

    ''' <summary>
    ''' Stays Nothing until AssignedCategorySuffixes first asks the container; a stored None still
    ''' counts as a cached answer.
    ''' </summary>
    Private m_CategorySuffixes As CategorySuffixType?
    Private ReadOnly _SourceEmailRecipientContainer As IEmailRecipientContainer
    Dim m_EmailSource As EmailRecipient.EmailSource?

    Private Shared ReadOnly EmailContainerDataKeyDescriptor As New BusinessEntityPropertyDescriptor("EmailContainerDataKey")
    Private Shared ReadOnly SourceEmailableObjectContainerDescriptor As New BusinessEntityPropertyDescriptor("SourceEmailRecipientContainer")

    <Flags>
    Enum CategorySuffixType
        None = 0 ' This can't be flagged
        Primary = 1
        Secondary = 2
        WHS = 4
        WR = 8
        Preferred = 16
    End Enum

    Public Sub New(ByVal creatingObject As IEmailRecipientContainer, ByVal parentObject As IEmailRecipient, ByVal email As String)
        _SourceEmailRecipientContainer = creatingObject
        m_EmailRecipient = New EmailRecipient(parentObject, email)
    End Sub

    ''' <summary>
    ''' Wraps an existing recipient, so several containers can share one EmailRecipient and its
    ''' cached values.
    ''' </summary>
    Public Sub New(ByVal creatingObject As IEmailRecipientContainer, ByVal emailContainer As EmailRecipient)
        _SourceEmailRecipientContainer = creatingObject
        m_EmailRecipient = emailContainer
    End Sub

    Public ReadOnly Property ContainerIdentifier As String
        Get
            Return SourceEmailRecipientContainer.IdentifyingString
        End Get
    End Property

    Public ReadOnly Property EmailRecipient As EmailRecipient
        Get
            Return m_EmailRecipient
        End Get
    End Property


    Public ReadOnly Property AssignedCategorySuffixes As CategorySuffixType 'Not Nothing (Can Never Return Nothing)
        Get
            If Not m_CategorySuffixes.HasValue Then
                m_CategorySuffixes = SourceEmailRecipientContainer.CalculateAssignedCategorySuffixes(Me)
            End If

            Return m_CategorySuffixes.Value
        End Get
    End Property

    ''' <summary>
    ''' Returns the object that has the email container.
    ''' </summary>
    Public ReadOnly Property SourceEmailRecipientContainer As IEmailRecipientContainer
        Get
            Return _SourceEmailRecipientContainer
        End Get
    End Property

    Public ReadOnly Property EmailSourceObject As IEmailRecipient
        Get
            Return Me.EmailRecipient.ParentObject
        End Get
    End Property

    Private _RelationshipDescription As String
    Public ReadOnly Property RelationshipDescription As String
        Get
            If _RelationshipDescription Is Nothing Then
                ' The container's text takes priority; the owner is asked only when the container
                ' returns Nothing, and it receives the bare recipient rather than this wrapper.
                _RelationshipDescription = If(SourceEmailRecipientContainer.CalculateEmailRecipientRelationshipDescription(Me), EmailSourceObject.CalculateEmailRecipientRelationshipDescription(EmailRecipient))

                Dim suffixes = CombineCategorySuffixes()
                ' For example, the suffixes Primary and WHS turn "Contact" into "Contact:
                ' (Primary/WHS)".
                If Not String.IsNullOrEmpty(suffixes) Then _RelationshipDescription &= $": ({suffixes})"
            End If

            Return _RelationshipDescription
        End Get
    End Property

    Public ReadOnly Property EmailSource As EmailRecipient.EmailSource
        Get
            If Not m_EmailSource.HasValue Then
                m_EmailSource = SourceEmailRecipientContainer.CalculateEmailRecipientRelationshipType(Me)
                ' NoContactType from the container means it has no view, so the owner's own source
                ' is used instead and cached.
                If m_EmailSource.Value = EmailRecipient.EmailSource.NoContactType Then
                    m_EmailSource = EmailSourceObject.CalculateEmailRecipientEmailSource(EmailRecipient)
                End If
            End If

            Return m_EmailSource.Value
        End Get
    End Property

    Private Function CombineCategorySuffixes() As String
        ' None is tested separately because HasFlag(None) is true for every value.
        If Me.AssignedCategorySuffixes = CategorySuffixType.None Then Return Nothing
        Dim allSuffixes As New List(Of String)

        ' Names are added in a fixed order, so the value 12 (WHS plus WR) always gives "WHS/WR".
        If Me.AssignedCategorySuffixes.HasFlag(CategorySuffixType.Primary) Then allSuffixes.Add(CategorySuffixType.Primary.ToString)
        If Me.AssignedCategorySuffixes.HasFlag(CategorySuffixType.Secondary) Then allSuffixes.Add(CategorySuffixType.Secondary.ToString)
        If Me.AssignedCategorySuffixes.HasFlag(CategorySuffixType.WHS) Then allSuffixes.Add(CategorySuffixType.WHS.ToString)
        If Me.AssignedCategorySuffixes.HasFlag(CategorySuffixType.WR) Then allSuffixes.Add(CategorySuffixType.WR.ToString)
        If Me.AssignedCategorySuffixes.HasFlag(CategorySuffixType.Preferred) Then allSuffixes.Add(CategorySuffixType.Preferred.ToString)

        Return String.Join("/", allSuffixes)
    End Function

    Public Function GetStringIdentifiers() As IEnumerable(Of String)
        Dim l As List(Of String) = EmailRecipient.GetStringIdentifiers.ToList

        ' The container's identifier follows the recipient's single identifier, giving two
        ' entries.
        l.Add(ContainerIdentifier)
        Return l
    End Function

    Public Property DataKey As DataKey Implements IDataKey.DataKey
        Get
            ' Created anew on every read from the container's key and the recipient's cached key.
            Return New DataKey(Of DataKey, DataKey)(SourceEmailableObjectContainerDescriptor, SourceEmailRecipientContainer.DataKey, EmailContainerDataKeyDescriptor, EmailRecipient.DataKey)
        End Get
        Set(value As DataKey)
            Throw New NotImplementedException("EmailRecipient does not implement setting it's IDataKey")
        End Set
    End Property

End Class
