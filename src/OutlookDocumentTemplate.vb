' Turns an Outlook template file (.oft-style item opened with CreateItemFromTemplate) into a
' generated .msg email or meeting item, and persists the template's subject/body bookmark
' definitions and its associated document templates. GenerateDocument builds an Email, fills its
' recipients and attachments through InitializeEmailDocument, then, for a real template file,
' calls GenerateDocumentFile. That method opens the item in Outlook and replaces bracketed subject
' placeholders and Word body bookmarks with reference values. It then swaps "[HTML_...]" markers
' for generated HTML tables before saving. Bookmark names read from the file and the detected item
' type are cached in fields that ClearCachedFileBookmarks and a template-path change reset. Saving
' writes child bookmarks and the association link table alongside the base template row.
Imports FenvoRix.Foundation
Imports Microsoft.Office.Interop
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

Public Class OutlookDocumentTemplate
    Inherits DocumentTemplate

    ''' <summary>
    ''' Link table holding one row per (owning template, referenced template) pair, read by
    ''' GetAssociatedDocumentTemplates and written by the two
    ''' Save*AssociatedDocumentTemplateReference methods.
    ''' </summary>
    Public Const ASSOCIATED_DOCUMENT_TEMPLATE_DATABASE_TABLE As String = "DocumentTemplateAssociatedTemplate"

    ''' <summary>
    ''' This regex will causes an exception the email will fail to generate, while we have a regex check within this class to catch this, we can't catch out any images this regex breaks that we potentially have missed.
    ''' </summary>
    Private Shared s_OutlookHtmlBookmarkRegex As New Regex("^" & Regex.Escape("[HTML_") & ".+" & Regex.Escape("]") & "$")

    ''' <summary>
    ''' Shared placeholder templates built lazily by BlankEmailTemplate and
    ''' BlankMeetingItemTemplate; GenerateDocument recognises them by reference identity.
    ''' </summary>
    Private Shared _BlankEmailTemplate As OutlookDocumentTemplate
    Private Shared _BlankMeetingItemTemplate As OutlookDocumentTemplate

    ''' <summary>
    ''' Nothing means the item type has not been worked out yet; the OutlookTemplateType getter
    ''' fills it, and OnPropertyChanged clears it when the template path changes.
    ''' </summary>
    Private m_OutlookTemplateType As DocumentTemplate.SupportedOutlookItemTypesEnum?
    Private m_OutlookTemplateLinkedMeetingItem As DocumentTemplate
    Private m_OutlookTemplateShouldGenerateMeetingItem As Boolean
    ''' <summary>
    ''' Caches of bookmark names read from the template file; once set they are reused until
    ''' ClearCachedFileBookmarks, even if the file changes on disk.
    ''' </summary>
    Private m_BodyBookmarks As List(Of String)
    Private m_SubjectBookmarks As List(Of String)

#Region "Generated code that can be regenerated using CodeSmith"

#Region "Database reference fields"
    ''' <summary>
    ''' Column descriptors for the two GUID columns of the association link table, used both in the
    ''' load query and in the insert/delete statements.
    ''' </summary>
    Public Shared ReadOnly DocumentTemplateReference_OwningTemplate As New BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier) With {.DatabaseColumnName = "OwningTemplateID"}
    Public Shared ReadOnly DocumentTemplateReference_ReferencedTemplate As New BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier) With {.DatabaseColumnName = "ReferencedTemplateID"}
#End Region

#Region "Enum - OutlookReferenceCollectionEnum"

    Public Enum OutlookReferenceCollectionEnum
        Subject
        Body
    End Enum


#End Region

#Region "CONSTRUCTOR"

    Public Sub New()
        MyBase.New
    End Sub

#End Region

#Region "Property - OutlookSubjectBookmarks"
    ''' <summary>
    ''' Loaded on first access from the database via EnsureOutlookSubjectBookmarksAreLateLoaded; the
    ''' save and validate methods test this field directly so an unloaded collection is skipped.
    ''' </summary>
    Private m_OutlookSubjectBookmarks As BusinessEntityCollection(Of DocumentTemplateOutlookBookmark)
    <BusinessEntityPropertyDescriptorAttribute()> _
    Public ReadOnly Property OutlookSubjectBookmarks As BusinessEntityCollection(Of DocumentTemplateOutlookBookmark)
        Get
            If (m_OutlookSubjectBookmarks Is Nothing) Then EnsureOutlookSubjectBookmarksAreLateLoaded()
            Return m_OutlookSubjectBookmarks
        End Get
    End Property

    Public Shared ReadOnly OutlookSubjectBookmarksDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of OutlookDocumentTemplate, BusinessEntityCollection(Of DocumentTemplateOutlookBookmark))(Function(odt) odt.OutlookSubjectBookmarks)

#End Region

#Region "Property - OutlookBodyBookmarks"
    ''' <summary>
    ''' Same late-load pattern as the subject collection, but holding bookmarks of the body type.
    ''' </summary>
    Private m_OutlookBodyBookmarks As BusinessEntityCollection(Of DocumentTemplateOutlookBookmark)
    <BusinessEntityPropertyDescriptorAttribute()> _
    Public ReadOnly Property OutlookBodyBookmarks As BusinessEntityCollection(Of DocumentTemplateOutlookBookmark)
        Get
            If (m_OutlookBodyBookmarks Is Nothing) Then EnsureOutlookBodyBookmarksAreLateLoaded()
            Return m_OutlookBodyBookmarks
        End Get
    End Property

    Public Shared ReadOnly OutlookBodyBookmarksDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of OutlookDocumentTemplate, BusinessEntityCollection(Of DocumentTemplateOutlookBookmark))(Function(odt) odt.OutlookBodyBookmarks)

#End Region

#Region "Property - AssociatedDocumentTemplates"
    Private m_AssociatedDocumentTemplates As BusinessEntityReferenceCollection(Of DocumentTemplate)
    <BusinessEntityPropertyDescriptorAttribute()> _
    Public ReadOnly Property AssociatedDocumentTemplates As BusinessEntityReferenceCollection(Of DocumentTemplate)
        Get
            ' Unlike the two bookmark collections, the ensure call runs on every read rather than
            ' only when the field is Nothing.
            EnsureAssociatedDocumentTemplatesAreLateLoaded()
            Return m_AssociatedDocumentTemplates
        End Get
    End Property

    Public Shared ReadOnly AssociatedDocumentTemplatesDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of OutlookDocumentTemplate, BusinessEntityReferenceCollection(Of DocumentTemplate))(Function(odt) odt.AssociatedDocumentTemplates)

#End Region

    ''' <summary>
    ''' Reading OutlookTemplateType here can open the template file in Outlook the first time, when
    ''' the type is not yet cached.
    ''' </summary>
    Public Overrides ReadOnly Property NativeFormat As String
        Get
            If OutlookTemplateType = SupportedOutlookItemTypesEnum.AppointmentItem Then
                Return "Appointment Email"
            Else
                Return "Regular Email"
            End If
        End Get
    End Property
#End Region


    ''' <summary>
    ''' Works out the item type once and caches it: the blank-email system code gives MailItem; an
    ''' existing file is opened in Outlook and gives AppointmentItem only when the created item is
    ''' an AppointmentItem; a missing file falls back to MailItem.
    ''' </summary>
    Public Overrides Property OutlookTemplateType As DocumentTemplate.SupportedOutlookItemTypesEnum?
        Get
            If Not m_OutlookTemplateType.HasValue Then
                If SystemCode = BLANK_EMAIL_TEMPLATE_SYSTEM_CODE Then
                    ' Goes through the setter, so this branch raises the change notification here
                    ' and again below.
                    Me.OutlookTemplateType = SupportedOutlookItemTypesEnum.MailItem
                ElseIf IO.File.Exists(TemplateFullPath) Then
                    ' The Using blocks dispose the wrapped Outlook application and item handles as
                    ' soon as the type has been read.
                    Using appHandle = MsOffice.GetOutlookApplicationInstance().Wrap
                        Using openTemplate = appHandle.WrappedObject.CreateItemFromTemplate(TemplateFullPath, Reflection.Missing.Value).Wrap
                            m_OutlookTemplateType = If(TypeOf openTemplate.WrappedObject Is Outlook.AppointmentItem, SupportedOutlookItemTypesEnum.AppointmentItem, SupportedOutlookItemTypesEnum.MailItem)
                        End Using
                    End Using
                Else
                    m_OutlookTemplateType = SupportedOutlookItemTypesEnum.MailItem
                End If

                OnPropertyChanged(OutlookTemplateTypeDescriptor)
            End If

            ' Value is safe to take here because every branch above has assigned the field.
            Return m_OutlookTemplateType.Value
        End Get
        Protected Set(value As DocumentTemplate.SupportedOutlookItemTypesEnum?)
            ' Only a real change stores the value and notifies, so repeated sets of the same type
            ' raise nothing.
            If Not Equals(value, m_OutlookTemplateType) Then
                m_OutlookTemplateType = value
                OnPropertyChanged(OutlookTemplateTypeDescriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Outlook output is always opened; the setter discards any value so callers cannot switch this
    ''' off.
    ''' </summary>
    Public Overrides Property DisplayGeneratedDocumentOption As DisplayGeneratedDocumentOptionEnum
        Get
            Return DisplayGeneratedDocumentOptionEnum.AlwaysOpen
        End Get
        Set(value As DisplayGeneratedDocumentOptionEnum)
            'We ignore this setting
        End Set
    End Property

    ''' <summary>
    ''' The getter hides any stored linked item while OutlookTemplateShouldGenerateMeetingItem is
    ''' False, returning Nothing instead.
    ''' </summary>
    Public Overrides Property OutlookTemplateLinkedMeetingItem As DocumentTemplate
        Get
            If OutlookTemplateShouldGenerateMeetingItem Then
                EnsureOutlookTemplateLinkedMailItemIsLateLoaded()
                Return m_OutlookTemplateLinkedMeetingItem
            Else
                Return Nothing
            End If
        End Get
        Set(value As DocumentTemplate)
            ' Loading first matters: the late load only runs while the field is Nothing and an ID
            ' exists, so without it a value set to Nothing here could be replaced by the stored
            ' item on the next read.
            EnsureOutlookTemplateLinkedMailItemIsLateLoaded()
            If Not Equals(value, m_OutlookTemplateLinkedMeetingItem) Then
                m_OutlookTemplateLinkedMeetingItem = value
                OnPropertyChanged(OutlookTemplateLinkedMailItemDescriptor)
                OnPropertyChanged(OutlookTemplteLinkedMeetingItemNameDescriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Changing the flag also changes what OutlookTemplateLinkedMeetingItem returns, hence the two
    ''' extra notifications for the linked item and its name.
    ''' </summary>
    Public Overrides Property OutlookTemplateShouldGenerateMeetingItem As Boolean
        Get
            Return m_OutlookTemplateShouldGenerateMeetingItem
        End Get
        Set(value As Boolean)
            If Not Equals(value, m_OutlookTemplateShouldGenerateMeetingItem) Then
                m_OutlookTemplateShouldGenerateMeetingItem = value
                OnPropertyChanged(OutlookTemplateShouldGenerateMeetingItemDescriptor)
                OnPropertyChanged(OutlookTemplateLinkedMailItemDescriptor)
                OnPropertyChanged(OutlookTemplteLinkedMeetingItemNameDescriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Created on first read and then shared; it has no file and a MailItem type set straight into
    ''' the field so the getter never opens Outlook for it.
    ''' </summary>
    Public Shared ReadOnly Property BlankEmailTemplate As OutlookDocumentTemplate
        Get
            If _BlankEmailTemplate Is Nothing Then
                _BlankEmailTemplate = New OutlookDocumentTemplate()
                _BlankEmailTemplate.Description = " - - - No Email Template - - - "
                _BlankEmailTemplate.Type = DocumentType.EmailDocumentType
                _BlankEmailTemplate.m_OutlookTemplateType = SupportedOutlookItemTypesEnum.MailItem
            End If
            Return _BlankEmailTemplate
        End Get
    End Property

    ''' <summary>
    ''' Meeting counterpart of BlankEmailTemplate, used by GenerateDocument when a meeting item is
    ''' wanted but no linked template is set.
    ''' </summary>
    Public Shared ReadOnly Property BlankMeetingItemTemplate As OutlookDocumentTemplate
        Get
            If _BlankMeetingItemTemplate Is Nothing Then
                _BlankMeetingItemTemplate = New OutlookDocumentTemplate()
                _BlankMeetingItemTemplate.Description = " - - - No Meeting Item Template - - - "
                _BlankMeetingItemTemplate.Type = DocumentType.EmailDocumentType
                _BlankMeetingItemTemplate.m_OutlookTemplateType = SupportedOutlookItemTypesEnum.AppointmentItem
            End If
            Return _BlankMeetingItemTemplate
        End Get
    End Property

    ''' <summary>
    ''' Forces the next GetOutlookSubjectBookmarks or GetOutlookBodyBookmarks call to reopen the
    ''' template file.
    ''' </summary>
    Public Overrides Sub ClearCachedFileBookmarks()
        m_BodyBookmarks = Nothing
        m_SubjectBookmarks = Nothing
    End Sub

    ''' <summary>
    ''' True when any subject or body bookmark points at a property in the activity or
    ''' defect-activity group without a reference service of its own; bookmarks without a reportable
    ''' property are skipped, and empty collections give False.
    ''' </summary>
    Public Overrides Function RequiresActivity() As Boolean
        For Each bookmark In OutlookSubjectBookmarks
            If bookmark.ReportableProperty Is Nothing Then Continue For
            If (bookmark.ReportableProperty.Group Is DocumentTemplateReference.ActivityReportablePropertyGroup OrElse bookmark.ReportableProperty.Group Is DocumentTemplateReference.DefectActivityReportablePropertyGroup) AndAlso bookmark.ReferenceService Is Nothing Then
                Return True
            End If
        Next

        For Each bookmark In OutlookBodyBookmarks
            If bookmark.ReportableProperty Is Nothing Then Continue For
            If (bookmark.ReportableProperty.Group Is DocumentTemplateReference.ActivityReportablePropertyGroup OrElse bookmark.ReportableProperty.Group Is DocumentTemplateReference.DefectActivityReportablePropertyGroup) AndAlso bookmark.ReferenceService Is Nothing Then
                Return True
            End If
        Next

        Return False
    End Function

#Region "Business methods"

    ''' <summary>
    ''' Copies the base fields, then the associations, linked meeting item, recipients, cached item
    ''' type and fresh bookmark entities owned by the copy.
    ''' </summary>
    Public Overrides Function Copy() As DocumentTemplate
        ' GetNewTemplateForCopy in this class returns an OutlookDocumentTemplate, which this
        ' DirectCast expects. The linked meeting item is copied through its getter, so the copy
        ' receives Nothing unless the flag is set.
        Dim copiedTemplate = DirectCast(MyBase.Copy(), OutlookDocumentTemplate)

        'Copy the associated document templates
        copiedTemplate.AssociatedDocumentTemplates.AddRange(AssociatedDocumentTemplates)

        'Copy the linkedMeetingItem
        copiedTemplate.OutlookTemplateLinkedMeetingItem = OutlookTemplateLinkedMeetingItem

        'Copy Recipients
        copiedTemplate.StandardBCCRecipients = StandardBCCRecipients
        ' Recipient values are plain strings, so assigning them gives the copy the same address
        ' lists.
        copiedTemplate.StandardCCRecipients = StandardCCRecipients
        ' The item type is copied from the raw field below, so an undetermined type stays
        ' undetermined and no Outlook call is made.
        copiedTemplate.StandardToRecipients = StandardToRecipients

        'Copy the Outlook Item Type
        copiedTemplate.m_OutlookTemplateType = m_OutlookTemplateType
        'Copy the Outlook Bookmarks
        For Each bookmark In OutlookSubjectBookmarks
            ' A new bookmark entity is created rather than reusing the original, so the copy owns
            ' its own rows; only Reference, ReportableProperty and ReferenceService are carried
            ' over.
            Dim bookmarkDefinition As New DocumentTemplateOutlookBookmark
            bookmarkDefinition.OutlookDocumentTemplate = copiedTemplate
            bookmarkDefinition.Reference = bookmark.Reference
            bookmarkDefinition.ReportableProperty = bookmark.ReportableProperty
            bookmarkDefinition.ReferenceService = bookmark.ReferenceService
            copiedTemplate.OutlookSubjectBookmarks.Add(bookmarkDefinition)
        Next

        'NOTE: We want to copy the OutlookBodyBookmarks here. Thes bookmarks should only contain static values and the risk is low that we miss 
        'any BusinessEntityProperties that may have to be copied. E.g. Should we add a new property to DocumentTemplateOutlookBookmark class, but not
        'add it to the collection that we loop thorugh in the copy method below.
        For Each bookmark In OutlookBodyBookmarks
            ' Same field-by-field copy as for the subject bookmarks, bound to the copied template.
            Dim bookmarkDefinition As New DocumentTemplateOutlookBookmark
            bookmarkDefinition.OutlookDocumentTemplate = copiedTemplate
            bookmarkDefinition.Reference = bookmark.Reference
            bookmarkDefinition.ReportableProperty = bookmark.ReportableProperty
            bookmarkDefinition.ReferenceService = bookmark.ReferenceService
            copiedTemplate.OutlookBodyBookmarks.Add(bookmarkDefinition)
        Next

        ' The copy's child collections are only in memory until it is saved.
        Return copiedTemplate
    End Function

    ''' <summary>
    ''' Builds the email, fills its file when there is a template file, records audit data, queues
    ''' the email, and may chain a meeting-item generation.
    ''' </summary>
    Public Overrides Function GenerateDocument(options As DocumentTemplateGenerationOptions, alternateGeneratedDocumentDescriptionRetriever As Func(Of String, String)) As DocumentTemplateGeneratedDocument
        ' A template counts as blank when it is one of the two shared placeholders or carries the
        ' blank-email system code; blank templates need no file on disk.
        Dim fileIsBlank = (Me Is BlankEmailTemplate OrElse Me Is BlankMeetingItemTemplate OrElse SystemCode = BLANK_EMAIL_TEMPLATE_SYSTEM_CODE)

        'If we're not using the blank email template then an actual document template file must exist.
        If Not fileIsBlank AndAlso Not IO.File.Exists(TemplateFullPath) Then Throw New DocumentTemplateNotFoundException("OutlookDocumentTemplate.GenerateDocument", Me)

        ' The nullable is always assigned here, so the check below throws only for appointment
        ' templates when Outlook 2010 or later is not installed.
        Dim isTemplateOutlookMeetingItem As Boolean? = (OutlookTemplateType = SupportedOutlookItemTypesEnum.AppointmentItem)
        If (Not isTemplateOutlookMeetingItem.HasValue OrElse isTemplateOutlookMeetingItem.Value) AndAlso Not MsOffice.IsOutlook2010OrLaterInstalled AndAlso isTemplateOutlookMeetingItem.HasValue Then Throw New NotSupportedException("Meeting Item Generation is supported in Outlook 2010 or later")

        ' The options are converted implicitly to the Outlook options type, since the later steps
        ' read Outlook-only members from them.
        Dim outlookOptions As OutlookDocumentTemplateGenerationOptions = options

        'Create (but don't initialize) Outlook Email
        Dim relevantDocumentContainers = GetRelevantDocumentContainersToSaveTo(options)
        ' The email is built over the containers it should be saved to; the item type number is
        ' passed straight to Outlook's OlItemType by CType.
        Dim emailDocument As New Email(relevantDocumentContainers.ToArray)
        emailDocument.CreatedUsingBlankTemplate = fileIsBlank
        emailDocument.OutlookItemType = CType(OutlookTemplateType.Value, Outlook.OlItemType)
        emailDocument.GenerationOptions = outlookOptions

        ' Must run before the file is generated, because InitializeEmailDocument ends by setting
        ' SourceFullPath, which GenerateDocumentFile writes to.
        InitializeEmailDocument(outlookOptions, emailDocument)

        ' If it's not a blank template, generate the actual document.
        If Not fileIsBlank Then GenerateDocumentFile(options, emailDocument.SourceFullPath)

        'Generate Audit Information
        If PersistenceState <> IPersistenceState.PersistenceStateEnum.Created Then
            ' Audit data is written only for templates already persisted; a template still in the
            ' Created state is skipped.
            If User.CurrentlyLoggedInUser Is Nothing Then
                UpdateLastGeneratedOnAuditing("System")
            Else
                UpdateLastGeneratedOnAuditing(User.CurrentlyLoggedInUser.FullName)
            End If

            ' The audit save runs in its own transaction; on failure the entity's save is
            ' cancelled and the error is logged, but generation still continues and returns the
            ' document.
            Try
                Using sqlCon = Connectivity.GetSqlConnection()
                    sqlCon.Open()
                    Using sqlTrans = sqlCon.BeginTransaction()
                        SaveEntity(sqlCon, sqlTrans)
                        sqlTrans.Commit()
                    End Using
                End Using
                ' EndSaveEntity runs only after the commit succeeded.
                EndSaveEntity()
            Catch ex As Exception
                CancelSaveEntity()
                LogFile.EnterException("OutlookDocumentTemplate", ex, "Occured while saving document template generation audit information")
            End Try
        End If

        ' QuickSendEmail picks between sending straight away and opening the email for editing.
        If outlookOptions.QuickSendEmail Then
            emailDocument.QueueForQuickSend()
        Else
            emailDocument.QueueForEditing()
        End If

        ' The meeting item is generated after the email with the same options; the blank meeting
        ' template has the flag False, so it does not chain again.
        If OutlookTemplateShouldGenerateMeetingItem Then
            ' The linked template is used when there is one, otherwise the shared blank meeting
            ' template.
            Dim templateToUse As DocumentTemplate = If(OutlookTemplateLinkedMeetingItem, BlankMeetingItemTemplate)
            templateToUse.GenerateDocument(options, alternateGeneratedDocumentDescriptionRetriever)
        End If

        ' The returned document points at the .msg path filled by GenerateDocumentFile, or only
        ' reserved when the template is blank.
        Return New DocumentTemplateGeneratedDocument(emailDocument.SourceFullPath, emailDocument)
    End Function


    ''' <summary>
    ''' Returns the subject placeholder names without system bookmarks, reading the subject from the
    ''' file only when nothing is cached.
    ''' </summary>
    Public Function GetOutlookSubjectBookmarks() As List(Of String)
        ' When the file is opened, the private overload both fills the cache from the subject and
        ' returns the filtered list.
        If m_SubjectBookmarks Is Nothing Then
            If IO.File.Exists(TemplateFullPath) Then
                'Instantiate the email
                Using olApp = MsOffice.GetOutlookApplicationInstance.Wrap
                    Using olTemplate = olApp.WrappedObject.CreateItemFromTemplate(TemplateFullPath).Wrap
                        Using olEmail = OutlookObjectWrapper.GetNewOutlookDocumentTemplateGenerationHelper(olTemplate.WrappedObject)
                            Return GetOutlookSubjectBookmarks(olEmail.Subject, True)
                        End Using
                    End Using
                End Using
            Else
                ' A missing file caches an empty list, so later calls return no names until
                ' ClearCachedFileBookmarks, even if the file appears.
                m_SubjectBookmarks = New List(Of String)
                LogFile.EnterWarning("OutlookDocumentTemplate.GetOutlookSubjectBookmarks", "DocumentTemplate file not found " & TemplateFullPath)
            End If
        End If

        ' By now the cache is set, so the Nothing subject is ignored and only the filtering
        ' happens.
        Return GetOutlookSubjectBookmarks(Nothing, True)
    End Function

    ''' <summary>
    ''' The Word bookmarks of the template's body, read through the item's Word editor. Like the
    ''' subject bookmarks they are cached until ClearCachedFileBookmarks, and system bookmarks are
    ''' left out of the result.
    ''' </summary>
    Public Function GetOutlookBodyBookmarks() As List(Of String)
        ' Filled once from the Word editor of the opened item; a missing file leaves an empty
        ' cached list.
        If m_BodyBookmarks Is Nothing Then
            m_BodyBookmarks = New List(Of String)
            If IO.File.Exists(TemplateFullPath) Then
                Using olApp = MsOffice.GetOutlookApplicationInstance.Wrap
                    Using olTemplate = olApp.WrappedObject.CreateItemFromTemplate(TemplateFullPath).Wrap
                        Using olEmail = OutlookObjectWrapper.GetNewOutlookDocumentTemplateGenerationHelper(olTemplate.WrappedObject)
                            Using olInsp = olEmail.GetInspector.Wrap
                                Using wordEditor = DirectCast(olInsp.WrappedObject.WordEditor, Word.Document).Wrap
                                    ' Every Word bookmark name in the body is kept, system ones
                                    ' included; filtering happens only on return.
                                    m_BodyBookmarks.AddRange(wordEditor.WrappedObject.Bookmarks.OfType(Of Word.Bookmark)().Select(Function(b) b.Name))
                                End Using
                            End Using
                        End Using
                    End Using
                End Using
            Else
                LogFile.EnterWarning("OutlookDocumentTemplate.GetOutlookBodyBookmarks", "DocumentTemplate file not found " & TemplateFullPath)
            End If
        End If

        ' A new list is returned each time, so callers cannot alter the cache through it.
        Return (From b In m_BodyBookmarks Where Not DocumentTemplate.s_OscBookmarkRegex.IsMatch(b)).ToList
    End Function

    ''' <summary>
    ''' Gives the Email what the template and the options hold before its file is made: its
    ''' description, document type and offline flag; per recipient kind the options' recipients,
    ''' the template's standard static addresses and, when AlwaysAddBookmarkedStandardRecipients
    ''' is set, the addresses its standard recipient bookmarks stand for; the attachments; and a
    ''' source path for the .msg file.
    ''' </summary>
    Private Sub InitializeEmailDocument(outlookOptions As OutlookDocumentTemplateGenerationOptions, emailDocument As Email)
        ' Copies the template's own description, type and offline default onto the email.
        emailDocument.Description = Me.Description
        emailDocument.DocumentType = Me.Type
        emailDocument.AvailableOffline = Me.DefaultAvailableOffline

        ' Each tuple pairs a recipient kind with the options' list and the email's list for that
        ' kind, so the same steps run for To, CC and BCC.
        For Each recipients In {(StandardRecipientTypeEnum.To, outlookOptions.ToRecipients, emailDocument.ToRecipients),
                                (StandardRecipientTypeEnum.CC, outlookOptions.CCRecipients, emailDocument.CCRecipients),
                                (StandardRecipientTypeEnum.BCC, outlookOptions.BCCRecipients, emailDocument.BCCRecipients)}
            ' Recipients passed in the options come first, then the template's static ones, then
            ' the bookmarked ones.
            recipients.Item3.AddRange(recipients.Item2)
            Dim staticRecipients = GetStandardStaticRecipients(recipients.Item1)
            If Not String.IsNullOrEmpty(staticRecipients) Then recipients.Item3.AddRange(staticRecipients.Split(";"c).Select(Function(r) r.Trim()).Where(Function(r) r.Length > 0))
            If outlookOptions.AlwaysAddBookmarkedStandardRecipients Then
                ' Each standard-recipient bookmark can give several contact tuples; only their
                ' third item, the address, is kept, and blank addresses are dropped.
                recipients.Item3.AddRange(GetStandardBookmarkRecipients(recipients.Item1).SelectMany(Function(b) b.GetAssociatedContactEmail(outlookOptions)).Select(Function(c) c.Item3).Where(Function(e) Not String.IsNullOrWhiteSpace(e)))
            End If
        Next

        emailDocument.Attachments.AddRange(outlookOptions.Attachments)
        ' Files marked for cleanup move across one by one so the email can remove them after use.
        outlookOptions.AttachmentsToClean.ForEach(Sub(a) emailDocument.AttachmentsToClean.Add(a))
        ' Sets SourceFullPath, the .msg location that GenerateDocument passes on to
        ' GenerateDocumentFile.
        emailDocument.GenerateFullSourcePath()
    End Sub

    ''' <summary>
    ''' Adds an image file as an attachment and gives it a fresh Content-ID. Returns Nothing on
    ''' Outlook older than 2007, after releasing the attachment handle, so callers must check for
    ''' Nothing.
    ''' </summary>
    <CLSCompliant(False)> _
    Protected Function AttachInlineImage(imageFullPath As String, attachments As Outlook.Attachments) As Outlook.Attachment

        'Handler for Invalid WP_Document errors
        'https://support.microsoft.com/en-us/kb/942955

        'Once the above warning within above KB article is saved on a HTML mail a ww8 mime part id's added to the start of the Content-ID
        'e.g. ww8.blah
        'Unfortunatly an email will not render html if it contains a Content-ID attachment starting with ww8. as a result we rename the Contend-ID

        Dim attachment = attachments.Add(imageFullPath, Outlook.OlAttachmentType.olEmbeddeditem, Reflection.Missing.Value, Reflection.Missing.Value).Wrap
        If MsOffice.IsOutlook2007OrLaterInstalled Then
            ' The ID is a dashless GUID of 32 hex digits, a dot, then the file's extension as
            ' FileInfo gives it; hex digits cannot form the "ww8." prefix that the comment above
            ' describes.
            Dim contentID = $"{Guid.NewGuid.ToString.Replace("-", String.Empty).ToString}.{New FileInfo(imageFullPath).Extension}"

            ' The new Content-ID is written through the attachment's PropertyAccessor by MAPI
            ' property tag.
            attachment.WrappedObject.PropertyAccessor.SetProperty("http://schemas.microsoft.com/mapi/proptag/0x3712001E", contentID)
            Return attachment.WrappedObject
        Else
            attachment.Dispose()
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Runs the base handling first, then drops the cached item type when the template path changes
    ''' so the next read reopens the new file.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(propertyDescriptor As BusinessEntityPropertyDescriptor, Optional behaviour As PropertyChangeBehaviourEnum = PropertyChangeBehaviourEnum.Normal)
        MyBase.OnPropertyChanged(propertyDescriptor, behaviour)

        If propertyDescriptor Is TemplatePathDescriptor Then
            m_OutlookTemplateType = Nothing
            OnPropertyChanged(OutlookTemplateTypeDescriptor)
        End If
    End Sub

    ''' <summary>
    ''' For the two databuild-order table references it returns a "[HTML_...]" marker instead of a
    ''' value; the marker is later replaced with a full HTML table in GenerateDocumentFile.
    ''' </summary>
    Protected Overrides Function TryGetReferenceValueSecondary(reference As String, options As DocumentTemplateGenerationOptions) As String
        Dim templateReference = TryGetDocumentTemplateReference(reference, options)

        ' References not defined on this template, or requests with neither job nor activity, go
        ' to the base class.
        If templateReference Is Nothing Then
            Return MyBase.TryGetReferenceValueSecondary(reference, options)
        ElseIf options.Job Is Nothing AndAlso options.Activity Is Nothing Then
            Return MyBase.TryGetReferenceValueSecondary(reference, options)
        ElseIf options.Job IsNot Nothing And templateReference.ReportableProperty IsNot Nothing AndAlso templateReference.ReportableProperty.ReportablePropertyId = DocumentTemplateReference.ReportablePropertyEnum.JobDatabuildOrderTable Then
            Return ConvertReportablePropertyEnumToHtmlTableBookmark(templateReference.ReportableProperty.ReportablePropertyId)
        ElseIf options.Activity IsNot Nothing And TypeOf options.Activity Is JobActivity And templateReference.ReportableProperty IsNot Nothing AndAlso templateReference.ReportableProperty.ReportablePropertyId = DocumentTemplateReference.ReportablePropertyEnum.ActivityDatabuildOrderTable Then
            Return ConvertReportablePropertyEnumToHtmlTableBookmark(templateReference.ReportableProperty.ReportablePropertyId)
        Else
            Return MyBase.TryGetReferenceValueSecondary(reference, options)
        End If
    End Function

    ''' <summary>
    ''' Resolves the marker strings made by ConvertReportablePropertyEnumToHtmlTableBookmark into
    ''' HTML tables of databuild orders, from the job or from the JobActivity.
    ''' </summary>
    Protected Overrides Function TryGetReferenceValueTertiary(reference As String, options As DocumentTemplateGenerationOptions) As String
        If options.Job IsNot Nothing AndAlso (String.Equals(reference, ConvertReportablePropertyEnumToHtmlTableBookmark(DocumentTemplateReference.ReportablePropertyEnum.JobDatabuildOrderTable))) Then Return PopulateJobDatabuildOrderTable(options.Job.DatabuildOrders, options)
        If options.Activity IsNot Nothing And TypeOf options.Activity Is JobActivity AndAlso (String.Equals(reference, ConvertReportablePropertyEnumToHtmlTableBookmark(DocumentTemplateReference.ReportablePropertyEnum.ActivityDatabuildOrderTable))) Then Return PopulateJobDatabuildOrderTable(DirectCast(options.Activity, JobActivity).DatabuildOrders, options)
        ' Any other reference, or a marker without the matching job or activity, goes to the base
        ' class.
        Return MyBase.TryGetReferenceValueTertiary(reference, options)
    End Function

    ''' <summary>
    ''' Uses the enum member's name, e.g. ActivityDatabuildOrderTable gives
    ''' "[HTML_ActivityDatabuildOrderTable]", which s_OutlookHtmlBookmarkRegex matches.
    ''' </summary>
    Private Function ConvertReportablePropertyEnumToHtmlTableBookmark(reportablePropertEnumtoConvert As DocumentTemplateReference.ReportablePropertyEnum) As String
        Return "[HTML_" & reportablePropertEnumtoConvert.ToString & "]"
    End Function

    ''' <summary>
    ''' Needs options.OutlookDocumentHelper, which GenerateDocumentFile sets only while the Outlook
    ''' item is open.
    ''' </summary>
    Private Function PopulateJobDatabuildOrderTable(databuildOrders As IEnumerable(Of JobDatabuildOrder), options As OutlookDocumentTemplateGenerationOptions) As String
        Dim jobDatabuildOrderTableBuilder As EmailTableBuilder(Of JobDatabuildOrder) = options.OutlookDocumentHelper.GetNewTableGenerator(Of JobDatabuildOrder)()

        ' Columns are added to the builder before the rows are rendered.
        GetJobDatabuildOrderTableColumns.ToList.ForEach(Sub(jotc) jobDatabuildOrderTableBuilder.Columns.Add(jotc))

        Return jobDatabuildOrderTableBuilder.GenerateHtmlTable(databuildOrders, True)
    End Function

    ''' <summary>
    ''' Fills the subject cache only on the first call, so later subject arguments are ignored.
    ''' hideSystemBookmarks False keeps system names so generation can replace them too.
    ''' </summary>
    Private Function GetOutlookSubjectBookmarks(subject As String, hideSystemBookmarks As Boolean) As List(Of String)
        If m_SubjectBookmarks Is Nothing Then
            ' Takes each bracketed run with no brackets inside: "Job [JobNo] for [Client]" gives
            ' "JobNo" and "Client"; a repeated name is listed twice, and a Nothing subject gives
            ' an empty list.
            m_SubjectBookmarks = (From m As Match In Regex.Matches(If(subject, String.Empty), "\[[^\[\]]+\]") Select m.Value.Trim("["c, "]"c)).ToList
        End If
        Return (From b In m_SubjectBookmarks Where Not hideSystemBookmarks OrElse Not DocumentTemplate.s_OscBookmarkRegex.IsMatch(b)).ToList
    End Function

    Protected Overrides Function GetDocumentFileExtension() As String
        Return "msg"
    End Function

    Protected Overrides Function GetNewTemplateForCopy() As DocumentTemplate
        Return New OutlookDocumentTemplate()
    End Function

    ''' <summary>
    ''' Opens the template in Outlook, fills subject then body, swaps HTML table markers in the body
    ''' HTML, then saves the item as a .msg at documentFullPath.
    ''' </summary>
    Protected Overrides Sub GenerateDocumentFile(options As DocumentTemplateGenerationOptions, documentFullPath As String)
        ' Plain options are wrapped in new Outlook options that copy their details, so the
        ' Outlook-only members below have defaults.
        Dim outlookOptions = TryCast(options, OutlookDocumentTemplateGenerationOptions)

        'If nothing was passed - instantiate a new instance.
        If outlookOptions Is Nothing Then
            outlookOptions = New OutlookDocumentTemplateGenerationOptions()
            outlookOptions.GetDetailsFrom(options)
        End If


        Using olApp = MsOffice.GetOutlookApplicationInstance.Wrap
            Using olTemplate = olApp.WrappedObject.CreateItemFromTemplate(TemplateFullPath).Wrap
                Using olEmail = OutlookObjectWrapper.GetNewOutlookDocumentTemplateGenerationHelper(olTemplate.WrappedObject)
                    ' Set while the item is open so PopulateJobDatabuildOrderTable can reach the
                    ' table generator; cleared again before finalising.
                    outlookOptions.OutlookDocumentHelper = olEmail
                    ' Sets the item's sending account to the Outlook application's default
                    ' account.
                    olEmail.SetSendAccountToDefault(olApp.WrappedObject)

                    ' False makes TryGetDocumentTemplateReference look up subject bookmarks; it is
                    ' switched to True before the body pass.
                    outlookOptions.OutlookBodyCollection = False

                    Dim subject = olEmail.Subject
                    For Each subjectBookmark In GetOutlookSubjectBookmarks(subject, False)
                        ' Every occurrence is replaced at once, e.g. "Job [JobNo]" with "123"
                        ' gives "Job 123"; a repeated name finds nothing left on its later passes,
                        ' and a Nothing value removes the placeholder.
                        subject = subject.Replace("[" & subjectBookmark & "]", GetReferenceValue(subjectBookmark, outlookOptions))
                    Next
                    olEmail.Subject = subject

                    ' From here reference lookups use the body bookmark definitions.
                    outlookOptions.OutlookBodyCollection = True
                    ' Collects bookmark values that are "[HTML_...]" markers so they can be
                    ' swapped after the body HTML exists.
                    Dim recipientOverrideBookmarkNames As New List(Of String)

                    Using olInsp = olEmail.GetInspector.Wrap
                        ' The body is edited as a Word document through the inspector's
                        ' WordEditor.
                        Using wordEditor = DirectCast(olInsp.WrappedObject.WordEditor, Word.Document).Wrap
                            Using bookmarkCollectionHandle = wordEditor.WrappedObject.Bookmarks.Wrap
                                For Each olBookmarkBase As Word.Bookmark In bookmarkCollectionHandle.WrappedObject
                                    Using bookmark = olBookmarkBase.Wrap
                                        Using bookmarkRangeHandle = bookmark.WrappedObject.Range.Wrap
                                            ' Nothing from either lookup is turned into an empty
                                            ' string so the branches below only test for
                                            ' emptiness.
                                            Dim bookmarkValue = If(GetReferenceValue(bookmark.WrappedObject.Name, outlookOptions), String.Empty)
                                            Dim bookmarkLink = If(GetReferenceHyperlink(bookmark.WrappedObject.Name, outlookOptions), String.Empty)

                                            ' An RTF value is pasted through the Windows
                                            ' clipboard, which replaces whatever the clipboard
                                            ' held.
                                            If outlookOptions.IsRtfBookmark And Not String.IsNullOrEmpty(bookmarkValue) Then
                                                System.Windows.Forms.Clipboard.SetText(bookmarkValue, System.Windows.Forms.TextDataFormat.Rtf)
                                                bookmarkRangeHandle.WrappedObject.Paste()
                                            Else
                                                If outlookOptions.IsBodyHtml Then
                                                    ' For an HTML value the bookmark gets a unique text
                                                    ' placeholder, e.g. "_HtmlBodyPlaceholderClient",
                                                    ' and the HTML is registered against it with the
                                                    ' helper.
                                                    Dim tempHtmlPlaceHolder = "_HtmlBodyPlaceholder" & olBookmarkBase.Name
                                                    bookmarkRangeHandle.WrappedObject.Text = tempHtmlPlaceHolder
                                                    olEmail.AddSpecialItemFormat(tempHtmlPlaceHolder, bookmarkValue)
                                                Else
                                                    If Not String.IsNullOrWhiteSpace(bookmarkLink) Then
                                                        ' A bookmark with a link also gets a placeholder,
                                                        ' registered with an anchor whose text is the value
                                                        ' with angle brackets escaped, e.g. "A<B" becomes
                                                        ' "A&lt;B".
                                                        Dim tempPlaceholder = "_BookmarkPlaceHolder" & olBookmarkBase.Name

                                                        bookmarkRangeHandle.WrappedObject.Text = tempPlaceholder

                                                        Dim linkHtml As StringBuilder = New StringBuilder()
                                                        linkHtml.Append("<a href=""(URL)"">(TEXT)</a>")
                                                        linkHtml.Replace("(URL)", bookmarkLink)
                                                        linkHtml.Replace("(TEXT)", bookmarkValue.Replace("<", "&lt;").Replace(">", "&gt;"))

                                                        olEmail.AddSpecialItemFormat(tempPlaceholder, linkHtml.ToString)
                                                    Else
                                                        'Write the value of the bookmark to the email as plain text
                                                        bookmarkRangeHandle.WrappedObject.Text = bookmarkValue
                                                    End If
                                                End If
                                            End If

                                            'If the bookmark is an Outlook Html Tag we need to add the value to the SpecialFormattingText
                                            If s_OutlookHtmlBookmarkRegex.IsMatch(bookmarkValue) Then
                                                ' Markers are collected whichever branch above wrote
                                                ' them into the body.
                                                recipientOverrideBookmarkNames.Add(bookmarkValue)
                                            End If

                                        End Using
                                    End Using
                                Next
                            End Using
                            ' Closing with olSave keeps the Word edits in the item before its HTML
                            ' is read below.
                            olInsp.WrappedObject.Close(Outlook.OlInspectorClose.olSave)
                        End Using
                    End Using

                    ' The registered formats, after the bookmark pass, give the HTML that the
                    ' marker patterns are searched in.
                    Dim bodyHtml As String = olEmail.SpecialFormattingText

                    'Replace the custom image tag
                    For Each olHtmlBookmark In recipientOverrideBookmarkNames

                        ' Builds a pattern allowing other text between the brackets and the name,
                        ' e.g. for "[HTML_JobDatabuildOrderTable]" it matches
                        ' "[<span>HTML_JobDatabuildOrderTable</span>]"; the name itself is not
                        ' regex-escaped.
                        Dim p As String = String.Format("{0}[^{2}]*{1}[^{0}]*{2}", Regex.Escape("["), olHtmlBookmark.Trim("["c, "]"c), Regex.Escape("]"))

                        Dim m As Match = Regex.Match(bodyHtml, p)
                        ' When the marker cannot be found, the whole body HTML is logged as a
                        ' trace first, then generation fails.
                        If Not m.Success Then
                            LogFile.EnterTrace("OutlookDoucmentTemplate.GenerateDocumentFile", bodyHtml)
                            Throw New Exception("The Regex " & p & " could not be found in the Outlook Document Template being generated." & Environment.NewLine & "This could be because of an image at the top of the Template. " & Environment.NewLine & "Look in the Logfile above this exception for a trace entry containing the HTML Body of the email being generated.")
                        End If

                        ' The exact matched text, tags included, is registered with the table HTML
                        ' that the tertiary lookup builds from the marker.
                        olEmail.AddSpecialItemFormat(m.Value, GetReferenceValue(olHtmlBookmark, outlookOptions))
                    Next

                    ' This should be the last piece of code that touches the object, so that resources will be released prior to the sendunload or whatever
                    olEmail.DeleteOutlookItemOnDispose = True
                    ' The helper is cleared before FinalizeDocument, so table generation cannot
                    ' run past this point.
                    outlookOptions.OutlookDocumentHelper = Nothing
                    olEmail.FinalizeDocument(outlookOptions)
                    ' The item is written to the path the Email reserved in
                    ' InitializeEmailDocument.
                    olEmail.SaveAs(documentFullPath)
                End Using
            End Using
        End Using
    End Sub


    ''' <summary>
    ''' Looks in the body or subject bookmark collection depending on OutlookBodyCollection and
    ''' returns the first definition with the same Reference, or Nothing; options must be the
    ''' Outlook options type or the DirectCast throws.
    ''' </summary>
    Protected Overrides Function TryGetDocumentTemplateReference(reference As String, options As DocumentTemplateGenerationOptions) As DocumentTemplateReference
        Return (From b In If(DirectCast(options, OutlookDocumentTemplateGenerationOptions).OutlookBodyCollection, OutlookBodyBookmarks, OutlookSubjectBookmarks) Where b.Reference = reference).FirstOrDefault
    End Function

#End Region

#Region "Overrides of business object methods"

#Region "Reload Methods"

#End Region    'Reload Methods (Overrides of business object methods)

#Region "Save Methods"

    ''' <summary>
    ''' Only collections that were loaded are cancelled, children before the base entity.
    ''' </summary>
    Protected Overrides Sub CancelSaveEntityInternal()
        If m_OutlookBodyBookmarks IsNot Nothing Then OutlookBodyBookmarks.CancelSaveEntities()
        If m_OutlookSubjectBookmarks IsNot Nothing Then OutlookSubjectBookmarks.CancelSaveEntities()
        MyBase.CancelSaveEntityInternal()
    End Sub

    ''' <summary>
    ''' Base first, then the loaded child collections, so every part leaves the saving state.
    ''' </summary>
    Protected Overrides Sub EndSaveEntityInternal()
        MyBase.EndSaveEntityInternal()
        If m_OutlookBodyBookmarks IsNot Nothing Then OutlookBodyBookmarks.EndSaveEntities()
        If m_OutlookSubjectBookmarks IsNot Nothing Then OutlookSubjectBookmarks.EndSaveEntities()

        If m_AssociatedDocumentTemplates IsNot Nothing Then m_AssociatedDocumentTemplates.EndSaveEntities()
    End Sub

#End Region    'Save Methods

#Region "Public Late Load Methods - AssociatedDocumentTemplates"

    ''' <summary>
    ''' Loads the associated templates by the link-table query in GetAssociatedDocumentTemplates,
    ''' using the given connection and transaction when supplied.
    ''' </summary>
    Public Sub EnsureAssociatedDocumentTemplatesAreLateLoaded(Optional sqlConn As SqlConnection = Nothing, Optional sqlTrans As SqlTransaction = Nothing)
        LateLoadHelper.EnsureCollectionIsLateLoaded(Of DocumentTemplate, BusinessEntityReferenceCollection(Of DocumentTemplate))(Me, Function(sqlCon As SqlConnection, sqlTran As SqlTransaction, token As Threading.CancellationToken) GetAssociatedDocumentTemplates(sqlCon, sqlTran), m_AssociatedDocumentTemplates, AssociatedDocumentTemplatesDescriptor, Connectivity.GetConnection(), sqlConn, sqlTrans)
    End Sub

    ''' <summary>
    ''' Loads only subject-type bookmark rows for this template; the factory creates an empty
    ''' subject-typed collection when there are none.
    ''' </summary>
    Public Sub EnsureOutlookSubjectBookmarksAreLateLoaded(Optional sqlConn As SqlConnection = Nothing, Optional sqlTrans As SqlTransaction = Nothing)
        LateLoadHelper.EnsureCollectionIsLateLoaded(Of DocumentTemplateOutlookBookmark, BusinessEntityCollection(Of DocumentTemplateOutlookBookmark), DocumentTemplateOutlookBookmark.DocumentTemplateOutlookBookmarkCollection)(Me, Function(conn As SqlConnection, trans As SqlTransaction, token As Threading.CancellationToken) DocumentTemplateOutlookBookmark.Load(Me, DocumentTemplateOutlookBookmark.OutlookBookmarkTypeEnum.SubjectBookmark, conn, trans), m_OutlookSubjectBookmarks, Function() New DocumentTemplateOutlookBookmark.DocumentTemplateOutlookBookmarkCollection(DocumentTemplateOutlookBookmark.OutlookBookmarkTypeEnum.SubjectBookmark), OutlookSubjectBookmarksDescriptor, Connectivity.GetConnection(), sqlConn, sqlTrans)
    End Sub

    ''' <summary>
    ''' Same as the subject load but for body-type bookmark rows.
    ''' </summary>
    Public Sub EnsureOutlookBodyBookmarksAreLateLoaded(Optional sqlConn As SqlConnection = Nothing, Optional sqlTrans As SqlTransaction = Nothing)
        LateLoadHelper.EnsureCollectionIsLateLoaded(Of DocumentTemplateOutlookBookmark, BusinessEntityCollection(Of DocumentTemplateOutlookBookmark), DocumentTemplateOutlookBookmark.DocumentTemplateOutlookBookmarkCollection)(Me, Function(conn As SqlConnection, trans As SqlTransaction, token As Threading.CancellationToken) DocumentTemplateOutlookBookmark.Load(Me, DocumentTemplateOutlookBookmark.OutlookBookmarkTypeEnum.BodyBookmark, conn, trans), m_OutlookBodyBookmarks, Function() New DocumentTemplateOutlookBookmark.DocumentTemplateOutlookBookmarkCollection(DocumentTemplateOutlookBookmark.OutlookBookmarkTypeEnum.BodyBookmark), OutlookBodyBookmarksDescriptor, Connectivity.GetConnection(), sqlConn, sqlTrans)
    End Sub

#End Region




#Region "Private Late Load Methods - AssociatedDocumentTemplates"

    Private Sub EnsureOutlookTemplateLinkedMailItemIsLateLoaded(Optional sqlConn As SqlConnection = Nothing, Optional sqlTrans As SqlTransaction = Nothing)
        ' Runs only when an ID is stored and the item is not yet in memory, so an item already set
        ' is never replaced by the database copy.
        If m_OutlookTemplateLinkedMeetingItemID.HasValue AndAlso m_OutlookTemplateLinkedMeetingItem Is Nothing Then
            LateLoadHelper.EnsureObjectIsLateLoaded(Of DocumentTemplate)(Me, Function(sqlCon As SqlConnection, sqlTran As SqlTransaction, cancellationToken As Threading.CancellationToken) DocumentTemplate.Load(m_OutlookTemplateLinkedMeetingItemID.Value, sqlCon, sqlTran), m_OutlookTemplateLinkedMeetingItem, OutlookTemplateLinkedMailItemDescriptor, Connectivity.GetConnection(), sqlConn, sqlTrans)
        End If
    End Sub


    ''' <summary>
    ''' Loads the templates listed against this template in the link table, by a sub-select on the
    ''' owning-template column.
    ''' </summary>
    Private Function GetAssociatedDocumentTemplates(sqlConn As SqlClient.SqlConnection, sqlTrans As SqlClient.SqlTransaction) As IEnumerable(Of DocumentTemplate)
        Dim loadBuilder = DocumentTemplate.GetLoadBuilder
        Dim whereString As New StringBuilder(128)
        ' The angle-bracket tokens are replaced with real column and table names below; e.g. the
        ' clause becomes "... IN (SELECT ReferencedTemplateID FROM
        ' DocumentTemplateAssociatedTemplate WHERE OwningTemplateID = ...)".
        whereString.Append("<TemplateID> IN (SELECT <ReferencedTemplate> FROM <AssociatedTemplates> WHERE <OwningTemplate> = <Identifier>)")
        whereString.Replace("<TemplateID>", DocumentTemplate.TemplateIDDescriptor.DatabaseColumnName)
        whereString.Replace("<ReferencedTemplate>", DocumentTemplateReference_ReferencedTemplate.DatabaseColumnName)
        whereString.Replace("<AssociatedTemplates>", ASSOCIATED_DOCUMENT_TEMPLATE_DATABASE_TABLE)
        whereString.Replace("<OwningTemplate>", DocumentTemplateReference_OwningTemplate.DatabaseColumnName)
        ' The primary key is written into the text as an SQL literal by GetSqlValueAsString rather
        ' than as a parameter.
        whereString.Replace("<Identifier>", GetSqlValueAsString(PrimaryKey))

        loadBuilder.WhereBuilder.Where(whereString.ToString)

        Return DocumentTemplate.LoadInternal(sqlConn, sqlTrans, loadBuilder.GetSelf())
    End Function

#End Region

#End Region    'Overrides of business object methods

#Region "Private Save Methods"

    ''' <summary>
    ''' Adds the Outlook item type column to the base save; reading OutlookTemplateType here can
    ''' open the file if the type is not yet cached.
    ''' </summary>
    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        Dim saveBuilder = MyBase.GetSaveBuilder()

        saveBuilder.AddColumn(Of DocumentTemplate.SupportedOutlookItemTypesEnum?)(OutlookTemplateTypeDescriptor, Function() OutlookTemplateType)

        Return saveBuilder.GetSelf()
    End Function

    ''' <summary>
    ''' Inserts one link-table row from this template to the referenced one and returns the count
    ''' from UpdateDatabase.
    ''' </summary>
    Private Function SaveCreatedAssociatedDocumentTemplateReference(referencedTemplate As DocumentTemplate, sqlCon As SqlConnection, sqlTrans As SqlTransaction) As Integer
        Dim referenceBuilder As SqlBuilder = New OnSiteSaveCreatedReferenceSqlBuilder()
        referenceBuilder.AddColumn(DocumentTemplateReference_OwningTemplate, PrimaryKey)
        referenceBuilder.AddColumn(DocumentTemplateReference_ReferencedTemplate, referencedTemplate.PrimaryKey)

        Return referenceBuilder.UpdateDatabase(ASSOCIATED_DOCUMENT_TEMPLATE_DATABASE_TABLE, sqlCon, sqlTrans)
    End Function

    ''' <summary>
    ''' Deletes the single link row for this pair with parameters; returns 0 when no such row
    ''' exists.
    ''' </summary>
    Private Function SaveDeletedAssociatedDocumentTemplateReference(referencedTemplate As DocumentTemplate, sqlCon As SqlConnection, sqlTrans As SqlTransaction) As Integer
        Dim sql As New StringBuilder(128)
        sql.AppendLine("DELETE FROM <DocumentTemplateReferenceTable>")
        sql.AppendLine("WHERE <OwningTemplate> = <OwningTemplateID> AND <ReferencedTemplate> = <ReferencedTemplateID>")
        sql.Replace("<DocumentTemplateReferenceTable>", ASSOCIATED_DOCUMENT_TEMPLATE_DATABASE_TABLE)
        sql.Replace("<OwningTemplate>", DocumentTemplateReference_OwningTemplate.DatabaseColumnName)
        sql.Replace("<OwningTemplateID>", "@OwningTemplateID")
        sql.Replace("<ReferencedTemplate>", DocumentTemplateReference_ReferencedTemplate.DatabaseColumnName)
        sql.Replace("<ReferencedTemplateID>", "@ReferencedTemplateID")

        Dim affectedRows As Integer
        Using sqlCmd As New SqlClient.SqlCommand(sql.ToString, sqlCon, sqlTrans)
            sqlCmd.Parameters.Add("@OwningTemplateID", SqlDbType.UniqueIdentifier).Value = PrimaryKey
            sqlCmd.Parameters.Add("@ReferencedTemplateID", SqlDbType.UniqueIdentifier).Value = referencedTemplate.PrimaryKey
            affectedRows = sqlCmd.ExecuteNonQuery
        End Using

        Return affectedRows
    End Function

    Protected Overrides Function SaveDependencies(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
        ' The template row is saved by the base first, then the children.
        Dim rowsAffected = MyBase.SaveDependencies(sqlConn, sqlTrans)

        ' Unloaded collections are skipped, as they cannot hold changes.
        If m_OutlookBodyBookmarks IsNot Nothing Then rowsAffected += OnSiteBusinessEntityBaseWithSavePattern.Save(Of DocumentTemplateOutlookBookmark)(m_OutlookBodyBookmarks, sqlConn, sqlTrans)
        If m_OutlookSubjectBookmarks IsNot Nothing Then rowsAffected += OnSiteBusinessEntityBaseWithSavePattern.Save(Of DocumentTemplateOutlookBookmark)(m_OutlookSubjectBookmarks, sqlConn, sqlTrans)

        If m_AssociatedDocumentTemplates IsNot Nothing Then
            With AssociatedDocumentTemplates
                ' New associations are inserted and removed ones deleted, one statement per
                ' template, and the row counts are added up.
                rowsAffected += .InsertBucket.Sum(Function(di) SaveCreatedAssociatedDocumentTemplateReference(di, sqlConn, sqlTrans))
                rowsAffected += .DeleteBucket.Sum(Function(di) SaveDeletedAssociatedDocumentTemplateReference(di, sqlConn, sqlTrans))
            End With
        End If

        Return rowsAffected
    End Function

    ''' <summary>
    ''' Loads and removes every child before the base deletes the template row, so bookmark and link
    ''' rows go first; the total counts every row touched.
    ''' </summary>
    Protected Overrides Function SaveDeleted(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
        Dim rowsAffected = 0

        If m_OutlookBodyBookmarks Is Nothing Then EnsureOutlookBodyBookmarksAreLateLoaded(sqlConn, sqlTrans)
        ' Marking all bookmarks removed lets the shared save routine delete their rows.
        OutlookBodyBookmarks.RemoveAll()
        rowsAffected += OnSiteBusinessEntityBaseWithSavePattern.Save(Of DocumentTemplateOutlookBookmark)(m_OutlookBodyBookmarks, sqlConn, sqlTrans)

        EnsureOutlookSubjectBookmarksAreLateLoaded(sqlConn, sqlTrans)
        OutlookSubjectBookmarks.RemoveAll()
        rowsAffected += OnSiteBusinessEntityBaseWithSavePattern.Save(Of DocumentTemplateOutlookBookmark)(m_OutlookSubjectBookmarks, sqlConn, sqlTrans)

        ' Removing all associations fills the delete bucket, which is then turned into link-row
        ' deletes.
        EnsureAssociatedDocumentTemplatesAreLateLoaded(sqlConn, sqlTrans)
        AssociatedDocumentTemplates.RemoveAll()
        rowsAffected += AssociatedDocumentTemplates.DeleteBucket.Sum(Function(di) (SaveDeletedAssociatedDocumentTemplateReference(di, sqlConn, sqlTrans)))

        rowsAffected += MyBase.SaveDeleted(sqlConn, sqlTrans)

        Return rowsAffected
    End Function

#End Region

#Region "Permissions"
    ''' <summary>
    ''' Adds Outlook-specific rules after the base ones: some properties may not be updated at all,
    ''' and extra ones are locked on the blank-email system template.
    ''' </summary>
    Protected Overrides Function IsBusinessRuleCompliant(assister As PermissionAssister) As Boolean
        If Not MyBase.IsBusinessRuleCompliant(assister) Then Return False

        ' Password, default description and the display option, which is fixed to AlwaysOpen,
        ' cannot be updated on any Outlook template.
        If assister.PermissionRequest.HasFlag(PermissionRequestEnum.Update) Then
            If assister.Name = PasswordDescriptor.Name Then Return False
            If assister.Name = DefaultDescriptionDescriptor.Name Then Return False
            If assister.Name = DisplayGeneratedDocumentOptionDescriptor.Name Then Return False
            ' The blank-email system template also keeps its summary and type.
            If SystemCode = BLANK_EMAIL_TEMPLATE_SYSTEM_CODE Then
                If assister.Name = SummaryDescriptor.Name Then Return False
                If assister.Name = TypeDescriptor.Name Then Return False
            End If
        End If

        ' For CreateDelete requests the assister must be a PropertyPermissionAssister, since it is
        ' cast directly.
        If assister.PermissionRequest.HasFlag(PermissionRequestEnum.CreateDelete) Then
            'Lets unpack the BusinessEntityPropertyAssisster
            Dim propertyAssister = DirectCast(assister, PropertyPermissionAssister)

            'Can we do the delete - based on the information we have in the CreateDelete object
            If String.Equals(assister.Name, AssociatedDocumentTemplatesDescriptor.Name) Then

                'Cannot delete using a null object.
                If propertyAssister.Value Is Nothing Then
                    ' For the associated templates, the request is refused for Nothing, for any
                    ' Outlook template, for anything not a DocumentTemplate, and for a template
                    ' already in the collection when compared by data key.
                    Return False
                ElseIf TypeOf propertyAssister.Value Is OutlookDocumentTemplate Then
                    Return False
                ElseIf Not TypeOf propertyAssister.Value Is DocumentTemplate Then
                    Return False
                ElseIf Me.AssociatedDocumentTemplates.Contains(DirectCast(propertyAssister.Value, DocumentTemplate), IDataKeySupport.GetComparerByDataKey) Then
                    Return False
                End If
            End If
        End If

        Return True
    End Function
#End Region

#Region "Validation"
    ''' <summary>
    ''' Validates the template, then only the bookmark collections already loaded.
    ''' </summary>
    Public Overrides Sub Validate()
        MyBase.Validate()
        If m_OutlookBodyBookmarks IsNot Nothing Then OutlookBodyBookmarks.Validate()
        If m_OutlookSubjectBookmarks IsNot Nothing Then OutlookSubjectBookmarks.Validate()
    End Sub
#End Region

    Public Enum BlankOutlookTemplateType
        NotBlankOutlookTemplate
        MailItem
        AppointmentItem
    End Enum
End Class
