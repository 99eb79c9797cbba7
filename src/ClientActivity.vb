' Represents an activity that belongs to a client workflow and stores it in its own client
' activity tables, while taking its message, document and activity state from that workflow's
' client. Loading runs in a fixed order: an optional filter table is created for the whole call,
' lookup dictionaries are filled, activity rows are read, related rows are attached by a reference
' loader, start links are resolved, and entities are finished last. Saving writes the workflow
' key, and for new rows it adds an offline sync log insert. Permission and business-rule overrides
' layer client-specific checks on top of the base class.
Imports FenvoRix.Foundation

'************************************************************************************************************
' Class Name - ClientActivity
'************************************************************************************************************
<FenvoRix.Foundation.ClassPermissionToken(PermissionCodeEnum.Read_Client_Activities)>
<FenvoRix.Foundation.ClassPermissionToken(PermissionCodeEnum.Read_Client_Activity_Comments)>
<FenvoRix.Foundation.ClassPermissionToken(PermissionCodeEnum.Read_Client_Activity_QuestionsAnswers)>
Public Class ClientActivity
    Inherits ContactActivity

    ''' <summary>
    ''' These table names are also returned by ClientActivityLoadOptions and passed to the reference
    ''' loader in Load, so renaming one changes every query built from them.
    ''' </summary>
    Public Const CLIENT_ACTIVITY_DATABASE_TABLE As String = "ClientActivity"
    Public Const CLIENT_ACTIVITY_PREDECESSOR_DATABASE_TABLE As String = "ClientActivityPredecessor"
    Public Const CLIENT_ACTIVITY_QUESTION_ANSWER_DATABASE_TABLE As String = "ClientActivityQuestionAnswer"

#Region "Columns"

    ''' <summary>
    ''' Built from the ClientWorkflow property, so it picks up that property's WorkflowID column
    ''' mapping; both the load and save builders use it.
    ''' </summary>
    Public Shared ReadOnly ClientWorkflowDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ClientActivity, ClientWorkflow)(Function(ca) ca.ClientWorkflow)
    ''' <summary>
    ''' Refers to the WorkflowID column of the predecessor table, not the activity table, and is
    ''' what the reference loader and GetPredecessorWorkflowColumnDescriptor receive.
    ''' </summary>
    Public Shared ReadOnly Predecessor_WorkflowIDDescriptor As New BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier) With {.DatabaseColumnName = "WorkflowID"}

#End Region

#Region "Parent & child properties"

    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="WorkflowID")>
    Public Property ClientWorkflow As ClientWorkflow
        <DebuggerStepThrough()>
        Get
            ' The workflow lives in the base Workflow property; CType throws if it holds a
            ' workflow that is not a ClientWorkflow.
            Return CType(Me.Workflow, ClientWorkflow)
        End Get
        <DebuggerStepThrough()>
        Set(ByVal value As ClientWorkflow)
            Me.Workflow = value
        End Set
    End Property

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Description As String
        <DebuggerStepThrough()>
        Get
            If Me.ClientWorkflow Is Nothing Then Return MyBase.Description
            ' With Sequence 3, workflow name Intake and base description Call, this yields
            ' "[3:Intake] Call"; N0 drops decimals and adds group separators.
            Return String.Format("[{0:N0}:{1}] {2}", Me.ClientWorkflow.Sequence, Me.ClientWorkflow.Name, MyBase.Description)
        End Get
    End Property

    Public Overrides ReadOnly Property MessageContainerShortDescription As String
        Get
            ' Unlike Description, there is no null check here, so ClientWorkflow and its Client
            ' must be set.
            Return Me.ClientWorkflow.Client.MessageContainerShortDescription
        End Get
    End Property

    Public Overrides ReadOnly Property MessageReferenceTable As String
        Get
            Return "ClientActivityMessage"
        End Get
    End Property

    Public Overrides ReadOnly Property IsMessageContainerActive As Boolean
        Get
            ' Each check returns False as soon as it fails, so the container is active only when
            ' the base, the workflow status and the client all report active.
            If Not MyBase.IsMessageContainerActive Then Return False
            If Not Me.ClientWorkflow.WorkflowStatus.IsActiveWorkflow Then Return False
            If Not Me.ClientWorkflow.Client.IsMessageContainerActive Then Return False
            Return True
        End Get
    End Property

#End Region

    Public Overrides Function GetDocumentDirectory() As String
        ' Activity documents share the owning client's directory.
        Return Me.ClientWorkflow.Client.GetDocumentDirectory
    End Function

    Protected Overrides Function GetNewCarbonCopyActivity() As Activity
        ' Makes a carbon copy a ClientActivity as well, not a base Activity.
        Return New ClientActivity
    End Function

    Protected Overrides Function IsCarbonCopyable() As Boolean
        Return True
    End Function

#Region "Database properties"

    Protected Overrides ReadOnly Property DatabaseTableName As String
        Get
            Return CLIENT_ACTIVITY_DATABASE_TABLE
        End Get
    End Property

    Public Overrides Function GetPredecessorDatabaseTableName() As String
        Return CLIENT_ACTIVITY_PREDECESSOR_DATABASE_TABLE
    End Function

    Public Overrides Function GetQuestionAnswerDatabaseTableName() As String
        Return CLIENT_ACTIVITY_QUESTION_ANSWER_DATABASE_TABLE
    End Function

    Public Overrides Function GetPredecessorWorkflowColumnDescriptor() As FenvoRix.Foundation.BusinessEntityPropertyDescriptor
        Return Predecessor_WorkflowIDDescriptor
    End Function

#End Region

#Region "Loading"

    ''' <summary>
    ''' Extends the shared Activity loader: it sets the table, the entity factory, ActivityID as the
    ''' data key, and resolves WorkflowID through workflowDict.
    ''' </summary>
    Public Shared Function GetLoadBuilder(
            ByVal serviceDict As IDictionary(Of Guid, Service),
            ByVal serviceProviderDict As IDictionary(Of Guid, ServiceProvider),
            ByVal userDict As IDictionary(Of Guid, User),
            ByVal workflowDict As IDictionary(Of Guid, ClientWorkflow)
    ) As FenvoRix.Foundation.SqlLoadBuilderWithContext(Of ClientActivity)
        Dim builder = Activity.GetLoadBuilder(Of ClientActivity)(serviceDict, serviceProviderDict, userDict)

        builder.DatabaseTable = CLIENT_ACTIVITY_DATABASE_TABLE

        builder.GetAndSetEntityFactory(Function() New ClientActivity).AddDataKeyElement(ActivityIDDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element1 = valueFromDatabase)

        ' The dictionary indexer throws KeyNotFoundException if a row's WorkflowID is not a key in
        ' workflowDict.
        builder.AddColumn(ClientWorkflowDescriptor, Sub(ca, valueFromDatabase) ca.ClientWorkflow = workflowDict(valueFromDatabase))

        Return builder.GetSelf
    End Function

    Public Shared Function GetLoadBuilder(
            ByVal serviceDict As IDictionary(Of Guid, Service),
            ByVal serviceProviderDict As IDictionary(Of Guid, ServiceProvider),
            ByVal userDict As IDictionary(Of Guid, User),
            ByVal workflowDict As IDictionary(Of Guid, ClientWorkflow),
            ByVal loadOptions As ClientActivityLoadOptions
    ) As FenvoRix.Foundation.SqlLoadBuilderWithContext(Of ClientActivity)

        Dim builder = GetLoadBuilder(serviceDict, serviceProviderDict, userDict, workflowDict)

        ' With a filter table, an inner join limits the rows to the activities listed in it;
        ' without one, the builder is returned unchanged.
        If loadOptions.WasFilterTableCreated Then
            Dim sql As New Text.StringBuilder(256)
            sql.AppendLine(" INNER JOIN <FilterTable> ft ON <DatabaseTableAlias>.<ActivityID> = ft.<ActivityID>")
            sql.Replace("<FilterTable>", loadOptions.FilterTableName)
            sql.Replace("<DatabaseTableAlias>", builder.DatabaseTableAlias)
            ' For example, filter table #f, alias ca and column ActivityID give " INNER JOIN #f ft
            ' ON ca.ActivityID = ft.ActivityID".
            sql.Replace("<ActivityID>", Activity.ActivityIDDescriptor.DatabaseColumnName)
            builder.DatabaseTableJoinQuery = sql.ToString
        End If

        Return builder.GetSelf
    End Function

    Protected Overrides Function GetSaveBuilder() As FenvoRix.Foundation.SqlBuilder
        Dim builder = MyBase.GetSaveBuilder

        ' The workflow's primary key is written to WorkflowID, so ClientWorkflow must be set
        ' before saving.
        builder.AddColumn(ClientWorkflowDescriptor, Me.ClientWorkflow.PrimaryKey)

        ' Only new entities log an insert; it runs before the save on the same connection and
        ' transaction.
        If Me.PersistenceState = IPersistenceState.PersistenceStateEnum.CreateNew Then builder.AddPreSaveFunction(Function(sqlConn, sqlTrans)
                                                                                                                       Return OfflineSyncLog.Insert(Me, OfflineSyncLog.ActionEnum.Insert, sqlConn, sqlTrans)
                                                                                                                   End Function)
        Return builder.GetSelf
    End Function

    Public Shared Function Load(ByVal loadOptions As ClientActivityLoadOptions, ByVal sqlConn As SqlClient.SqlConnection, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As List(Of ClientActivity)
        ' The Using block keeps the filter table alive until every query that joins it, including
        ' the reference load, has run.
        Using loadOptions.CreateAndPopulateFilterTable(sqlConn, sqlTrans)

            Dim serviceQuery = Service.Load(sqlConn, sqlTrans)
            Dim serviceDict = serviceQuery.ToDictionary(Function(s) s.PrimaryKey)

            Dim serviceProviderQuery = ServiceProvider.Load(sqlConn, sqlTrans, Nothing)
            Dim serviceProviderDict = serviceProviderQuery.ToDictionary(Function(sp) sp.ServiceProviderID)

            Dim userQuery = User.AllUsers
            Dim userDict = userQuery.ToDictionary(Function(u) u.UserID)

            ' Only the workflow from the options is in the lookup, so loaded rows must belong to
            ' it or the indexer in the load builder throws.
            Dim workflowDict = {loadOptions.ContactWorkflow}.ToDictionary(Function(cw) CType(cw, ContactWorkflow).PrimaryKey)

            Dim builder = GetLoadBuilder(serviceDict, serviceProviderDict, userDict, workflowDict, loadOptions)
            ' Finishing entities is delayed until references and start links are attached; the
            ' call near the end does it when the options ask.
            builder.EndLoadData = False

            Dim clientActivityQuery = builder.Load(sqlConn, sqlTrans)

            Dim actvityStartLinkBag As New Concurrent.ConcurrentBag(Of ActivityStartLink)

            ' The reference loader is driven by the filter table when one exists and by the whole
            ' activity table otherwise; it fills question answers, predecessors and messages, and
            ' adds start links to the bag.
            Dim referenceLoadBuilder = Activity.GetReferenceLoadBuilder(clientActivityQuery,
                                                                        If(loadOptions.WasFilterTableCreated, loadOptions.FilterTableName, CLIENT_ACTIVITY_DATABASE_TABLE), ActivityIDDescriptor.DatabaseColumnName,
                                                                        CLIENT_ACTIVITY_DATABASE_TABLE, ActivityIDDescriptor.DatabaseColumnName, ActivityIDDescriptor.DatabaseColumnName,
                                                                        CLIENT_ACTIVITY_QUESTION_ANSWER_DATABASE_TABLE, QuestionAnswer.ActivityDescriptor.DatabaseColumnName,
                                                                        CLIENT_ACTIVITY_PREDECESSOR_DATABASE_TABLE, Predecessor_WorkflowIDDescriptor, Predecessor_PredecessorIDDescriptor.DatabaseColumnName,
                                                                        "ClientActivityMessage", actvityStartLinkBag)

            referenceLoadBuilder.Load(sqlConn, sqlTrans)

            Dim activityStartLink As ActivityStartLink = Nothing

            ' Links are resolved only after the reference load, so both ends of each link are
            ' already in memory.
            While actvityStartLinkBag.TryTake(activityStartLink)
                activityStartLink.AssociateSourceToDestination()
            End While

            If loadOptions.ShouldCallEndLoadData Then clientActivityQuery.ForEach(Sub(a) a.EndLoadEntity())

            Return clientActivityQuery
        End Using
    End Function

#End Region

#Region "Permission"

    Protected Overrides Function IsPermissionRelevant(ByVal permissionAssister As PermissionAssister) As Boolean
        If Not MyBase.IsPermissionRelevant(permissionAssister) Then Return False

        ' A read request fails here when the salesperson check for the client rejects all three
        ' read codes the class declares.
        If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Read) AndAlso
           Not Contact.AreSalespersonPermissionsRelevent(Me.ClientWorkflow.Client, permissionAssister,
                                                         PermissionCodeEnum.Read_Client_Activities,
                                                         PermissionCodeEnum.Read_Client_Activity_Comments,
                                                         PermissionCodeEnum.Read_Client_Activity_QuestionsAnswers) Then Return False

        If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Modify) Then
            ' And does not short-circuit, so every operand is evaluated; the user test compares
            ' object references.
            If permissionAssister.PermissionIs(PermissionCodeEnum.Modify_Only_Own_Activities) And
               (Me.User Is User.CurrentlyLoggedInUser) And
               Me.PersistenceState <> IPersistenceState.PersistenceStateEnum.Unmodified Then Return False

            If Me.User Is User.CurrentlyLoggedInUser Then
                If permissionAssister.PermissionIs(PermissionCodeEnum.Insert_Change_Assigned_User_Of_Own_Activities) Then Return False
                If permissionAssister.PermissionIs(PermissionCodeEnum.Decline_Activity) Then Return False
                If permissionAssister.PermissionIs(PermissionCodeEnum.Decline_Activities) Then Return False
            End If

            ' The cast assumes every Modify request comes with a PropertyPermissionAssister; any
            ' other type throws InvalidCastException.
            Dim propertyPermissionAssister = DirectCast(permissionAssister, PropertyPermissionAssister)

            ' The completion-date rules apply only when the property being checked is
            ' CompletionDate.
            If String.Equals(permissionAssister.Name, Activity.CompletionDateDescriptor.Name) Then
                Dim completionDate = DirectCast(propertyPermissionAssister.Value, Date?)

                ' Object.Equals with Nothing is true only for an empty Date?, so this rejects
                ' setting any non-empty completion date.
                If permissionAssister.PermissionIs(PermissionCodeEnum.Modify_Activity_Only_In_Future_When_Complete) And
                    propertyPermissionAssister.IsValueSet And
                    Not Object.Equals(completionDate, Nothing) Then Return False

                ' Rejects the request when the activity is the user's own, already complete, or
                ' being set, and the date is not today; an empty date or yesterday both fail.
                If permissionAssister.PermissionIs(PermissionCodeEnum.Modify_Activity_Only_In_Future_When_Complete) And
                    (Me.User Is User.CurrentlyLoggedInUser Or Me.IsComplete Or propertyPermissionAssister.IsValueSet) And
                    Not Object.Equals(completionDate, Date.Today.Date) Then Return False

                If permissionAssister.PermissionIs(PermissionCodeEnum.Modify_Activity_Only_In_Future_When_Incomplete) Then
                    ' With the incomplete-only code, setting the date to empty or to today is
                    ' rejected.
                    If propertyPermissionAssister.IsValueSet And
                        (Not completionDate.HasValue OrElse Date.Equals(completionDate.Value, Date.Today.Date)) Then Return False
                End If
            End If

            If permissionAssister.PermissionIs(PermissionCodeEnum.Modify_OwnActivity_Only_In_Future_When_Incomplete) And
                (Me.User Is User.CurrentlyLoggedInUser) Then Return False
        End If

        Return True
    End Function

    Protected Overrides Function IsBusinessRuleCompliant(ByVal permissionAssister As PermissionAssister) As Boolean
        If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then Return False

        ' OrElse binds looser than AndAlso, so this reads: no workflow, or a converted-to-job
        ' status while the lock option is on; either way only delete and undo-delete pass.
        If (Me.Workflow Is Nothing OrElse Object.Equals(Me.Workflow.WorkflowStatus, ContactWorkflowStatus.GetConvertedToJobWorkflowStatus) AndAlso Options.LockConvertedContactWorkflow) AndAlso
            (Not permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Delete) And Not permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.UndoDelete)) Then Return False

        ' While offline, the Sequence property cannot pass.
        If OnSiteBusinessEntityBase.Connectivity.IsOffline And String.Equals(permissionAssister.Name, Activity.SequenceDescriptor.Name) Then Return False

        Return True
    End Function

#End Region

End Class
'************************************************************************************************************
' End of Class ClientActivity    
'************************************************************************************************************
