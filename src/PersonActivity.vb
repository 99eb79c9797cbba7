' Represents an activity that belongs to a PersonWorkflow and maps it onto the PersonActivity
' tables. The workflow is stored in the inherited Workflow slot and reached through
' PersonWorkflow, and the message-container members pass through to the workflow's Person. Load
' builds the lookup dictionaries, loads the rows (optionally joined to a filter table), loads
' reference data that fills a bag of start links, drains that bag, and only then ends the load.
' Saving adds the workflow key, and new rows also queue an offline-sync log insert. The permission
' overrides add salesperson, completion-date and converted-workflow rules on top of the base
' checks.
Imports System.Collections.Concurrent
Imports FenvoRix.Foundation
Imports System.Text

<ClassPermissionToken(PermissionCodeEnum.PersonSalesman1ModuleAccess)>
<ClassPermissionToken(PermissionCodeEnum.PersonSalesman2ModuleAccess)>
<ClassPermissionToken(PermissionCodeEnum.PersonSalesman3ModuleAccess)>
Public Class PersonActivity
  Inherits ContactActivity

#Region "Constants"
  Public Const PERSON_ACTIVITY_DATABASE_TABLE As String = "PersonActivity"
  Public Const PERSON_ACTIVITY_PREDECESSOR_DATABASE_TABLE As String = "PersonActivityPredecessor"
  Public Const PERSON_ACTIVITY_QUESTION_ANSWER_DATABASE_TABLE As String = "PersonActivityQuestionAnswer"
#End Region

#Region "Properties"
  ''' <summary>
  ''' Stored in the WorkflowID column but backed by the inherited Workflow, so the getter's
  ''' DirectCast throws InvalidCastException if Workflow holds a workflow of another type; Nothing
  ''' passes through as Nothing.
  ''' </summary>
  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="WorkflowID")>
  Public Property PersonWorkflow As PersonWorkflow
    <DebuggerStepThrough()> Get
      Return DirectCast(Me.Workflow, PersonWorkflow)
    End Get
    <DebuggerStepThrough()> Set(value As PersonWorkflow)
      Me.Workflow = value
    End Set
  End Property
  ''' <summary>
  ''' Shared descriptor reused by the load builder, the save builder and PersonActivityLoadOptions,
  ''' so all three agree on the WorkflowID column.
  ''' </summary>
  Public Shared ReadOnly PersonWorkflowDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of PersonActivity, PersonWorkflow)(Function(pa) pa.PersonWorkflow)
  ''' <summary>
  ''' A separate WorkflowID descriptor for the predecessor table, handed out by
  ''' GetPredecessorWorkflowColumnDescriptor rather than reusing the main-table descriptor.
  ''' </summary>
  Public Shared ReadOnly Predecessor_WorkflowIDDescriptor As New BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier) With {.DatabaseColumnName = "WorkflowID"}
#End Region

#Region "Constructors"
  Public Sub New()
  End Sub
#End Region

  ''' <summary>
  ''' Prefixes the workflow's sequence and name when a workflow is set, e.g. sequence 3, name
  ''' "Intro" and base text "Call" give "[3:Intro] Call"; N0 drops decimals and adds group
  ''' separators.
  ''' </summary>
  Public Overrides ReadOnly Property Description As String
    <DebuggerStepThrough()> Get
      If (PersonWorkflow Is Nothing) Then
        Return MyBase.Description
      Else
        Return String.Format("[{0:N0}:{1}] {2}", PersonWorkflow.Sequence, PersonWorkflow.Name, MyBase.Description)
      End If
    End Get
  End Property

#Region "IMessagesContainer Implementation"

  ''' <summary>
  ''' The members in this region dereference PersonWorkflow.Person without a Nothing check, so
  ''' unlike Description they need the workflow and its person to be loaded.
  ''' </summary>
  Public Overrides ReadOnly Property MessageContainerShortDescription As String
    Get
      Return PersonWorkflow.Person.MessageContainerShortDescription
    End Get
  End Property

  Public Overrides ReadOnly Property MessageReferenceTable As String
    Get
      Return "PersonActivityMessage"
    End Get
  End Property

  ''' <summary>
  ''' Active only when the base container, the workflow status and the owning person are all active;
  ''' checks run in that order, so the workflow is not touched when the base check already fails.
  ''' </summary>
  Public Overrides ReadOnly Property IsMessageContainerActive As Boolean
    Get
      If Not MyBase.IsMessageContainerActive Then
        Return False
      End If

      If Not PersonWorkflow.WorkflowStatus.IsActiveWorkflow() Then
        Return False
      End If

      If Not PersonWorkflow.Person.IsMessageContainerActive Then
        Return False
      End If

      Return True
    End Get
  End Property

  Public Overrides Function GetDocumentDirectory() As String
    Return PersonWorkflow.Person.GetDocumentDirectory()
  End Function

#End Region

#Region "Carbon Copying"
  ''' <summary>
  ''' Returns a new PersonActivity so a carbon copy keeps the concrete type and its person-specific
  ''' tables.
  ''' </summary>
  Protected Overrides Function GetNewCarbonCopyActivity() As Activity
    Return New PersonActivity()
  End Function

  Protected Overrides Function IsCarbonCopyable() As Boolean
    Return True
  End Function
#End Region

#Region "Methods : Private"
  Protected Overrides ReadOnly Property DatabaseTableName As String
    Get
      Return PERSON_ACTIVITY_DATABASE_TABLE
    End Get
  End Property

  Public Overrides Function GetPredecessorDatabaseTableName() As String
    Return PERSON_ACTIVITY_PREDECESSOR_DATABASE_TABLE
  End Function

  Public Overrides Function GetQuestionAnswerDatabaseTableName() As String
    Return PERSON_ACTIVITY_QUESTION_ANSWER_DATABASE_TABLE
  End Function

  Public Overrides Function GetPredecessorWorkflowColumnDescriptor() As BusinessEntityPropertyDescriptor
    Return Predecessor_WorkflowIDDescriptor
  End Function

  ''' <summary>
  ''' Adds a join to the filter table only when the options created one, restricting rows to its
  ''' activity IDs. For example, with filter table F, alias pa and column ActivityID the text
  ''' becomes " INNER JOIN F ft ON pa.ActivityID = ft.ActivityID". Without a filter table no join is
  ''' added.
  ''' </summary>
  Public Shared Function GetLoadBuilder(serviceDict As IDictionary(Of Guid, Service), serviceProviderDict As IDictionary(Of Guid, ServiceProvider), userDict As IDictionary(Of Guid, User), workflowDict As IDictionary(Of Guid, PersonWorkflow), loadOptions As PersonActivityLoadOptions) As SqlLoadBuilderWithContext(Of PersonActivity)
    Dim result = GetLoadBuilder(serviceDict, serviceProviderDict, userDict, workflowDict)

    If (loadOptions.WasFilterTableCreated) Then
      Dim sb As New StringBuilder(256)

      sb.AppendLine(" INNER JOIN <FilterTable> ft ON <DatabaseTableAlias>.<ActivityID> = ft.<ActivityID>")
      sb.Replace("<FilterTable>", loadOptions.FilterTableName)
      sb.Replace("<DatabaseTableAlias>", result.DatabaseTableAlias)
      sb.Replace("<ActivityID>", Activity.ActivityIDDescriptor.DatabaseColumnName)

      result.DatabaseTableJoinQuery = sb.ToString()
    End If

    Return result.GetSelf()
  End Function

  ''' <summary>
  ''' The factory is keyed on ActivityID. The workflow column is resolved by indexing workflowDict,
  ''' so any row whose WorkflowID is not in the dictionary raises KeyNotFoundException; callers must
  ''' supply every workflow the query can return.
  ''' </summary>
  Public Shared Function GetLoadBuilder(serviceDict As IDictionary(Of Guid, Service), serviceProviderDict As IDictionary(Of Guid, ServiceProvider), userDict As IDictionary(Of Guid, User), workflowDict As IDictionary(Of Guid, PersonWorkflow)) As SqlLoadBuilderWithContext(Of PersonActivity)
    Dim result = Activity.GetLoadBuilder(Of PersonActivity)(serviceDict, serviceProviderDict, userDict)
    result.DatabaseTable = PERSON_ACTIVITY_DATABASE_TABLE

    result.GetAndSetEntityFactory(Of Guid)(Function() New PersonActivity, False).AddDataKeyElement(Of Guid)(ActivityIDDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element1 = valueFromDatabase)

    result.AddColumn(Of Guid, PersonActivity)(PersonWorkflowDescriptor, Sub(ca, valueFromDatabase) ca.PersonWorkflow = workflowDict(valueFromDatabase))

    Return result.GetSelf()
  End Function

  ''' <summary>
  ''' Writes the workflow's primary key, so PersonWorkflow must be set before saving.
  ''' </summary>
  Protected Overrides Function GetSaveBuilder() As SqlBuilder
    Dim result = MyBase.GetSaveBuilder()

    result.AddColumn(PersonWorkflowDescriptor, PersonWorkflow.PrimaryKey)

    ' Only new (Transient) entities register the pre-save function. It runs with the same
    ' connection and transaction, so the offline-sync Insert entry is tied to the transaction that
    ' writes the row.
    If (PersistenceState = Foundation.IPersistenceState.PersistenceStateEnum.Transient) Then
      Dim preSaveFunc As Func(Of SqlClient.SqlConnection, SqlClient.SqlTransaction, Integer) = Function(sqlConn, sqlTrans)
                                                                                                  Return OfflineSyncLog.Insert(Me, OfflineSyncLog.ActionEnum.Insert, sqlConn, sqlTrans)
                                                                                                End Function

      result.AddPreSaveFunction(preSaveFunc)
    End If

    Return result.GetSelf()
  End Function

  Public Shared Function Load(loadOptions As PersonActivityLoadOptions, sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As List(Of PersonActivity)
    ' The filter-table token lives for the whole load and is disposed when the function returns,
    ' after both the main and the reference queries have used the table.
    Using FilterTableToken = loadOptions.CreateAndPopulateFilterTable(sqlConn, sqlTrans)
      Dim serviceDict = Service.Load(sqlConn, sqlTrans).ToDictionary(Function(s) s.PrimaryKey)
      Dim serviceProviderDict = ServiceProvider.Load(sqlConn, sqlTrans, Nothing).ToDictionary(Function(sp) sp.ServiceProviderID)
      Dim userDict = User.AllUsers.ToDictionary(Function(u) u.UserID)
      ' Only the options' single ContactWorkflow is in the dictionary, so the load relies on the
      ' filter restricting rows to that workflow. A Nothing ContactWorkflow fails in the key
      ' selector.
      Dim workflowDict = New PersonWorkflow() {loadOptions.ContactWorkflow}.ToDictionary(Function(cw) cw.PrimaryKey)

      Dim caLoadBuilder = PersonActivity.GetLoadBuilder(serviceDict, serviceProviderDict, userDict, workflowDict, loadOptions)
      ' End-of-load is deferred so that the messages, answers, predecessors and start links below
      ' are attached before any entity finishes loading.
      caLoadBuilder.EndLoadData = False

      Dim result = caLoadBuilder.Load(sqlConn, sqlTrans)


      Dim activityStartLinkBag As New ConcurrentBag(Of ActivityStartLink)
      ' Reads messages, question answers and predecessors for the loaded activities. It keys off
      ' the filter table when one was created, otherwise off the whole activity table, and it
      ' collects start links into the bag.
      Dim messageLoadBuilder = Activity.GetReferenceLoadBuilder(result, If(loadOptions.WasFilterTableCreated, loadOptions.FilterTableName, PERSON_ACTIVITY_DATABASE_TABLE), Activity.ActivityIDDescriptor.DatabaseColumnName, PERSON_ACTIVITY_DATABASE_TABLE, Activity.ActivityIDDescriptor.DatabaseColumnName, Activity.ActivityIDDescriptor.DatabaseColumnName, PERSON_ACTIVITY_QUESTION_ANSWER_DATABASE_TABLE, QuestionAnswer.ActivityDescriptor.DatabaseColumnName, PERSON_ACTIVITY_PREDECESSOR_DATABASE_TABLE, Activity.Predecessor_PredecessorIDDescriptor, Activity.Predecessor_PredecessorIDDescriptor.DatabaseColumnName, "PersonActivityMessage", activityStartLinkBag)
      messageLoadBuilder.Load(sqlConn, sqlTrans)

      Dim ActivitiesWithLinks As ActivityStartLink = Nothing

      ' Drains the bag and links each start link's source to its destination; this runs after the
      ' reference load has filled the bag.
      While activityStartLinkBag.TryTake(ActivitiesWithLinks)
        ActivitiesWithLinks.AssociateSourceToDestination()
      End While

      ' Runs EndLoadEntity only when the options ask for it, which leaves callers free to finish
      ' loading later themselves.
      If loadOptions.ShouldCallEndLoadData Then
        result.ForEach(Sub(a) a.EndLoadEntity())
      End If

      Return result
    End Using
  End Function

#End Region

#Region "Methods : Permissions"

  ''' <summary>
  ''' Returns False early at the first rule that excludes the request. For user requests, the
  ''' salesperson check runs against the workflow's person with the three salesperson module codes.
  ''' For direct control or manual-rule requests on the current user's own activity, the five person
  ''' codes below are excluded.
  ''' </summary>
  Protected Overrides Function IsPermissionRelevant(permissionAssister As Foundation.PermissionAssister) As Boolean
    If Not MyBase.IsPermissionRelevant(permissionAssister) Then
      Return False
    End If

    If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.User) Then
      If Not Contact.AreSalespersonPermissionsRelevent(PersonWorkflow.Person,
                                                       permissionAssister,
                                                       PermissionCodeEnum.PersonSalesman1ModuleAccess,
                                                       PermissionCodeEnum.PersonSalesman2ModuleAccess,
                                                       PermissionCodeEnum.PersonSalesman3ModuleAccess) Then
        Return False
      End If
    End If

    If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.DirectlyApplicableToControlAccessOrManualBusinessRule) Then
      If (User Is User.CurrentlyLoggedInUser) Then
        If permissionAssister.PermissionIs(PermissionCodeEnum.PersonChangeActivityUser) Then
          Return False
        End If
        If permissionAssister.PermissionIs(PermissionCodeEnum.PersonSendTextStartDate) Then
          Return False
        End If
        If permissionAssister.PermissionIs(PermissionCodeEnum.PersonSendTextSkipDate) Then
          Return False
        End If
        If permissionAssister.PermissionIs(PermissionCodeEnum.PersonMoveToDate) Then
          Return False
        End If
        If permissionAssister.PermissionIs(PermissionCodeEnum.PersonSetSendTextsFromDate) Then
          Return False
        End If
      End If
      ' Completion-date requests must carry a value, or an ArgumentNullException is thrown. The
      ' chosen date is compared with Object.Equals against Date.Today, so a value of today at
      ' 14:00 does not count as today; only today at midnight matches.
      If String.Equals(permissionAssister.Name, CompletionDateDescriptor.Name) Then
        Dim pe As PropertyPermissionAssister = permissionAssister

        Dim assistHasChosen As DateTime? = pe.Value

        If (pe.IsValueSet = False) Then Throw New ArgumentNullException("permissionAssister.Value", "When checking if you can set the Completion Date of an Activity the Value must be set to a date.")

        ' Force-remove stays relevant only when no date is chosen and the activity is already
        ' complete.
        If permissionAssister.PermissionIs(PermissionCodeEnum.PersonForceRemoveActivity) Then
          If (pe.IsValueSet And assistHasChosen IsNot Nothing) Then Return False
          If (IsComplete = False) Then Return False
        End If

        If permissionAssister.PermissionIs(PermissionCodeEnum.PersonMarkActivityCompleteFuture) Then
          If (Me.User Is User.CurrentlyLoggedInUser) Then Return False ' As the current time changes it will look like the activity is in the future and your cant have activitys in the future
          ' cant mark as complete if its complete
          If (IsComplete) Then Return False
          ' Future but assisthaschosen is not todays date it will always be the same old future activities!
          If (pe.IsValueSet And Not Object.Equals(assistHasChosen, Date.Today.Date)) Then Return False

        End If
        If permissionAssister.PermissionIs(PermissionCodeEnum.PersonMarkActivityCompleteToday) Then
          If (pe.IsValueSet And Object.Equals(assistHasChosen, Date.Today.Date)) Then Return False
          If (IsComplete) Then Return False
        End If
      End If
    End If

    Return True
  End Function

  ''' <summary>
  ''' When the workflow is missing or has the converted-to-job status, the request is non-compliant
  ''' unless it carries the delete or the modify business-rule flag. While offline, requests on
  ''' Sequence are always non-compliant.
  ''' </summary>
  Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As Foundation.PermissionAssister) As Boolean
    If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then
      Return False
    End If

    If Workflow Is Nothing OrElse Object.Equals(Workflow.WorkflowStatus, ContactWorkflowStatus.GetConvertedToJobWorkflowStatus()) Then
      If (permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.DeleteBusinessRule) = False And
      permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.ModifyBusinessRule) = False) Then Return False
    End If

    If Connectivity.IsOffline() And String.Equals(permissionAssister.Name, Activity.SequenceDescriptor.Name) Then Return False
    Return True
  End Function

#End Region
End Class

''' <summary>
''' Supplies the person activity table, the workflow descriptor and the predecessor table to the
''' generic contact-activity load options.
''' </summary>
Public Class PersonActivityLoadOptions
  Inherits ContactActivityLoadOptions(Of PersonWorkflow)

  Public Sub New()
    MyBase.New()
  End Sub

#Region "MyBase implimentation"

  Public Overrides Function GetActivityTableName() As String
    Return PersonActivity.PERSON_ACTIVITY_DATABASE_TABLE
  End Function

  Public Overrides Function GetActivityWorkflowDescriptor() As BusinessEntityPropertyDescriptor
    Return PersonActivity.PersonWorkflowDescriptor
  End Function

  Protected Overrides Function GetPredecessorTableName() As String
    Return PersonActivity.PERSON_ACTIVITY_PREDECESSOR_DATABASE_TABLE
  End Function

#End Region

End Class
