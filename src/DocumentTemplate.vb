' Abstract base for document templates: persisted settings that locate a template file, decide
' where generated output is saved, and drive generation through subclass hooks. GenerateDocument
' resolves the output name and path, lets the subclass write the file, saves generation audit data
' in its own transaction, then attaches the new Document to each relevant container. Reference
' values and hyperlinks pass through a three-stage chain: caller delegate, overridable secondary
' hook, then the subclass's DocumentTemplateReference lookup. Loading picks the concrete subclass
' from file extension and system code before filling properties; GetSaveBuilder lists the saved
' columns.
Imports FenvoRix.Foundation

Partial Public MustInherit Class DocumentTemplate : Inherits OnSiteBusinessEntityBaseWithSavePattern : Implements IPrimaryKey(Of Guid)
#Region "Declarations"
    ''' <summary>
    ''' Selects which of the three standard recipient strings a method reads or writes. To is
    ''' bracketed because it is a Visual Basic keyword.
    ''' </summary>
    Public Enum StandardRecipientTypeEnum
        [To]
        CC
        BCC
    End Enum

    ''' <summary>
    ''' Stored as an integer in the OutlookTemplateType column, so MailItem is 0 and AppointmentItem
    ''' is 1. IsBusinessRuleCompliant treats AppointmentItem and "no type" the same way.
    ''' </summary>
    Public Enum SupportedOutlookItemTypesEnum
        MailItem
        AppointmentItem
    End Enum

    ''' <summary>
    ''' AlwaysOpen is the zero value, so it is what a template gets when the configured default
    ''' option code has no integer.
    ''' </summary>
    Public Enum DisplayGeneratedDocumentOptionEnum
        AlwaysOpen
        AskUser
        NeverOpen
    End Enum

#End Region

#Region "Properties"

    Public Shared ReadOnly TemplateIDDescriptor As BusinessEntityPropertyDescriptor
    ''' <summary>
    ''' Stays Nothing until the loader writes the stored ID or PrimaryKey is first read. After that
    ''' the ID does not change for the life of the instance.
    ''' </summary>
    Private m_TemplateID As Guid?

    ''' <summary>
    ''' System bookmarks (OSC_...) are filled by the program and hidden from users.
    ''' </summary>
    Protected Shared s_OscBookmarkRegex As New System.Text.RegularExpressions.Regex("^OSC_")

    ''' <summary>
    ''' Template kinds by (lower-case) file extension; the Excel ones are those ExcelDocumentTemplate saves from.
    ''' </summary>
    Private Shared s_WordTemplateRegex As New System.Text.RegularExpressions.Regex("\.(doc|docx|docm|dot|dotx|dotm)$")
    Private Shared s_ExcelTemplateRegex As New System.Text.RegularExpressions.Regex("\.(xls|xlsx|xlsm|xlm|xlt|xltx|xltm)$")
    Private Shared s_OutlookTemplateRegex As New System.Text.RegularExpressions.Regex("\.(oft|msg)$")

    ''' <summary>
    ''' System code that GetNewDocumentTemplateInstance maps to OutlookSystemDocumentTemplate even
    ''' when the file path has no recognised extension.
    ''' </summary>
    Public Const BLANK_EMAIL_TEMPLATE_SYSTEM_CODE As String = "BlankEmailTemplate"
    ''' <summary>
    ''' Backing field for TryGetReferenceValueFunction. When set, it is the first stage
    ''' GetReferenceValue asks. Nothing means the chain starts at the secondary hook.
    ''' </summary>
    Private _TryGetReferenceValueFunction As Func(Of String, String)
    ''' <summary>
    ''' Backing field for TryGetReferenceHyperlinkFunction, the first stage GetReferenceHyperlink
    ''' asks.
    ''' </summary>
    Private _TryGetReferenceHyperlinkFunction As Func(Of String, String)

    Public Shared ReadOnly DefaultDescriptionDescriptor As BusinessEntityPropertyDescriptor
    ''' <summary>
    ''' True means GenerateDocument keeps the template or inspection name as the document
    ''' description and never calls the description delegate.
    ''' </summary>
    Private m_DefaultDescription As Boolean = True

    Public Shared ReadOnly DefaultAvailableOfflineDescriptor As BusinessEntityPropertyDescriptor
    Private m_DefaultAvailableOffline As Boolean = True

    Public Shared ReadOnly SummaryDescriptor As BusinessEntityPropertyDescriptor
    Private m_Summary As String = String.Empty
    Public Shared ReadOnly PasswordDescriptor As BusinessEntityPropertyDescriptor
    Private m_Password As String = String.Empty
    Public Shared ReadOnly DescriptionDescriptor As BusinessEntityPropertyDescriptor
    Private m_Description As String = String.Empty
    Public Shared ReadOnly SaveToJobDescriptor As BusinessEntityPropertyDescriptor
    ''' <summary>
    ''' The job and job-variation flags default to True. The service-provider, contact and workflow
    ''' flags default to False.
    ''' </summary>
    Private m_SaveToJob As Boolean = True

    Public Shared ReadOnly SaveToJobVariationDescriptor As BusinessEntityPropertyDescriptor
    Private m_SaveToJobVariation As Boolean = True
    Public Shared ReadOnly SaveToServiceProviderDescriptor As BusinessEntityPropertyDescriptor
    Private m_SaveToServiceProvider As Boolean

    Public Shared ReadOnly SaveToContactDescriptor As BusinessEntityPropertyDescriptor
    Private m_SaveToContact As Boolean

    Public Shared ReadOnly SaveToContactWorkflowDescriptor As BusinessEntityPropertyDescriptor
    Private m_SaveToContactWorkflow As Boolean

    Public Shared ReadOnly TypeDescriptor As BusinessEntityPropertyDescriptor
    Private m_Type As DocumentType

    Public Shared ReadOnly TemplateFilenameDescriptor As BusinessEntityPropertyDescriptor
    Public Shared ReadOnly TemplateFullPathDescriptor As BusinessEntityPropertyDescriptor

    Public Shared ReadOnly TemplatePathDescriptor As BusinessEntityPropertyDescriptor
    Private m_TemplatePath As String = String.Empty
    Public Shared ReadOnly SystemCodeDescriptor As BusinessEntityPropertyDescriptor
    Private m_SystemCode As String
    Public Shared ReadOnly GenerateAsPdfDescriptor As BusinessEntityPropertyDescriptor
    Private m_GenerateAsPdf As Boolean

    Public Shared ReadOnly ActiveDescriptor As BusinessEntityPropertyDescriptor
    Private m_Active As Boolean = True

    Public Shared ReadOnly DisplayGeneratedDocumentOptionDescriptor As BusinessEntityPropertyDescriptor
    Private m_DisplayGeneratedDocumentOption As DisplayGeneratedDocumentOptionEnum
    Public Shared ReadOnly SendToClientPortalDescriptor As BusinessEntityPropertyDescriptor
    Private m_SendToClientPortal As Boolean

    Public Shared ReadOnly OutlookTemplateTypeDescriptor As BusinessEntityPropertyDescriptor
    Public Shared ReadOnly OutlookTemplateShouldGenerateMeetingItemDescriptor As BusinessEntityPropertyDescriptor
    Public Shared ReadOnly OutlookTemplateLinkedMailItemDescriptor As BusinessEntityPropertyDescriptor
    ''' <summary>
    ''' Protected so subclasses can resolve the linked meeting template. The loader fills it
    ''' straight from the database, without going through a property setter.
    ''' </summary>
    Protected m_OutlookTemplateLinkedMeetingItemID As Guid?

    Public Shared ReadOnly StandardToRecipientsDescriptor As BusinessEntityPropertyDescriptor
    Private m_StandardToRecipients As String

    Public Shared ReadOnly StandardCCRecipientsDescriptor As BusinessEntityPropertyDescriptor
    Private m_StandardCCRecipients As String

    Public Shared ReadOnly StandardBCCRecipientsDescriptor As BusinessEntityPropertyDescriptor
    Private m_StandardBCCRecipients As String

    Public Shared ReadOnly LastGeneratedOnDescriptor As BusinessEntityPropertyDescriptor
    ''' <summary>
    ''' Held in local time. GetSaveBuilder converts it to UTC and the loader converts it back.
    ''' </summary>
    Private m_LastGeneratedOn As DateTime?

    Public Shared ReadOnly LastGeneratedByDescriptor As BusinessEntityPropertyDescriptor
    Private m_LastGeneratedBy As String

    Public Shared ReadOnly OutlookTemplteLinkedMeetingItemNameDescriptor As BusinessEntityPropertyDescriptor

    Public Shared ReadOnly TypeDescriptionDescriptor As BusinessEntityPropertyDescriptor

    ''' <summary>
    ''' Method name that DocumentTemplatePermissionRetriever matches to require the DocumentOptions
    ''' permission.
    ''' </summary>
    Public Const COPY_METHOD_NAME As String = "Copy"
    ''' <summary>
    ''' Table name shared by DatabaseTableName, the load builder and the audit-save error log entry.
    ''' </summary>
    Public Const DOCUMENT_TEMPLATE_DATABASE_TABLE As String = "DocumentTemplate"
#End Region

#Region "Constructors"

#End Region

#Region "Functions"

#Region "MustOverride Functions"
    ''' <summary>
    ''' Format name reported by GeneratedFormat when the template does not produce PDF.
    ''' </summary>
    Public MustOverride ReadOnly Property NativeFormat As String

    Public MustOverride Sub ClearCachedFileBookmarks()

    ''' <summary>
    ''' Determines If the passed DocumentTemplate requires an activity to be created when used for DocumentTemplate Generation.
    ''' </summary>
    Public MustOverride Function RequiresActivity() As Boolean
    ''' <summary>
    ''' Copy calls this for the empty instance it fills. The override decides which concrete
    ''' subclass the copy has.
    ''' </summary>
    Protected MustOverride Function GetNewTemplateForCopy() As DocumentTemplate

    ''' <summary>
    ''' Extension for generated files. GetDocumentFilePath strips a leading dot, so either form
    ''' works there.
    ''' </summary>
    Protected MustOverride Function GetDocumentFileExtension() As String
    ''' <summary>
    ''' Writes the generated file to documentFullPath. GenerateDocument has already created the
    ''' containing directory before calling this.
    ''' </summary>
    Protected MustOverride Sub GenerateDocumentFile(options As DocumentTemplateGenerationOptions, documentFullPath As String)
    ''' <summary>
    ''' Final stage of both the value and hyperlink chains. Returning Nothing, or a reference with
    ''' no ReportableProperty, makes that stage yield Nothing.
    ''' </summary>
    Protected MustOverride Function TryGetDocumentTemplateReference(reference As String, options As DocumentTemplateGenerationOptions) As DocumentTemplateReference
#End Region

#Region "Overrides Functions"

    ''' <summary>
    ''' Each new template starts with the display option configured in the shared options. For
    ''' loaded rows, the loader's setter then overwrites it.
    ''' </summary>
    Protected Sub New()
        m_DisplayGeneratedDocumentOption = Options().DefaultDisplayGeneratedDocumentOption
    End Sub
    ''' <summary>
    ''' Builds the data key from PrimaryKey, so calling this also fixes the ID if it was still
    ''' unset.
    ''' </summary>
    Protected Overrides Function GetNewDataKey() As DataKey
        Dim dataKey As New DataKey(Of Guid)
        dataKey.Element1 = dataKey.GetNewElement(TemplateIDDescriptor, PrimaryKey)
        Return dataKey
    End Function
#End Region

#Region "Minor Functions"

    ''' <summary>
    ''' Creates a new ID if it hasn't already been set.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
    Public ReadOnly Property PrimaryKey As Guid Implements IPrimaryKey(Of Guid).PrimaryKey
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            ' The first read takes the ID from an initialised data key, otherwise from a fresh
            ' Guid. Later reads always return that same value.
            If Not Me.m_TemplateID.HasValue Then
                Me.m_TemplateID = If(Me.IsDataKeyInitialised, GetDataKey(Of Guid)().Element1.Value, Guid.NewGuid)
            End If
            Return Me.m_TemplateID.Value
        End Get
    End Property

#Region "Properties"
    ''' <summary>
    ''' Method that will be called whenever a Reference Value is required.
    ''' This will be called before any of our internal TryGetReferenceValue... methods.
    ''' All of these internal TryGetReferenceValue... methods can be called via this method, via their priority.
    ''' </summary>
    Public Property TryGetReferenceValueFunction As Func(Of String, String)
        Get
            ' Plain accessor, with no change notification. Callers set it before generation so
            ' GetReferenceValue can consult it.
            Return Me._TryGetReferenceValueFunction
        End Get
        Set(ByVal value As Func(Of String, String))
            Me._TryGetReferenceValueFunction = value
        End Set
    End Property
    ''' <summary>
    ''' Method that will be called whenever a Reference Hyperlink is required.
    ''' This will be called before any of our internal TryGetReferenceHyperlink... methods.
    ''' All of these internal TryGetReferenceHyperlink... methods can be called via this method, via their priority.
    ''' </summary>
    Public Property TryGetReferenceHyperlinkFunction As Func(Of String, String)
        Get
            Return Me._TryGetReferenceHyperlinkFunction
        End Get
        Set(ByVal value As Func(Of String, String))
            Me._TryGetReferenceHyperlinkFunction = value
        End Set
    End Property


    ''' <summary>
    ''' Setters in this region share one pattern: do nothing when the value is unchanged, call
    ''' OnPropertyChanging before storing, then raise OnPropertyChanged with the property's
    ''' descriptor.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
    Public Property DefaultDescription As Boolean
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            Return Me.m_DefaultDescription
        End Get
        Set(ByVal value As Boolean)
            If Not Object.Equals(value, Me.m_DefaultDescription) Then
                MyBase.OnPropertyChanging()
                Me.m_DefaultDescription = value
                OnPropertyChanged(DocumentTemplate.DefaultDescriptionDescriptor)
            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
    Public Property DefaultAvailableOffline As Boolean
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            Return Me.m_DefaultAvailableOffline
        End Get
        Set(ByVal value As Boolean)
            If Not Object.Equals(value, Me.m_DefaultAvailableOffline) Then
                MyBase.OnPropertyChanging()
                Me.m_DefaultAvailableOffline = value
                OnPropertyChanged(DocumentTemplate.DefaultAvailableOfflineDescriptor)
            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.VarChar, MaxLength:=100, IsNullable:=True)>
    Public Property Summary() As String
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            Return Me.m_Summary
        End Get
        Set(ByVal value As String)
            ' Only non-empty values are trimmed. Nothing is kept as Nothing, and String.Equals
            ' treats Nothing and String.Empty as different, so setting Nothing over the initial
            ' empty string counts as a change.
            If Not String.IsNullOrEmpty(value) Then value = value.Trim()
            If Not String.Equals(value, Me.m_Summary) Then
                MyBase.OnPropertyChanging()
                Me.m_Summary = value
                ' Validation runs after the new value is stored, so any error it sets describes
                ' the current value.
                MyBase.ValidateStringProperty(DocumentTemplate.SummaryDescriptor, Me.m_Summary)
                OnPropertyChanged(DocumentTemplate.SummaryDescriptor)
            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.VarChar, MaxLength:=50, IsNullable:=True)>
    Public Property Password() As String
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            Return Me.m_Password
        End Get
        Set(ByVal value As String)
            ' Trimmed like the other string properties, so leading and trailing spaces are never
            ' stored.
            If Not String.IsNullOrEmpty(value) Then value = value.Trim()
            If Not String.Equals(value, Me.m_Password) Then
                MyBase.OnPropertyChanging()
                Me.m_Password = value
                MyBase.ValidateStringProperty(DocumentTemplate.PasswordDescriptor, Me.m_Password)
                OnPropertyChanged(DocumentTemplate.PasswordDescriptor)
            End If
        End Set
    End Property


    <BusinessEntityPropertyDescriptor(SqlDbType.VarChar, MaxLength:=100)>
    Public Property Description() As String
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            Return Me.m_Description
        End Get
        Set(ByVal value As String)
            If Not String.IsNullOrEmpty(value) Then value = value.Trim()
            If Not String.Equals(value, Me.m_Description) Then
                MyBase.OnPropertyChanging()
                Me.m_Description = value
                MyBase.ValidateStringProperty(DocumentTemplate.DescriptionDescriptor, Me.m_Description)
                OnPropertyChanged(DocumentTemplate.DescriptionDescriptor)
            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
    Public Property SaveToJob As Boolean
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            Return Me.m_SaveToJob
        End Get
        Set(ByVal value As Boolean)
            If Not Object.Equals(value, Me.m_SaveToJob) Then
                MyBase.OnPropertyChanging()
                Me.m_SaveToJob = value
                OnPropertyChanged(DocumentTemplate.SaveToJobDescriptor)
            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
    Public Property SaveToJobVariation As Boolean
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            Return Me.m_SaveToJobVariation
        End Get
        Set(ByVal value As Boolean)
            If Not Object.Equals(value, Me.m_SaveToJobVariation) Then
                MyBase.OnPropertyChanging()
                Me.m_SaveToJobVariation = value
                OnPropertyChanged(DocumentTemplate.SaveToJobVariationDescriptor)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Declared nullable for the column, but the property is a plain Boolean, so the loader and
    ''' GetSaveBuilder only ever move True or False through it.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.Bit, IsNullable:=True)>
    Public Property SaveToServiceProvider As Boolean
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            Return Me.m_SaveToServiceProvider
        End Get
        Set(ByVal value As Boolean)
            If Not Object.Equals(value, Me.m_SaveToServiceProvider) Then
                MyBase.OnPropertyChanging()
                Me.m_SaveToServiceProvider = value
                OnPropertyChanged(DocumentTemplate.SaveToServiceProviderDescriptor)
            End If
        End Set
    End Property


    <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
    Public Property SaveToContact As Boolean
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            Return Me.m_SaveToContact
        End Get
        Set(ByVal value As Boolean)
            If Not Object.Equals(value, Me.m_SaveToContact) Then
                MyBase.OnPropertyChanging()
                Me.m_SaveToContact = value
                OnPropertyChanged(DocumentTemplate.SaveToContactDescriptor)
            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
    Public Property SaveToContactWorkflow As Boolean
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            Return Me.m_SaveToContactWorkflow
        End Get
        Set(ByVal value As Boolean)
            ' This setter raises OnPropertyChanged without a preceding OnPropertyChanging call.
            If Not Object.Equals(value, Me.m_SaveToContactWorkflow) Then
                Me.m_SaveToContactWorkflow = value
                OnPropertyChanged(DocumentTemplate.SaveToContactWorkflowDescriptor)
            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, IsForeignKey:=True)>
    Public Property Type As DocumentType
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            Return Me.m_Type
        End Get
        Set(value As DocumentType)
            ' The document type is validated as soon as it changes. TypeDescription is notified
            ' too because it is derived from Type.
            If Not Object.Equals(value, Me.m_Type) Then
                MyBase.OnPropertyChanging()
                Me.m_Type = value
                ValidateDocumentType()
                OnPropertyChanged(DocumentTemplate.TypeDescriptor)
                OnPropertyChanged(DocumentTemplate.TypeDescriptionDescriptor)
            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property TemplateFilename As String
        Get
            ' Only the file name part is returned, for example "Templates\Quote.docx" gives
            ' "Quote.docx".
            Return IO.Path.GetFileName(Me.TemplatePath)
        End Get
    End Property

    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property TemplateFullPath As String
        Get
            ' The one template whose path equals the support email template's path is used as
            ' stored. Every other path is taken as relative to the files working directory.
            If DocumentTemplate.IsLocatedInApplicationFolder(Me) Then
                Return Me.TemplatePath
            Else
                ' The leading separator is trimmed because Path.Combine returns its second
                ' argument unchanged when that argument is rooted. For example, "C:\Files" and
                ' "\T\a.docx" give "C:\Files\T\a.docx" instead of "\T\a.docx".
                Return IO.Path.Combine(OnSiteReportPath, TemplatePath.TrimStart(IO.Path.DirectorySeparatorChar))
            End If
        End Get
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=200, DatabaseColumnName:="Path")>
    Public Property TemplatePath() As String
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            Return Me.m_TemplatePath
        End Get
        Set(ByVal value As String)
            If Not String.IsNullOrEmpty(value) Then value = value.Trim()
            ' After a change, the two derived path properties are notified as well, because both
            ' are computed from TemplatePath.
            If Not String.Equals(value, Me.m_TemplatePath) Then
                MyBase.OnPropertyChanging()
                Me.m_TemplatePath = value
                MyBase.ValidateStringProperty(DocumentTemplate.TemplatePathDescriptor, Me.m_TemplatePath)
                OnPropertyChanged(DocumentTemplate.TemplatePathDescriptor)
                OnPropertyChanged(DocumentTemplate.TemplateFilenameDescriptor)
                OnPropertyChanged(DocumentTemplate.TemplateFullPathDescriptor)
            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.VarChar, MaxLength:=50)>
    Public ReadOnly Property SystemCode() As String
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            ' There is no setter. Only the loader writes m_SystemCode, so a template built in code
            ' has no system code.
            Return Me.m_SystemCode
        End Get
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
    Public Property GenerateAsPdf As Boolean
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            Return Me.m_GenerateAsPdf
        End Get
        Set(ByVal value As Boolean)
            If Not Object.Equals(value, Me.m_GenerateAsPdf) Then
                MyBase.OnPropertyChanging()
                Me.m_GenerateAsPdf = value
                OnPropertyChanged(DocumentTemplate.GenerateAsPdfDescriptor)
            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
    Public Property Active As Boolean
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            Return Me.m_Active
        End Get
        Set(ByVal value As Boolean)
            If Not Object.Equals(value, Me.m_Active) Then
                MyBase.OnPropertyChanging()
                Me.m_Active = value
                OnPropertyChanged(DocumentTemplate.ActiveDescriptor)
            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
    Public Overridable Property DisplayGeneratedDocumentOption() As DisplayGeneratedDocumentOptionEnum
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            Return Me.m_DisplayGeneratedDocumentOption
        End Get
        Set(ByVal value As DisplayGeneratedDocumentOptionEnum)
            If Not Object.Equals(value, Me.m_DisplayGeneratedDocumentOption) Then
                MyBase.OnPropertyChanging()
                Me.m_DisplayGeneratedDocumentOption = value
                OnPropertyChanged(DocumentTemplate.DisplayGeneratedDocumentOptionDescriptor)
            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
    Public Property SendToClientPortal As Boolean
        <DebuggerStepThrough()>
        Get
            Return Me.m_SendToClientPortal
        End Get
        Set(ByVal value As Boolean)
            If Not Object.Equals(value, Me.m_SendToClientPortal) Then
                MyBase.OnPropertyChanging()
                Me.m_SendToClientPortal = value
                OnPropertyChanged(DocumentTemplate.SendToClientPortalDescriptor)
            End If
        End Set
    End Property

    Public ReadOnly Property IsSystemTemplate As Boolean
        Get
            ' A system template has a non-empty system code. IsBusinessRuleCompliant uses this to
            ' block deleting it and changing Active.
            Return Not String.IsNullOrEmpty(SystemCode)
        End Get
    End Property

    Public Shared ReadOnly Property OnSiteReportPath As String
        Get
            ' The trailing separator is trimmed so TemplateFullPath can join a path without
            ' doubling the separator.
            Return Connectivity.GetFilesWorkingDirectory.TrimEnd(IO.Path.DirectorySeparatorChar)
        End Get
    End Property

    Public ReadOnly Property GeneratedFormat As String
        Get
            ' Reads only the template's own flag. The per-generation override in
            ' ShouldGenerateAsPdf is not considered here.
            Return If(Me.GenerateAsPdf, "PDF", Me.NativeFormat)
        End Get
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.Int, IsNullable:=True)>
    Public Overridable Property OutlookTemplateType As SupportedOutlookItemTypesEnum?
        Get
            ' The base class has no item type and ignores writes. Subclasses override this pair to
            ' hold a real value, so on a base instance the loader's assignment is discarded.
            Return Nothing
        End Get
        Protected Set(value As SupportedOutlookItemTypesEnum?)
            'do nothing.
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
    Public Overridable Property OutlookTemplateShouldGenerateMeetingItem As Boolean
        Get
            ' Always False here, so OutlookTemplteLinkedMeetingItemName returns Nothing unless a
            ' subclass overrides this.
            Return False
        End Get
        Set(value As Boolean)
            'do nothing.
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, IsNullable:=True, DatabaseColumnName:="OutlookTemplateLinkedMeetingItemID")>
    Public Overridable Property OutlookTemplateLinkedMeetingItem As DocumentTemplate
        Get
            ' Always Nothing here, so GetSaveBuilder writes no linked ID unless a subclass
            ' overrides it.
            Return Nothing
        End Get
        Set(value As DocumentTemplate)
            'do nothing
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=1024, IsNullable:=True)>
    Public Property StandardToRecipients() As String
        Get
            Return Me.m_StandardToRecipients
        End Get

        Set(ByVal value As String)
            If Not String.IsNullOrEmpty(value) Then value = value.Trim()
            ' The recipient setters store and then validate, but do not call OnPropertyChanging
            ' first, unlike most other setters.
            If Not String.Equals(value, Me.m_StandardToRecipients) Then
                Me.m_StandardToRecipients = value
                ' Validation covers the static addresses and the bracketed bookmark tokens in the
                ' new string. See ValidateStandardRecipientProperty.
                ValidateStandardRecipientProperty(DocumentTemplate.StandardRecipientTypeEnum.To)
                OnPropertyChanged(DocumentTemplate.StandardToRecipientsDescriptor)
            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=1024, IsNullable:=True)>
    Public Property StandardCCRecipients() As String
        Get
            Return Me.m_StandardCCRecipients
        End Get

        Set(ByVal value As String)
            If Not String.IsNullOrEmpty(value) Then value = value.Trim()
            If Not String.Equals(value, Me.m_StandardCCRecipients) Then
                Me.m_StandardCCRecipients = value
                ValidateStandardRecipientProperty(DocumentTemplate.StandardRecipientTypeEnum.CC)
                OnPropertyChanged(DocumentTemplate.StandardCCRecipientsDescriptor)
            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=1024, IsNullable:=True)>
    Public Property StandardBCCRecipients() As String
        Get
            Return Me.m_StandardBCCRecipients
        End Get

        Set(ByVal value As String)
            If Not String.IsNullOrEmpty(value) Then value = value.Trim()
            If Not String.Equals(value, Me.m_StandardBCCRecipients) Then
                Me.m_StandardBCCRecipients = value
                ValidateStandardRecipientProperty(DocumentTemplate.StandardRecipientTypeEnum.BCC)
                OnPropertyChanged(DocumentTemplate.StandardBCCRecipientsDescriptor)
            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.DateTime, DatabaseColumnName:="LastGeneratedOnUTC", IsNullable:=True, EditableOffline:=True)>
    Public Property LastGeneratedOn As DateTime?
        Get
            Return Me.m_LastGeneratedOn
        End Get
        Private Set(value As DateTime?)
            ' A private setter: it changes only through UpdateLastGeneratedOnAuditing or the
            ' loader.
            If Not Object.Equals(value, Me.m_LastGeneratedOn) Then
                Me.m_LastGeneratedOn = value
                OnPropertyChanged(LastGeneratedOnDescriptor)
            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=50, IsNullable:=True, EditableOffline:=True)>
    Public Property LastGeneratedBy As String
        Get
            Return Me.m_LastGeneratedBy
        End Get
        Private Set(ByVal value As String)
            If Not String.IsNullOrEmpty(value) Then
                value = value.Trim()
                ' Cut to the descriptor's maximum length, which is 50 here, so a 60-character name
                ' is stored as its first 50 characters.
                value = Left(value, LastGeneratedByDescriptor.MaxLength)
            End If
            If Not String.Equals(Me.m_LastGeneratedBy, value) Then
                Me.m_LastGeneratedBy = value
                OnPropertyChanged(LastGeneratedByDescriptor)
                ' Validated after OnPropertyChanged is raised, the reverse of the order used in
                ' the other string setters.
                MyBase.ValidateStringProperty(LastGeneratedByDescriptor, value)
            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property OutlookTemplteLinkedMeetingItemName As String
        Get
            If Not Me.OutlookTemplateShouldGenerateMeetingItem Then
                Return Nothing
            Else
                ' With no linked meeting template, the description of the shared blank meeting
                ' template is shown instead.
                Return If(Me.OutlookTemplateLinkedMeetingItem Is Nothing, OutlookDocumentTemplate.BlankMeetingItemTemplate.Description, Me.OutlookTemplateLinkedMeetingItem.Description)
            End If
        End Get
    End Property

    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property TypeDescription As String
        Get
            If Me.Type IsNot Nothing Then
                Return Me.Type.Description
            Else
                ' Placeholder text shown while no document type is chosen. Validation reports the
                ' missing type separately.
                Return " - - - Select Document Type - - - "
            End If
        End Get
    End Property
#End Region

#Region "Has/Get"

    ''' <summary>
    ''' Order matters: GetDocumentFilePath places the file in the first container. The caller's
    ''' extra containers come first, then person, client, job, variation, workflows and service
    ''' provider as their flags allow. The message is added last, whatever the flags. The list is
    ''' rebuilt from options on every call, so options must not change during one generation.
    ''' </summary>
    Protected Function GetRelevantDocumentContainersToSaveTo(ByVal options As DocumentTemplateGenerationOptions) As IEnumerable(Of IDocumentContainer)
        'list of items that the Template can save THIS generated document TO.
        Dim retList As New List(Of IDocumentContainer)(options.AdditionalDocumentContainersToSaveTo)
        'add our OOTB options
        If SaveToContact Then
            ' One contact flag covers both person and client, so each one that is present is
            ' added.
            If options.Person IsNot Nothing Then
                retList.Add(options.Person)
            End If
            If options.Client IsNot Nothing Then
                retList.Add(options.Client)
            End If
        End If
        If SaveToJob And options.Job IsNot Nothing Then
            retList.Add(options.Job)
        End If
        If SaveToJobVariation And options.JobVariation IsNot Nothing Then
            retList.Add(options.JobVariation)
        End If
        If SaveToContactWorkflow And options.PersonWorkflow IsNot Nothing Then
            retList.Add(options.PersonWorkflow)
        End If
        If SaveToContactWorkflow And options.ClientWorkflow IsNot Nothing Then
            retList.Add(options.ClientWorkflow)
        End If
        If SaveToServiceProvider And options.ServiceProvider IsNot Nothing Then
            retList.Add(options.ServiceProvider)
        End If

        ' The message to attach to is added even when every SaveTo flag is False. That alone is
        ' enough to make InitalizeDocumentFile create a Document.
        If options.MessageToAttachDocumentTo IsNot Nothing Then
            retList.Add(options.MessageToAttachDocumentTo)
        End If

        Return retList
    End Function

    Public Function ShouldGenerateAsPdf(ByVal options As DocumentTemplateGenerationOptions) As Boolean
        ' A value in options.GenerateAsPDF overrides the template. For example, False from the
        ' test-document path gives native format even when GenerateAsPdf is True. Only Nothing
        ' falls back to the template flag.
        Return If(options.GenerateAsPDF, Me.GenerateAsPdf)
    End Function

#End Region

#Region "Copy"
    ''' <summary>
    ''' Copies the editable settings onto a fresh subclass instance. ID, system code, Active,
    ''' recipients, Outlook settings and audit fields are not copied, so unless
    ''' GetNewTemplateForCopy sets them, the copy gets a new ID and is not a system template.
    ''' </summary>
    Public Overridable Function Copy() As DocumentTemplate
        Dim retDocumentTemplate As DocumentTemplate = GetNewTemplateForCopy()
        ' The prefix keeps the copy's description distinct from the original's.
        retDocumentTemplate.Description = "Copy of " & Me.Description
        retDocumentTemplate.Summary = Me.Summary
        retDocumentTemplate.TemplatePath = Me.TemplatePath
        retDocumentTemplate.DefaultAvailableOffline = Me.DefaultAvailableOffline
        retDocumentTemplate.DefaultDescription = Me.DefaultDescription
        retDocumentTemplate.DisplayGeneratedDocumentOption = Me.DisplayGeneratedDocumentOption
        retDocumentTemplate.Password = Me.Password
        retDocumentTemplate.GenerateAsPdf = Me.GenerateAsPdf
        retDocumentTemplate.SaveToJob = Me.SaveToJob
        retDocumentTemplate.SaveToJobVariation = Me.SaveToJobVariation
        retDocumentTemplate.SaveToServiceProvider = Me.SaveToServiceProvider
        retDocumentTemplate.SaveToContact = Me.SaveToContact
        retDocumentTemplate.SaveToContactWorkflow = Me.SaveToContactWorkflow
        retDocumentTemplate.SendToClientPortal = Me.SendToClientPortal
        ' Assigning Type goes through its setter, so the copy's document type is validated here.
        retDocumentTemplate.Type = Me.Type
        Return retDocumentTemplate
    End Function
#End Region

#Region "Document Generation"

    ''' <summary>
    ''' Order of steps: check the template file exists, work out the description, create the
    ''' Document and path, ensure the directory, write the file, save audit data, then attach the
    ''' Document to containers. When DefaultDescription is False,
    ''' nonDefaultDocumentDescriptionRetriever must be supplied.
    ''' </summary>
    Public Overridable Function GenerateDocument(ByVal options As DocumentTemplateGenerationOptions, ByVal nonDefaultDocumentDescriptionRetriever As Func(Of String, String)) As DocumentTemplateGeneratedDocument
        'this file hasn't been saved to a getDocumentPath.
        If Not IO.File.Exists(Me.TemplateFullPath) Then
            ' Thrown before anything is created on disk or in the database.
            Throw New DocumentTemplateNotFoundException("DocumentTemplate.GenerateDocument", Me)
        End If

        Dim documentDescription As String = Me.Description
        If options.Inspection IsNot Nothing Then
            ' An inspection's name replaces the template description. If DefaultDescription is
            ' False, that name is what the delegate then receives.
            documentDescription = options.Inspection.Name
        End If

        If Not Me.DefaultDescription Then
            'override document description with the delegate method.
            documentDescription = nonDefaultDocumentDescriptionRetriever.Invoke(documentDescription)
        End If

        'if a document is still going to be generated...
        'we create the physical file path and keep track of it so we can use that value later
        Dim document As Document = InitalizeDocumentFile(options, documentDescription)
        ' With no container to save to there is no Document, and the file goes to a timestamped
        ' name in the temp folder.
        Dim generatedDocumentFullPath As String = If(document Is Nothing, GetDocumentFilePath(documentDescription, options), document.FullPath)
        ' Taken from the final path, so it is the container's document folder or the temp folder.
        Dim generatedDocumentDirectory As String = IO.Path.GetDirectoryName(generatedDocumentFullPath)

        'we construct our DocumentTemplateGeneratedDocument - we'll use generated document full path...
        Dim generatedDocument As New DocumentTemplateGeneratedDocument(generatedDocumentFullPath, document)

        'make sure the path exists
        If Not CsDirectory.PathExists(generatedDocumentDirectory, Connectivity.FileSystemTimeout) Then
            IO.Directory.CreateDirectory(generatedDocumentDirectory)
        End If

        GenerateDocumentFile(options, generatedDocumentFullPath)
        If document IsNot Nothing Then
            ' Refreshes the Document's cached write time now that GenerateDocumentFile has written
            ' the file.
            document.CalculateFileLastWriteTimeUtcCache()
        End If

        ' The audit fields are set in memory before the save. If the save fails, they are still
        ' set on this instance.
        Me.UpdateLastGeneratedOnAuditing(User.CurrentlyLoggedInUser.FullName)
        Try
            'we save the audiiting information on our template.
            Using sqlConn As SqlClient.SqlConnection = OnSiteBusinessEntityBase.Connectivity.GetSqlConnection()
                sqlConn.Open()
                Using sqlTrans As SqlClient.SqlTransaction = sqlConn.BeginTransaction
                    Me.SaveEntity(sqlConn, sqlTrans)
                    sqlTrans.Commit()
                End Using
            End Using
            ' EndSaveEntity runs only after a commit, and CancelSaveEntity on any failure. The
            ' exception is logged and swallowed, so a failed audit save never stops the generated
            ' document being returned.
            EndSaveEntity()
        Catch ex As Exception
            CancelSaveEntity()
            LogFile.EnterException(DOCUMENT_TEMPLATE_DATABASE_TABLE, ex, "Occured while saving document template generation audit information")
        End Try

        If document IsNot Nothing Then
            'save document instance to relevant item
            For Each selectedItems As IDocumentContainer In GetRelevantDocumentContainersToSaveTo(options)
                ' The same Document instance is added to every relevant container.
                ' SavedToDocumentContainer becomes True only if at least one container exists.
                selectedItems.Documents.Add(document)
                generatedDocument.SavedToDocumentContainer = True
            Next
        End If

        'return generated document at the highest version - after the document has been created, but before links have been applied.
        Return generatedDocument
    End Function

    ''' <summary>
    ''' The path is in the temp folder and nothing is saved to containers. The options force test
    ''' data and native format, and the finished file is then passed to Process.Start to open it.
    ''' </summary>
    Public Overridable Sub GenerateTestDocument()
        Dim documentFullPath As String = Me.GetTestDocumentFullPath()

        GenerateDocumentFile(New DocumentTemplateGenerationOptions With {.IsTestDocument = True, .GenerateAsPDF = False}, documentFullPath)
        System.Diagnostics.Process.Start(documentFullPath)
    End Sub

    Protected Function GetTestDocumentFullPath() As String
        Dim reportTitle As New System.Text.StringBuilder(64)
        ' Requires Type to be set, since its description starts the file name.
        reportTitle.Append(Me.Type.Description)
        reportTitle.Append(" " & User.CurrentlyLoggedInUser.LogonName)
        reportTitle.Append(" " & DateTime.Now.ToShortDateString())
        ' Short date and time strings follow the current culture and can contain characters such
        ' as '/' or ':'. The whole name therefore goes through GetSafeFileName before the path is
        ' built.
        reportTitle.Append(" " & DateTime.Now.ToShortTimeString())
        reportTitle.Append("." & Me.GetDocumentFileExtension)
        Return IO.Path.Combine(CsDirectory.TryGetTempPath(), reportTitle.ToString().GetSafeFileName)
    End Function

    ''' <summary>
    ''' The Document that receives the generated file, placed in the first relevant container's
    ''' document directory. Nothing when there is no container to save to: the file then goes to
    ''' the temp folder.
    ''' </summary>
    Private Function InitalizeDocumentFile(options As DocumentTemplateGenerationOptions, documentDescription As String) As Document
        ' This uses the same container list that GenerateDocument later saves to, so a Document
        ' exists exactly when there is somewhere to attach it.
        If Not GetRelevantDocumentContainersToSaveTo(options).Any() Then Return Nothing

        Dim document As New Document With {
            .Description = documentDescription,
            .AvailableOffline = Me.DefaultAvailableOffline,
            .IsSynchronisedWithClientPortal = Me.SendToClientPortal
        }
        document.DocumentType = Me.Type
        ' The path comes from the first relevant container, the same one GetDocumentFilePath would
        ' choose.
        document.Path = GetDocumentFilePath(documentDescription, options)
        Return document
    End Function

    Private Function GetDocumentFilePath(documentDescription As String, options As DocumentTemplateGenerationOptions) As String
        Dim firstRelevantDocumentContainer As IDocumentContainer = Me.GetRelevantDocumentContainersToSaveTo(options).FirstOrDefault()

        ' "pdf" when PDF output applies, otherwise the subclass extension, with any leading dot
        ' removed. For example, ".docx" becomes "docx".
        Dim extension As String = If(Me.ShouldGenerateAsPdf(options), "pdf", Me.GetDocumentFileExtension).TrimStart("."c)
        If firstRelevantDocumentContainer IsNot Nothing Then
            ' With a container, path construction is left to Document.CalculatePath for that
            ' container.
            Return Document.CalculatePath(
                documentDescription,
                extension,
                firstRelevantDocumentContainer,
                Nothing)
        Else
            ' Without a container, the name is the description, a space, a 17-digit timestamp down
            ' to milliseconds and the extension. For example, "Quote" and "docx" give "Quote
            ' <timestamp>.docx", so repeated generations rarely collide.
            Return IO.Path.Combine(
                CsDirectory.TryGetTempPath(),
                $"{documentDescription} {DateTime.Now:yyyyMMddHHmmssfff}.{extension}".GetSafeFileName()
            )
        End If
    End Function

    ''' <summary>
    ''' If there is an external reference (passed in function) and the result is not set to nothing. Return the result.
    ''' </summary>
    ''' <param name="reference">Text that can be dynamically parsed (e.g. Date and Time). A unique reference to a value that the user can setup. e.g. Today has the value of Date.Today. An OnSite reference to a reportable property e.g [Job Number]</param>
    ''' <returns>Dynamic value</returns>
    Protected Function GetReferenceValue(ByVal reference As String, options As DocumentTemplateGenerationOptions) As String
        ' Each stage signals "not handled" with Nothing only. An empty string from any stage is a
        ' real value and ends the chain.
        Dim retVal As String = Nothing
        'we try to get the value this using our delegate method.
        If Me.TryGetReferenceValueFunction IsNot Nothing Then
            retVal = Me.TryGetReferenceValueFunction.Invoke(reference)
            If retVal IsNot Nothing Then Return retVal
        End If
        retVal = Me.TryGetReferenceValueSecondary(reference, options)
        If retVal IsNot Nothing Then
            Return retVal
        Else
            Return Me.TryGetReferenceValueTertiary(reference, options)
        End If
    End Function

    ''' <summary>
    ''' Default second stage that handles nothing. Subclasses override it to answer references
    ''' before the DocumentTemplateReference lookup.
    ''' </summary>
    Protected Overridable Function TryGetReferenceValueSecondary(reference As String, options As DocumentTemplateGenerationOptions) As String
        Return Nothing
    End Function

    Protected Overridable Function TryGetReferenceValueTertiary(reference As String, options As DocumentTemplateGenerationOptions) As String
        Dim docRef As DocumentTemplateReference = Me.TryGetDocumentTemplateReference(reference, options)
        If docRef IsNot Nothing AndAlso docRef.ReportableProperty IsNot Nothing Then
            ' A side effect on options: True only for the job variation description and reset to
            ' False for every other resolved reference. Callers must read it right after each
            ' lookup.
            options.IsRtfBookmark = (docRef.ReportableProperty.ReportablePropertyId = DocumentTemplateReference.ReportablePropertyEnum.JobVariationDescription)
            ' Test documents get the reference's test data, so no real job or contact is needed.
            If options.IsTestDocument Then Return docRef.GetTestData() Else Return docRef.GetData(options)
        End If
        Return Nothing
    End Function

#End Region

    ''' <summary>
    ''' Extension checks come first and the system code only chooses the system variant. The blank
    ''' email code counts only when no extension matched, and anything else becomes
    ''' SimpleDocumentTemplate. filePath must not be Nothing, because Regex.IsMatch rejects a null
    ''' input.
    ''' </summary>
    Public Shared Function GetNewDocumentTemplateInstance(ByVal filePath As String, ByVal systemCode As String) As DocumentTemplate
        If Not String.IsNullOrEmpty(filePath) Then
            ' The regexes are case-sensitive and anchored at the end, so lower-casing lets
            ' "Report.DOCX" match as "report.docx".
            filePath = filePath.ToLower
        End If

        If DocumentTemplate.s_WordTemplateRegex.IsMatch(filePath) Then
            Return If(String.IsNullOrEmpty(systemCode), New WordDocumentTemplate, New WordSystemDocumentTemplate)
        ElseIf DocumentTemplate.s_ExcelTemplateRegex.IsMatch(filePath) Then
            'A Excel template will never be a SystemDocumentTemplate.
            Return New ExcelDocumentTemplate
        ElseIf DocumentTemplate.s_OutlookTemplateRegex.IsMatch(filePath) Then
            Return If(String.IsNullOrEmpty(systemCode), New OutlookDocumentTemplate, New OutlookSystemDocumentTemplate)
        ElseIf (systemCode = BLANK_EMAIL_TEMPLATE_SYSTEM_CODE) Then
            Return New OutlookSystemDocumentTemplate
        Else
            Return New SimpleDocumentTemplate
        End If
    End Function

    Public Shared Function IsDocumentAValidImage(passedDocument As Document) As Boolean
        ' Matching is by extension only, lower-cased, so ".JPG" counts as an image. The file's
        ' content is never opened.
        Dim docExtension As String = System.IO.Path.GetExtension(passedDocument.FullPath).ToLower
        Select Case docExtension
            Case ".bmp" : Return True
            Case ".gif" : Return True
            Case ".png" : Return True
            Case ".tif", ".tiff" : Return True
            Case ".jpg", ".jpeg", ".jpe", ".jfif" : Return True
            Case Else : Return False
        End Select
    End Function

    Private Shared Function IsLocatedInApplicationFolder(ByVal templateToCheck As DocumentTemplate) As Boolean
        ' Compares this template's stored path, exactly and case-sensitively, with the support
        ' email template's path.
        Dim standardEmailDocTemplateFilePath As String = OutlookSystemDocumentTemplate.GetOscSupportEmailTemplate().TemplatePath
        If String.Equals(templateToCheck.TemplatePath, standardEmailDocTemplateFilePath) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Shared Function ValidDocumentExtension(ByVal itemExtension As String) As Boolean
        ' Unlike GetNewDocumentTemplateInstance, this does not lower-case its input. Callers must
        ' pass a lower-case extension with its dot, such as ".docx".
        Return s_WordTemplateRegex.IsMatch(itemExtension)
    End Function

    Public Shared Function ValidExcelExtension(ByVal itemExtension As String) As Boolean
        Return s_ExcelTemplateRegex.IsMatch(itemExtension)
    End Function

    ''' <summary>
    ''' Each pair is a column header and the function that formats one order for that column. The
    ''' order value uses the "c2" format: currency in the current culture, two decimals.
    ''' </summary>
    Protected Function GetJobDatabuildOrderTableColumns() As IEnumerable(Of ValueTuple(Of String, Func(Of JobDatabuildOrder, String)))
        Return {
            (JobDatabuildOrder.OrderNumberDescriptor.FriendlyName, Function(dbo) dbo.OrderNumber),
            (JobDatabuildOrder.OrderValueDescriptor.FriendlyName, Function(dbo) dbo.OrderValue.ToString("c2")),
            (JobDatabuildOrder.ServiceProviderDescriptor.FriendlyName, Function(dbo) dbo.ServiceProviderOrganisationPreferredName),
            (JobDatabuildOrder.DeliveryDateDescriptor.FriendlyName, Function(dbo) dbo.DeliveryDate.ToString),
            (JobDatabuildOrder.OkToPayDescriptor.FriendlyName, Function(dbo) If(dbo.OkToPay, "Yes", "No"))
            }
    End Function

#Region "Bookmarks"

    ''' <summary>
    ''' Same three-stage chain as GetReferenceValue: the delegate, then the secondary hook, then the
    ''' tertiary lookup. Only Nothing passes a request on to the next stage.
    ''' </summary>
    Protected Function GetReferenceHyperlink(reference As String, options As DocumentTemplateGenerationOptions) As String
        Dim retHyperlink As String = Nothing
        'we try to get the value this using our delegate method.
        If Me.TryGetReferenceHyperlinkFunction IsNot Nothing Then
            retHyperlink = Me.TryGetReferenceHyperlinkFunction.Invoke(reference)
            If retHyperlink IsNot Nothing Then Return retHyperlink
        End If
        retHyperlink = Me.TryGetReferenceHyperlinkSecondary(reference, options)
        If retHyperlink IsNot Nothing Then
            Return retHyperlink
        Else
            Return Me.TryGetReferenceHyperlinkTertiary(reference, options)
        End If
    End Function
    ''' <summary>
    ''' Default second stage that handles nothing. Subclasses override it to supply hyperlinks
    ''' first.
    ''' </summary>
    Protected Overridable Function TryGetReferenceHyperlinkSecondary(reference As String, options As DocumentTemplateGenerationOptions) As String
        Return Nothing
    End Function

    ''' <summary>
    ''' Unlike the value lookup, this does not touch options.IsRtfBookmark and ignores
    ''' IsTestDocument.
    ''' </summary>
    Protected Overridable Function TryGetReferenceHyperlinkTertiary(reference As String, options As DocumentTemplateGenerationOptions) As String
        Dim docRef As DocumentTemplateReference = Me.TryGetDocumentTemplateReference(reference, options)
        If docRef IsNot Nothing AndAlso docRef.ReportableProperty IsNot Nothing Then
            Return docRef.GetHyperlink(options)
        End If
        Return Nothing
    End Function

#End Region

#Region "Recipients"

    ''' <summary>
    ''' Rebuilds one recipient field. The given bookmarks replace any bracketed bookmarks already
    ''' there, and the field's static text is kept. Union drops duplicates, empty entries are
    ''' removed, and the parts are joined with "; ". For example, a bookmark "[A]" and an existing
    ''' field "[B]; S" give "[A]; S".
    ''' </summary>
    Public Sub SetStandardRecipientBookmark(ByVal recipientBookmarks As IEnumerable(Of OutlookDocumentTemplateRecipientBookmark), standardRecipientType As StandardRecipientTypeEnum)
        Const DELIMITER As String = "; "
        Dim recipientBookmarkStrings As IEnumerable(Of String) = recipientBookmarks.Select(Function(rb) rb.BookmarkString)
        Dim standardStaticRecipient As String = GetStandardStaticRecipients(standardRecipientType)
        ' The static part is added after all bookmark strings, so bookmarks always come first in
        ' the result.
        Dim bookmarkAndStaticRecipients As String = String.Join(DELIMITER, recipientBookmarkStrings.Union({standardStaticRecipient}).Where(Function(rb) Not String.IsNullOrEmpty(rb)))
        Select Case standardRecipientType
            Case StandardRecipientTypeEnum.BCC : Me.StandardBCCRecipients = bookmarkAndStaticRecipients
            Case StandardRecipientTypeEnum.CC : Me.StandardCCRecipients = bookmarkAndStaticRecipients
            Case StandardRecipientTypeEnum.To : Me.StandardToRecipients = bookmarkAndStaticRecipients
        End Select
    End Sub

    ''' <summary>
    ''' Removes every bracketed token along with an optional following ';', then trims. For example,
    ''' "[A]; S" becomes " S" and then "S". An empty or unset field gives Nothing.
    ''' </summary>
    Public Function GetStandardStaticRecipients(standardRecipientType As StandardRecipientTypeEnum) As String
        Dim standardEmailRecipientString As String = Me.GetStandardEmailRecipientString(standardRecipientType)
        If String.IsNullOrEmpty(standardEmailRecipientString) Then
            Return Nothing
        Else
            Return GetStandardRecipientReplacementRegex.Replace(standardEmailRecipientString, String.Empty).Trim()
        End If
    End Function

    ''' <summary>
    ''' Returns the bracketed tokens with ';' and spaces trimmed. For example, "[A];[B] ; S" gives
    ''' "[A]" and "[B]". An empty field gives Nothing, not an empty sequence.
    ''' </summary>
    Public Function GetDynamicStaticRecipients(standardRecipientType As StandardRecipientTypeEnum) As IEnumerable(Of String)
        Dim standardEmailRecipientString As String = Me.GetStandardEmailRecipientString(standardRecipientType)
        If String.IsNullOrEmpty(standardEmailRecipientString) Then
            Return Nothing
        Else
            Dim matchers As IEnumerable(Of System.Text.RegularExpressions.Match) = GetStandardRecipientReplacementRegex.Matches(standardEmailRecipientString).OfType(Of System.Text.RegularExpressions.Match)()
            Return matchers.Select(Function(m) m.Value).Select(Function(s) s.Trim(";"c).Trim())
        End If

    End Function

    Private Function GetStandardRecipientReplacementRegex() As System.Text.RegularExpressions.Regex
        ' A Static local inside an instance method is kept per instance, so each template builds
        ' this Regex once, on first use. The pattern needs at least one character between the
        ' brackets and allows no nested brackets, so "[]" is not matched.
        Static retRegex As New System.Text.RegularExpressions.Regex("(\[[^\[\]]+\]);?")
        Return retRegex
    End Function
    Public Function GetStandardBookmarkRecipients(standardRecipientType As StandardRecipientTypeEnum) As IEnumerable(Of OutlookDocumentTemplateRecipientBookmark)
        Dim standardEmailRecipientString As String = Me.GetStandardEmailRecipientString(standardRecipientType)
        ' Parses whatever the chosen field currently holds, including Nothing, with
        ' ExtractRecipientBookmarks.
        Return OutlookDocumentTemplateRecipientBookmark.ExtractRecipientBookmarks(standardEmailRecipientString)
    End Function

    Private Function GetStandardEmailRecipientString(standardRecipientType As StandardRecipientTypeEnum) As String
        Select Case standardRecipientType
            Case StandardRecipientTypeEnum.BCC : Return Me.StandardBCCRecipients
            Case StandardRecipientTypeEnum.CC : Return Me.StandardCCRecipients
            Case StandardRecipientTypeEnum.To : Return Me.StandardToRecipients
            ' Reached only by a StandardRecipientTypeEnum value created from an undefined integer.
            Case Else : Throw New NotImplementedException("Standard Recipeint Type """ & standardRecipientType.ToString & """ not implemented.")
        End Select
    End Function

#End Region

#Region "Audiiting Properties"
    Public Sub UpdateLastUpdatedOnAuditing(ByVal updatingName As String, Optional ByVal updatedTime As DateTime? = Nothing)
        ' Skipped while IsLoading, so values set by the loader are not overwritten with the
        ' current user and time. With no time given, local DateTime.Now is used.
        If Not Me.IsLoading Then
            Me.LastUpdatedBy = updatingName
            Me.LastUpdatedOn = If(updatedTime.HasValue, updatedTime.Value, DateTime.Now)
        End If
    End Sub

    Public Sub UpdateLastGeneratedOnAuditing(ByVal updatingName As String, Optional ByVal updatedTime As DateTime? = Nothing)
        If Not Me.IsLoading Then
            ' Same IsLoading guard. The time is held in local time and converted to UTC only when
            ' saved.
            Me.LastGeneratedBy = updatingName
            Me.LastGeneratedOn = If(updatedTime.HasValue, updatedTime.Value, DateTime.Now)
        End If
    End Sub
#End Region

#Region "Database Functions"

    Protected Overrides ReadOnly Property DatabaseTableName As String
        Get
            Return DocumentTemplate.DOCUMENT_TEMPLATE_DATABASE_TABLE
        End Get
    End Property
    'Is Used
    Public Function IsUsed() As Boolean
        ' Opens its own connection for the check. Use the other overload inside an existing
        ' transaction.
        Dim used As Boolean
        Using sqlConn As SqlClient.SqlConnection = Connectivity.GetSqlConnection()
            sqlConn.Open()
            used = Me.IsUsed(sqlConn)
        End Using
        Return used
    End Function

    Public Function IsUsed(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Boolean
        ' Any single reference makes the template used. Service questions are checked first, then
        ' associated templates.
        If Me.DependencyInTable(sqlConn, sqlTrans, "ServiceQuestion", ServiceQuestion.LinkedDocumentTemplateDescriptor.DatabaseColumnName) Then
            Return True
        End If
        If DependencyInTable(sqlConn, sqlTrans, "DocumentTemplateAssociatedTemplate", OutlookDocumentTemplate.DocumentTemplateReference_ReferencedTemplate.DatabaseColumnName) Then
            Return True
        End If

        Return False
    End Function
    Private Function DependencyInTable(sqlConn As SqlClient.SqlConnection, sqlTrans As SqlClient.SqlTransaction, tableName As String, Optional ByVal fieldName As String = "DocumentTemplateID") As Boolean
        ' Looks for this template's PrimaryKey in the given column of the dbo schema. The column
        ' defaults to DocumentTemplateID.
        Return DoesValueOccurInTable(tableName, fieldName, Me.PrimaryKey, sqlConn, sqlTrans, "dbo")
    End Function

    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        Dim Builder As SqlBuilder = MyBase.GetSaveBuilder
        Builder.AddColumn(TemplateIDDescriptor, Me.PrimaryKey).IsPrimaryKeyColumn = True
        Builder.AddColumn(DescriptionDescriptor, Me.Description)
        Builder.AddColumn(DefaultDescriptionDescriptor, Me.DefaultDescription)
        Builder.AddColumn(DefaultAvailableOfflineDescriptor, Me.DefaultAvailableOffline)
        Builder.AddColumn(SummaryDescriptor, Me.Summary)
        Builder.AddColumn(PasswordDescriptor, Me.Password)
        Builder.AddColumn(TemplatePathDescriptor, Me.TemplatePath)
        Builder.AddColumn(SaveToJobDescriptor, Me.SaveToJob)
        Builder.AddColumn(SaveToJobVariationDescriptor, Me.SaveToJobVariation)
        Builder.AddColumn(SaveToServiceProviderDescriptor, Me.SaveToServiceProvider)
        Builder.AddColumn(ActiveDescriptor, Me.Active)

        'UDT
        Builder.AddColumn(TypeDescriptor, DBNullForeignKey(Me.Type))

        Builder.AddColumn(GenerateAsPdfDescriptor, Me.GenerateAsPdf)
        Builder.AddColumn(DisplayGeneratedDocumentOptionDescriptor, Me.DisplayGeneratedDocumentOption)
        Builder.AddColumn(SaveToContactWorkflowDescriptor, Me.SaveToContactWorkflow)
        Builder.AddColumn(SaveToContactDescriptor, Me.SaveToContact)
        Builder.AddColumn(SendToClientPortalDescriptor, Me.SendToClientPortal)
        Builder.AddColumn(DocumentTemplate.SaveToContactWorkflowDescriptor, Me.SaveToContactWorkflow)
        Builder.AddColumn(DocumentTemplate.SaveToContactDescriptor, Me.SaveToContact)
        ' The Outlook values are passed as functions rather than as values read at this point.
        Builder.AddColumn(OutlookTemplateTypeDescriptor, (Function() Me.OutlookTemplateType))
        Builder.AddColumn(OutlookTemplateShouldGenerateMeetingItemDescriptor, Me.OutlookTemplateShouldGenerateMeetingItem)
        Builder.AddColumn(OutlookTemplateLinkedMailItemDescriptor, (Function() If(Me.OutlookTemplateLinkedMeetingItem Is Nothing, Nothing, Me.OutlookTemplateLinkedMeetingItem.PrimaryKey)))

        Builder.AddColumn(StandardToRecipientsDescriptor, Me.StandardToRecipients)
        Builder.AddColumn(StandardCCRecipientsDescriptor, Me.StandardCCRecipients)
        Builder.AddColumn(StandardBCCRecipientsDescriptor, Me.StandardBCCRecipients)

        Builder.AddColumn(LastGeneratedByDescriptor, Me.LastGeneratedBy)
        ' The null-conditional call stores a missing time as Nothing and converts a present local
        ' time to UTC.
        Builder.AddColumn(LastGeneratedOnDescriptor, Me.LastGeneratedOn?.ToUniversalTime())

        Return Builder.GetSelf
    End Function

    Public Shared Function Load(ByVal databaseConnection As SqlClient.SqlConnection, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As BusinessEntityCollection(Of DocumentTemplate)
        Return LoadInternal(databaseConnection, sqlTrans)
    End Function

    ''' <summary>
    ''' An empty code returns Nothing without querying. Otherwise the first matching row is
    ''' returned, or Nothing when none matches or the row is dropped by the system-code filter in
    ''' LoadInternal.
    ''' </summary>
    Protected Shared Function LoadSystemTemplate(systemCode As String) As DocumentTemplate
        If String.IsNullOrEmpty(systemCode) Then Return Nothing
        Using sqlConn As SqlClient.SqlConnection = Connectivity.GetSqlConnection()
            sqlConn.Open()
            Return LoadInternal(systemCode, sqlConn).FirstOrDefault
        End Using
    End Function
    ''' <summary>
    ''' Maps each column to a setter. Most go through public setters, so trimming and validation run
    ''' during load, while the ID, system code and linked meeting ID are written straight to fields.
    ''' The concrete subclass is chosen earlier, by DocumentTemplateSqlLoadBuilder.
    ''' </summary>
    Protected Shared Function GetLoadBuilder() As DocumentTemplateSqlLoadBuilder
        Dim loadBuilder As New DocumentTemplateSqlLoadBuilder()
        ' The document type index is read once per builder. Every row's Type is then looked up in
        ' it.
        Dim documentTypesRegister As Concurrent.ConcurrentDictionary(Of Guid, DocumentType) = DocumentType.AllDocumentTypes.GuidIndex
        loadBuilder.SqlTable = DOCUMENT_TEMPLATE_DATABASE_TABLE
        loadBuilder.AddMethod(Of Guid)(Sub(dt, valueFromDatabase) dt.m_TemplateID = valueFromDatabase, DocumentTemplate.TemplateIDDescriptor)
        loadBuilder.AddProperty(Of String, DocumentTemplate)(Sub(dt, valueFromDatabase) dt.Description = valueFromDatabase)
        loadBuilder.AddProperty(Of String, DocumentTemplate)(Sub(dt, valueFromDatabase) dt.Summary = valueFromDatabase)

        loadBuilder.AddProperty(Of String, DocumentTemplate)(Sub(dt, valueFromDatabase) dt.TemplatePath = valueFromDatabase)
        loadBuilder.AddProperty(Of Boolean, DocumentTemplate)(Sub(dt, valueFromDatabase) dt.SaveToJob = valueFromDatabase)
        loadBuilder.AddProperty(Of Boolean, DocumentTemplate)(Sub(dt, valueFromDatabase) dt.SaveToJobVariation = valueFromDatabase)
        loadBuilder.AddProperty(Of Boolean, DocumentTemplate)(Sub(dt, valueFromDatabase) dt.SaveToServiceProvider = valueFromDatabase)
        loadBuilder.AddProperty(Of String, DocumentTemplate)(Sub(dt, valueFromDatabase) dt.Password = valueFromDatabase)

        loadBuilder.AddProperty(Of Boolean, DocumentTemplate)(Sub(dt, valueFromDatabase) dt.DefaultDescription = valueFromDatabase)
        loadBuilder.AddProperty(Of Boolean, DocumentTemplate)(Sub(dt, valueFromDatabase) dt.DefaultAvailableOffline = valueFromDatabase)

        ' The dictionary indexer throws KeyNotFoundException when a stored type ID is not in the
        ' register. Every loaded type ID must therefore belong to a known document type.
        loadBuilder.AddProperty(Of Guid, DocumentTemplate)(Sub(dt, valueFromDatabase) dt.Type = documentTypesRegister(valueFromDatabase))
        loadBuilder.AddProperty(Of Boolean, DocumentTemplate)(Sub(dt, valueFromDatabase) dt.GenerateAsPdf = valueFromDatabase)
        loadBuilder.AddProperty(Of Boolean, DocumentTemplate)(Sub(dt, valueFromDatabase) dt.Active = valueFromDatabase)
        ' The stored integer is cast straight to the enum, so 0 loads as AlwaysOpen.
        loadBuilder.AddProperty(Of Integer, DocumentTemplate)(Sub(dt, valueFromDatabase) dt.DisplayGeneratedDocumentOption = CType(valueFromDatabase, DisplayGeneratedDocumentOptionEnum))

        loadBuilder.AddProperty(Of Boolean, DocumentTemplate)(Sub(dt, valueFromDatabase) dt.SaveToContactWorkflow = valueFromDatabase)
        loadBuilder.AddProperty(Of Boolean, DocumentTemplate)(Sub(dt, valueFromDatabase) dt.SaveToContact = valueFromDatabase)
        loadBuilder.AddProperty(Of Boolean, DocumentTemplate)(Sub(dt, valueFromDatabase) dt.SendToClientPortal = valueFromDatabase)
        loadBuilder.AddProperty(Of Boolean, DocumentTemplate)(Sub(dt, valueFromDatabase) dt.SaveToContactWorkflow = valueFromDatabase)
        loadBuilder.AddProperty(Of Boolean, DocumentTemplate)(Sub(dt, valueFromDatabase) dt.SaveToContact = valueFromDatabase)
        loadBuilder.AddProperty(Of Boolean, DocumentTemplate)(Sub(dt, valueFromDatabase) dt.OutlookTemplateShouldGenerateMeetingItem = valueFromDatabase)

        loadBuilder.AddProperty(Of String, DocumentTemplate)(Sub(dt, valueFromDatabase) dt.StandardToRecipients = valueFromDatabase)
        loadBuilder.AddProperty(Of String, DocumentTemplate)(Sub(dt, valueFromDatabase) dt.StandardCCRecipients = valueFromDatabase)
        loadBuilder.AddProperty(Of String, DocumentTemplate)(Sub(dt, valueFromDatabase) dt.StandardBCCRecipients = valueFromDatabase)
        loadBuilder.AddProperty(Of String, DocumentTemplate)(Sub(dt, valueFromDatabase) dt.LastUpdatedBy = valueFromDatabase)
        ' Stored times are UTC, and both audit times are converted to local time on load.
        loadBuilder.AddProperty(Of DateTime, DocumentTemplate)(Sub(dt, valueFromDatabase) dt.LastUpdatedOn = valueFromDatabase.ToLocalTime)
        loadBuilder.AddProperty(Of String, DocumentTemplate)(Sub(dt, valueFromDatabase) dt.LastGeneratedBy = valueFromDatabase)
        loadBuilder.AddMethod(Of DateTime?)(Sub(dt, valueFromDatabase) dt.LastGeneratedOn = If(valueFromDatabase.HasValue, valueFromDatabase.Value.ToLocalTime(), New DateTime?), LastGeneratedOnDescriptor)
        loadBuilder.AddMethod(Of Guid?)(Sub(dt, valueFromDatabase) dt.m_OutlookTemplateLinkedMeetingItemID = valueFromDatabase, OutlookTemplateLinkedMailItemDescriptor)
        ' A null column leaves OutlookTemplateType empty, and an integer is cast to the item type.
        ' The base property ignores the value, so only subclasses keep it.
        loadBuilder.AddMethod(Of Integer?)(Sub(dt, valueFromDatabase) dt.OutlookTemplateType = If(valueFromDatabase.HasValue, CType(valueFromDatabase.Value, SupportedOutlookItemTypesEnum), New SupportedOutlookItemTypesEnum?), OutlookTemplateTypeDescriptor)
        loadBuilder.AddMethod(Of String)(Sub(dt, valueFromDatabase) dt.m_SystemCode = valueFromDatabase, SystemCodeDescriptor, String.Empty)
        Return loadBuilder.GetSelf
    End Function

    Protected Shared Function LoadInternal(ByVal databaseConnection As SqlClient.SqlConnection, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing, Optional ByVal loadBuilder As DocumentTemplateSqlLoadBuilder = Nothing) As BusinessEntityCollection(Of DocumentTemplate)
        ' Callers with a filter pass their own builder. Otherwise an unfiltered builder loads
        ' every template row.
        Dim theLoadBuilder As DocumentTemplateSqlLoadBuilder = If(loadBuilder, GetLoadBuilder())
        Dim loadedDocumentTemplates As New BusinessEntityCollection(Of DocumentTemplate)
        theLoadBuilder.Load(databaseConnection, sqlTrans)
        ' Rows with these two system codes are never returned by any Load or LoadSystemTemplate
        ' call, because every load path goes through this filter.
        theLoadBuilder.LoadedItems.ForEach(Sub(_LoadedDocumentTemplate) If Not String.Equals(_LoadedDocumentTemplate.SystemCode, "NonClaimableDelay") And
                                               Not String.Equals(_LoadedDocumentTemplate.SystemCode, "NonClaimableDelayCorrespondence") Then loadedDocumentTemplates.AddFromDataBase(_LoadedDocumentTemplate))
        Return loadedDocumentTemplates
    End Function

    Protected Shared Function LoadInternal(ByVal filterSystemCode As String, ByVal databaseConnection As SqlClient.SqlConnection) As BusinessEntityCollection(Of DocumentTemplate)
        Dim loadBuilder As DocumentTemplateSqlLoadBuilder = GetLoadBuilder()
        ' Filters on the system code column, so at most the templates sharing that code are
        ' returned.
        loadBuilder.WhereBuilder.Where(SystemCodeDescriptor.DatabaseColumnName, Op.Equals, filterSystemCode)
        Return LoadInternal(databaseConnection, loadBuilder:=loadBuilder.GetSelf)
    End Function

    Public Shared Function Load(ByVal filterID As Guid, ByVal sqlConn As SqlClient.SqlConnection, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As DocumentTemplate
        Dim loadBuilder As DocumentTemplateSqlLoadBuilder = DocumentTemplate.GetLoadBuilder()
        ' The ID is compared as its string form. The result is Nothing when no row matches.
        loadBuilder.WhereBuilder.Where(DocumentTemplate.TemplateIDDescriptor.DatabaseColumnName, Op.Equals, filterID.ToString)
        Return LoadInternal(sqlConn, sqlTrans, loadBuilder:=loadBuilder.GetSelf).FirstOrDefault
    End Function

#End Region

#Region "Validate"
    Public Overrides Sub Validate()
        ' Re-runs the same checks the setters run, so a template whose values were never set
        ' through its setters is validated too.
        MyBase.Validate()
        Me.ValidateDocumentType()
        MyBase.ValidateStringProperty(SummaryDescriptor, Me.m_Summary)
        MyBase.ValidateStringProperty(PasswordDescriptor, Me.m_Password)
        MyBase.ValidateStringProperty(DescriptionDescriptor, Me.m_Description)
        MyBase.ValidateStringProperty(TemplatePathDescriptor, Me.m_TemplatePath)

        ' Checks every StandardRecipientTypeEnum value, so To, CC and BCC are all validated.
        System.Enum.GetValues(GetType(DocumentTemplate.StandardRecipientTypeEnum)).OfType(Of DocumentTemplate.StandardRecipientTypeEnum)().ToList().ForEach(
            Sub(e As DocumentTemplate.StandardRecipientTypeEnum)
                Me.ValidateStandardRecipientProperty(e)
            End Sub)

    End Sub
    Private Sub ValidateDocumentType()
        ' A Nothing message clears any earlier type error, so choosing a type removes the "Must
        ' select a Document Type." message.
        MyBase.SetError(DocumentTemplate.TypeDescriptor, If(Me.Type Is Nothing, "Must select a Document Type.", Nothing))
        OnPropertyChanged(DocumentTemplate.TypeDescriptor)
    End Sub

    Private Sub ValidateStandardRecipientProperty(ByVal recipientType As StandardRecipientTypeEnum)
        Dim recipientTypeDescriptor As BusinessEntityPropertyDescriptor
        Select Case recipientType
            Case DocumentTemplate.StandardRecipientTypeEnum.To : recipientTypeDescriptor = DocumentTemplate.StandardToRecipientsDescriptor
            Case DocumentTemplate.StandardRecipientTypeEnum.CC : recipientTypeDescriptor = DocumentTemplate.StandardCCRecipientsDescriptor
            Case DocumentTemplate.StandardRecipientTypeEnum.BCC : recipientTypeDescriptor = DocumentTemplate.StandardBCCRecipientsDescriptor
            Case Else : Throw New NotImplementedException("Recipient Type """ & recipientType & """ not implemented.")
        End Select

        Me.ValidateStringProperty(recipientTypeDescriptor, GetStandardEmailRecipientString(recipientType))
        ' Only the static part, with bookmarks removed, is checked as a ';'-separated list of
        ' email addresses.
        Me.ValidateMultipleEmailProperty(recipientTypeDescriptor, GetStandardStaticRecipients(recipientType), ";"c, BusinessEntityBase.EmailValidationRuleEnum.MultipleEmailAddresses)

        'does the rest of validation if there are no errors for the main Standard To Recipients property.
        If Not HasError(recipientTypeDescriptor) Then
            ' Each bracketed token must match a known recipient bookmark string exactly. Unmatched
            ' tokens are listed in quotes, for example: Unrecognised Default Contact Bookmark(s);
            ' "[Foo]".
            Dim dynamicStaticRecipients As IEnumerable(Of String) = GetDynamicStaticRecipients(recipientType)
            If Not dynamicStaticRecipients.IsNullOrEmpty() Then
                'validate Dynamic Static Recipients are valid bookmarks.
                Dim allBookmarkStrings As New HashSet(Of String)(OutlookDocumentTemplateRecipientBookmark.Load().Select(Function(o) o.BookmarkString))
                'if there is any difference between our Dynamic Static and all of the bookmarks this results in an Invalid Recipient
                'we find any that are not in the All Bookmark string and log.
                Dim invalidBookmark As IEnumerable(Of String) = dynamicStaticRecipients.Where(Function(dsr) Not allBookmarkStrings.Contains(dsr))
                If invalidBookmark.Any Then SetError(recipientTypeDescriptor, "Unrecognised Default Contact Bookmark(s); " & String.Join(", ", invalidBookmark.Select(Function(nmd) """" & nmd & """")))

            End If
        End If
    End Sub

#End Region
#End Region

#Region "Override Functions"
    Protected Overloads Shared Function IsPropertyUsedInClass(ByVal propertyDescriptor As BusinessEntityPropertyDescriptor, ByVal intent As IsPropertyUsedIntentEnum) As Boolean
        ' The last-updated audit fields always count as used by this class. Any other descriptor
        ' is decided by the base class.
        If propertyDescriptor Is OnSiteBusinessEntityBaseWithSavePattern.LastUpdatedByDescriptor Then Return True
        If propertyDescriptor Is OnSiteBusinessEntityBaseWithSavePattern.LastUpdatedOnDescriptor Then Return True
        Return OnSiteBusinessEntityBaseWithSavePattern.IsPropertyUsedInClass(propertyDescriptor, intent)
    End Function

    ''' <summary>
    ''' Checked in order: base rules, then offline (only View allowed), then Delete (refused for
    ''' system templates), then Update. Delete is tested before Update, so a request carrying both
    ''' flags is decided by the Delete rule alone.
    ''' </summary>
    Protected Overrides Function IsBusinessRuleCompliant(ByVal permissionAssister As PermissionAssister) As Boolean
        If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then
            Return False
        ElseIf Not permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.View) AndAlso Connectivity.IsOffline() Then
            Return False
        ElseIf permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Delete) Then
            Return Not Me.IsSystemTemplate
        ElseIf permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Update) Then
            ' A system template's Active flag cannot be changed. Other updates to it are allowed.
            If String.Equals(permissionAssister.Name, DocumentTemplate.ActiveDescriptor.Name) Then Return Not Me.IsSystemTemplate
            ' The linked meeting template can be edited only when the item type is MailItem. With
            ' no item type, or AppointmentItem, the update is refused.
            If String.Equals(DocumentTemplate.OutlookTemplateLinkedMailItemDescriptor.Name, permissionAssister.Name) And If(Not Me.OutlookTemplateType.HasValue, True, Me.OutlookTemplateType.Value = DocumentTemplate.SupportedOutlookItemTypesEnum.AppointmentItem) Then Return False
        End If
        'always just act by default
        Return True
    End Function

    ''' <summary>
    ''' Retrieves instance of PermissionRetriever method applicable to the DocumentTemplate (DocumentTemplatePermissionRetriever class).
    ''' DocumentTemplate has its View permission inherited from the DocumentType.
    ''' </summary>
    Protected Overrides Function GetNewPermissionRetriever() As PermissionRetriever
        ' Returns the nested retriever: View follows the document type, and create, edit, copy and
        ' delete use the document-option permission codes.
        Return New DocumentTemplatePermissionRetriever
    End Function

#End Region

#Region "Options And Or Addin "
    ''' <summary>
    ''' Returns the shared instance of the DocumentTemplate Options. ( GeneralOptions class)
    ''' </summary>
    Public Shared Function Options() As GeneralOptions
        ' Options is a Shared function, so this Static local gives one GeneralOptions object for
        ' the whole application domain.
        Static retOptions As New GeneralOptions
        Return retOptions
    End Function

    'GeneralOptions class of DocumentTemplate.
    Public Class GeneralOptions : Inherits OnSiteBusinessEntityBase.OnSiteBusinessEntityBaseOptions
        Protected Friend Sub New()
        End Sub
        Public ReadOnly Property DefaultDisplayGeneratedDocumentOption() As DisplayGeneratedDocumentOptionEnum
            Get
                ' Read again on every access. A missing integer gives 0, which is AlwaysOpen.
                Return CType(GetCode(DomainEnum.DocumentOptions, DocumentOptionsDomainCodesEnum.DefaultGeneratedDocumentDisplay).Integer1.GetValueOrDefault(), DisplayGeneratedDocumentOptionEnum)
            End Get
        End Property
    End Class


#End Region

#Region "Exceptions"

    Public Class DocumentTemplateNotFoundException : Inherits Exception
        Private m_DocumentTemplate As DocumentTemplate

        Public Sub New(ByVal location As String, ByVal documentTemplate As DocumentTemplate)
            ' The message reads TemplateFullPath, so it shows the resolved path that was checked,
            ' not just the stored relative path.
            MyBase.New(location & ": Document Template """ & documentTemplate.Description & """ cannot be found at " & documentTemplate.TemplateFullPath)
            Me.m_DocumentTemplate = documentTemplate
        End Sub

        Public ReadOnly Property DocumentTemplate As DocumentTemplate
            Get
                Return Me.m_DocumentTemplate
            End Get
        End Property
    End Class

#End Region

#Region "DocumentTemplate Classes"


#Region "DocumentTemplateSqlLoadBuilder"
    ''' <summary>
    ''' Set a extra field that obatains the system code in order to build the appropiate document template subclass
    ''' </summary>
    Protected Class DocumentTemplateSqlLoadBuilder : Inherits SqlLoadBuilder(Of DocumentTemplate)

        ''' <summary>
        ''' The column positions are found on the first record and reused for the rest, since every
        ''' row of one result has the same columns.
        ''' </summary>
        Private m_SustemCodeOrdinal As Integer?
        Private m_FilePathOrdinal As Integer?
        Protected Overrides Function GetNewBusinessEntity(loadedData As IDataRecord) As DocumentTemplate
            If Not Me.m_SustemCodeOrdinal.HasValue Then
                Me.m_SustemCodeOrdinal = loadedData.GetOrdinal(SystemCodeDescriptor.DatabaseColumnName)
            End If
            If Not Me.m_FilePathOrdinal.HasValue Then
                Me.m_FilePathOrdinal = loadedData.GetOrdinal(TemplatePathDescriptor.DatabaseColumnName)
            End If

            ' A null system code is treated as empty, so the row gets a non-system subclass.
            Dim systemCode As String = If(loadedData.IsDBNull(Me.m_SustemCodeOrdinal.Value), String.Empty, loadedData.GetString(Me.m_SustemCodeOrdinal.Value))
            ' The subclass is chosen from the raw path value before any property is set. The
            ' property setters the builder registers then fill it in.
            Return GetNewDocumentTemplateInstance(loadedData.GetValue(Me.m_FilePathOrdinal.Value), systemCode)
        End Function
    End Class
#End Region

#Region "DocumentTemplatePermissionRetriever"
    ''' <summary>
    ''' Retrieves the View and Access Permission.
    ''' PermissionRetriever for DocumentType is set using permission code 252 for documentoptions
    ''' </summary>
    Private Class DocumentTemplatePermissionRetriever : Inherits PermissionRetriever(Of DocumentTemplate)
        Protected Overrides Function GetViewPermissionId(businessEntity As DocumentTemplate, permissionAssister As PermissionAssister) As String
            ' A template with no document type has no View permission ID.
            If businessEntity.Type Is Nothing Then Return Nothing
            ' View permission is whatever the document type's own retriever returns for View.
            Return BusinessEntityBase.GetPermissionRetriever(businessEntity.Type).GetPermissionId(businessEntity.Type, PermissionRequestEnum.View, permissionAssister)
        End Function
        Protected Overrides Function GetAccessPermissionId(businessEntity As DocumentTemplate, permissionAssister As MethodPermissionAssister) As String
            ' Copying needs the DocumentOptions permission. Other methods use the base rule.
            If String.Equals(permissionAssister.Name, COPY_METHOD_NAME) Then Return PermissionCodeEnum.DocumentOptions.ToString
            Return MyBase.GetAccessPermissionId(businessEntity, permissionAssister)
        End Function

        Protected Overrides Function GetCreatePermissionId(businessEntity As DocumentTemplate, permissionAssister As PermissionAssister) As String
            Return PermissionCodeEnum.DocumentOptions.ToString
        End Function

        Protected Overrides Function GetEditPermissionId(businessEntity As DocumentTemplate, permissionAssister As PermissionAssister) As String
            Return PermissionCodeEnum.DocumentOptions.ToString
        End Function
        Protected Overrides Function GetDeletePermissionId(businessEntity As DocumentTemplate, permissionAssister As PermissionAssister) As String
            ' Deleting uses its own permission code, separate from create and edit.
            Return PermissionCodeEnum.DocumentOptionsDelete.ToString
        End Function

    End Class
#End Region
#End Region

#Region "Sort Comparer"

#End Region
#End Region

End Class
