Imports System.Collections.Concurrent
Imports System.Data.SqlClient
Imports System.Text
Imports FenvoRix.Foundation

''' <summary>
''' A client's workflow. It reaches its Client through the inherited OwningContact, is built with
''' GetNewClientWorkflow or by the load builder, and is saved to the ClientWorkflow table. Its
''' permission and business-rule overrides decide which reads, edits, inserts and child changes are
''' allowed. The five attributes tie the listed permission codes to the class.
''' </summary>
<ClassPermissionToken(PermissionCodeEnum.AllowUserMaintainsClientWorkflowOtherSalespersons)>
<ClassPermissionToken(PermissionCodeEnum.AllowUserMaintainsClientWorkflowMyselfOnly)>
<ClassPermissionToken(PermissionCodeEnum.AllowUserMaintainsAllClientDetailsOtherSalespersons)>
<ClassPermissionToken(PermissionCodeEnum.AllowUserMaintainsClientDetailsMyselfOnly)>
<ClassPermissionToken(PermissionCodeEnum.AllowUserMaintainsClientWorkflowActivityOnly)>
Public Class ClientWorkflow
  Inherits ContactWorkflow

  ''' <summary>
  ''' The table name is used as the load builder's table, returned by DatabaseTableName for saves,
  ''' and used as the reference-load scope in Load when no filter table exists.
  ''' </summary>
  Public Const CLIENT_WORKFLOW_DATABASE_TABLE As String = "ClientWorkflow"
  Public Const CLIENT_WORKFLOW_CUSTOM_CONTROL_VALUE_DATABASE_TABLE As String = "ClientWorkflowCustomControlValue"

  ''' <summary>
  ''' Maps Client to the ClientID column. GetLoadBuilder resolves that column through the caller's
  ''' client dictionary, and GetSaveBuilder writes Client.ClientID back to it.
  ''' </summary>
  Public Shared ReadOnly ClientDescriptor As BusinessEntityPropertyDescriptor = _
    GetPropertyDescriptor(Of ClientWorkflow, Client)(Function(cw) cw.Client)

  ''' <summary>
  ''' Besides naming the column, this descriptor is passed to ValidateStringProperty in the
  ''' GatewayProblem setter.
  ''' </summary>
  Public Shared ReadOnly GatewayProblemDescriptor As BusinessEntityPropertyDescriptor = _
    GetPropertyDescriptor(Of ClientWorkflow, String)(Function(cw) cw.GatewayProblem)
  Public Shared ReadOnly GatewayWithProblemDescriptor As BusinessEntityPropertyDescriptor = _
    GetPropertyDescriptor(Of ClientWorkflow, GatewayApplicationEnum)(Function(cw) cw.GatewayWithProblem)

  ''' <summary>
  ''' Maps to the ConvertedJobID column. Loading fills only the key field m_ConvertedJobID, never
  ''' the Job object itself.
  ''' </summary>
  Public Shared ReadOnly ConvertedJobDescriptor As BusinessEntityPropertyDescriptor = _
    GetPropertyDescriptor(Of ClientWorkflow, Job)(Function(cw) cw.ConvertedJob)


#Region "Properties"

  ''' <summary>
  ''' The constructor is private, so instances come from GetNewClientWorkflow or the load builder's
  ''' entity factory. Assigning Nothing gives the enum field its zero value.
  ''' </summary>
  Private Sub New()
    m_GatewayWithProblem = Nothing
  End Sub

  ''' <summary>
  ''' The property has no field of its own. It returns the OwningContact set by GetNewClientWorkflow
  ''' or by the ClientDescriptor load column.
  ''' </summary>
  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="ClientID")>
  Public ReadOnly Property Client As Client
    Get
      Return OwningContact
    End Get
  End Property

  Private m_GatewayProblem As String
  ''' <summary>
  ''' The maximum length 2 ^ 30 - 1 is 1,073,741,823 characters, the capacity of an nvarchar(max)
  ''' column.
  ''' </summary>
  <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=2 ^ 30 - 1, IsNullable:=True)>
  Public Property GatewayProblem As String
    <DebuggerStepThrough>
    Get
      Return m_GatewayProblem
    End Get
    Set(value As String)
      ' Non-empty values are trimmed, so "  text " is stored as "text". Nothing and "" pass
      ' through unchanged.
      If Not String.IsNullOrEmpty(value) Then value = value.Trim
      ' VB string comparison treats Nothing and "" as equal. Assigning "" or whitespace-only text
      ' while the field is Nothing therefore raises no change events.
      If value <> m_GatewayProblem Then
        ' The order matters: the changing notification comes before the write, validation runs
        ' against the stored value, and the changed notification comes last.
        OnPropertyChanging()
        m_GatewayProblem = value
        ValidateStringProperty(GatewayProblemDescriptor, Me.GatewayProblem)
        OnPropertyChanged(GatewayProblemDescriptor)
      End If
    End Set
  End Property

  Private m_GatewayWithProblem As GatewayApplicationEnum
  <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
  Public Property GatewayWithProblem As GatewayApplicationEnum
    <DebuggerStepThrough>
    Get
      Return m_GatewayWithProblem
    End Get
    Set(value As GatewayApplicationEnum)
      ' Only a different enum value raises the changing and changed notifications.
      If value <> m_GatewayWithProblem Then
        OnPropertyChanging()
        m_GatewayWithProblem = value
        OnPropertyChanged(GatewayWithProblemDescriptor)
      End If
    End Set
  End Property
  
  ''' <summary>
  ''' The loaded Job object. It stays Nothing after a database load, because the load column writes
  ''' only m_ConvertedJobID.
  ''' </summary>
  Private m_ConvertedJob As Job
  ''' <summary>
  ''' The key read from the ConvertedJobID column or set with ConvertedJob; the save writes it.
  ''' </summary>
  Private m_ConvertedJobID As Guid?
  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="ConvertedJobID", IsNullable:=True)>
  Public Property ConvertedJob As Job
    <DebuggerStepThrough>
    Get
      Return m_ConvertedJob
    End Get
    Set(value As Job)
      ' This is a reference comparison, so assigning the same Job instance again raises no events.
      If value IsNot m_ConvertedJob Then
        OnPropertyChanging()
        m_ConvertedJob = value
        ' The key follows the assigned Job. Assigning Nothing clears the key to Nothing, which
        ' GetSaveBuilder then writes as a null.
        m_ConvertedJobID = value?.JobID
        OnPropertyChanged(ConvertedJobDescriptor)
      End If
    End Set
  End Property

  Public ReadOnly Property ClientName As String
    Get
      ' This requires Client to be set, because the property dereferences it directly.
      Return Client.OrganisationName
    End Get
  End Property

  Public Overrides ReadOnly Property CustomControlValueDatabaseTable As String
    Get
      Return CLIENT_WORKFLOW_CUSTOM_CONTROL_VALUE_DATABASE_TABLE
    End Get
  End Property

  Public Overrides ReadOnly Property DocumentContainerDescription As String
    Get
      ' The result reads "Documents for Client Workflow [client display name - workflow name -
      ' single-line address]". It requires both Client and Address to be set.
      Return String.Format("Documents for Client Workflow [{0} - {1} - {2}]", Client.DisplayName, Name, Address.SingleLineAddress)
    End Get
  End Property

  Public Overrides ReadOnly Property DocumentContainerPrefix As String
    Get
      Return "CW"
    End Get
  End Property

  Public Overrides ReadOnly Property DocumentReferenceTable As String
    Get
      Return "ClientWorkflowDocument"
    End Get
  End Property

  Public Overrides Function GetPermissionAssister() As IDocumentContainer.DocumentPermissionAssister
    ' A new assister wraps this workflow on each call, so document permission checks see the
    ' workflow's current status.
    Return New ClientWorkflowDocumentPermissionAssister(Me)
  End Function

  Public Overrides Function GetDocumentDirectory() As String
    ' Workflow documents share the owning client's document directory rather than having one of
    ' their own.
    Return Me.Client.GetDocumentDirectory()
  End Function

#End Region

#Region "Access Permissions"

  Public Shared Function GetValidFunctionInputTypes() As IEnumerable(Of Type)
    ' These five types form the accepted single-use input list. ClientActivity appears only in the
    ' separate multiple-use list below.
    Return New Type() {GetType(Client), GetType(ClientWorkflow), GetType(IEnumerable(Of ClientActivity)), GetType(NonWorkDayWorkflowCalendar), GetType(Service)}
  End Function

  Public Shared Function GetValidMultipleUseFunctionInputTypes() As IEnumerable(Of Type)
    Return New Type() {GetType(ClientActivity)}
  End Function

  ''' <summary>
  ''' The base columns are copied to a list, and the Client is appended as the final column object.
  ''' </summary>
  Public Overrides Function GetExecutiveReportColumnObjects() As IEnumerable(Of Object)
    Dim columnObjects As List(Of Object) = MyBase.GetExecutiveReportColumnObjects().ToList()
    columnObjects.Add(Me.Client)
    Return columnObjects
  End Function

#End Region

#Region "New Object"

  Public Shared Function GetNewClientWorkflow(client As Client) As ClientWorkflow
    ' The owning contact is set straight into the field. The new workflow is not added to the
    ' client's Workflows collection here.
    Return New ClientWorkflow() With {.m_OwningContact = client}
  End Function

  ''' <summary>
  ''' Applies client-workflow rules to documents held by a workflow. It maps specific document
  ''' requests to permission codes and blocks document changes on locked, converted workflows.
  ''' </summary>
  Protected Class ClientWorkflowDocumentPermissionAssister
    Inherits IDocumentContainer.DocumentPermissionAssister
    Private m_ContactWorkflow As ContactWorkflow
    Sub New(contactWorkflow As ContactWorkflow)
      m_ContactWorkflow = contactWorkflow
    End Sub
    ''' <summary>
    ''' Only two request and property pairs get a specific code. Every other request returns
    ''' Nothing.
    ''' </summary>
    Public Overrides Function GetPermissionCode(permissionAssister As PermissionAssister) As PermissionCodeEnum?
      ' Saving changes to a document's Description requires
      ' AllowUserMaintainsClientWorkflowOnlyIfAssignedTo.
      If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.SaveChanges) AndAlso
        String.Equals(permissionAssister.Name, Document.DescriptionDescriptor.Name) Then
        Return PermissionCodeEnum.AllowUserMaintainsClientWorkflowOnlyIfAssignedTo
      ElseIf permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.VersionRelevantSave) AndAlso
        String.Equals(permissionAssister.Name, s_Unversion) Then
        Return PermissionCodeEnum.AllowUserMarksClientWorkflowDocumentForVersioning
      End If
      Return Nothing
    End Function

    Public Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean
      ' Document requests are refused only when all of these hold: the workflow has the
      ' converted-to-job status, LockConvertedContactWorkflow is on, and the request carries
      ' neither SkipActivitySaveRules nor DisableEnableRelevanceChecking. Either flag lets the
      ' request through.
      If Equals(m_ContactWorkflow.WorkflowStatus, ContactWorkflowStatus.GetConvertedToJobWorkflowStatus()) AndAlso
       Activity.Options.LockConvertedContactWorkflow AndAlso
       (Not permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.SkipActivitySaveRules) And
       Not permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.DisableEnableRelevanceChecking)) Then
        Return False
      End If
      Return True
    End Function

  End Class

#End Region

#Region "Instance Methods"

  Public Overrides Function GetAlias() As String
    Return Me.Name
  End Function

#End Region

#Region "Function Methods"

  Protected Overrides Function GetNewNonWorkDayCalendar() As NonWorkDayWorkflowCalendar
    ' Client workflows use the client-specific non-work-day calendar.
    Return New NonWorkDayClientCalendar
  End Function

  Protected Overrides Function GetNewWorkflowActivity() As ContactActivity
    ' The new activity is linked back to this workflow before it is returned.
    Dim workflowActivity As ClientActivity = New ClientActivity()
    workflowActivity.Workflow = Me
    Return workflowActivity
  End Function

#End Region

#Region "Workflow Status Methods"

  Protected Overrides Function CanRecalculateWorkflowStatus() As Boolean
    If Not MyBase.CanRecalculateWorkflowStatus() Then Return False
    ' Recalculation stops once every activity is complete. All returns True for an empty sequence,
    ' so a workflow with no activities is never recalculated either.
    If Me.Activities.All(Function(a) a.IsComplete) Then Return False
    Return True
  End Function

  Protected Overrides Function GetAutomaticWorkflowStatus() As WorkflowStatus
    ' When the base rule yields no status, the default contact workflow status is used instead.
    Return If(MyBase.GetAutomaticWorkflowStatus(), ContactWorkflowStatus.GetDefaultContactWorkflowStatus())
  End Function

#End Region

#Region "Load and Save Methods"

  Protected Overrides ReadOnly Property DatabaseTableName As String
    Get
      Return CLIENT_WORKFLOW_DATABASE_TABLE
    End Get
  End Property

  Protected Overrides Function GetLateLoadedActivities(sqlConn As SqlConnection, sqlTrans As SqlTransaction) As IEnumerable(Of ContactActivity)
    ' This loads the activities of this single workflow on demand, using the caller's connection
    ' and transaction. End-of-load processing runs for each loaded activity.
    Return ClientActivity.Load(New ClientActivityLoadOptions() With {.ContactWorkflow = Me, .ShouldCallEndLoadData = True}, sqlConn, sqlTrans)
  End Function

  Public Shared Function GetLoadBuilder(clientDictionary As IDictionary(Of Guid, Client), sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As SqlLoadBuilderWithContext(Of ClientWorkflow)
    ' Statuses are loaded once per builder and looked up by key while rows are read.
    Dim workflowStatusDictionary As Dictionary(Of Guid, ContactWorkflowStatus) = ContactWorkflowStatus.Load(sqlConn, sqlTrans).ToDictionary(Function(cws) cws.PrimaryKey)
    Dim loadBuilder = ContactWorkflow.GetLoadBuilder(Of ClientWorkflow)()

    loadBuilder.DatabaseTable = CLIENT_WORKFLOW_DATABASE_TABLE
    ' One ClientWorkflow is created per row, keyed by its WorkflowID column.
    loadBuilder.GetAndSetEntityFactory(Of Guid)(Function()
                                                  Return New ClientWorkflow()
                                                End Function, False).AddDataKeyElement(ContactWorkflow.WorkflowIDDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element1 = valueFromDatabase)

    ' The status and client columns are written directly to fields. A key missing from either
    ' dictionary makes the indexer throw KeyNotFoundException, so the caller must supply every
    ' client that the selected rows reference.
    loadBuilder.AddColumn(Of Guid, ClientWorkflow)(Workflow.WorkflowStatusDescriptor, Sub(cw, valueFromDatabase) cw.m_WorkflowStatus = workflowStatusDictionary(valueFromDatabase))
    loadBuilder.AddColumn(Of Guid, ClientWorkflow)(ClientDescriptor, Sub(cw, valueFromDatabase) cw.m_OwningContact = clientDictionary(valueFromDatabase))
    ' These two columns go through the public setters. Trimming, validation and change
    ' notifications therefore also run during load.
    loadBuilder.AddColumn(Of String, ClientWorkflow)(GatewayProblemDescriptor, Sub(cw, valueFromDatabase) cw.GatewayProblem = valueFromDatabase)
    loadBuilder.AddColumn(Of GatewayApplicationEnum, ClientWorkflow)(GatewayWithProblemDescriptor, Sub(cw, valueFromDatabase) cw.GatewayWithProblem = valueFromDatabase)
    ' Only the key is kept. ConvertedJob stays Nothing until it is assigned.
    loadBuilder.AddColumn(Of Guid?, ClientWorkflow)(ConvertedJobDescriptor, Sub(cw, valueFromDatabase) cw.m_ConvertedJobID = valueFromDatabase)

    Return loadBuilder.GetSelf
  End Function

  Protected Overrides Function GetSaveBuilder() As SqlBuilder
    Dim saveBuilder As SqlBuilder = MyBase.GetSaveBuilder()
    ' Client must be set before saving, since its ClientID is read here.
    saveBuilder.AddColumn(ClientDescriptor, Me.Client.ClientID)
    saveBuilder.AddColumn(GatewayProblemDescriptor, Me.GatewayProblem)
    saveBuilder.AddColumn(GatewayWithProblemDescriptor, Me.GatewayWithProblem)
    ' A missing converted-job key becomes Guid.Empty, and SaveGuidEmptyAsNull turns Guid.Empty
    ' into a database null.
    saveBuilder.AddColumn(ConvertedJobDescriptor, If(m_ConvertedJobID, Guid.Empty)).SaveGuidEmptyAsNull = True

    ' For new rows only, an offline sync log entry is written as a pre-save step, using the same
    ' connection and transaction as the save.
    If Me.PersistenceState = IPersistenceState.PersistenceStateEnum.Insert Then
      saveBuilder.AddPreSaveFunction(Function(sc, st) OfflineSyncLog.Insert(Me, OfflineSyncLog.ActionEnum.Insert, sc, st))
    End If

    Return saveBuilder.GetSelf
  End Function

  ''' <summary>
  ''' Loads workflows, optionally with their activities, question answers, predecessors, messages
  ''' and start links, in one pass on the given connection. Each workflow's end-of-load step is
  ''' deferred until everything is attached.
  ''' </summary>
  Public Overloads Shared Function Load(loadOptions As ClientWorkflowLoadOptions, sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As List(Of ClientWorkflow)
    Dim clientWorkflowList As List(Of ClientWorkflow) = Nothing

    ' The filter table created from the load options lives only inside this Using block, so every
    ' query that joins to it must run here.
    Using loadOptions.CreateAndPopulateFilterTable(sqlConn, sqlTrans)
      ' Only Client contacts from the options form the lookup. Two clients with the same
      ' PrimaryKey make ToDictionary throw ArgumentException.
      Dim clientWorkflowLoadBuilder As SqlLoadBuilderWithContext(Of ClientWorkflow) = ClientWorkflow.GetLoadBuilder(loadOptions.Contacts.OfType(Of Client).ToDictionary(Function(c) c.PrimaryKey), sqlConn, sqlTrans)
      ' Automatic end-of-load is turned off so that EndLoadEntity can run after activities and
      ' references are attached, at the end of this method.
      clientWorkflowLoadBuilder.EndLoadData = False

      If loadOptions.LoadActivities Then

        ' Dictionaries for Late Loading of Activities
        Dim serviceDictionary As Dictionary(Of Guid, Service) = Service.Load(sqlConn, sqlTrans).ToDictionary(Function(s) s.PrimaryKey)
        ' Users come from the in-memory AllUsers collection rather than a query.
        Dim userDictionary As Dictionary(Of Guid, User) = User.AllUsers.ToDictionary(Function(u) u.PrimaryKey)
        Dim serviceProviderDictionary As Dictionary(Of Guid, ServiceProvider) = ServiceProvider.Load(sqlConn, sqlTrans, Nothing).ToDictionary(Function(sp) sp.ServiceProviderID)
        ' Filled as workflow rows are read and handed to the activity builder, so activity rows
        ' can find their parent workflow by ID.
        Dim clientWorkflowDictionary As New ConcurrentDictionary(Of Guid, ClientWorkflow)

        clientWorkflowLoadBuilder.AddColumn(Of Guid, ClientWorkflow)(ContactWorkflow.WorkflowIDDescriptor,
             Sub(cw, valueFromDatabase)
               ' If an ID is added twice, TryAdd keeps the first instance and ignores the later
               ' one.
               clientWorkflowDictionary.TryAdd(valueFromDatabase, cw)
               cw.EnsureActivitiesAreLateLoaded(sqlConn, sqlTrans)
             End Sub)

        ' The activity builder is nested under the workflow builder, so the single Load call
        ' further down reads both. It receives the service, provider, user and workflow lookups.
        Dim clientActivityLoadBuilder As SqlLoadBuilderWithContext(Of ClientActivity) = clientWorkflowLoadBuilder.AddLoadBuilder(Of ClientActivity)(ClientActivity.GetLoadBuilder(serviceDictionary, serviceProviderDictionary, userDictionary, clientWorkflowDictionary))

        ' Without a filter table, no join is added and the activity query is not narrowed by one.
        If loadOptions.WasFilterTableCreated Then
          Dim clientActivityJoinStringBuilder As New StringBuilder(256)
          ' The placeholder tokens are replaced below. A filter table T and an activity alias A
          ' give " INNER JOIN T cw ON A.(activity's workflow column) = cw.(workflow ID column)".
          clientActivityJoinStringBuilder.AppendLine(" INNER JOIN <ClientWorkflowFilterTable> cw ON <DatabaseTableAlias>.<ClientWorkflow> = cw.<ClientWorkflowID>")
          clientActivityJoinStringBuilder.Replace("<ClientWorkflowFilterTable>", loadOptions.FilterTableName)
          clientActivityJoinStringBuilder.Replace("<DatabaseTableAlias>", clientActivityLoadBuilder.DatabaseTableAlias)
          clientActivityJoinStringBuilder.Replace("<ClientWorkflow>", ClientActivity.ClientWorkflowDescriptor.DatabaseColumnName)
          clientActivityJoinStringBuilder.Replace("<ClientWorkflowID>", ContactWorkflow.WorkflowIDDescriptor.DatabaseColumnName)
          clientActivityLoadBuilder.DatabaseTableJoinQuery = clientActivityJoinStringBuilder.ToString

          clientActivityLoadBuilder.AddColumn(Of Guid, ClientActivity)(ClientActivity.ClientWorkflowDescriptor,
             Sub(ca, valueFromDatabase)
               ' Each activity row is appended to its workflow's Activities. The indexer throws if
               ' that workflow was not registered by the WorkflowID handler above.
               clientWorkflowDictionary(valueFromDatabase).Activities.AddFromDataBase(ca)
             End Sub)
        End If
        clientActivityLoadBuilder = Nothing
      End If

      If loadOptions.WasFilterTableCreated Then
        Dim clientWorkflowJoinStringBuilder As New StringBuilder(256)
        ' The join limits the loaded workflows to IDs present in the filter table.
        clientWorkflowJoinStringBuilder.AppendLine("INNER JOIN <ClientWorkflowFilterTable> cf ON <TableAlias>.<ClientWorkflowID> = cf.<ClientWorkflowID>")
        clientWorkflowJoinStringBuilder.Replace("<ClientWorkflowFilterTable>", loadOptions.FilterTableName)
        clientWorkflowJoinStringBuilder.Replace("<ClientID>", Client.ClientIDDescriptor.DatabaseColumnName)
        clientWorkflowJoinStringBuilder.Replace("<TableAlias>", clientWorkflowLoadBuilder.DatabaseTableAlias)
        clientWorkflowJoinStringBuilder.Replace("<ClientWorkflowID>", ContactWorkflow.WorkflowIDDescriptor.DatabaseColumnName)
        clientWorkflowLoadBuilder.DatabaseTableJoinQuery = clientWorkflowJoinStringBuilder.ToString
      End If

      ' One call runs the workflow query together with any nested activity builder.
      clientWorkflowList = clientWorkflowLoadBuilder.Load(sqlConn, sqlTrans)
      clientWorkflowLoadBuilder = Nothing

      If loadOptions.LoadActivities Then
        ' Start links found while loading references are collected here and resolved only after
        ' the whole load has finished.
        Dim activityStartLinkBag As New ConcurrentBag(Of ActivityStartLink)
        ' References are read for every loaded ClientActivity. They are scoped to the filter table
        ' when one exists, and otherwise to the whole ClientWorkflow table.
        Activity.GetReferenceLoadBuilder(clientWorkflowList.SelectMany(Function(w) w.Activities).OfType(Of ClientActivity),
                                           If(loadOptions.WasFilterTableCreated, loadOptions.FilterTableName, CLIENT_WORKFLOW_DATABASE_TABLE),
                                           ContactWorkflow.WorkflowIDDescriptor.DatabaseColumnName,
                                           "ClientActivity",
                                           Activity.ActivityIDDescriptor.DatabaseColumnName,
                                           ClientActivity.ClientWorkflowDescriptor.DatabaseColumnName,
                                           "ClientActivityQuestionAnswer",
                                           QuestionAnswer.ActivityDescriptor.DatabaseColumnName,
                                           "ClientActivityPredecessor",
                                           ClientActivity.Predecessor_WorkflowIDDescriptor,
                                           ClientActivity.Predecessor_WorkflowIDDescriptor.DatabaseColumnName,
                                           "ClientActivityMessage",
                                           activityStartLinkBag).Load(sqlConn, sqlTrans)

        Dim activityStartLink As ActivityStartLink = Nothing
        ' TryTake drains the bag until it is empty. ConcurrentBag returns items in no defined
        ' order.
        While activityStartLinkBag.TryTake(activityStartLink)
          activityStartLink.AssociateSourceToDestination()
        End While

      End If
    End Using

    ' This runs once per workflow after the filter table is gone, replacing the end-of-load step
    ' disabled earlier.
    clientWorkflowList.ForEach(Sub(w) w.EndLoadEntity())

    Return clientWorkflowList
  End Function

#End Region

#Region "Permission Methods"

  ''' <summary>
  ''' The three workflow-status descriptors, the two creation-audit descriptors and the gateway-sync
  ''' descriptor count as used for any intent. Every other descriptor is decided by ContactWorkflow.
  ''' </summary>
  Protected Shared Shadows Function IsPropertyUsedInClass(propertyDescriptor As BusinessEntityPropertyDescriptor, intent As BusinessEntityBase.IsPropertyUsedIntentEnum) As Boolean
    If propertyDescriptor Is Workflow.WorkflowStatusDescriptor Then Return True
    If propertyDescriptor Is Workflow.WorkflowStatusLastUpdatedByDescriptor Then Return True
    If propertyDescriptor Is Workflow.WorkflowStatusLastUpdatedOnDescriptor Then Return True
    If propertyDescriptor Is OnSiteBusinessEntityBaseWithSavePattern.CreatedByDescriptor Then Return True
    If propertyDescriptor Is OnSiteBusinessEntityBaseWithSavePattern.CreatedOnDescriptor Then Return True
    If propertyDescriptor Is BusinessEntityBase.SynchronisedByGatewayDescriptor Then Return True
    Return ContactWorkflow.IsPropertyUsedInClass(propertyDescriptor, intent)
  End Function

  Private Shared Function GetGatewayDatabuildUnSettableProperties() As HashSet(Of String)
    ' The Static local is built on the first call and reused afterwards. It holds only the Name
    ' property.
    Static unSettableProperties As New HashSet(Of String) From {ContactWorkflow.NameDescriptor.Name}
    Return unSettableProperties
  End Function

  Protected Overrides Function IsPermissionRelevant(permissionAssister As PermissionAssister) As Boolean
    ' The base check must pass first. Each flag in the request is then checked on its own, so a
    ' request carrying several flags must satisfy every matching salesperson check.
    If Not MyBase.IsPermissionRelevant(permissionAssister) Then Return False

    If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Read) Then
      If Not Contact.AreSalespersonPermissionsRelevent(Me.Client, permissionAssister, PermissionCodeEnum.AllowUserMaintainsClientWorkflowActivityOnly, PermissionCodeEnum.AllowUserMaintainsClientDetailsMyselfOnly, Nothing) Then Return False
    End If

    If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Insert) AndAlso
      Not Contact.AreSalespersonPermissionsRelevent(Me.Client, permissionAssister, PermissionCodeEnum.AllowUserMaintainsClientWorkflowOtherSalespersons, PermissionCodeEnum.AllowUserMaintainsClientWorkflowMyselfOnly, PermissionCodeEnum.AllowUserMaintainsAllClientDetailsOtherSalespersons) Then
      Return False
    End If

    If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.VersionRelevantSave) Then
      If Not Contact.AreSalespersonPermissionsRelevent(Me.Client, permissionAssister, PermissionCodeEnum.AllowUserVersionsClientWorkflowDocumentsOtherSalespersons, PermissionCodeEnum.AllowUserVersionsClientWorkflowDocumentsMyselfOnly, Nothing) Then Return False
    End If

    ' Saving changes needs both the workflow-edit and the client-details-edit salesperson
    ' permissions.
    If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.SaveChanges) Then
      If Not Contact.AreSalespersonPermissionsRelevent(Me.Client, permissionAssister, PermissionCodeEnum.AllowUserEditsClientWorkflowOtherSalespersons, PermissionCodeEnum.AllowUserEditsClientWorkflowMyselfOnly, Nothing) Then Return False
      If Not Contact.AreSalespersonPermissionsRelevent(Me.Client, permissionAssister, PermissionCodeEnum.AllowUserEditsClientDetailsOtherSalespersons, PermissionCodeEnum.AllowUserEditsClientDetailsMyselfOnly, Nothing) Then Return False
    End If

    Return True
  End Function

  ''' <summary>
  ''' Business rules are applied after the base rules pass, and they depend on the request flags,
  ''' the property name, the workflow status and the connectivity state.
  ''' </summary>
  Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean
    If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then Return False

    If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.SaveChanges) Then
      ' On a converted workflow with LockConvertedContactWorkflow on, the name, start date, status
      ' name, address, detailed description and detailed-description fields cannot be edited.
      If Me.WorkflowStatus Is ContactWorkflowStatus.GetConvertedToJobWorkflowStatus() AndAlso Activity.Options.LockConvertedContactWorkflow Then
        If permissionAssister.Name = ContactWorkflow.NameDescriptor.Name Then Return False
        If permissionAssister.Name = Workflow.StartDateDescriptor.Name Then Return False
        If permissionAssister.Name = Workflow.WorkflowStatusNameDescriptor.Name Then Return False
        If permissionAssister.Name = ProductionWorkflow(Of ContactActivity).AddressDescriptor.Name Or
          permissionAssister.Name = ProductionWorkflow(Of ContactActivity).SingleLineAddressDescriptor.Name Then Return False
        If permissionAssister.Name = ContactWorkflow.DetailedDescriptionDescriptor.Name Then Return False
      End If

      ' The created job contract number is fixed whenever the workflow is converted, whether or
      ' not the lock option is on.
      If Me.WorkflowStatus Is ContactWorkflowStatus.GetConvertedToJobWorkflowStatus() AndAlso
        permissionAssister.Name = ContactWorkflow.CreatedJobContractNoDescriptor.Name Then Return False

      ' Workflows synchronised by the Databuild gateway cannot have their Name changed.
      If MyBase.SynchronisedByGateway.Contains(GatewayApplicationEnum.Databuild) AndAlso
        GetGatewayDatabuildUnSettableProperties().Contains(permissionAssister.Name) Then Return False

      ' The contract number cannot be edited while offline.
      If String.Equals(permissionAssister.Name, ContactWorkflow.CreatedJobContractNoDescriptor.Name) And
        OnSiteBusinessEntityBase.Connectivity.IsOffline() Then Return False

      If permissionAssister.Name = ContactWorkflow.SequenceDescriptor.Name Then
        If OnSiteBusinessEntityBase.Connectivity.IsOffline() Then Return False
        ' The assister must be a PropertyPermissionAssister, otherwise DirectCast throws. Its
        ' value is converted with CInt.
        Dim newSequence As Integer = CInt(DirectCast(permissionAssister, PropertyPermissionAssister).Value)
        ' A workflow cannot move past either end of the client's list. For example, if the first
        ' workflow has Sequence 1, a new value of 0 is refused, and the last workflow cannot take
        ' a higher value.
        If newSequence < Sequence And Me Is Me.Client.Workflows.First() Then Return False
        If newSequence > Sequence And Me Is Me.Client.Workflows.Last() Then Return False
      End If
    End If

    ' Deleting is refused for converted workflows while LockConvertedContactWorkflow is on.
    If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Delete) AndAlso
      Me.WorkflowStatus Is ContactWorkflowStatus.GetConvertedToJobWorkflowStatus() AndAlso
      Activity.Options.LockConvertedContactWorkflow Then Return False

    If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.AddChild) Then
      If Me.WorkflowStatus Is ContactWorkflowStatus.GetConvertedToJobWorkflowStatus() AndAlso Activity.Options.LockConvertedContactWorkflow Then Return False
      ' Adding to the Activities collection is refused while offline.
      If String.Equals(permissionAssister.Name, Workflow(Of ContactActivity).ActivitiesDescriptor.Name) AndAlso OnSiteBusinessEntityBase.Connectivity.IsOffline() Then Return False
    End If

    If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.RemoveChild) Then
      If Me.WorkflowStatus Is ContactWorkflowStatus.GetConvertedToJobWorkflowStatus() AndAlso Activity.Options.LockConvertedContactWorkflow Then Return False
      ' Removing from the Activities collection is refused while offline, matching the add rule
      ' above.
      If String.Equals(permissionAssister.Name, Workflow(Of ContactActivity).ActivitiesDescriptor.Name) AndAlso OnSiteBusinessEntityBase.Connectivity.IsOffline() Then Return False
    End If

    Return True
  End Function

#End Region

End Class
