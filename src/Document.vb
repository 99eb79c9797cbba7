Imports System.Collections.Concurrent
Imports System.Data.SqlClient
Imports FenvoRix.Foundation

''' <summary>
''' A business entity for which isn't just used on a tablet.
''' </summary>
''' <remarks></remarks>
Partial Public Class Document
  Inherits OnSiteBusinessEntityBase
  Implements IPrimaryKey(Of Guid)
  Implements OfflineSyncLog.IOfflineSynchronisable

  ''' <summary>
  ''' Filter string for file dialogs: label and pattern pairs separated by "|", with "All files"
  ''' first.
  ''' </summary>
  Public Const FILE_DIALOG_FILTER As String = "All files (*.*)|*.*|" & _
                                              "Image Files(*.BMP;*.JPG;*.JPEG;*.GIF;*.PNG;*.TIF;*.TIFF)|*.BMP;*.JPG;*.JPEG;*.GIF;*.PNG;*.TIF;*.TIFF|" & _
                                              "Text Documents (*.DOC;*.DOCX;*.TXT;*.RTF)|*.DOC;*.DOCX;*.TXT;*.RTF|" & _
                                              "PDF Files (*.PDF)|*.PDF|" & _
                                              "CAD Files (*.DWF;*.DWG;*.DXF;*.3DS)|*.DWF;*.DWG;*.DXF;*.3DS|" & _
                                              "Excel Documents (*.XLS;*.XLSX)|*.XLS;*.XLSX"

  ''' <summary>
  ''' Every Shared ReadOnly descriptor must be assigned here, since a shared read-only field can
  ''' only be set in the shared constructor. Each lambda names the property that the descriptor
  ''' stands for.
  ''' </summary>
  Shared Sub New()
    DocumentIDDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Document, Guid)(Function(x) x.DocumentID)
    AvailableOfflineDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Document, Boolean)(Function(x) x.AvailableOffline)
    PathDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Document, String)(Function(x) x.Path)
    FileNameDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Document, String)(Function(x) x.FileName)
    FileExtensionDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Document, String)(Function(x) x.FileExtension)
    FullPathDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Document, String)(Function(x) x.FullPath)
    DescriptionDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Document, String)(Function(x) x.Description)
    DocumentTypeDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Document, DocumentType)(Function(x) x.DocumentType())
    DocumentTypeDescriptionDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Document, String)(Function(x) x.DocumentTypeDescription)
    SendToClientDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Document, Boolean)(Function(x) x.SendToClient)
    SendToServiceProviderDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Document, Boolean)(Function(x) x.SendToServiceProvider)
    CreationTimeDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Document, Date)(Function(x) x.CreationTime)
    CreatedByDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Document, String)(Function(x) x.CreatedBy)
    VersionDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Document, Integer)(Function(x) x.Version)
    FileLastAccessedDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Document, Date)(Function(x) x.FileLastAccessed)
    FileLastAccessedByDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Document, String)(Function(x) x.FileLastAccessedBy)
    FileApplicableCreationTimeDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Document, DateTime?)(Function(x) x.FileApplicableCreationTime)
    FileLastWriteTimeUtcCacheDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Document, DateTime?)(Function(x) x.FileLastWriteTimeUtcCache)
    NoteDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Document, String)(Function(x) x.Note)
    PreviousVersionsDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Document, BusinessEntityCollection(Of DocumentHistoricFile))(Function(x) x.PreviousVersions())
    FileExistsDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Document, Boolean)(Function(x) x.FileExists)
    SourceFullPathDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Document, String)(Function(x) x.SourceFullPath)
    IsSynchronisedWithClientPortalDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Document, Boolean)(Function(d) d.IsSynchronisedWithClientPortal)
    OpenLinkedFileDescriptor = New BusinessEntityMethodDescriptor("OpenLinkedFile")
  End Sub

  Public Sub New()
    MyBase.New
  End Sub

#Region " Property Values "

  ''' <summary>
  ''' SaveDeleted sets this flag when no record still uses this Path. EndSaveEntityInternal then
  ''' deletes the managed file and clears the flag, so the file is not removed while the save is
  ''' still running.
  ''' </summary>
  Private m_SafeToDeleteFile As Boolean = False

#Region " Data Key "

  ''' <summary>
  ''' Building the key reads DocumentID, which for a new document also fixes its generated GUID.
  ''' </summary>
  Protected Overrides Function GetNewDataKey() As DataKey
    Dim dataKey As New DataKey(Of Guid)
    dataKey.Element1 = dataKey.GetNewElement(DocumentIDDescriptor, Me.DocumentID)
    Return dataKey
  End Function

#End Region

#Region " DocumentID "

  ''' <summary>
  ''' The main table for document rows. The tables below link documents to their owners, and
  ''' DocumentReferenceTables lists them for IsUsed.
  ''' </summary>
  Public Const DOCUMENT_DATABASE_TABLE As String = "Documents"

  Public Const CLIENT_DOCUMENT_DATABASE_TABLE As String = "ClientDocument"
  Public Const CLIENT_WORKFLOW_DOCUMENT_DATABASE_TABLE As String = "ClientWorkflowDocument"
  Public Const PERSON_DOCUMENT_DATABASE_TABLE As String = "PersonDocument"
  Public Const PERSON_WORKFLOW_DOCUMENT_DATABASE_TABLE As String = "PersonWorkflowDocument"
  Public Const JOB_DATABUILD_ORDER_DOCUMENT_DATABASE_TABLE As String = "JobDatabuildOrderDocument"
  Public Const JOB_DOCUMENT_DATABASE_TABLE As String = "JobDocument"
  Public Const JOB_ORDER_DOCUMENT_DATABASE_TABLE As String = "JobOrderDocument"
  Public Const JOB_VARIATION_DOCUMENT_DATABASE_TABLE As String = "JobVariationDocument"
  Public Const MESSAGE_DOCUMENT_DATABASE_TABLE As String = "MessageDocument"
  Public Const SERVICE_PROVIDER_DOCUMENT_DATABASE_TABLE As String = "ServiceProviderDocument"
  Public Const SERVICE_DOCUMENT_DATABASE_TABLE As String = "ServiceDocument"
  Public Const INSPECTION_DEFECT_DOCUMENT_DATABASE_TABLE As String = "InspectionDefectDocument"
  Public Const INSPECTION_QUESTION_DOCUMENT_DATABASE_TABLE As String = "InspectionQuestionDocument"
  Public Const INSPECTION_ANSWER_DOCUMENT_DATABASE_TABLE As String = "InspectionAnswerDocument"

  ''' <summary>
  ''' Sequence names that GenerateNextDocumentDirectoryNumber uses to number the owners' document
  ''' directories.
  ''' </summary>
  Public Const CLIENT_DOCUMENT_DIRECTORY_NUMBER_DATABASE_SEQUENCE As String = "ClientDocumentDirectoryNumber"
  Public Const PERSON_DOCUMENT_DIRECTORY_NUMBER_DATABASE_SEQUENCE As String = "PersonDocumentDirectoryNumber"
  Public Const JOB_DOCUMENT_DIRECTORY_NUMBER_DATABASE_SEQUENCE As String = "JobDocumentDirectoryNumber"
  Public Const SERVICE_PROVIDER_DOCUMENT_DIRECTORY_NUMBER_DATABASE_SEQUENCE As String = "ServiceProviderDocumentDirectoryNumber"
  Public Const SERVICE_DOCUMENT_DIRECTORY_NUMBER_DATABASE_SEQUENCE As String = "ServiceDocumentDirectoryNumber"
  Public Const INSPECTION_QUESTION_DOCUMENT_DIRECTORY_NUMBER_DATABASE_SEQUENCE As String = "InspectionQuestionDocumentDirectoryNumber"

  Public Shared ReadOnly DocumentIDDescriptor As BusinessEntityPropertyDescriptor
  Private m_DocumentID As Guid?

  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
  Public Overridable ReadOnly Property DocumentID As Guid
    <DebuggerStepThrough()>
    Get
      ' The ID is fixed on its first read. It comes from the data key when one is initialised,
      ' otherwise it is a new GUID. Once set, it no longer follows later changes to the data key.
      If Not m_DocumentID.HasValue Then
        m_DocumentID = If(IsDataKeyInitialised, GetDataKey(Of Guid).Element1.Value, Guid.NewGuid)
      End If
      Return m_DocumentID.Value
    End Get
  End Property

  Public Shared ReadOnly AvailableOfflineDescriptor As BusinessEntityPropertyDescriptor
  ''' <summary>
  ''' New documents are available offline unless this is cleared.
  ''' </summary>
  Private m_AvailableOffline As Boolean = True
  <BusinessEntityPropertyDescriptor(SqlDbType.Bit, EditableOffline:=True)>
  Public Overridable Property AvailableOffline As Boolean
    <DebuggerStepThrough()>
    Get
      Return m_AvailableOffline
    End Get
    Set(ByVal value As Boolean)
      If Not Equals(value, m_AvailableOffline) Then
        m_AvailableOffline = value
        OnPropertyChanged(AvailableOfflineDescriptor)
      End If
    End Set
  End Property

  Public Shared ReadOnly PathDescriptor As BusinessEntityPropertyDescriptor
  Private m_Path As String = String.Empty
  ''' <summary>
  ''' Stored in the DocumentPath column. It is relative to the files working directory and is the
  ''' basis of FileName, FileExtension and FullPath.
  ''' </summary>
  <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, DatabaseColumnName:="DocumentPath", MaxLength:=250, EditableOffline:=True)>
  Public Overridable Property Path As String
    <DebuggerStepThrough()>
    Get
      Return m_Path
    End Get
    Set(ByVal value As String)
      ' FileName, FileExtension and FullPath are computed from Path, so they are announced as
      ' changed along with it.
      If Not String.Equals(value, m_Path) Then
        m_Path = value

        ValidateStringProperty(PathDescriptor, m_Path)
        OnPropertyChanged(PathDescriptor)
        OnPropertyChanged(FileNameDescriptor)
        OnPropertyChanged(FileExtensionDescriptor)
        OnPropertyChanged(FullPathDescriptor)
      End If
    End Set
  End Property

  ''' <summary>
  ''' The descriptor for <see cref="FileName">FileName</see>
  ''' </summary>
  ''' <remarks></remarks>
  Public Shared ReadOnly FileNameDescriptor As BusinessEntityPropertyDescriptor

  ''' <summary>
  ''' The name (including file extension) of the file that this document represents.
  ''' </summary>
  ''' <value>A String</value>
  ''' <returns>A String</returns>
  ''' <remarks>Calculated from <see cref="Path"></see></remarks>
  <BusinessEntityPropertyDescriptor>
  Public Overridable ReadOnly Property FileName As String
    <DebuggerStepThrough()>
    Get
      ' An empty Path gives an empty name rather than an exception.
      Return IO.Path.GetFileName(Me.Path)
    End Get
  End Property

  ''' <summary>
  ''' The descriptor for <see cref="FileExtension">FileExtension</see>
  ''' </summary>
  ''' <remarks></remarks>
  Public Shared ReadOnly FileExtensionDescriptor As BusinessEntityPropertyDescriptor

  ''' <summary>
  ''' The file extension of the file that this document represents.
  ''' </summary>
  ''' <value>A String</value>
  ''' <returns>A String</returns>
  ''' <remarks>Calculated from <see cref="Path"></see></remarks>
  <BusinessEntityPropertyDescriptor>
  Public Overridable ReadOnly Property FileExtension As String
    <DebuggerStepThrough()>
    Get
      Return IO.Path.GetExtension(Me.Path)
    End Get
  End Property

  ''' <summary>
  ''' The descriptor for <see cref="FullPath">FullPath</see>
  ''' </summary>
  ''' <remarks></remarks>
  Public Shared ReadOnly FullPathDescriptor As BusinessEntityPropertyDescriptor

  <BusinessEntityPropertyDescriptor()>
  Public Overridable ReadOnly Property FullPath As String
    <DebuggerStepThrough()>
    Get
      ' Both checks throw instead of returning Nothing, so code holding a document without a Path
      ' must not read this property.
      If String.IsNullOrWhiteSpace(Connectivity.GetFilesWorkingDirectory) Then
        Throw New InvalidOperationException("OnSiteBusinessEntityBase.Connectivity.FilesWorkingDirectory cannot be Nothing. Check OnSiteBusinessEntityBase.Connectivity has been initialised correctly.")
      ElseIf String.IsNullOrWhiteSpace(Path) Then
        Throw New InvalidOperationException("Path cannot be Nothing")
      Else
        ' Leading backslashes are trimmed because IO.Path.Combine returns the second argument
        ' unchanged when it is rooted, so a stored "\Docs\x.pdf" would otherwise ignore the
        ' working directory. "Docs\x.pdf" combined with W gives "W\Docs\x.pdf".
        Return IO.Path.Combine(Connectivity.GetFilesWorkingDirectory, Path.TrimStart("\"c))
      End If
    End Get
  End Property

  Public Shared ReadOnly DescriptionDescriptor As BusinessEntityPropertyDescriptor
  Private m_Description As String = String.Empty
  <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=150, EditableOffline:=True)>
  Public Overridable Property Description As String
    <DebuggerStepThrough()>
    Get
      Return m_Description
    End Get
    Set(ByVal value As String)
      ' The value is trimmed before the comparison, so "  Plan " and "Plan" count as the same
      ' value. Nothing and empty are kept as given.
      If Not String.IsNullOrEmpty(value) Then value = value.Trim
      If Not String.Equals(value, m_Description) Then
        m_Description = value

        ValidateStringProperty(DescriptionDescriptor, m_Description)
        OnPropertyChanged(DescriptionDescriptor)
      End If
    End Set
  End Property

  ''' <summary>
  ''' Wraps a failure while opening, copying or deleting a document's file, and keeps the kind of
  ''' operation and the document.
  ''' </summary>
  Public Class DocumentInteractionException
    Inherits Exception

    Public Enum InteractionTypeEnum As Integer
      OpeningFile
      DeletingProgramFile
      DeletingSourceFile
      CopyingSourceFileIntoProgram
      Other
    End Enum

    Public Sub New(ByVal interactionType As InteractionTypeEnum, ByVal document As Document)
      Me.New(interactionType, document, Nothing)
    End Sub

    Public Sub New(ByVal interactionType As InteractionTypeEnum, ByVal document As Document, ByVal innerException As Exception)
      ' The message reads document.Description, so a Nothing document throws here instead of
      ' building the exception.
      MyBase.New("Document """ & document.Description & """ failed doing " & interactionType.ToString().ToSpaceSeperatedPascalCaseString & ".", innerException)
      m_InteractionType = interactionType
      m_Document = document
    End Sub

    Public ReadOnly Property InteractionType As InteractionTypeEnum
      Get
        Return Me.m_InteractionType
      End Get
    End Property
    Private m_InteractionType As InteractionTypeEnum

    Public ReadOnly Property Document As Document
      Get
        Return Me.m_Document
      End Get
    End Property
    Private m_Document As Document

    Public ReadOnly Property HistoricDocument As DocumentHistoricFile
      Get
        Return m_HistoricDocument
      End Get
    End Property
    Private m_HistoricDocument As DocumentHistoricFile
  End Class

  ''' <summary>
  ''' The descriptor for <see cref="DocumentType">DocumentType</see>
  ''' </summary>
  ''' <remarks></remarks>
  Public Shared ReadOnly DocumentTypeDescriptor As BusinessEntityPropertyDescriptor
  Private m_DocumentType As DocumentType
  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="DocumentTypeID", EditableOffline:=True)>
  Public Overridable Property DocumentType(Optional ByVal raiseEvents As Boolean = True) As DocumentType
    <DebuggerStepThrough()>
    Get
      Return Me.m_DocumentType
    End Get
    Set(ByVal value As DocumentType)
      ' This is a reference comparison, so assigning an equal but distinct DocumentType instance
      ' still counts as a change.
      If value IsNot Me.m_DocumentType Then
        Me.m_DocumentType = value
        ' With raiseEvents False the change is still recorded but passed as Suppressed. The access
        ' stamping below happens either way.
        OnPropertyChanged(DocumentTypeDescriptor, If(raiseEvents, BusinessEntityBase.PropertyChangeBehaviourEnum.Normal, BusinessEntityBase.PropertyChangeBehaviourEnum.Suppressed))
        OnPropertyChanged(DocumentTypeDescriptionDescriptor, If(raiseEvents, BusinessEntityBase.PropertyChangeBehaviourEnum.Normal, BusinessEntityBase.PropertyChangeBehaviourEnum.Suppressed))

        ' Re-typing a document counts as an access only when the OnSitePremium gateway is enabled.
        ' Each stamp is skipped if that property is not accessible.
        If Options.EnabledGateways.Contains(GatewayApplicationEnum.OnSitePremium) Then
          If IsPropertyAccessible(FileLastAccessedDescriptor) Then FileLastAccessed = Date.Now
          If IsPropertyAccessible(FileLastAccessedByDescriptor) Then FileLastAccessedBy = User.CurrentlyLoggedInUser.FullName
        End If
      End If
    End Set
  End Property

  ''' <summary>
  ''' The descriptor for <see cref="DocumentTypeDescription">DocumentTypeDescription</see>
  ''' </summary>
  ''' <remarks></remarks>
  Public Shared ReadOnly DocumentTypeDescriptionDescriptor As BusinessEntityPropertyDescriptor
  ''' <summary>
  ''' The description of the <see cref="DocumentType">DocumentType</see> of this Document.
  ''' </summary>
  <BusinessEntityPropertyDescriptor()>
  Public Overridable ReadOnly Property DocumentTypeDescription As String
    <DebuggerStepThrough()>
    Get
      ' A document without a type shows an empty description instead of throwing.
      If DocumentType Is Nothing Then
        Return String.Empty
      Else
        Return DocumentType.Description
      End If
    End Get
  End Property

  ''' <summary>
  ''' The descriptor for <see cref="SendToClient">SendToClient</see>
  ''' </summary>
  ''' <remarks></remarks>
  Public Shared ReadOnly SendToClientDescriptor As BusinessEntityPropertyDescriptor
  Private m_SendToClient As Boolean = True
  ''' <summary>
  ''' Stored in the SendToCustomer column.
  ''' </summary>
  <BusinessEntityPropertyDescriptor(SqlDbType.Bit, DatabaseColumnName:="SendToCustomer")>
  Public Overridable Property SendToClient As Boolean
    <DebuggerStepThrough()>
    Get
      Return m_SendToClient
    End Get
    Set(ByVal value As Boolean)
      If Not Equals(value, m_SendToClient) Then
        m_SendToClient = value
        OnPropertyChanged(SendToClientDescriptor)
      End If
    End Set
  End Property

  ''' <summary>
  ''' The descriptor for <see cref="SendToServiceProvider">SendToServiceProvider</see>
  ''' </summary>
  ''' <remarks></remarks>
  Public Shared ReadOnly SendToServiceProviderDescriptor As BusinessEntityPropertyDescriptor
  Private m_SendToServiceProvider As Boolean = True
  <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
  Public Overridable Property SendToServiceProvider As Boolean
    <DebuggerStepThrough()>
    Get
      Return m_SendToServiceProvider
    End Get
    Set(ByVal value As Boolean)
      If Not Equals(value, m_SendToServiceProvider) Then
        m_SendToServiceProvider = value
        OnPropertyChanged(SendToServiceProviderDescriptor)
      End If
    End Set
  End Property

  ''' <summary>
  ''' The date and time at which this Document is first added to OnSite.
  ''' </summary>
  ''' <remarks>By default, this is Date.Now. But coming from a 3G database, this is taken from when the Document is migrated.</remarks>
  Public Shared ReadOnly CreationTimeDescriptor As BusinessEntityPropertyDescriptor
  ''' <summary>
  ''' Defaults to the construction time. The loaders overwrite it, and BeginSaveEntityInternal
  ''' resets it when the file is copied in.
  ''' </summary>
  Private m_CreationTime As Date = Date.Now
  <BusinessEntityPropertyDescriptor(SqlDbType.DateTime, EditableOffline:=True)>
  Public Overridable Property CreationTime As Date
    <DebuggerStepThrough()>
    Get
      Return Me.m_CreationTime
    End Get
    Set(ByVal value As Date)
      If Not Date.Equals(value, m_CreationTime) Then
        m_CreationTime = value
        ValidateDateProperty(CreationTimeDescriptor, m_CreationTime)
        OnPropertyChanged(CreationTimeDescriptor)
      End If
    End Set
  End Property

  ''' <summary>
  ''' The full name of the <see cref="User">User</see> which created this <see cref="Document">Document</see>
  ''' </summary>
  ''' <remarks></remarks>
  Public Shared ReadOnly CreatedByDescriptor As BusinessEntityPropertyDescriptor

  ''' <summary>
  ''' The string username of the <see cref="User">User</see> which created this <see cref="Document">Document</see>
  ''' </summary>
  ''' <remarks>In 3G, the initial user is recorded on document creation. So the initial value for the CreatedBy field is set to
  ''' "System Generated" to indicate the fact - as documents are uploaded under the User UploadGateway - and the user creationd is not applicable.</remarks>
  <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=50)>
  Public Overridable Property CreatedBy() As String
    <DebuggerStepThrough()>
    Get
      Return m_CreatedBy
    End Get
    Set(ByVal Value As String)
      If Not String.IsNullOrEmpty(Value) Then Value = value.Trim
      ' After trimming, values longer than the column are cut rather than rejected. With MaxLength
      ' 50, a 60-character name keeps its first 50 characters. Nothing stays Nothing.
      If If(Value, String.Empty).Length > CreatedByDescriptor.MaxLength Then
        Value = Value.Substring(0, CreatedByDescriptor.MaxLength)
      End If
      If Not String.Equals(Value, m_CreatedBy) Then
        m_CreatedBy = Value
        ValidateStringProperty(CreatedByDescriptor, m_CreatedBy)
        OnPropertyChanged(CreatedByDescriptor)
      End If
    End Set
  End Property
  ''' <summary>
  ''' New documents keep this literal value until a user name is assigned, for example by
  ''' ReversionDocumentTo.
  ''' </summary>
  Private m_CreatedBy As String = "System Generated"

  Public ReadOnly Property Self As Document
    <DebuggerStepThrough()>
    Get
      Return Me
    End Get
  End Property

  ''' <summary>
  ''' The descriptor for <see cref="Version">Version</see>
  ''' </summary>
  ''' <remarks></remarks>
  Public Shared ReadOnly VersionDescriptor As BusinessEntityPropertyDescriptor

  ''' <summary>
  ''' The initial value of the <see cref="Version">Version</see> property of a Document.
  ''' </summary>
  ''' <remarks></remarks>
  Private Const DOCUMENT_VERSION_INITIAL_VALUE As Integer = 1

  ''' <summary>
  ''' The current version of the file. This should be incremented everytime the Path property is changed because
  ''' the path points to the location of a copy a new file to be associated with the existing Document object.
  ''' </summary>
  ''' <remarks></remarks>
  <BusinessEntityPropertyDescriptor(SqlDbType.Int, EditableOffline:=True)>
  Public Overridable Property Version As Integer
    <DebuggerStepThrough()>
    Get
      Return Me.m_Version
    End Get
    Set(ByVal value As Integer)
      If Not Object.Equals(value, m_Version) Then
        Me.m_Version = value
        ' Any value below 1 is stored as 1, so 0 or -3 read back as 1. Values from the loaders
        ' pass through this rule too.
        If Me.m_Version < DOCUMENT_VERSION_INITIAL_VALUE Then
          Me.m_Version = DOCUMENT_VERSION_INITIAL_VALUE
        End If
        OnPropertyChanged(VersionDescriptor)
      End If
    End Set
  End Property
  Private m_Version As Integer = DOCUMENT_VERSION_INITIAL_VALUE

  ''' <summary>
  ''' The date and time that this Document was last accessed.
  ''' </summary>
  ''' <remarks></remarks>
  Public Shared ReadOnly FileLastAccessedDescriptor As BusinessEntityPropertyDescriptor
  ''' <summary>
  ''' Defaults to the construction time, like CreationTime.
  ''' </summary>
  Private m_FileLastAccessed As Date = Date.Now
  ''' <summary>
  ''' A tracker to when the file was last accessed
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  <BusinessEntityPropertyDescriptor(SqlDbType.DateTime, EditableOffline:=True)>
  Public Overridable Property FileLastAccessed As Date
    <DebuggerStepThrough()>
    Get
      Return Me.m_FileLastAccessed
    End Get
    Set(ByVal Value As Date)
      If Not Date.Equals(Value, Me.m_FileLastAccessed) Then
        Me.m_FileLastAccessed = Value
        ValidateDateProperty(FileLastAccessedDescriptor, Me.m_FileLastAccessed)
        OnPropertyChanged(FileLastAccessedDescriptor)
      End If
    End Set
  End Property

  ''' <summary>
  ''' The user who last accessed this Document.
  ''' </summary>
  ''' <remarks></remarks>
  Public Shared ReadOnly FileLastAccessedByDescriptor As BusinessEntityPropertyDescriptor
  ''' <summary>
  ''' The user who last accessed this Document.
  ''' </summary>
  ''' <remarks></remarks>
  <BusinessEntityPropertyDescriptor(SqlDbType.VarChar, MaxLength:=50, EditableOffline:=True)>
  Public Overridable Property FileLastAccessedBy() As String
    <DebuggerStepThrough()>
    Get
      Return Me.m_FileLastAccessedBy
    End Get
    Set(ByVal Value As String)
      If Not String.IsNullOrEmpty(Value) Then Value = Value.Trim
      ' This follows the same trim-then-cut rule as CreatedBy, against this column's MaxLength of
      ' 50.
      If If(Value, String.Empty).Length > FileLastAccessedByDescriptor.MaxLength Then
        Value = Value.Substring(0, FileLastAccessedByDescriptor.MaxLength)
      End If
      If Not String.Equals(Value, Me.m_FileLastAccessedBy) Then
        Me.m_FileLastAccessedBy = Value
        ValidateStringProperty(FileLastAccessedByDescriptor, Me.m_FileLastAccessedBy)
        OnPropertyChanged(FileLastAccessedByDescriptor)
      End If
    End Set
  End Property
  Private m_FileLastAccessedBy As String = "System Generated"

  ''' <summary>
  ''' The apparent time that a file was first created.
  ''' </summary>
  ''' <remarks>Not all Outlook messages are treated as having been created upon their receipt. Therefore, messages should be granted an alternate, effective creation time.</remarks>
  <BusinessEntityPropertyDescriptor(System.Data.SqlDbType.DateTime, IsNullable:=True, EditableOffline:=True)>
  Public Property FileApplicableCreationTime() As Date?
    <DebuggerStepThrough()>
    Get
      Return m_FileApplicableCreationTime
    End Get
    Set(ByVal Value As Date?)
      If Not Nullable.Equals(Value, m_FileApplicableCreationTime) Then
        m_FileApplicableCreationTime = Value
        ' Unlike the other setters here, this change is raised as Suppressed.
        OnPropertyChanged(FileApplicableCreationTimeDescriptor, BusinessEntityBase.PropertyChangeBehaviourEnum.Suppressed)
      End If
    End Set
  End Property
  ''' <summary>
  ''' The descriptor for <see cref="FileApplicableCreationTime">FileApplicableCreationTime</see>
  ''' </summary>
  ''' <remarks></remarks>
  Public Shared ReadOnly FileApplicableCreationTimeDescriptor As BusinessEntityPropertyDescriptor
  Private m_FileApplicableCreationTime As Date?


  <BusinessEntityPropertyDescriptor(System.Data.SqlDbType.DateTime, IsNullable:=True, EditableOffline:=False)>
  Public Property FileLastWriteTimeUtcCache() As Date?
    <DebuggerStepThrough()>
    Get
      Return m_FileLastWriteTimeUtcCache
    End Get
    Private Set(ByVal Value As Date?)
      ' The setter is private, so only the loaders and CalculateFileLastWriteTimeUtcCache write
      ' this value. It is also not editable offline.
      If Not Nullable.Equals(Value, m_FileLastWriteTimeUtcCache) Then
        m_FileLastWriteTimeUtcCache = Value
        OnPropertyChanged(FileLastWriteTimeUtcCacheDescriptor)
      End If
    End Set
  End Property
  ''' <summary>
  ''' The descriptor for <see cref="FileLastWriteTimeUtcCache">FileLastWriteTimeUtcCache</see>
  ''' </summary>
  ''' <remarks></remarks>
  Public Shared ReadOnly FileLastWriteTimeUtcCacheDescriptor As BusinessEntityPropertyDescriptor
  Private m_FileLastWriteTimeUtcCache As Date?

  ''' <summary>
  ''' The descriptor for <see cref="Note">Note</see>
  ''' </summary>
  ''' <remarks></remarks>
  Public Shared ReadOnly NoteDescriptor As BusinessEntityPropertyDescriptor

  ''' <summary>
  ''' Any notes the user may wish to associate with the Document.
  ''' </summary>
  ''' <remarks>Sometimes, users need a little reminder as to what a document is.
  ''' Persons using the Client Portal will also be able to see this note, and discern what the document is, and using the note, possibly what changes have been made.</remarks>
  <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, IsNullable:=True, EditableOffline:=True, MaxLength:=250)>
  Public Property Note() As String
    <DebuggerStepThrough()>
    Get
      Return Me.m_Note
    End Get
    Set(ByVal Value As String)
      If Not String.IsNullOrEmpty(Value) Then Value = Value.Trim
      If Not String.Equals(Value, m_Note) Then
        Me.m_Note = Value
        ValidateStringProperty(NoteDescriptor, Me.m_Note)
        OnPropertyChanged(NoteDescriptor)
      End If
    End Set
  End Property
  Private m_Note As String

  ''' <summary>
  ''' The descriptor for <see cref="PreviousVersions">PreviousVersions</see>
  ''' </summary>
  ''' <remarks></remarks>
  Public Shared ReadOnly PreviousVersionsDescriptor As BusinessEntityPropertyDescriptor

  ''' <summary>
  ''' Gets a list of historic files which are associated with this Document.
  ''' </summary>
  ''' <remarks>Will lateload</remarks>
  <BusinessEntityPropertyDescriptor>
  Public Overridable ReadOnly Property PreviousVersions As BusinessEntityCollection(Of DocumentHistoricFile)
    Get
      ' The first read runs a database load. Use ArePreviousVersionsLoaded to test the state
      ' without loading.
      EnsurePreviousVersionsAreLateLoaded()
      Return m_PreviousVersions
    End Get
  End Property
  ''' <summary>
  ''' Nothing means the history has not been loaded yet, which differs from a loaded but empty
  ''' collection.
  ''' </summary>
  Private m_PreviousVersions As BusinessEntityCollection(Of DocumentHistoricFile) = Nothing

  Public Function ArePreviousVersionsLoaded() As Boolean
    Return m_PreviousVersions IsNot Nothing
  End Function

  Public ReadOnly Property PreferredFullFilePath As String
    Get
      ' A first-version document that has not been saved yet has no managed copy, because the copy
      ' is made in BeginSaveEntityInternal, so its source file is used. In every other state only
      ' the managed copy under Path is used.
      If Me.Version = DOCUMENT_VERSION_INITIAL_VALUE AndAlso Me.PersistenceState = IPersistenceState.PersistenceStateEnum.Created Then
        ' With no SourceFullPath this falls back to FullPath, which throws when Path is empty as
        ' well.
        Return If(Not String.IsNullOrEmpty(Me.SourceFullPath), Me.SourceFullPath, Me.FullPath)
      Else
        Return Me.FullPath
      End If
    End Get
  End Property

#End Region

#End Region

End Class
