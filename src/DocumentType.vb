' Models a document type as a persisted entity in a parent/child tree, and keeps every type in one
' shared collection that is loaded, cached and saved as a whole. The shared Load reads all
' DocumentType rows into s_AllDocumentTypes at most about once a second. It then links each type
' to its parent by key and adds it to that parent's ChildTypes. Property setters raise change
' notifications for the base class's persistence tracking. The shared Save writes deletions,
' inserts and updates, plus each type's revision-alert user and staff-group lists, in one
' transaction. Revision-alert settings also pick which job users get an alert message, and
' optionally an SMS, when a document of this type is added or reversioned.
Imports System.Linq.Expressions
Imports System.Text
Imports FenvoRix.Foundation

<DebuggerDisplay("Description = {Description}")>
Public Class DocumentType
  Inherits OnSiteBusinessEntityBase
  Implements IPrimaryKey(Of Guid)

  ''' <summary>
  ''' System codes matched against SystemCode to find the built-in email, extension-of-time and
  ''' message-attachment types. A type with any non-empty system code counts as a system type and is
  ''' always reported as in use.
  ''' </summary>
  Private Const EMAIL_SYSTEM_CODE As String = "Email"
  Private Const EXTENSION_OF_TIME_SYSTEM_CODE As String = "ExtensionOfTime"
  Private Const MESSAGE_ATTACHMENT_SYSTEM_CODE As String = "MessageAttachment"

  ''' <summary>
  ''' Decides for which document events AddNewDocumentMessageToJobIfRequired posts an alert. None
  ''' posts nothing, NewDocuments posts only when there is no previous version, and
  ''' ReversionedDocuments posts only when there is one. Both posts in either case. Values are
  ''' stored in an Int column and read back into this enum, so the numbers behind existing members
  ''' must stay fixed.
  ''' </summary>
  Public Enum NotificationTypeEnum
    <System.ComponentModel.Description("None")> None = 0
    <System.ComponentModel.Description("New Documents")> NewDocuments = 1
    <System.ComponentModel.Description("Reversioned Documents")> ReversionedDocuments = 2
    <System.ComponentModel.Description("Both New And Reversioned Documents")> BothNewAndReversionedDocuments = 3
  End Enum

#Region "MEMBERS / PROPERTIES / LOADS / SAVES"

  ''' <summary>
  ''' Table name shared by the loader, the insert and update builders and the DELETE statement in
  ''' SaveDeleted.
  ''' </summary>
  Public Const DOCUMENT_TYPE_DATABASE_TABLE As String = "DocumentType"

  ''' <summary>
  ''' Time of the last completed shared load; both Load overloads skip all work until one second has
  ''' passed since it. It starts at DateTime.MinValue, so the first load in a process always runs.
  ''' </summary>
  Private Shared s_LastLoadTime As DateTime

  ''' <summary>
  ''' Nullable so the key can be fixed lazily on first read; the loader writes it directly for rows
  ''' from the database.
  ''' </summary>
  Private m_TypeID As Guid?
  ''' <summary>
  ''' The shared descriptors name each property for change notifications, column mapping, validation
  ''' and the SQL builders used by Load, SaveCreated and SaveModified.
  ''' </summary>
  Public ReadOnly Shared TypeIDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DocumentType, Guid)(Function(dt) dt.TypeID)
  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, FriendlyName:="Document Type ID")>
  Public ReadOnly Property TypeID As Guid
    Get
      ' On first read the ID comes from the data key when one is initialised, otherwise a new Guid
      ' is made. The result is then cached, so later reads and GetNewDataKey always see the same
      ' value.
      If Not m_TypeID.HasValue Then m_TypeID = If(IsDataKeyInitialised(), GetDataKey(Of Guid).Element1.Value, Guid.NewGuid)
      Return m_TypeID.Value
    End Get
  End Property

  Private m_ParentType As DocumentType
  Public Shared ReadOnly ParentTypeDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DocumentType, DocumentType)(Function(dt) dt.ParentType)
  ''' <summary>
  ''' The column holds the parent's TypeID. Root types store NULL, because the save builders write
  ''' Guid.Empty as null.
  ''' </summary>
  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="ParentTypeID", FriendlyName:="Parent Type", IsNullable:=True)>
  Public Property ParentType As DocumentType
    <DebuggerStepThrough()> Get
      Return m_ParentType
    End Get
    Set(value As DocumentType)
      ' Compared through IDataKeySupport.Equivalent rather than by reference.
      ' ParentTypeDescription is derived from the parent, so its change is raised as well. Only
      ' this side of the link changes here: neither the old nor the new parent's ChildTypes list
      ' is updated.
      If Not IDataKeySupport.Equivalent(value, m_ParentType) Then
        m_ParentType = value
        OnPropertyChanged(ParentTypeDescriptor)
        OnPropertyChanged(ParentTypeDescriptionDescriptor)
      End If
    End Set
  End Property

  ''' <summary>
  ''' Read-only and set only by the loader; neither SaveCreated nor SaveModified writes it, so
  ''' system codes come only from the database.
  ''' </summary>
  Private m_SystemCode As String
  Public Shared ReadOnly SystemCodeDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DocumentType, String)(Function(dt) dt.SystemCode)
  <BusinessEntityPropertyDescriptor(SqlDbType.VarChar, IsNullable:=True)>
  Public ReadOnly Property SystemCode As String
    <DebuggerStepThrough()> Get
      Return m_SystemCode
    End Get
  End Property

  Private m_Description As String
  Public Shared ReadOnly DescriptionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DocumentType, String)(Function(dt) dt.Description)
  <BusinessEntityPropertyDescriptor(SqlDbType.VarChar, MaxLength:=100)>
  Public Property Description As String
    <DebuggerStepThrough()> Get
      Return m_Description
    End Get
    Set(value As String)
      ' The value is trimmed before it is compared, so " Plans " and "Plans" count as the same
      ' value. In VB, <> on strings treats Nothing and "" as equal, so switching between them
      ' raises no change.
      If Not String.IsNullOrEmpty(value) Then value = value.Trim
      If value <> m_Description Then
        ' The changing notice is raised before the field changes. Validation runs only after the
        ' new value is stored, so it checks the value now held against the descriptor's limits,
        ' such as MaxLength 100.
        OnPropertyChanging()
        m_Description = value
        ValidateStringProperty(DescriptionDescriptor, Description)
        OnPropertyChanged(DescriptionDescriptor)
      End If
    End Set
  End Property

  ''' <summary>
  ''' New types default to active; the loader overwrites this through the setter for stored rows.
  ''' </summary>
  Private m_Active As Boolean = True
  Public Shared ReadOnly ActiveDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DocumentType, Boolean)(Function(dt) dt.Active)
  <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
  Public Property Active As Boolean
    <DebuggerStepThrough()> Get
      Return m_Active
    End Get
    Set(value As Boolean)
      If value <> m_Active Then
        OnPropertyChanging()
        m_Active = value
        OnPropertyChanged(ActiveDescriptor)
      End If
    End Set
  End Property

  ''' <summary>
  ''' Defaults to True for new types, like Active.
  ''' </summary>
  Private m_DefaultAvailableOffline As Boolean = True
  Public Shared ReadOnly DefaultAvailableOfflineDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DocumentType, Boolean)(Function(dt) dt.DefaultAvailableOffline)
  <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
  Public Property DefaultAvailableOffline As Boolean
    <DebuggerStepThrough()> Get
      Return m_DefaultAvailableOffline
    End Get
    Set(value As Boolean)
      If value <> m_DefaultAvailableOffline Then
        OnPropertyChanging()
        m_DefaultAvailableOffline = value
        OnPropertyChanged(DefaultAvailableOfflineDescriptor)
      End If
    End Set
  End Property

  Private m_RelatedToWorkRelease As Boolean
  Public Shared ReadOnly RelatedToWorkReleaseDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DocumentType, Boolean)(Function(dt) dt.RelatedToWorkReleases)
  <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
  Public Property RelatedToWorkReleases As Boolean
    Get
      Return m_RelatedToWorkRelease
    End Get
    Set(value As Boolean)
      If value <> m_RelatedToWorkRelease Then
        OnPropertyChanging()
        m_RelatedToWorkRelease = value
        OnPropertyChanged(RelatedToWorkReleaseDescriptor)
      End If
    End Set
  End Property

  Private m_RevisionAlertText As String
  Public Shared ReadOnly RevisionAlertTextDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DocumentType, String)(Function(dt) dt.RevisionAlertText)
  <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=500, IsNullable:=True)>
  Public Property RevisionAlertText As String
    Get
      Return m_RevisionAlertText
    End Get
    Set(value As String)
      ' String.Equals tells Nothing apart from "", unlike the <> used in Description, so replacing
      ' Nothing with an empty string counts as a change. The value is validated against the
      ' descriptor's 500-character limit after it is stored.
      If Not String.Equals(value, m_RevisionAlertText) Then
        OnPropertyChanging()
        m_RevisionAlertText = value
        ValidateStringProperty(RevisionAlertTextDescriptor, RevisionAlertText)
        OnPropertyChanged(RevisionAlertTextDescriptor)
      End If
    End Set
  End Property

  ''' <summary>
  ''' Defaults to None (0), so a new type raises no document alerts until this is set.
  ''' </summary>
  Private m_NotificationType As NotificationTypeEnum
  Public Shared ReadOnly NotificationTypeDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DocumentType, NotificationTypeEnum)(Function(dt) dt.NotificationType)
  <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
  Public Property NotificationType As NotificationTypeEnum
    Get
      Return m_NotificationType
    End Get
    Set(value As NotificationTypeEnum)
      If m_NotificationType <> value Then
        OnPropertyChanging()
        m_NotificationType = value
        OnPropertyChanged(NotificationTypeDescriptor)
      End If
    End Set
  End Property

  ''' <summary>
  ''' Read only at the end of AddNewDocumentMessageToJobIfRequired, after the alert message is
  ''' built, to decide whether SendSMS also runs.
  ''' </summary>
  Private m_SendNotificationSMS As Boolean
  Public Shared ReadOnly SendNotificationSMSDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DocumentType, Boolean)(Function(dt) dt.SendNotificationSMS)
  <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
  Public Property SendNotificationSMS As Boolean
    Get
      Return m_SendNotificationSMS
    End Get
    Set(value As Boolean)
      If value <> m_SendNotificationSMS Then
        m_SendNotificationSMS = value
        OnPropertyChanged(SendNotificationSMSDescriptor)
      End If
    End Set
  End Property

  Private m_DefaultSendToClientPortal As Boolean
  Public Shared ReadOnly DefaultSendToClientPortalDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DocumentType, Boolean)(Function(dt) dt.DefaultSendToClientPortal)
  <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
  Public Property DefaultSendToClientPortal As Boolean
    Get
      Return m_DefaultSendToClientPortal
    End Get
    Set(value As Boolean)
      If value <> m_DefaultSendToClientPortal Then
        OnPropertyChanging()
        m_DefaultSendToClientPortal = value
        OnPropertyChanged(DefaultSendToClientPortalDescriptor)
      End If
    End Set
  End Property

  ''' <summary>
  ''' Filled by Load and kept in step by DocumentTypeCollection.RemoveItem. It is never saved
  ''' itself, because the tree is stored only as each child's ParentTypeID.
  ''' </summary>
  Private m_ChildTypes As BusinessEntityCollection(Of DocumentType)
  Public Shared ReadOnly ChildTypesDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DocumentType, BusinessEntityCollection(Of DocumentType))(Function(dt) dt.ChildTypes)
  <BusinessEntityPropertyDescriptor(FriendlyName:="Child Types")>
  Public ReadOnly Property ChildTypes As BusinessEntityCollection(Of DocumentType)
    <DebuggerStepThrough()> Get
      Return m_ChildTypes
    End Get
  End Property

  ''' <summary>
  ''' Stays Nothing until first read. SaveDependencies and EndSaveEntityInternal skip a list that is
  ''' still Nothing, so an unread list is never saved.
  ''' </summary>
  Private m_RevisionAlertStaffGroups As BusinessEntityCollection(Of DocumentTypeRevisionAlertStaffGroup)
  Public Shared ReadOnly RevisionAlertStaffGroupsDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DocumentType, BusinessEntityCollection(Of DocumentTypeRevisionAlertStaffGroup))(Function(dt) dt.RevisionAlertStaffGroups)
  <BusinessEntityPropertyDescriptor()>
  Public ReadOnly Property RevisionAlertStaffGroups As BusinessEntityCollection(Of DocumentTypeRevisionAlertStaffGroup)
    Get
      ' Reading the property is what triggers the database load, using a default connection.
      EnsureRevisionAlertStaffGroupsIsLateLoaded()
      Return m_RevisionAlertStaffGroups
    End Get
  End Property

  Private m_RevisionAlertUsers As BusinessEntityCollection(Of DocumentTypeRevisionAlertUser)
  Public Shared ReadOnly RevisionAlertUsersDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DocumentType, BusinessEntityCollection(Of DocumentTypeRevisionAlertUser))(Function(dt) dt.RevisionAlertUsers)
  <BusinessEntityPropertyDescriptor()>
  Public ReadOnly Property RevisionAlertUsers As BusinessEntityCollection(Of DocumentTypeRevisionAlertUser)
    Get
      EnsureRevisionAlertUserIsLateLoaded()
      Return m_RevisionAlertUsers
    End Get
  End Property

  ''' <summary>
  ''' Builds the path by inserting at the front. This type's description goes in first, then each
  ''' ancestor adds the separator and its own description before it. For C under B under A the text
  ''' grows as "C", " --&gt; C", "B --&gt; C", " --&gt; B --&gt; C", "A --&gt; B --&gt; C". The
  ''' recursion relies on the parent chain ending at a root.
  ''' </summary>
  Private Sub BuildFullDescriptionPath(path As StringBuilder)
    path.Insert(0, Description)
    If ParentType IsNot Nothing Then
      path.Insert(0, " --> ")
      ParentType.BuildFullDescriptionPath(path)
    End If
  End Sub

  ''' <summary>
  ''' Any non-empty SystemCode makes a system type, and IsUsed then reports it as used without
  ''' querying.
  ''' </summary>
  Public ReadOnly Property IsSystemType As Boolean
    <DebuggerStepThrough()> Get
      Return Not String.IsNullOrEmpty(SystemCode)
    End Get
  End Property

  Public Shared ReadOnly ParentTypeDescriptionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DocumentType, String)(Function(dt) dt.ParentTypeDescription)
  <BusinessEntityPropertyDescriptor()>
  Public ReadOnly Property ParentTypeDescription As String
    Get
      ' Nothing for a root type.
      Return If(ParentType Is Nothing, Nothing, ParentType.Description)
    End Get
  End Property

  ''' <summary>
  ''' ReadOnly, so every caller of AllDocumentTypes gets this same instance, which Load refills and
  ''' Save walks.
  ''' </summary>
  Private Shared ReadOnly s_AllDocumentTypes As New DocumentTypeCollection

  ''' <summary>
  ''' Collection type for the shared list whose removal keeps the tree connected by moving the
  ''' removed type's children up to its parent.
  ''' </summary>
  Private Class DocumentTypeCollection
    Inherits BusinessEntityCollection(Of DocumentType)

    ''' <summary>
    ''' With A &gt; B &gt; C, removing B takes B out of A.ChildTypes and clears B's parent. C's
    ''' parent then becomes A, C joins A.ChildTypes and leaves B.ChildTypes. Removing a root hands
    ''' its children Nothing, so they become roots. Fields are written directly, bypassing the
    ''' ParentType setter and its notifications.
    ''' </summary>
    Protected Overrides Sub RemoveItem(index As Integer)
      Dim item = Me(index)
      Dim formerParent = item.ParentType
      If formerParent IsNot Nothing Then
        formerParent.ChildTypes.Remove(item)
        item.m_ParentType = Nothing
      End If
      ' ToList takes a snapshot, because the loop removes from item.ChildTypes while walking it.
      For Each child In item.ChildTypes.ToList
        child.m_ParentType = formerParent
        If formerParent IsNot Nothing Then formerParent.ChildTypes.Add(child)
        item.ChildTypes.Remove(child)
      Next
      ' The base removal runs last, after the links are rewired, so the item is still reachable
      ' from index while its parent and children are read.
      MyBase.RemoveItem(index)
    End Sub

  End Class

#End Region

#Region "CONSTRUCTORS"

  ''' <summary>
  ''' Every instance gets an empty ChildTypes list, which Load and RemoveItem add to without
  ''' checking for Nothing.
  ''' </summary>
  Public Sub New()
    m_ChildTypes = New BusinessEntityCollection(Of DocumentType)
  End Sub

  Public Sub New(parentDocumentType As DocumentType)
    m_ChildTypes = New BusinessEntityCollection(Of DocumentType)
    ' Sets only the parent field: the new type is not added to the parent's ChildTypes, and no
    ' notification is raised.
    m_ParentType = parentDocumentType
  End Sub

  ''' <summary>
  ''' Wraps TypeID in a one-element key, so reading TypeID here fixes a new Guid if none was
  ''' assigned yet.
  ''' </summary>
  Protected Overrides Function GetNewDataKey() As DataKey
    Dim dk As New DataKey(Of Guid)
    dk.Element1 = dk.GetNewElement(Of Guid)(TypeIDDescriptor, TypeID)
    Return dk
  End Function

#End Region

#Region "METHODS"

  ''' <summary>
  ''' Walks up ParentType by reference identity. With C under B under A, C.IsOrInheritsFrom(A) is
  ''' True and A.IsOrInheritsFrom(C) is False. Passing Nothing walks to the root and returns False.
  ''' </summary>
  Public Function IsOrInheritsFrom(suspectParentType As DocumentType) As Boolean
    Return (Me Is suspectParentType) OrElse (Me.ParentType IsNot Nothing AndAlso Me.ParentType.IsOrInheritsFrom(suspectParentType))
  End Function

  Public Function GetFullDescriptionPath() As String
    Dim path As New StringBuilder(64)
    BuildFullDescriptionPath(path)
    Return path.ToString
  End Function

  ''' <summary>
  ''' Ancestors nearest first: for C under B under A it returns [B, A], and a root type returns an
  ''' empty list.
  ''' </summary>
  Public Function GetAllParentTypes() As List(Of DocumentType)
    Dim parentTypes As New List(Of DocumentType)
    If ParentType IsNot Nothing Then
      parentTypes.Add(ParentType)
      parentTypes.AddRange(ParentType.GetAllParentTypes)
    End If
    GetAllParentTypes = parentTypes
  End Function

  ''' <summary>
  ''' The optional connection and transaction let SaveDeleted load the list inside the save
  ''' transaction. The loader gets every staff group keyed by StaffGroupID, plus a one-entry
  ''' dictionary holding only this type keyed by TypeID, to resolve the rows it reads.
  ''' </summary>
  Private Sub EnsureRevisionAlertStaffGroupsIsLateLoaded(Optional sqlConn As SqlClient.SqlConnection = Nothing, Optional sqlTrans As SqlClient.SqlTransaction = Nothing)
    If m_RevisionAlertStaffGroups Is Nothing Then
      LateLoadHelper.EnsureCollectionIsLateLoaded(Of DocumentTypeRevisionAlertStaffGroup, BusinessEntityCollection(Of DocumentTypeRevisionAlertStaffGroup))(
                          Me,
                          Function(sqlcon, sqltran, token) DocumentTypeRevisionAlertStaffGroup.Load(StaffGroup.Load(New StaffGroup.StaffGroupLoadOptions, sqlcon, sqltran).ToDictionary(Function(sg) sg.StaffGroupID),
                                                                                                      {Me}.ToDictionary(Function(u) u.TypeID),
                                                                                                      sqlcon, sqltran),
                          m_RevisionAlertStaffGroups,
                          TypeIDDescriptor,
                          Connectivity.GetConnection(),
                          sqlConn, sqlTrans)
    End If
  End Sub

  ''' <summary>
  ''' Same pattern as the staff-group list, but users are resolved from User.AllUsers keyed by
  ''' UserID.
  ''' </summary>
  Private Sub EnsureRevisionAlertUserIsLateLoaded(Optional sqlConn As SqlClient.SqlConnection = Nothing, Optional sqlTrans As SqlClient.SqlTransaction = Nothing)
    If m_RevisionAlertUsers Is Nothing Then
      LateLoadHelper.EnsureCollectionIsLateLoaded(Of DocumentTypeRevisionAlertUser, BusinessEntityCollection(Of DocumentTypeRevisionAlertUser))(
                          Me,
                          Function(sqlcon, sqltran, token) DocumentTypeRevisionAlertUser.Load(User.AllUsers.ToDictionary(Function(u) u.UserID),
                                                                                                      {Me}.ToDictionary(Function(u) u.TypeID),
                                                                                                      sqlcon, sqltran),
                          m_RevisionAlertUsers,
                          TypeIDDescriptor,
                          Connectivity.GetConnection(),
                          sqlConn, sqlTrans)
    End If
  End Sub

  ''' <summary>
  ''' A lazy projection of the late-loaded list, so reading it can trigger the database load, and it
  ''' reflects later changes to the list when enumerated.
  ''' </summary>
  Public ReadOnly Property UsersInRevisionAlertUsers As IEnumerable(Of User)
    Get
      Return RevisionAlertUsers.Select(Function(u) u.User)
    End Get
  End Property

  Public ReadOnly Property StaffGroupsInRevisionAlertStaffGroups As IEnumerable(Of StaffGroup)
    Get
      Return RevisionAlertStaffGroups.Select(Function(u) u.StaffGroup)
    End Get
  End Property

  ''' <summary>
  ''' The primary key is TypeID, so reading it fixes a new Guid on a type that has none.
  ''' </summary>
  Public ReadOnly Property PrimaryKey As Guid Implements IPrimaryKey(Of Guid).PrimaryKey
    Get
      Return TypeID
    End Get
  End Property

  ''' <summary>
  ''' Only recipients with a WorkMobile get a text, each built as subject, a newline, then the
  ''' message text. ProcessAllQueuedSMSs runs once after the loop, whatever the queue holds at that
  ''' point.
  ''' </summary>
  Private Shared Sub SendSMS(message As Message, recipients As List(Of User))
    For Each client In recipients.Where(Function(x) x.WorkMobile IsNot Nothing)
      Dim smsBody = message.Subject & vbNewLine & message.MessageText
      SMSMessage.AddSMSMessageToQueue(New SMSMessage(client.WorkMobile, smsBody, False))
    Next
    SMSMessage.ProcessAllQueuedSMSs()
  End Sub

#Region "REVISION ALERTS"

  ''' <summary>
  ''' Maps each UserID to the user and the condition under which they are alerted. Direct alert
  ''' users go in first, so their own condition wins. Staff-group members are then added by
  ''' condition in the order Mandatory, Conditional, ConditionalActive, None, and a user already
  ''' present is skipped. A user in both a Conditional and a Mandatory group therefore ends up
  ''' Mandatory, while a user listed directly as Conditional stays Conditional.
  ''' </summary>
  Public Function GetRevisionAlertMessageNotificationUsers() As Dictionary(Of Guid, (User As User, AlertNotificationCondition As DocumentTypeRevisionAlert.AlertNotificationConditionEnum))
    Dim users As New Dictionary(Of Guid, (User As User, AlertNotificationCondition As DocumentTypeRevisionAlert.AlertNotificationConditionEnum))
    Dim addUsersForState As Action(Of DocumentTypeRevisionAlert.AlertNotificationConditionEnum) =
      Sub(state As DocumentTypeRevisionAlert.AlertNotificationConditionEnum)
        RevisionAlertStaffGroups.Where(Function(sg) sg.AlertNotificationCondition = state).
                                 SelectMany(Function(sgu) sgu.StaffGroup.StaffGroupUsersAsUsers).
                                 ToList.ForEach(Sub(u)
                                                  If Not users.ContainsKey(u.UserID) Then users.Add(u.UserID, (u, state))
                                                End Sub)
      End Sub

    ' Replaces the empty dictionary made above. The lambda captures the variable rather than the
    ' object, so its calls below add to this new dictionary. A UserID listed twice among direct
    ' alert users makes ToDictionary throw.
    users = Me.RevisionAlertUsers.Select(Function(u) (u.User, u.AlertNotificationCondition)).ToDictionary(Function(sgu) sgu.User.UserID)
    addUsersForState(DocumentTypeRevisionAlert.AlertNotificationConditionEnum.Mandatory)
    addUsersForState(DocumentTypeRevisionAlert.AlertNotificationConditionEnum.Conditional)
    addUsersForState(DocumentTypeRevisionAlert.AlertNotificationConditionEnum.ConditionalActive)
    addUsersForState(DocumentTypeRevisionAlert.AlertNotificationConditionEnum.None)
    Return users
  End Function

  ''' <summary>
  ''' Mandatory users are always included. Conditional users are included only if any job activity
  ''' is theirs, and ConditionalActive users only if they have an activity with no CompletionDate.
  ''' None users are never included. Activities with no user give Nothing from a.User?.UserID and
  ''' match nobody. Since the source dictionary is keyed by UserID, no user is listed twice.
  ''' </summary>
  Public Function GetMessageRecipients(job As Job) As List(Of User)
    Dim users As Dictionary(Of Guid, (User As User, AlertNotificationCondition As DocumentTypeRevisionAlert.AlertNotificationConditionEnum)) = GetRevisionAlertMessageNotificationUsers()
    Dim recipients As New List(Of User)
    recipients.AddRange(users.Where(Function(nu) nu.Value.AlertNotificationCondition = DocumentTypeRevisionAlert.AlertNotificationConditionEnum.Mandatory).Select(Function(nu) nu.Value.User))
    recipients.AddRange(users.Where(Function(nu) nu.Value.AlertNotificationCondition = DocumentTypeRevisionAlert.AlertNotificationConditionEnum.Conditional AndAlso
                                    job.Activities.Any(Function(a) Object.Equals(a.User?.UserID, nu.Value.User.UserID))).Select(Function(u) u.Value.User))
    recipients.AddRange(users.Where(Function(nu) nu.Value.AlertNotificationCondition = DocumentTypeRevisionAlert.AlertNotificationConditionEnum.ConditionalActive AndAlso
                                    job.Activities.Any(Function(a) Not a.CompletionDate.HasValue AndAlso Object.Equals(a.User?.UserID, nu.Value.User.UserID))).Select(Function(u) u.Value.User))

    GetMessageRecipients = recipients
  End Function

  Public Shared Sub AddNewDocumentMessageToJobIfRequired(job As Job, newDocument As Document, Optional previousVersion As DocumentHistoricFile = Nothing)
    ' job is checked first because GetMessageRecipients reads job.Activities.
    If job Is Nothing Then Exit Sub
    If newDocument Is Nothing Then Exit Sub
    If newDocument.DocumentType Is Nothing Then Exit Sub

    Dim documentNotificationType As NotificationTypeEnum = newDocument.DocumentType.NotificationType
    If documentNotificationType = NotificationTypeEnum.None Then Exit Sub
    ' A previous version marks a reversion. NewDocuments stops here for a reversion, and
    ' ReversionedDocuments stops on the next line for a new document.
    ' BothNewAndReversionedDocuments passes both checks.
    If documentNotificationType = NotificationTypeEnum.NewDocuments And previousVersion IsNot Nothing Then Exit Sub
    If documentNotificationType = NotificationTypeEnum.ReversionedDocuments And previousVersion Is Nothing Then Exit Sub

    Dim recipients = newDocument.DocumentType.GetMessageRecipients(job).ToList
    ' No message is created when nobody qualifies, so a job never gets an alert without
    ' recipients.
    If recipients.IsNullOrEmpty Then Exit Sub

    Dim isNewDocument As Boolean = (previousVersion Is Nothing)
    Dim message As New Message With {.Subject = If(isNewDocument, "New Document", "Document Reversion")}

    ' The text is built as a template with placeholders that are filled in below. The old-version
    ' line is added only for reversions.
    Dim text As New StringBuilder(128)
    If Not isNewDocument Then
      text.AppendLine("<OldDocumentDescription> v<OldVersionNumber>")
    End If
    text.AppendLine("<NewDocumentDescription> v<NewVersionNumber>")
    text.AppendLine("<DocumentVersionNote>")
    text.AppendLine("<DocumentTypeRevisionAlertText>")
    ' StringBuilder.Replace removes a placeholder when the new value is Nothing, so a missing note
    ' or alert text leaves an empty line. For a reversion from "Spec" v2 to v3 the first two lines
    ' read "Spec v2" and "Spec v3".
    text.Replace("<OldDocumentDescription>", previousVersion?.DocumentDescription)
    text.Replace("<OldVersionNumber>", If(previousVersion IsNot Nothing, previousVersion.Version.ToString, Nothing))
    text.Replace("<NewDocumentDescription>", newDocument.Description)
    text.Replace("<NewVersionNumber>", newDocument.Version.ToString)
    text.Replace("<DocumentVersionNote>", newDocument.Note)
    text.Replace("<DocumentTypeRevisionAlertText>", newDocument.DocumentType.RevisionAlertText)

    message.MessageText = text.ToString
    message.Documents.Add(newDocument)
    ' The job becomes the message's container; the message is added to the job's Messages only
    ' after the type and recipients are set.
    message.ParentContainer = job

    'flag as alert
    message.MessageType = Message.MessageTypeEnum.Alert
    recipients.ForEach(Sub(u) message.AddMessageRecipient(u))

    message.ParentContainer.Messages.Add(message)
    message.Validate()
    ' The SMS goes to the same recipient list, after the message has been added to the job and
    ' validated.
    If newDocument.DocumentType.SendNotificationSMS Then SendSMS(message, recipients)

  End Sub

#End Region

#End Region

#Region "DEFAULT DOCUMENT TYPES"

  ''' <summary>
  ''' A Static local creates one shared placeholder per process. It is not in s_AllDocumentTypes, so
  ''' Save never writes it, and the permission retriever maps it to the general view permission.
  ''' </summary>
  Public Shared ReadOnly Property AllDocumentTypeType As DocumentType
    Get
      Static allTypesPlaceholder As New DocumentType With {.Description = "All Document Types"}
      Return allTypesPlaceholder
    End Get
  End Property

  ''' <summary>
  ''' Every read calls Load, so it can hit the database at most about once a second. With a
  ''' connection the load uses it and the given transaction; otherwise Load opens its own
  ''' connection.
  ''' </summary>
  Public Shared ReadOnly Property AllDocumentTypes(Optional sqlConn As SqlClient.SqlConnection = Nothing,
                                                   Optional sqltrans As SqlClient.SqlTransaction = Nothing) As BusinessEntityCollection(Of DocumentType)
    Get
      If sqlConn Is Nothing Then Load() Else Load(sqlConn, sqltrans)
      Return s_AllDocumentTypes
    End Get
  End Property

  ''' <summary>
  ''' Filters the shared collection lazily; the Load happens when the property is read, not when the
  ''' result is enumerated.
  ''' </summary>
  Public Shared ReadOnly Property RootDocumentTypes As IEnumerable(Of DocumentType)
    Get
      Return AllDocumentTypes.Where(Function(dt) dt.ParentType Is Nothing)
    End Get
  End Property

  Public Shared ReadOnly Property ActiveDocumentTypes As IEnumerable(Of DocumentType)
    Get
      Return AllDocumentTypes.Where(Function(dt) dt.Active)
    End Get
  End Property

  Private Shared s_MessageAttachmentDocumentType As DocumentType

  Public Shared ReadOnly Property MessageAttachmentDocumentType As DocumentType
    Get
      ' Once found, the type is cached for the life of the process and later reloads do not
      ' replace it. If no row has this system code the cache stays Nothing, and the lookup repeats
      ' on each read.
      If s_MessageAttachmentDocumentType Is Nothing Then
        s_MessageAttachmentDocumentType = AllDocumentTypes.FirstOrDefault(Function(dt) dt.SystemCode = MESSAGE_ATTACHMENT_SYSTEM_CODE)
      End If
      Load()
      Return s_MessageAttachmentDocumentType
    End Get
  End Property

  Private Shared s_ExtensionOfTimeDocumentType As DocumentType

  Public Shared ReadOnly Property ExtensionOfTimeDocumentType As DocumentType
    Get
      If s_ExtensionOfTimeDocumentType Is Nothing Then
        s_ExtensionOfTimeDocumentType = AllDocumentTypes.FirstOrDefault(Function(dt) dt.SystemCode = EXTENSION_OF_TIME_SYSTEM_CODE)
      End If
      Load()
      Return s_ExtensionOfTimeDocumentType
    End Get
  End Property

  Private Shared s_EmailDocumentType As DocumentType

  Public Shared ReadOnly Property EmailDocumentType As DocumentType
    Get
      ' Same caching as the other system types.
      If s_EmailDocumentType Is Nothing Then
        s_EmailDocumentType = AllDocumentTypes.FirstOrDefault(Function(dt) dt.SystemCode = EMAIL_SYSTEM_CODE)
      End If
      Return s_EmailDocumentType
    End Get
  End Property

  Private Shared s_EmptyDocumentType As DocumentType

  ''' <summary>
  ''' Placeholder for "no type", created on first use. It is not in the shared collection and never
  ''' saved, and it maps to the general view permission.
  ''' </summary>
  Public Shared ReadOnly Property EmptyDocumentType As DocumentType
    Get
      If s_EmptyDocumentType Is Nothing Then
        s_EmptyDocumentType = New DocumentType() With {.Description = "- - - No Type - - -"}
      End If
      Return s_EmptyDocumentType
    End Get
  End Property

#End Region

#Region "IS USED"

  ''' <summary>
  ''' Opens and disposes its own connection for the recursive check.
  ''' </summary>
  Public Function IsUsed() As Boolean
    Using sqlConn = Connectivity.GetSqlConnection
      sqlConn.Open()
      Return IsUsed(sqlConn)
    End Using
  End Function

  ''' <summary>
  ''' OrElse stops at the first hit, so system types need no query. Otherwise the type counts as
  ''' used if its TypeID is found in the DocumentTemplate or Documents table, or if any descendant
  ''' is used. Checking children makes a parent count as used whenever any type below it is
  ''' referenced.
  ''' </summary>
  Private Function IsUsed(sqlConn As SqlClient.SqlConnection) As Boolean
    Return IsSystemType OrElse
           DoesValueOccurInTable("DocumentTemplate", DocumentTemplate.TypeDescriptor.DatabaseColumnName, TypeID, sqlConn, Nothing, "dbo") OrElse
           DoesValueOccurInTable("Documents", Document.DocumentTypeDescriptor.DatabaseColumnName, TypeID, sqlConn, Nothing, "dbo") OrElse
           ChildTypes.Any(Function(ct) ct.IsUsed(sqlConn))
  End Function

  Private Function DependencyInTable(sqlConn As SqlClient.SqlConnection, tableName As String, Optional fieldName As String = "DocumentTypeID") As Boolean
    Const queryTemplate As String = "SELECT COUNT(*) WHERE EXISTS (SELECT NULL FROM [{0}] WHERE {1} = @{2})"
    Dim queryText As String = String.Format(queryTemplate, tableName, fieldName, TypeIDDescriptor.DatabaseColumnName)

    Using sqlComm As SqlClient.SqlCommand = New SqlClient.SqlCommand(queryText, sqlConn)
      sqlComm.Parameters.AddDescriptor(TypeIDDescriptor).Value = TypeID
      sqlComm.CommandTimeout = Connectivity.QueryTimeout
      DependencyInTable = CInt(sqlComm.ExecuteScalar) <> 0
    End Using
  End Function

  ''' <summary>
  ''' The throttle is checked before a connection is opened, so calls within a second of a load do
  ''' not connect at all.
  ''' </summary>
  Private Shared Sub Load()
    If s_LastLoadTime.AddSeconds(1) <= DateTime.Now Then
      Using sqlConn = Connectivity.GetSqlConnection
        sqlConn.Open()
        Load(sqlConn)
      End Using
    End If
  End Sub

  Private Shared Sub Load(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing)
    If s_LastLoadTime.AddSeconds(1) <= DateTime.Now Then
      ' A Static lock shared by every call. When TryTakeLock returns Nothing the load exits at
      ' once, leaving the collection as it is and s_LastLoadTime unchanged.
      Static PreventLoadLoopSemaphore As New SimultanousExecutionPreventer()
      Using PreventLoadLoopSuppressor = PreventLoadLoopSemaphore.TryTakeLock(Threading.Thread.CurrentThread.ManagedThreadId)
        If PreventLoadLoopSuppressor Is Nothing Then Exit Sub
        ' Parent keys are collected while rows are read and resolved only after all rows are
        ' loaded, because a parent row may arrive after its child.
        Dim loadedParentKeys As New ConcurrentBagOfValues(Of DocumentType, Guid)
        Dim loadBuilder As New NewOnSiteSqlLoadBuilder(Of DocumentType)
        With loadBuilder
          .BusinessEntityConstructorFunction = Function() New DocumentType
          .SqlTable = DOCUMENT_TYPE_DATABASE_TABLE
          .ReloadPersistenceCollection = s_AllDocumentTypes
          .BusinessEntityLookupDictionary = s_AllDocumentTypes.GuidIndex
          ' Key, parent and system code are written straight to fields or collected. The remaining
          ' columns go through the public setters, so trimming and validation apply to loaded
          ' values.
          .BusinessEntityPrimaryKeyColumn = .AddColumn(Of DocumentType, Guid)(TypeIDDescriptor, Sub(dt, ValueFromDatabase) dt.m_TypeID = ValueFromDatabase)
          .BusinessEntityPrimaryKeyColumn.OnlyLoadOnce = True
          .AddColumn(Of DocumentType, Guid?)(ParentTypeDescriptor,
                                             Sub(dt, ValueFromDatabase)
                                               If ValueFromDatabase.HasValue Then loadedParentKeys.Add(dt, ValueFromDatabase.Value)
                                             End Sub).OnlyLoadOnce = True
          .AddColumn(Of DocumentType, String)(SystemCodeDescriptor, Sub(dt, ValueFromDatabase) dt.m_SystemCode = ValueFromDatabase).OnlyLoadOnce = True
          .AddColumn(Of DocumentType, String)(DescriptionDescriptor, Sub(dt, ValueFromDatabase) dt.Description = ValueFromDatabase)
          .AddColumn(Of DocumentType, Boolean)(ActiveDescriptor, Sub(dt, ValueFromDatabase) dt.Active = ValueFromDatabase)
          .AddColumn(Of DocumentType, Boolean)(DefaultAvailableOfflineDescriptor, Sub(dt, ValueFromDatabase) dt.DefaultAvailableOffline = ValueFromDatabase)
          .AddColumn(Of DocumentType, Boolean)(RelatedToWorkReleaseDescriptor, Sub(dt, ValueFromDatabase) dt.RelatedToWorkReleases = ValueFromDatabase)
          .AddColumn(Of DocumentType, String)(RevisionAlertTextDescriptor, Sub(dt, ValueFromDatabase) dt.RevisionAlertText = ValueFromDatabase)
          .AddColumn(Of DocumentType, NotificationTypeEnum)(NotificationTypeDescriptor, Sub(dt, ValueFromDatabase) dt.NotificationType = ValueFromDatabase)
          .AddColumn(Of DocumentType, Boolean)(SendNotificationSMSDescriptor, Sub(dt, valueFromDatabase) dt.SendNotificationSMS = valueFromDatabase)
          .AddColumn(Of DocumentType, Boolean)(DefaultSendToClientPortalDescriptor, Sub(dt, ValueFromDatabase) dt.DefaultSendToClientPortal = ValueFromDatabase)
          .Load(sqlConn, sqlTrans)
        End With
        For Each valuePair In loadedParentKeys
          ' TryGetValue writes the parent straight into the child's m_ParentType. A key with no
          ' loaded match sets that field to Nothing, so the child becomes a root.
          If s_AllDocumentTypes.GuidIndex.TryGetValue(valuePair.Value2, valuePair.Value1.m_ParentType) Then
            valuePair.Value1.m_ParentType.ChildTypes.Add(valuePair.Value1)
          End If
        Next
        ' The key list is local to this load, so nothing is kept between loads.
        loadedParentKeys.Clear()
      End Using
      ' Stamped only after a full load, so a load that was skipped or failed does not start the
      ' one-second wait.
      s_LastLoadTime = DateTime.Now()
    End If
  End Sub

  ''' <summary>
  ''' Deletes run first, then inserts or updates for new or modified types, then alert-list saves
  ''' for every type, all in one transaction. After the commit, EndSaveEntities finishes the save
  ''' state. On any exception the save state is cancelled, the error is logged and rethrown.
  ''' Disposing the uncommitted transaction rolls it back. The return value is the total number of
  ''' rows affected.
  ''' </summary>
  Public Shared Function Save() As Integer
    If s_AllDocumentTypes Is Nothing Then Throw New ArgumentNullException("documentTypesToSave", "Cannot save Document Types while the Document Type collection is nothing.")
    Dim rowsAffected As Integer = 0
    Try
      Using sqlConn = Connectivity.GetSqlConnection
        sqlConn.Open()
        Using sqlTrans = sqlConn.BeginTransaction
          For Each deletedType In s_AllDocumentTypes.DeletedObjects
            rowsAffected += deletedType.SaveDeleted(sqlConn, sqlTrans)
          Next

          'Now do non-deleted rows
          For Each documentType In s_AllDocumentTypes
            ' BeginSaveEntity is called before each insert or update so EndSaveEntities or
            ' CancelSaveEntities can settle its state afterwards.
            If documentType.PersistenceState = IPersistenceState.PersistenceStateEnum.IsNew Then
              documentType.BeginSaveEntity()
              rowsAffected += documentType.SaveCreated(sqlConn, sqlTrans)
            ElseIf documentType.PersistenceState = IPersistenceState.PersistenceStateEnum.IsModified Then
              documentType.BeginSaveEntity()
              rowsAffected += documentType.SaveModified(sqlConn, sqlTrans)
            End If
            ' Dependencies are saved for unchanged types too, so edits to an alert list alone
            ' still reach the database.
            rowsAffected += documentType.SaveDependencies(sqlConn, sqlTrans)
          Next

          sqlTrans.Commit()
          s_AllDocumentTypes.EndSaveEntities()
        End Using
      End Using
    Catch ex As Exception
      s_AllDocumentTypes.CancelSaveEntities()
      LogFile.EnterException("DocumentType Object", ex, "Attempting to save DocumentTypes.")
      Throw
    End Try
    Return rowsAffected
  End Function

  ''' <summary>
  ''' Returns 0 without touching the database unless the type is new. Every column except SystemCode
  ''' is written, and a root's parent is sent as Guid.Empty and stored as NULL.
  ''' </summary>
  Private Function SaveCreated(sqlConn As SqlClient.SqlConnection, sqlTrans As SqlClient.SqlTransaction) As Integer
    SaveCreated = 0
    If PersistenceState = IPersistenceState.PersistenceStateEnum.IsNew Then
      With New OnSiteSaveCreatedSqlBuilder(Me)
        .AddColumn(TypeIDDescriptor, TypeID)
        .AddColumn(ParentTypeDescriptor, If(ParentType IsNot Nothing, ParentType.TypeID, Guid.Empty)).SaveGuidEmptyAsNull = True
        .AddColumn(DescriptionDescriptor, Description)
        .AddColumn(ActiveDescriptor, Active)
        .AddColumn(DefaultAvailableOfflineDescriptor, DefaultAvailableOffline)
        .AddColumn(RelatedToWorkReleaseDescriptor, RelatedToWorkReleases)
        .AddColumn(RevisionAlertTextDescriptor, RevisionAlertText)
        .AddColumn(NotificationTypeDescriptor, NotificationType)
        .AddColumn(SendNotificationSMSDescriptor, SendNotificationSMS)
        .AddColumn(DefaultSendToClientPortalDescriptor, DefaultSendToClientPortal)
        SaveCreated += .UpdateDatabase(DOCUMENT_TYPE_DATABASE_TABLE, sqlConn, sqlTrans)
      End With
    End If
  End Function

  Private Function SaveDeleted(sqlConn As SqlClient.SqlConnection, sqlTrans As SqlClient.SqlTransaction) As Integer
    Dim rowsAffected As Integer = 0
    ' Both alert lists are loaded inside this transaction, marked removed and deleted before the
    ' type row, so no link row is left pointing at a deleted type.
    EnsureRevisionAlertStaffGroupsIsLateLoaded(sqlConn, sqlTrans)
    RevisionAlertStaffGroups.RemoveAll()
    rowsAffected += OnSiteBusinessEntityBaseWithSavePattern.SaveDeleted(RevisionAlertStaffGroups, sqlConn, sqlTrans)
    EnsureRevisionAlertUserIsLateLoaded(sqlConn, sqlTrans)
    RevisionAlertUsers.RemoveAll()
    rowsAffected += OnSiteBusinessEntityBaseWithSavePattern.SaveDeleted(RevisionAlertUsers, sqlConn, sqlTrans)

    ' Table and column names come from constants and descriptors; TypeID goes in as a parameter.
    Dim queryText As String = String.Format("DELETE FROM {0} WHERE {1} = @{1}", DOCUMENT_TYPE_DATABASE_TABLE, TypeIDDescriptor.DatabaseColumnName)

    Using sqlComm As SqlClient.SqlCommand = New SqlClient.SqlCommand(queryText, sqlConn, sqlTrans)
      sqlComm.CommandTimeout = Connectivity.QueryTimeout
      sqlComm.Parameters.AddDescriptor(TypeIDDescriptor).Value = TypeID
      rowsAffected += sqlComm.ExecuteNonQuery
    End Using

    ' A permission entity for this type is built and its save state ended, then added to a
    ' collection and removed again, so that SaveDeletedEntities issues its delete in this
    ' transaction.
    Dim docTypePermission = New OscDocumentTypePermission(Me, 1)
    docTypePermission.EndSaveEntity()

    Dim permissions As New BusinessEntityCollection(Of CsPermission)
    permissions.AddFromDataBase(docTypePermission)
    permissions.Remove(docTypePermission)
    rowsAffected += BusinessEntityBaseWithSavePattern.SaveDeletedEntities(permissions, sqlConn, sqlTrans)

    Return rowsAffected
  End Function

  ''' <summary>
  ''' Returns 0 unless the type is marked modified. It updates the row matched by TypeID with the
  ''' same columns the insert writes, again leaving SystemCode out.
  ''' </summary>
  Private Function SaveModified(sqlConn As SqlClient.SqlConnection, sqlTrans As SqlClient.SqlTransaction) As Integer
    SaveModified = 0
    If PersistenceState = IPersistenceState.PersistenceStateEnum.IsModified Then
      With New OnSiteSaveModifiedSqlBuilder(Me)
        .AddPrimaryKey(TypeIDDescriptor, TypeID)
        .AddColumn(ParentTypeDescriptor, If(ParentType Is Nothing, Guid.Empty, ParentType.TypeID)).SaveGuidEmptyAsNull = True
        .AddColumn(DescriptionDescriptor, Description)
        .AddColumn(ActiveDescriptor, Active)
        .AddColumn(DefaultAvailableOfflineDescriptor, DefaultAvailableOffline)
        .AddColumn(RelatedToWorkReleaseDescriptor, RelatedToWorkReleases)
        .AddColumn(RevisionAlertTextDescriptor, RevisionAlertText)
        .AddColumn(NotificationTypeDescriptor, NotificationType)
        .AddColumn(SendNotificationSMSDescriptor, SendNotificationSMS)
        .AddColumn(DefaultSendToClientPortalDescriptor, DefaultSendToClientPortal)
        SaveModified += .UpdateDatabase(DOCUMENT_TYPE_DATABASE_TABLE, sqlConn, sqlTrans)
      End With
    End If
  End Function

  ''' <summary>
  ''' Lists never read are still Nothing and hold no changes, so they are skipped rather than loaded
  ''' just to be saved.
  ''' </summary>
  Protected Function SaveDependencies(sqlConn As SqlClient.SqlConnection,
                                      Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
    SaveDependencies = 0
    If m_RevisionAlertStaffGroups IsNot Nothing Then SaveDependencies += OnSiteBusinessEntityBaseWithSavePattern.Save(RevisionAlertStaffGroups, sqlConn, sqlTrans)
    If m_RevisionAlertUsers IsNot Nothing Then SaveDependencies += OnSiteBusinessEntityBaseWithSavePattern.Save(RevisionAlertUsers, sqlConn, sqlTrans)
  End Function

  ''' <summary>
  ''' Extends the base end-of-save to both alert lists, but only once they have been loaded.
  ''' </summary>
  Protected Overrides Sub EndSaveEntityInternal()
    MyBase.EndSaveEntityInternal()
    If m_RevisionAlertStaffGroups IsNot Nothing Then m_RevisionAlertStaffGroups.EndSaveEntities()
    If m_RevisionAlertUsers IsNot Nothing Then m_RevisionAlertUsers.EndSaveEntities()
  End Sub

#End Region

#Region "PERMISSIONS"

  Protected Overrides Function GetNewPermissionRetriever() As PermissionRetriever
    Return New DocumentTypePermissionRetriever
  End Function

  Private Class DocumentTypePermissionRetriever
    Inherits PermissionRetriever(Of DocumentType)

    ''' <summary>
    ''' Placeholder types map to the plain view permission code. Real types get the code followed by
    ''' "_" and their TypeID, so each type can have its own view permission.
    ''' </summary>
    Protected Overloads Overrides Function GetViewPermissionId(businessEntity As DocumentType, permissionAssister As PermissionAssister) As String
      If businessEntity Is AllDocumentTypeType Or businessEntity Is EmptyDocumentType Then Return PermissionCodeEnum.DocTyp_View.ToString
      Return PermissionCodeEnum.DocTyp_View.ToString & "_" & businessEntity.TypeID.ToString
    End Function

  End Class

#End Region

#Region "SORTING SUPPORTER    "

  ''' <summary>
  ''' The sorter is built on the first call and reused; it sorts by Description, ascending.
  ''' </summary>
  Public Shared Function GetSortByDescriptionAscending() As SortingSupporter(Of DocumentType)
    Static sortByDescriptionAscending As SortingSupporter(Of DocumentType)
    If sortByDescriptionAscending Is Nothing Then
      sortByDescriptionAscending = SortingSupporter(Of DocumentType).Create(DocumentType.DescriptionDescriptor.Name, System.ComponentModel.ListSortDirection.Ascending)
    End If
    Return sortByDescriptionAscending
  End Function

#End Region

End Class
