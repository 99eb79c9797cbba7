' Builds T-SQL text that selects the IDs of clients matching a set of optional criteria.
' ClientOldLoadOptions writes each criterion as a fragment with angle-bracket placeholders, fills
' in column and table names, joins the fragments with AND, and wraps them in a
' DECLARE/INSERT…SELECT script that fills a table variable. When workflow options have been
' created, their script comes first, and it is itself preceded by the activity script when
' activity options exist, so each table variable is declared before the EXISTS clause that reads
' it. ClientLoadOptions takes a different route: it extends the base query builder and supplies
' client-specific tables and descriptors through overrides.
Imports FenvoRix.Foundation

''' <summary>
''' Settings hold criteria; GetClientFilterTable turns every criterion that is set into one SQL
''' script.
''' </summary>
Public Class ClientOldLoadOptions

#Region "Class Variables"
  ''' <summary>
  ''' Table variable name that the generated script fills with matching client IDs, which callers
  ''' can join against.
  ''' </summary>
  Public Const FILTERED_CLIENT_DATABASE_TABLE As String = "@FilteredClients"

  ''' <summary>
  ''' Backing field stays Nothing until WorkflowLoadOptions is first read, and that null check is
  ''' what turns the workflow filter on or off.
  ''' </summary>
  Private m_WorkflowLoadOptions As ContactWorkflowLoadOptions
#End Region

#Region "Public Properties"
  ''' <summary>
  ''' Name of a table, such as a table variable, holding job IDs; clients are limited to those
  ''' owning at least one listed job.
  ''' </summary>
  Public Property JobFilterTable As String

  ''' <summary>
  ''' Starts as an empty list, so the Any check in GetClientFilterTable needs no null guard.
  ''' </summary>
  Public Property ClientIds As New List(Of System.Guid)
  Public Property InquirersForJob As Job
  Public Property EitherName As String
  Public Property EmailingList As EmailingList

  Public Property Salesperson As User

  ''' <summary>
  ''' A null or empty list adds no workflow status filter.
  ''' </summary>
  Public Property WorkflowStatusesToContain As List(Of WorkflowStatus)

  ''' <summary>
  ''' When True, every client and job table reference gets a WITH (NOLOCK) hint.
  ''' </summary>
  Public Property WithNoLock As Boolean

  ''' <summary>
  ''' Reading this property creates the options object, even if only to look at it, so the generated
  ''' query will then require each client to have a workflow in the workflow filter table.
  ''' </summary>
  Public ReadOnly Property WorkflowLoadOptions As ContactWorkflowLoadOptions
    Get
      If m_WorkflowLoadOptions Is Nothing Then
        m_WorkflowLoadOptions = New ContactWorkflowLoadOptions
      End If
      Return m_WorkflowLoadOptions
    End Get
  End Property
#End Region

#Region "Class Methods"
  ''' <summary>
  ''' Each set criterion becomes one fragment in filterConditions; the fragments keep the
  ''' &lt;ClientID&gt; placeholder and the c alias, which only exist once they are appended to the
  ''' final query and replaced there. An empty result leaves no WHERE, so every client row is
  ''' inserted.
  ''' </summary>
  Public Function GetClientFilterTable() As String

    Dim filterConditions As New List(Of String)
    Dim filterCondition As New System.Text.StringBuilder(64)

    'Contact Workflow load options
    If m_WorkflowLoadOptions IsNot Nothing Then
      ' Matches clients that own at least one workflow listed in the workflow filter table filled
      ' by the script prepended further down.
      filterCondition.AppendLine("EXISTS (SELECT NULL FROM <ContactWorkflowFilterTable> fcw INNER JOIN")
      filterCondition.AppendLine("                         <ContactWorkflowTable> cw ON cw.<WorkflowID> = fcw.<WorkflowID>")
      filterCondition.AppendLine("        WHERE cw.<Client> = c.<ClientID>)")

      filterCondition.Replace("<ContactWorkflowFilterTable>", ContactWorkflowLoadOptions.CONTACT_WORKFLOW_FILTER_TABLE_NAME)
      filterCondition.Replace("<ContactWorkflowTable>", "ClientWorkflow")
      filterCondition.Replace("<WorkflowID>", ContactWorkflow.WorkflowIDDescriptor.DatabaseColumnName)
      ' <Client> is resolved now because the query-level replacement later maps <Client> to the
      ' job's client column.
      filterCondition.Replace("<Client>", ClientWorkflow.ClientDescriptor.DatabaseColumnName)

      filterConditions.Add(filterCondition.ToString)
      filterCondition.Clear()
    End If

    'Client IDS
    If ClientIds.Any Then

      filterCondition.AppendLine("c.<ClientID> IN (<ClientIDs>)")

      ' Each Guid is turned into a SQL literal and the literals are comma-joined, e.g. two IDs
      ' give "c.ClientIdCol IN (lit1,lit2)".
      filterCondition.Replace("<ClientIDs>", String.Join(",", ClientIds.Select(Function(id) Foundation.DataHelperModule.GetSqlValueAsString(id))))

      filterConditions.Add(filterCondition.ToString)
      filterCondition.Clear()

    End If

    'Name
    If Not String.IsNullOrWhiteSpace(EitherName) Then

      filterCondition.AppendLine("(c.<OrganisationName> LIKE <Value> OR c.<OrganisationTradingAsName> LIKE <Value>)")

      filterCondition.Replace("<OrganisationName>", Organisation.OrganisationNameDescriptor.DatabaseColumnName)
      filterCondition.Replace("<OrganisationTradingAsName>", Organisation.OrganisationTradingAsNameDescriptor.DatabaseColumnName)
      ' The value is wrapped in % before conversion, so it matches the name anywhere in either
      ' column; whitespace-only names were skipped above.
      filterCondition.Replace("<Value>", Foundation.DataHelperModule.GetSqlValueAsString("%" & EitherName & "%"))

      filterConditions.Add(filterCondition.ToString)
      filterCondition.Clear()

    End If

    'Salesperson
    If Me.Salesperson IsNot Nothing Then

      filterCondition.AppendLine("c.<Salesperson> = <SalespersonID>")

      filterCondition.Replace("<Salesperson>", Contact.SalespersonDescriptor.DatabaseColumnName)
      filterCondition.Replace("<SalespersonID>", Foundation.DataHelperModule.GetSqlValueAsString(Me.Salesperson.UserID))

      filterConditions.Add(filterCondition.ToString)
      filterCondition.Clear()

    End If

    'Inquirers for Job
    If InquirersForJob IsNot Nothing Then

      ' Keeps clients that made an enquiry for the given job.
      filterCondition.AppendLine("EXISTS (SELECT NULL FROM <ClientJobEnquiryTable> cje WHERE cje.<Job> = <JobIDValue> AND cje.<Client> = c.<ClientID>)")

      filterCondition.Replace("<ClientJobEnquiryTable>", "ClientJobEnquiry")
      filterCondition.Replace("<Job>", JobEnquiry(Of Client).JobIDDescriptor.DatabaseColumnName)
      filterCondition.Replace("<JobIDValue>", Foundation.DataHelperModule.GetSqlValueAsString(InquirersForJob.JobID))
      ' Filled here, before the fragment joins the query, for the same reason as the workflow
      ' fragment.
      filterCondition.Replace("<Client>", ClientJobEnquiry.ClientIDDescriptor.DatabaseColumnName)

      filterConditions.Add(filterCondition.ToString)
      filterCondition.Clear()

    End If

    'Subscriptions to given EmailingList
    If Me.EmailingList IsNot Nothing Then

      filterCondition.AppendLine("EXISTS (SELECT NULL FROM <ClientSubscriptionTable> cs WHERE cs.<EmailingListID> = <EmailingListIDValue> AND cs.<Client> = c.<ClientID>)")

      filterCondition.Replace("<ClientSubscriptionTable>", "ClientSubscription")
      filterCondition.Replace("<EmailingListID>", Subscription(Of Client).EmailingListIDDescriptor.DatabaseColumnName)
      filterCondition.Replace("<EmailingListIDValue>", Foundation.DataHelperModule.GetSqlValueAsString(Me.EmailingList.EmailingListID))
      filterCondition.Replace("<Client>", ClientSubscription.ContactIDDescriptor.DatabaseColumnName)

      filterConditions.Add(filterCondition.ToString)
      filterCondition.Clear()

    End If

    ' Returns Nothing when no statuses are set, so nothing is added in that case.
    Dim containWorkflowStatusFilter = TryGenerateContainWorkflowStatusOfFilterStatement()
    If Not String.IsNullOrEmpty(containWorkflowStatusFilter) Then
      filterConditions.Add(containWorkflowStatusFilter)
    End If

    Dim query As New System.Text.StringBuilder(128)

    ' The workflow script, and any activity script it contains, must come before the client script
    ' because the EXISTS fragment reads its table variable.
    If m_WorkflowLoadOptions IsNot Nothing Then
      query.AppendLine(m_WorkflowLoadOptions.GetFilterTableQuery("ClientWorkflow", ClientActivity.ClientWorkflowDescriptor, "ClientActivity", "ClientActivityPredecessor"))

      query.AppendLine(";")
    End If

    ' The primary key on the table variable rejects duplicate client IDs.
    query.AppendLine("DECLARE <FilteredClientsTable> TABLE (<ClientID> uniqueidentifier PRIMARY KEY)")
    query.AppendLine("INSERT INTO <FilteredClientsTable> (<ClientID>)")
    query.AppendLine("SELECT c.<ClientID> FROM <ClientTable> c <WITH NOLOCK>")
    ' The derived table lists each distinct client that owns a job in the job filter table.
    If Not String.IsNullOrEmpty(JobFilterTable) Then
      query.AppendLine("INNER JOIN (SELECT DISTINCT <Client>")
      query.AppendLine("            FROM <JobTable> j <WITH NOLOCK>")
      query.AppendLine("                 INNER JOIN <JobFilterTable> jf ON jf.<JobID> = j.<JobID>) ci ON ci.<Client> = c.<ClientID>")

      query.Replace("<JobFilterTable>", JobFilterTable)
      query.Replace("<JobTable>", "Jobs")
      query.Replace("<JobID>", Job.JobIDDescriptor.DatabaseColumnName)
      query.Replace("<ClientTable>", "Client")
      ' Only the text appended so far is affected; the filter fragments are appended after this.
      query.Replace("<Client>", Job.ClientDescriptor.DatabaseColumnName)
      query.Replace("<Distinct>", "Distinct")
    End If

    If filterConditions.Any Then
      query.Append("WHERE ")

      ' Aggregate with no seed uses the first fragment as the start, so ["A","B","C"] becomes "A
      ' AND B" & newline & tab & " AND C" & newline & tab.
      query.Append(filterConditions.Aggregate(Function(aggregate, condition) aggregate &
                               " AND " & condition & vbNewLine & vbTab))
    End If

    ' These replacements run last so they also fill the placeholders left inside the appended
    ' fragments.
    query.Replace("<FilteredClientsTable>", ClientOldLoadOptions.FILTERED_CLIENT_DATABASE_TABLE)
    query.Replace("<ClientID>", Client.ClientIDDescriptor.DatabaseColumnName)
    query.Replace("<ClientTable>", "Client")
    ' An empty string here removes the hint from both the client table and the job table.
    query.Replace("<WITH NOLOCK>", If(WithNoLock, "WITH (NOLOCK)", String.Empty))

    Return query.ToString

  End Function

  ''' <summary>
  ''' Builds one EXISTS fragment that keeps clients with a workflow row matching any requested
  ''' status; the fragment still uses the outer alias c, so it is only valid inside
  ''' GetClientFilterTable's query.
  ''' </summary>
  Public Function TryGenerateContainWorkflowStatusOfFilterStatement() As String
    If WorkflowStatusesToContain.IsNullOrEmpty Then
      Return Nothing
    End If

    Dim containWorkflowStatusFilter As New System.Text.StringBuilder(128)
    containWorkflowStatusFilter.AppendLine("EXISTS (SELECT NULL ")
    containWorkflowStatusFilter.AppendLine("        FROM <ClientWorkflowTable> AS cw")
    containWorkflowStatusFilter.AppendLine("             INNER JOIN <ClientTable> x ON c.<ClientID> = cw.<Client>")

    containWorkflowStatusFilter.AppendLine("            INNER JOIN <ContactWorkflowStatusTable> AS ws ON ws.<WorkflowStatusID> = cw.<WorkflowStatus>")
    Dim conditions As New List(Of String)
    ' The marker statuses become flag tests; AnyWorkflowStatus adds both the = 1 and = 0 tests,
    ' which together match a workflow in either state.
    If WorkflowStatusesToContain.Contains(WorkflowStatus.AllActiveJobWorkflowStatus) Or WorkflowStatusesToContain.Contains(WorkflowStatus.AnyWorkflowStatus) Then
      conditions.Add("ws.<IsActiveWorkflow> = 1")
    End If
    If WorkflowStatusesToContain.Contains(WorkflowStatus.AllInactiveJobWorkflowStatus) Or WorkflowStatusesToContain.Contains(WorkflowStatus.AnyWorkflowStatus) Then
      conditions.Add("ws.<IsActiveWorkflow> = 0")
    End If
    If Not WorkflowStatusesToContain.IsNullOrEmpty Then
      Dim workflowStatusList As New System.Text.StringBuilder
      workflowStatusList.Append("('")
      ' Every status, markers included, goes into a quoted IN list of primary keys, e.g. keys K1
      ' and K2 give ('K1','K2').
      workflowStatusList.Append(String.Join("','", WorkflowStatusesToContain.Select(Function(ws) ws.PrimaryKey)))
      workflowStatusList.Append("')")
      conditions.Add("cw.<WorkflowStatus> in " & workflowStatusList.ToString)
    End If

    ' The conditions are joined with OR, so a workflow only needs to meet one of them.
    Dim conditionstring = String.Join(" OR ", conditions)
    containWorkflowStatusFilter.AppendLine("    WHERE (" & conditionstring & ")")

    containWorkflowStatusFilter.Replace("<ContactWorkflowStatusTable>", "ContactWorkflowStatus")
    containWorkflowStatusFilter.Replace("<WorkflowStatusID>", WorkflowStatus.WorkflowStatusIDDescriptor.DatabaseColumnName)
    containWorkflowStatusFilter.Replace("<WorkflowStatus>", Workflow.WorkflowStatusDescriptor.DatabaseColumnName)
    containWorkflowStatusFilter.Replace("<IsActiveWorkflow>", WorkflowStatus.IsActiveWorkflowDescriptor.DatabaseColumnName)

    ' Closes the EXISTS opened at the start of this fragment.
    containWorkflowStatusFilter.AppendLine(")")
    containWorkflowStatusFilter.Replace("<ClientWorkflowTable>", "ClientWorkflow")
    containWorkflowStatusFilter.Replace("<ClientID>", Client.ClientIDDescriptor.DatabaseColumnName)
    containWorkflowStatusFilter.Replace("<Client>", ClientWorkflow.ClientDescriptor.DatabaseColumnName)
    containWorkflowStatusFilter.Replace("<WorkflowStatus>", Workflow.WorkflowStatusDescriptor.DatabaseColumnName)

    Return containWorkflowStatusFilter.ToString

  End Function
#End Region

#Region "Nested Load Options"
  ''' <summary>
  ''' Writes the script that fills the workflow filter table variable, optionally narrowed by
  ''' activity criteria and by the active flag of the workflow's status.
  ''' </summary>
  Public Class ContactWorkflowLoadOptions

#Region "Class Variables"
    Public Const CONTACT_WORKFLOW_FILTER_TABLE_NAME As String = "@ContactWorkflowFilterTable"

    Private m_ActivityLoadOptions As ContactActivityLoadOptions
#End Region

#Region "Public Properties"
    ''' <summary>
    ''' Nothing means no filter on the active flag; True or False keeps only workflows whose status
    ''' has that flag.
    ''' </summary>
    Public Property IsActiveWorkflow As Boolean?

    ''' <summary>
    ''' Created on first read; once it exists, GetFilterTableQuery requires activityTable and
    ''' activityWorkflowBEPD to build the activity fragment.
    ''' </summary>
    Public ReadOnly Property ActivityLoadOptions As ContactActivityLoadOptions
      Get
        If m_ActivityLoadOptions Is Nothing Then
          m_ActivityLoadOptions = New ContactActivityLoadOptions
        End If
        Return m_ActivityLoadOptions
      End Get
    End Property
#End Region

#Region "Class Methods"
    ''' <summary>
    ''' The optional arguments are only read when activity options exist; the client caller passes
    ''' all four.
    ''' </summary>
    Public Function GetFilterTableQuery(workflowTable As String, Optional activityWorkflowBEPD As BusinessEntityPropertyDescriptor = Nothing, Optional activityTable As String = Nothing, Optional predecessorTable As String = Nothing) As String

      Dim filterConditions As New List(Of String)
      Dim filterCondition As New System.Text.StringBuilder(64)

      'Contact Activity load options
      If m_ActivityLoadOptions IsNot Nothing Then
        ' Keeps workflows that have at least one activity listed in the activity filter table.
        filterCondition.AppendLine("EXISTS (SELECT NULL FROM <ContactActivityFilterTable> fca INNER JOIN")
        filterCondition.AppendLine("                         <ContactActivityTable> ca ON ca.<ActivityID> = fca.<ActivityID>")
        filterCondition.AppendLine("        WHERE ca.<Workflow> = w.<WorkflowID>)")

        filterCondition.Replace("<ContactActivityFilterTable>", ContactActivityLoadOptions.CONTACT_ACTIVITY_FILTER_TABLE_NAME)
        filterCondition.Replace("<ContactActivityTable>", activityTable)
        filterCondition.Replace("<ActivityID>", Activity.ActivityIDDescriptor.DatabaseColumnName)
        filterCondition.Replace("<Workflow>", activityWorkflowBEPD.DatabaseColumnName)

        filterConditions.Add(filterCondition.ToString)
        filterCondition.Clear()
      End If

      'Active workflow
      If IsActiveWorkflow.HasValue Then
        filterCondition.AppendLine("EXISTS (SELECT NULL FROM <WorkflowStatusTable> ws")
        filterCondition.AppendLine("        WHERE ws.<WorkflowStatusID> = w.<WorkflowStatus> AND ws.<IsActiveWorkflow> = <IsActiveWorkflowValue>)")

        filterCondition.Replace("<WorkflowStatusTable>", "ContactWorkflowStatus")
        filterCondition.Replace("<WorkflowStatusID>", WorkflowStatus.WorkflowStatusIDDescriptor.DatabaseColumnName)
        filterCondition.Replace("<WorkflowStatus>", Workflow.WorkflowStatusDescriptor.DatabaseColumnName)
        filterCondition.Replace("<IsActiveWorkflow>", WorkflowStatus.IsActiveWorkflowDescriptor.DatabaseColumnName)
        ' HasValue was checked above, so the nullable converts to a plain True or False here.
        filterCondition.Replace("<IsActiveWorkflowValue>", If(IsActiveWorkflow, "1", "0"))

        filterConditions.Add(filterCondition.ToString)
        filterCondition.Clear()
      End If

      Dim query As New System.Text.StringBuilder(128)

      ' The activity table variable must be declared before the EXISTS fragment above reads it.
      If m_ActivityLoadOptions IsNot Nothing Then
        query.AppendLine(m_ActivityLoadOptions.GetFilterTableQuery(activityTable, predecessorTable))

        query.AppendLine(";")
      End If

      ' No primary key here, unlike the client table, so this table variable does not reject
      ' duplicate IDs.
      query.AppendLine("DECLARE <ContactWorkflowFilterTable> TABLE (<WorkflowID> uniqueIdentifier NOT NULL);")
      query.AppendLine("INSERT <ContactWorkflowFilterTable>")
      query.AppendLine("SELECT <WorkflowID>")
      query.AppendLine("FROM <WorkflowTable> w")

      ' Fragments are joined the same way as in GetClientFilterTable.
      If filterConditions.Any Then
        query.Append("WHERE ")

        query.Append(filterConditions.Aggregate(Function(aggregate, condition) aggregate &
                                 " AND " & condition & vbNewLine & vbTab))
      End If

      query.Replace("<ContactWorkflowFilterTable>", CONTACT_WORKFLOW_FILTER_TABLE_NAME)
      query.Replace("<WorkflowID>", ContactWorkflow.WorkflowIDDescriptor.DatabaseColumnName)
      query.Replace("<WorkflowTable>", workflowTable)

      Return query.ToString

    End Function
#End Region

  End Class

  ''' <summary>
  ''' Writes the script that fills the activity filter table variable from activityTable, filtered
  ''' by user and by predecessor completion.
  ''' </summary>
  Public Class ContactActivityLoadOptions

#Region "Class Variables"
    Public Const CONTACT_ACTIVITY_FILTER_TABLE_NAME As String = "@ContactActivityFilterTable"
#End Region

#Region "Public Properties"
    ''' <summary>
    ''' When True, predecessorTable must be passed to GetFilterTableQuery.
    ''' </summary>
    Public Property AllPredecessorsComplete As Boolean

    ''' <summary>
    ''' User.EmptyUser in the list stands for activities with no user.
    ''' </summary>
    Public Property ActivityUsers As List(Of User)
#End Region

#Region "Class Methods"
    ''' <summary>
    ''' The activity fragments use alias a and keep &lt;ActivityID&gt; and &lt;ActivityTable&gt;
    ''' placeholders, which are filled by the final replacements on the query.
    ''' </summary>
    Public Function GetFilterTableQuery(activityTable As String, Optional predecessorTable As String = Nothing) As String

      Dim filterConditions As New List(Of String)
      Dim filterCondition As New System.Text.StringBuilder(64)
      Dim query As System.Text.StringBuilder

      'Activity users
      If Not ActivityUsers.IsNullOrEmpty Then
        ' With EmptyUser and others, e.g. [EmptyUser, U1], the clause becomes "a.User IS NULL OR
        ' a.User IN (...)".
        If ActivityUsers.Contains(User.EmptyUser) Then
          filterCondition.AppendLine("a.<User> IS NULL")
          If ActivityUsers.Count > 1 Then
            filterCondition.Append(" OR ")
          End If
        End If

        ' And binds tighter than Or here, so the IN list is added when the list has no EmptyUser
        ' or has more than one entry; a list holding only EmptyUser gets just the IS NULL test.
        If ActivityUsers.Any And Not ActivityUsers.Contains(User.EmptyUser) Or ActivityUsers.Count > 1 Then
          ' Every user in the list, EmptyUser included, is quoted and comma-joined.
          Dim userIds As String = String.Join("','", ActivityUsers.Select(Function(u) u.UserID))
          filterCondition.AppendLine("a.<User> IN <UserIDValues>")
          filterCondition.Replace("<UserIDValues>", "('" & userIds & "')")
        End If

        filterCondition.Replace("<User>", Activity.UserDescriptor.DatabaseColumnName)

        ' Parentheses keep the inner OR from mixing with the AND that joins the fragments.
        filterConditions.Add("(" & filterCondition.ToString & ")")
        filterCondition.Clear()
      End If

      'All predecessors complete
      If AllPredecessorsComplete Then
        ' Keeps activities whose predecessors all have a completion date, including activities
        ' with no predecessors.
        filterCondition.AppendLine("NOT EXISTS (SELECT NULL FROM <PredecessorTable> p INNER JOIN")
        filterCondition.AppendLine("                             <ActivityTable> pa ON p.<PredecessorID> = pa.<ActivityID>")
        filterCondition.AppendLine("            WHERE p.<ActivityID> = a.<ActivityID> AND pa.<CompletionDate> IS NULL)")

        filterCondition.Replace("<PredecessorTable>", predecessorTable)
        filterCondition.Replace("<PredecessorID>", Activity.Predecessor_PredecessorIDDescriptor.DatabaseColumnName)
        filterCondition.Replace("<CompletionDate>", Activity.CompletionDateDescriptor.DatabaseColumnName)

        filterConditions.Add(filterCondition.ToString)
        filterCondition.Clear()
      End If

      query = New System.Text.StringBuilder(128)

      query.AppendLine("DECLARE <ContactActivityFilterTable> TABLE (<ActivityID> uniqueIdentifier NOT NULL);")
      query.AppendLine("INSERT <ContactActivityFilterTable>")
      query.AppendLine("SELECT <ActivityID>")
      query.AppendLine("FROM <ActivityTable> a")

      If filterConditions.Any Then
        query.Append("WHERE ")

        query.Append(filterConditions.Aggregate(Function(aggregate, condition) aggregate &
                                 " AND " & condition & vbNewLine & vbTab))
      End If

      query.Replace("<ContactActivityFilterTable>", CONTACT_ACTIVITY_FILTER_TABLE_NAME)
      ' Also fills the <ActivityID> and <ActivityTable> placeholders left in the predecessor
      ' fragment.
      query.Replace("<ActivityID>", Activity.ActivityIDDescriptor.DatabaseColumnName)
      query.Replace("<ActivityTable>", activityTable)

      Return query.ToString

    End Function
#End Region

  End Class
#End Region

End Class

''' <summary>
''' Builds client filters through the shared ContactLoadOptions query builder and adds client-only
''' criteria on top of the base ones.
''' </summary>
Public Class ClientLoadOptions
  Inherits ContactLoadOptions

#Region "Public Properties"
  Public Property JobFilterTable As String
  Public Property EitherName As String
  Public Property ClientWorkflowLoadOptions As ClientWorkflowLoadOptions
#End Region

#Region "Query Generating Overrides"
  ''' <summary>
  ''' Starts from the base builder's criteria, then sets the client table as the primary table and
  ''' adds the job and name filters.
  ''' </summary>
  Protected Overrides Function GetPopulatedQueryBuilder() As LoadOptionsQueryBuilder

    Dim queryBuilder As LoadOptionsQueryBuilder = MyBase.GetPopulatedQueryBuilder

    ' The alias c must match the alias used in the join and filter text below.
    queryBuilder.PrimaryTable = New LoadOptionsQueryBuilderTable() With {.TableName = "Client", .TableAlias = "c"}
    queryBuilder.PrimaryKeyColumns.Add(Client.ClientIDDescriptor)

    If Not String.IsNullOrEmpty(JobFilterTable) Then
      Dim joinTableQuery As New System.Text.StringBuilder(128)

      ' Joining through jobs repeats a client row for each of its matching jobs.
      joinTableQuery.Append("JOIN <Schema>.<JobTable> j ON c.<ClientID> = j.<Client> JOIN <FilteredJobTable> fj ON j.<JobID> = fj.<JobID>")

      joinTableQuery.Replace("<JobTable>", "Jobs")
      joinTableQuery.Replace("<ClientID>", Client.ClientIDDescriptor.DatabaseColumnName)
      joinTableQuery.Replace("<Client>", Job.ClientDescriptor.DatabaseColumnName)
      joinTableQuery.Replace("<FilteredJobTable>", JobFilterTable)
      joinTableQuery.Replace("<JobID>", Job.JobIDDescriptor.DatabaseColumnName)

      queryBuilder.JoinTables.Add(New LoadOptionsQueryBuilderTable() With {.TableName = JobFilterTable, .TableAlias = "fj", .TableJoinQuery = joinTableQuery.ToString})

    End If

    ' Unlike the older class, a whitespace-only name still adds this filter.
    If Not String.IsNullOrEmpty(EitherName) Then
      Dim filterCondition As New System.Text.StringBuilder(128)

      ' The wildcards are joined in SQL, so the name goes in as a parameter value rather than as
      ' literal text.
      filterCondition.Append("(c.<OrganisationName> LIKE '%' + <EitherName> + '%' OR c.<OrganisationTradingAsName> LIKE '%' + <EitherName> + '%')")

      filterCondition.Replace("<OrganisationName>", Organisation.OrganisationNameDescriptor.DatabaseColumnName)
      filterCondition.Replace("<OrganisationTradingAsName>", Organisation.OrganisationTradingAsNameDescriptor.DatabaseColumnName)
      ' The same parameter name fills both placeholders, so one parameter serves both columns.
      filterCondition.Replace("<EitherName>", queryBuilder.AddSqlParameter(Me.EitherName).ParameterName)

      queryBuilder.FilterConditions.Add(filterCondition.ToString)

    End If

    Return queryBuilder

  End Function
#End Region

#Region "Abstract Method Implemetations"
  ''' <summary>
  ''' These overrides give the base class the client-specific tables and columns for IDs,
  ''' subscriptions, enquiries, workflows, custom values and categories.
  ''' </summary>
  Protected Overrides Function GetContactIDDescriptor() As BusinessEntityPropertyDescriptor
    Return Client.ClientIDDescriptor
  End Function

  Protected Overrides Function GetSubscriptionContactIDDescriptor() As BusinessEntityPropertyDescriptor
    Return ClientSubscription.ContactIDDescriptor
  End Function

  Protected Overrides Function GetSubscriptionTableName() As String
    Return "ClientSubscription"
  End Function

  Protected Overrides Function GetJobEnquiryContactIDDescriptor() As BusinessEntityPropertyDescriptor
    Return ClientJobEnquiry.ClientIDDescriptor
  End Function

  Protected Overrides Function GetJobEnquiryTableName() As String
    Return "ClientJobEnquiry"
  End Function

  Protected Overrides Function GetWorkflowContactDescriptor() As BusinessEntityPropertyDescriptor
    Return ClientWorkflow.ClientDescriptor
  End Function

  ''' <summary>
  ''' The base class receives a client-specific workflow options object from here.
  ''' </summary>
  Protected Overrides Function GetNewWorkflowLoadOptions() As ContactWorkflowLoadOptions
    Return New ClientWorkflowLoadOptions
  End Function

  Protected Overrides Function GetCustomControlValueTableName() As String
    Return "ClientCustomControlValue"
  End Function

  Protected Overrides Function ContactCategoryIDDescriptor() As BusinessEntityPropertyDescriptor
    Return Client.ClientCategory_ClientID
  End Function

  Protected Overrides Function ContactCategoryTable() As String
    Return "ClientContactCategory"
  End Function

#End Region


End Class
