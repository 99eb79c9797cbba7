' Holds the Outlook-specific options for generating a document from a template, and defines the
' bracketed recipient bookmarks those templates can contain. ExtractRecipientBookmarks scans text
' for the bookmark strings built by Load. Each bookmark's GetAssociatedContactEmail then resolves
' to client contact addresses, using the Client carried on the options object. The recipient and
' attachment lists on the options are created once per instance and handed out by reference, so
' callers fill them in place.
Imports System.Text.RegularExpressions
Public Class OutlookDocumentTemplateGenerationOptions
    Inherits DocumentTemplateGenerationOptions
    ''' <summary>
    ''' Should we explictly add bookmarked recipients that are standard on the emailTemplateDocument?
    ''' </summary>
    Public Property AlwaysAddBookmarkedStandardRecipients As Boolean
    Public Property IsBodyHtml As Boolean
    <CLSCompliant(False)>
    Public Property OutlookDocumentHelper As OutlookObjectWrapper
    Public Property OutlookBodyCollection As Boolean
    ''' <summary>
    ''' In an instance property a Static local belongs to each object. So every options instance
    ''' gets its own list, made on first read, and each later read returns that same list for
    ''' callers to add to; the next three list properties work the same way.
    ''' </summary>
    Public ReadOnly Property ToRecipients As List(Of String)
        Get
            Static toRecipientList As New List(Of String)
            Return toRecipientList
        End Get
    End Property
    Public ReadOnly Property CCRecipients As List(Of String)
        Get
            Static ccRecipientList As New List(Of String)
            Return ccRecipientList
        End Get
    End Property
    Public ReadOnly Property BCCRecipients As List(Of String)
        Get
            Static bccRecipientList As New List(Of String)
            Return bccRecipientList
        End Get
    End Property
    Public ReadOnly Property Attachments As List(Of String)
        Get
            Static attachmentList As New List(Of String)
            Return attachmentList
        End Get
    End Property
    Public Property QuickSendEmail As Boolean
    Public ReadOnly Property AttachmentsToClean As List(Of Document.AttachingDocument)
        Get
            Static attachmentsToCleanList As New List(Of Document.AttachingDocument)
            Return attachmentsToCleanList
        End Get
    End Property

    ''' <summary>
    ''' Copies the base details first. Then, only when the source is also an Outlook options object,
    ''' it copies the three settings below. IsBodyHtml, QuickSendEmail and the recipient and
    ''' attachment lists are not copied, so the target keeps its own.
    ''' </summary>
    Public Overrides Sub GetDetailsFrom(options As DocumentTemplateGenerationOptions)
        MyBase.GetDetailsFrom(options)
        If TypeOf options Is OutlookDocumentTemplateGenerationOptions Then
            With DirectCast(options, OutlookDocumentTemplateGenerationOptions)
                Me.OutlookBodyCollection = .OutlookBodyCollection
                Me.OutlookDocumentHelper = .OutlookDocumentHelper
                Me.AlwaysAddBookmarkedStandardRecipients = .AlwaysAddBookmarkedStandardRecipients
            End With
        End If
    End Sub
End Class

''' <summary>
''' Wraps one recipient bookmark value. A default-constructed structure holds the enum's zero value,
''' ClientPrimaryContactWorkEmail.
''' </summary>
Public Structure OutlookDocumentTemplateRecipientBookmark
    Private m_BookmarkIdentifier As OutlookRecipientBookmarkValueEnum
    Public Enum OutlookRecipientBookmarkValueEnum
        ClientPrimaryContactWorkEmail
        ClientPrimaryContactPersonalEmail
        ClientPrimaryContactPreferredEmail
        ClientSecondaryContactWorkEmail
        ClientSecondaryContactPersonalEmail
        ClientSecondaryContactPreferredEmail
        AllClientContactsPreferredEmail
    End Enum
    ''' <summary>
    ''' Built from the name of BookmarkGuiValue, which carries the descriptor attribute below.
    ''' </summary>
    Public Shared ReadOnly BookmarkGuiValueDescriptor As New Foundation.BusinessEntityPropertyDescriptor(NameOf(BookmarkGuiValue))
    Public ReadOnly Property BookmarkValueEnum As OutlookRecipientBookmarkValueEnum
        Get
            Return Me.m_BookmarkIdentifier
        End Get
    End Property
    Public ReadOnly Property BookmarkString As String
        Get
            ' The text a template contains, e.g. [ClientSecondaryContactWorkEmail].
            ' ExtractRecipientBookmarks matches on this exact, case-sensitive string.
            Return "[" & Me.m_BookmarkIdentifier.ToString & "]"
        End Get
    End Property
    <Foundation.BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property BookmarkGuiValue As String
        Get
            Return Foundation.StringExtensions.ToSpaceSeperatedPascalCaseString(Me.m_BookmarkIdentifier.ToString)
        End Get
    End Property

    ''' <summary>
    ''' Each tuple is the client, the person and the chosen address. Personal and work addresses
    ''' come from the Person, while preferred ones come from the relationship's
    ''' ContactPreferredEmail. A missing Client, or a missing primary or secondary contact, leaves
    ''' the Select and returns an empty sequence. The all-contacts case yields one tuple per
    ''' relationship.
    ''' </summary>
    Public Function GetAssociatedContactEmail(documentGenerationOptions As OutlookDocumentTemplateGenerationOptions) As IEnumerable(Of Tuple(Of IEmailRecipientContainer, IEmailRecipient, String))
        Select Case Me.m_BookmarkIdentifier
            Case OutlookRecipientBookmarkValueEnum.AllClientContactsPreferredEmail
                If documentGenerationOptions.Client IsNot Nothing Then
                    Return (From prel In documentGenerationOptions.Client.PersonRelationships Select Tuple.Create(Of IEmailRecipientContainer, IEmailRecipient, String)(documentGenerationOptions.Client, prel.Person, prel.ContactPreferredEmail)).ToList
                End If
            Case OutlookRecipientBookmarkValueEnum.ClientPrimaryContactPersonalEmail
                Dim pc As PersonClientRelationship = If(documentGenerationOptions.Client Is Nothing, Nothing, documentGenerationOptions.Client.PrimaryContact)
                If pc IsNot Nothing Then Return {Tuple.Create(Of IEmailRecipientContainer, IEmailRecipient, String)(documentGenerationOptions.Client, pc.Person, pc.Person.PersonalEmail)}
            Case OutlookRecipientBookmarkValueEnum.ClientPrimaryContactPreferredEmail
                Dim pcr As PersonClientRelationship = If(documentGenerationOptions.Client Is Nothing, Nothing, documentGenerationOptions.Client.PrimaryContact)
                If pcr IsNot Nothing Then Return {Tuple.Create(Of IEmailRecipientContainer, IEmailRecipient, String)(documentGenerationOptions.Client, pcr.Person, pcr.ContactPreferredEmail)}
            Case OutlookRecipientBookmarkValueEnum.ClientPrimaryContactWorkEmail
                Dim pcr As PersonClientRelationship = If(documentGenerationOptions.Client Is Nothing, Nothing, documentGenerationOptions.Client.PrimaryContact)
                If pcr IsNot Nothing Then Return {Tuple.Create(Of IEmailRecipientContainer, IEmailRecipient, String)(documentGenerationOptions.Client, pcr.Person, pcr.Person.WorkEmail)}

            Case OutlookRecipientBookmarkValueEnum.ClientSecondaryContactPersonalEmail
                Dim pc As PersonClientRelationship = If(documentGenerationOptions.Client Is Nothing, Nothing, documentGenerationOptions.Client.SecondaryContact)
                If pc IsNot Nothing Then Return {Tuple.Create(Of IEmailRecipientContainer, IEmailRecipient, String)(documentGenerationOptions.Client, pc.Person, pc.Person.PersonalEmail)}
            Case OutlookRecipientBookmarkValueEnum.ClientSecondaryContactPreferredEmail
                Dim pcr As PersonClientRelationship = If(documentGenerationOptions.Client Is Nothing, Nothing, documentGenerationOptions.Client.SecondaryContact)
                If pcr IsNot Nothing Then Return {Tuple.Create(Of IEmailRecipientContainer, IEmailRecipient, String)(documentGenerationOptions.Client, pcr.Person, pcr.ContactPreferredEmail)}
            Case OutlookRecipientBookmarkValueEnum.ClientSecondaryContactWorkEmail
                Dim pcr As PersonClientRelationship = If(documentGenerationOptions.Client Is Nothing, Nothing, documentGenerationOptions.Client.SecondaryContact)
                If pcr IsNot Nothing Then Return {Tuple.Create(Of IEmailRecipientContainer, IEmailRecipient, String)(documentGenerationOptions.Client, pcr.Person, pcr.Person.WorkEmail)}

            ' Each of the seven enum members has a branch above, so this is reached only by an
            ' integer cast to the enum outside its defined values.
            Case Else
                Throw New NotImplementedException("Bookmark Identifier """ & BookmarkValueEnum.ToString & """ not implemented.")
        End Select

        Return Enumerable.Empty(Of Tuple(Of IEmailRecipientContainer, IEmailRecipient, String))()
    End Function

    Public Shared Function ExtractRecipientBookmarks(stringToSearch As String) As IEnumerable(Of OutlookDocumentTemplateRecipientBookmark)
        ' Null or empty input yields no bookmarks instead of reaching Regex.Matches.
        If String.IsNullOrEmpty(stringToSearch) Then Return Enumerable.Empty(Of OutlookDocumentTemplateRecipientBookmark)()
        ' Maps each BookmarkString to its bookmark. The keys are distinct enum names, so
        ' ToDictionary meets no duplicate keys.
        Dim bookmarkStringLookup = Load.ToDictionary(Function(d) d.BookmarkString)

        ' The pattern takes bracketed runs with no inner brackets, so "[[X]" yields "[X]" and "[]"
        ' yields nothing. Example: "Hi [ClientPrimaryContactWorkEmail] [Foo]
        ' [ClientPrimaryContactWorkEmail]" gives the same bookmark twice, in text order, and drops
        ' [Foo]. The query is enumerated lazily.
        Return (From m In Regex.Matches(stringToSearch, "\[[^\[\]]+\]").OfType(Of Match) _
            Select s = m.Value _
            Where bookmarkStringLookup.ContainsKey(s) _
            Select bookmarkStringLookup(s))
    End Function

    Public Shared Function Load() As IEnumerable(Of OutlookDocumentTemplateRecipientBookmark)
        ' Gives one bookmark per enum value, in Enum.GetValues order (ascending underlying value),
        ' materialised as a list.
        Return (From orbve In System.Enum.GetValues(GetType(OutlookRecipientBookmarkValueEnum)).OfType(Of OutlookRecipientBookmarkValueEnum)() Select New OutlookDocumentTemplateRecipientBookmark(orbve)).ToList
    End Function

    Public Sub New(recipientValue As OutlookRecipientBookmarkValueEnum)
        Me.m_BookmarkIdentifier = recipientValue
    End Sub
End Structure
