' Abstract filter options for loading activities, which GetPopulatedQueryBuilder turns into SQL
' conditions on a query builder. It starts from the base builder, makes the activity table (alias
' "a") the primary table, and adds one condition per populated option. Derived classes supply the
' activity, predecessor and workflow-status tables and descriptors through the MustOverride
' members. Condition text keeps <Schema>, <PrimaryTableAlias> and <PrimaryTable> placeholders for
' the builder to resolve. Callers fill the list properties before building, and an empty service
' type, workflow status, provider or user list adds no condition.
Imports System.ComponentModel
Imports System.Text
Imports FenvoRix.Foundation

Public MustInherit Class ActivityLoadOptions
  Inherits OnSiteBusinessEntityLoadOptions

  ''' <summary>
  ''' Start states come first, then completion states, then N/A states; Description attributes give
  ''' display text for three of them.
  ''' </summary>
  Public Enum ActivityStateEnum
    NotBookedStart
    BookedStart
    NotStarted
    Started

    NotBookedComplete
    BookedComplete
    NotComplete
    <Description("Complete (Ex N/A)")>
    CompleteExNA
    <Description("N/A")>
    NA
    <Description("Not N/A")>
    NotNA
  End Enum


  ''' <summary>
  ''' These supply the table and column names that the SQL fragments below are built from;
  ''' GetActivityTableName also feeds GetExistsCondition.
  ''' </summary>
  Public MustOverride Function GetActivityTableName() As String
  Public MustOverride Function GetActivityWorkflowDescriptor() As BusinessEntityPropertyDescriptor
  Protected MustOverride Function GetPredecessorTableName() As String
  Protected MustOverride Function GetServiceWorkflowStatusTableName() As String
  Protected MustOverride Function GetServiceWorkflowStatusDescriptor() As BusinessEntityPropertyDescriptor

  Public Sub New()
    MyBase.New
    CreatePrimaryKeyOnTempTable = True
  End Sub


  ''' <summary>
  ''' When it has a value, the query is restricted by equality to that one activity; Nothing adds no
  ''' filter.
  ''' </summary>
  Public Property ActivityID As Guid?
  ''' <summary>
  ''' Each state filters its own column through AddDateRangeFilter; the two Preferred states instead
  ''' span several columns.
  ''' </summary>
  Public Property BookedStartDateState As DateRangePickerState
  Public Property ForecastedStartDateState As DateRangePickerState
  Public Property StartDateState As DateRangePickerState
  Public Property BookedCompletionDateState As DateRangePickerState
  Public Property ForecastedCompletionDateState As DateRangePickerState
  Public Property CompletionDateState As DateRangePickerState
  Public Property PreferredStartDate As DateRangePickerState
  Public Property PreferredCompletionDate As DateRangePickerState
  ''' <summary>
  ''' Both are passed straight to AddEqualityFilter even when Nothing, whereas ActivityID is checked
  ''' first.
  ''' </summary>
  Public Property IsMilestoneActivity As Boolean?
  Public Property IsNotApplicableActivity As Boolean?
  ''' <summary>
  ''' When True, activities with any predecessor that has no completion date are excluded.
  ''' </summary>
  Public Property AllPredecessorActivitiesAreComplete As Boolean
  ''' <summary>
  ''' The list reference is read-only but its contents are not; special members such as
  ''' WorkflowStatus.AnyWorkflowStatus change how the list is interpreted.
  ''' </summary>
  Private m_WorkflowStatuses As New List(Of WorkflowStatus)
  Public ReadOnly Property WorkflowStatuses As List(Of WorkflowStatus)
    Get
      Return m_WorkflowStatuses
    End Get
  End Property

  Private m_ServiceTypes As New List(Of ServiceType)
  Public ReadOnly Property ServiceTypes As List(Of ServiceType)
    Get
      Return m_ServiceTypes
    End Get
  End Property

  Private m_ServiceProviders As New List(Of ServiceProvider)
  Public ReadOnly Property ServiceProviders As List(Of ServiceProvider)
    Get
      Return m_ServiceProviders
    End Get
  End Property

  Private m_Services As New List(Of Service)
  Public ReadOnly Property Services As List(Of Service)
    Get
      Return m_Services
    End Get
  End Property

  Private m_Users As New List(Of User)
  Public ReadOnly Property Users As List(Of User)
    Get
      Return m_Users
    End Get
  End Property

  ''' <summary>
  ''' Only used when Users holds at least one real user and not User.AllUser; it then also matches
  ''' activities assigned to users managed by a listed user.
  ''' </summary>
  Public Property IncludeUsersManagedUsers As Boolean

  ''' <summary>
  ''' Evaluates one activity in memory against a state, mirroring the SQL state filters without a
  ''' query; each state maps to one flag or nullable date on the activity.
  ''' </summary>
  Public Shared Function ActivityMeetsActivityStateValue(activity As Activity, activityState As ActivityStateEnum) As Boolean
    Dim blnMeetsState As Boolean
    Select Case activityState
      Case ActivityStateEnum.BookedComplete
        blnMeetsState = activity.BookedCompletionDate.HasValue
      Case ActivityStateEnum.BookedStart
        blnMeetsState = activity.BookedStartDate.HasValue
      Case ActivityStateEnum.NotBookedStart
        blnMeetsState = Not activity.BookedStartDate.HasValue
      ' Both operands are Booleans, so the non-short-circuit And gives the same result as AndAlso.
      Case ActivityStateEnum.CompleteExNA
        blnMeetsState = activity.IsComplete And Not activity.NotApplicable
      Case ActivityStateEnum.NA
        blnMeetsState = activity.NotApplicable
      Case ActivityStateEnum.NotBookedComplete
        blnMeetsState = Not activity.BookedCompletionDate.HasValue
      Case ActivityStateEnum.NotComplete
        blnMeetsState = Not activity.IsComplete
      Case ActivityStateEnum.NotStarted
        blnMeetsState = Not activity.HasStarted
      Case ActivityStateEnum.Started
        blnMeetsState = activity.HasStarted
      Case ActivityStateEnum.NotNA
        blnMeetsState = Not activity.NotApplicable
      ' Every declared member has a case, so this branch is reached only for an undeclared value,
      ' such as an integer cast to the enum.
      Case Else
        Throw New NotImplementedException("Activity State """ & activity.ToString() & """ not implemented.")
    End Select
    Return blnMeetsState
  End Function

  ''' <summary>
  ''' Builds an EXISTS clause for another entity's query that is true when an activity in
  ''' FilterTableName belongs to that entity's row. The activity's currentTableForeignKey column is
  ''' matched to otherTablePrimaryKey on the outer alias.
  ''' </summary>
  Public Function GetExistsCondition(currentTableForeignKey As BusinessEntityPropertyDescriptor, otherTablePrimaryKey As BusinessEntityPropertyDescriptor) As String
    Dim sbExistsCondition As New StringBuilder(128)
    sbExistsCondition.AppendLine("EXISTS (SELECT NULL FROM <FilteredActivityTable> fa INNER JOIN")
    sbExistsCondition.AppendLine("                         <Schema>.<ActivityTable> a ON fa.<ActivityID> = a.<ActivityID>")
    sbExistsCondition.AppendLine("        WHERE a.<ActivityParent> = <PrimaryTableAlias>.<ActivityParentID>)")
    sbExistsCondition.Replace("<FilteredActivityTable>", FilterTableName)
    sbExistsCondition.Replace("<ActivityTable>", GetActivityTableName())
    ' StringBuilder.Replace changes every occurrence, so this one call fills both <ActivityID>
    ' uses. Placeholders that share a prefix, such as <ActivityParent> and <ActivityParentID>,
    ' stay distinct because each ends in ">".
    sbExistsCondition.Replace("<ActivityID>", Activity.ActivityIDDescriptor.DatabaseColumnName)
    sbExistsCondition.Replace("<ActivityParent>", currentTableForeignKey.DatabaseColumnName)
    sbExistsCondition.Replace("<ActivityParentID>", otherTablePrimaryKey.DatabaseColumnName)
    Return sbExistsCondition.ToString
  End Function

  ''' <summary>
  ''' Each populated option adds one entry to FilterConditions, and OR alternatives within an option
  ''' are wrapped in parentheses so they stay grouped together.
  ''' </summary>
  Protected Overrides Function GetPopulatedQueryBuilder() As LoadOptionsQueryBuilder
    Dim lqbBuilder As LoadOptionsQueryBuilder = MyBase.GetPopulatedQueryBuilder()

    lqbBuilder.PrimaryTable = New LoadOptionsQueryBuilderTable With
        {
          .TableAlias = "a",
          .TableName = GetActivityTableName()
        }

    lqbBuilder.PrimaryKeyColumns.Add(Activity.ActivityIDDescriptor)

    lqbBuilder.AddDateRangeFilter(Activity.BookedStartDateDescriptor, BookedStartDateState)
    lqbBuilder.AddDateRangeFilter(Activity.ForecastedStartDateDescriptor, ForecastedStartDateState)
    lqbBuilder.AddDateRangeFilter(Activity.StartDateDescriptor, StartDateState)
    lqbBuilder.AddDateRangeFilter(Activity.BookedCompletionDateDescriptor, BookedCompletionDateState)
    lqbBuilder.AddDateRangeFilter(Activity.ForecastedCompletionDateDescriptor, ForecastedCompletionDateState)
    lqbBuilder.AddDateRangeFilter(Activity.CompletionDateDescriptor, CompletionDateState)
    ' The job option decides whether the booked start date takes part in the preferred start
    ' filter. The preferred completion filter below always includes the booked completion column.
    If Job.Options().BookedStartDateInfluencesPreferredStartDate Then
      lqbBuilder.AddDateRangeFilter(New BusinessEntityPropertyDescriptor() {Activity.StartDateDescriptor, Activity.BookedStartDateDescriptor, Activity.ForecastedStartDateDescriptor}, PreferredStartDate)
    Else
      lqbBuilder.AddDateRangeFilter(New BusinessEntityPropertyDescriptor() {Activity.StartDateDescriptor, Activity.ForecastedStartDateDescriptor}, PreferredStartDate)
    End If
    lqbBuilder.AddDateRangeFilter(New BusinessEntityPropertyDescriptor() {Activity.CompletionDateDescriptor, Activity.BookedCompletionDateDescriptor, Activity.ForecastedCompletionDateDescriptor}, PreferredCompletionDate)

    lqbBuilder.AddEqualityFilter(Activity.MilestoneDescriptor, IsMilestoneActivity)
    lqbBuilder.AddEqualityFilter(Activity.NotApplicableDescriptor, IsNotApplicableActivity)

    ' On a Nullable(Of Guid), IsNot Nothing tests HasValue, so .Value cannot throw here.
    If ActivityID IsNot Nothing Then lqbBuilder.AddEqualityFilter(Activity.ActivityIDDescriptor, ActivityID.Value)

    ' The NOT EXISTS clause drops an activity if any predecessor row links it to an activity whose
    ' completion date is NULL. An activity with no predecessor rows passes, because the subquery
    ' returns nothing.
    If AllPredecessorActivitiesAreComplete Then
      Dim sbNoIncompletePredecessorsCondition As New StringBuilder(128)
      sbNoIncompletePredecessorsCondition.AppendLine("NOT EXISTS (SELECT NULL FROM <PredecessorTable> p INNER JOIN")
      sbNoIncompletePredecessorsCondition.AppendLine("                             <PrimaryTable> pt ON p.<PredecessorID> = pt.<ActivityID>")
      sbNoIncompletePredecessorsCondition.AppendLine("            WHERE p.<ActivityID> = <PrimaryTableAlias>.<ActivityID> AND pt.<CompletionDate> IS NULL)")
      sbNoIncompletePredecessorsCondition.Replace("<PredecessorTable>", GetPredecessorTableName)
      sbNoIncompletePredecessorsCondition.Replace("<PredecessorID>", Activity.Predecessor_PredecessorIDDescriptor.DatabaseColumnName)
      sbNoIncompletePredecessorsCondition.Replace("<ActivityID>", Activity.ActivityIDDescriptor.DatabaseColumnName)
      sbNoIncompletePredecessorsCondition.Replace("<CompletionDate>", Activity.CompletionDateDescriptor.DatabaseColumnName)
      lqbBuilder.FilterConditions.Add(sbNoIncompletePredecessorsCondition.ToString)
    End If


    ' The service table is joined once as "s" when either the service type or the workflow filter
    ' needs it, since both conditions refer to s columns.
    If ServiceTypes.Any() Or WorkflowStatuses.Any Then
      Dim sbServiceTable As New StringBuilder(128)
      sbServiceTable.Append("JOIN <Schema>.<ServiceTable> s ON <PrimaryTableAlias>.<Service> = s.<ServiceID>")
      sbServiceTable.Replace("<ServiceTable>", "Service")
      sbServiceTable.Replace("<Service>", Activity.ServiceDescriptor.DatabaseColumnName)
      sbServiceTable.Replace("<ServiceID>", Service.ServiceIDDescriptor.DatabaseColumnName)
      lqbBuilder.JoinTables.Add(New LoadOptionsQueryBuilderTable With
        {
          .TableName = "Service",
          .TableAlias = "s",
          .TableJoinQuery = sbServiceTable.ToString
        })
    End If

    ' Matches the service's type against the listed primary keys. Each key is formatted by
    ' GetSqlValueAsString and joined with ", ", so two types give two literals inside IN ( ).
    If ServiceTypes.Any() Then

      Dim sbServiceTypeCondition As New StringBuilder(128)
      sbServiceTypeCondition.AppendLine("(s.<ServiceType> IN (<ServiceTypeIDs>)")
      ' The <DefectServiceType> placeholder exists only when this branch appends it, so it is
      ' replaced inside the same If.
      If WhenFilteringServiceTypeSupportDefectType() Then
        sbServiceTypeCondition.AppendLine("OR <PrimaryTableAlias>.<DefectServiceType> IN (<ServiceTypeIDs>)")
        sbServiceTypeCondition.Replace("<DefectServiceType>", DefectActivity.DefectTypeDescriptor.DatabaseColumnName)
      End If
      sbServiceTypeCondition.Append(")")
      sbServiceTypeCondition.Replace("<ServiceType>", Service.TypeDescriptor.DatabaseColumnName)
      sbServiceTypeCondition.Replace("<ServiceTypeIDs>", String.Join(", ",
                                                                     ServiceTypes.Select(Function(st As ServiceType) GetSqlValueAsString(st.PrimaryKey))))

      lqbBuilder.FilterConditions.Add(sbServiceTypeCondition.ToString)

    End If

    Dim activeWorkflow As Boolean = WorkflowStatuses.Contains(WorkflowStatus.AnyWorkflowStatus)
    Dim allActive As Boolean = WorkflowStatuses.Contains(WorkflowStatus.AllActiveJobWorkflowStatus)
    Dim allInactive As Boolean = WorkflowStatuses.Contains(WorkflowStatus.AllInactiveJobWorkflowStatus)
    ' No condition is added when the list is empty, or when it holds AnyWorkflowStatus, or when it
    ' holds both all-active and all-inactive, because the two together cover every status.
    If Not (activeWorkflow Or (allActive And allInactive)) And WorkflowStatuses.Any Then

      ' The two aggregate markers are removed so that only concrete statuses reach the IN list;
      ' AnyWorkflowStatus cannot be present here.
      Dim wsProcessingList As List(Of WorkflowStatus) = WorkflowStatuses.Except({WorkflowStatus.AllActiveJobWorkflowStatus, WorkflowStatus.AllInactiveJobWorkflowStatus}).ToList
      Dim sbWorkflowStateConditionList As New List(Of String)
      ' Only one of the two markers can be present at this point, so the parameter is True for
      ' all-active and False for all-inactive.
      If allInactive Or allActive Then
        Dim sbServiceWorkflowStateFilterCondition As New StringBuilder(128)
        sbServiceWorkflowStateFilterCondition.AppendLine("EXISTS (SELECT NULL FROM <WorkflowStatusTable> ws WHERE ws.<WorkflowStatusID> = s.<WorkflowStatus> AND")
        sbServiceWorkflowStateFilterCondition.AppendLine("                                                        ws.<IsActiveWorkflow> = <IsActiveWorkflowParameter>)")
        sbServiceWorkflowStateFilterCondition.Replace("<WorkflowStatusTable>", GetServiceWorkflowStatusTableName)
        sbServiceWorkflowStateFilterCondition.Replace("<WorkflowStatusID>", WorkflowStatus.WorkflowStatusIDDescriptor.DatabaseColumnName)
        sbServiceWorkflowStateFilterCondition.Replace("<WorkflowStatus>", GetServiceWorkflowStatusDescriptor().DatabaseColumnName)
        sbServiceWorkflowStateFilterCondition.Replace("<IsActiveWorkflow>", WorkflowStatus.IsActiveWorkflowDescriptor.DatabaseColumnName)
        ' The flag is bound as a SQL parameter and only its name goes into the text.
        sbServiceWorkflowStateFilterCondition.Replace("<IsActiveWorkflowParameter>", lqbBuilder.AddSqlParameter(allActive).ParameterName)
        sbWorkflowStateConditionList.Add(sbServiceWorkflowStateFilterCondition.ToString())
      End If

      If wsProcessingList.Any Then
        Dim sbSpecificServiceWorkflowState As New StringBuilder(64)
        sbSpecificServiceWorkflowState.AppendLine("s.<WorkflowStatus> IN (<WorkflowStatusIDs>)")
        sbSpecificServiceWorkflowState.Replace("<WorkflowStatus>", GetServiceWorkflowStatusDescriptor().DatabaseColumnName)
        sbSpecificServiceWorkflowState.Replace("<WorkflowStatusIDs>", String.Join(", ",
                                                                                  wsProcessingList.Select(Function(ws As WorkflowStatus) GetSqlValueAsString(ws.PrimaryKey))))
        sbWorkflowStateConditionList.Add(sbSpecificServiceWorkflowState.ToString())
      End If

      ' For {AllActive, S} this produces "(EXISTS (… IsActive = @param) OR s.status IN (S's
      ' key))"; for a single part it is one condition in parentheses.
      lqbBuilder.FilterConditions.Add(String.Concat("(", String.Join(" OR ", sbWorkflowStateConditionList), ")"))

    End If


    ' EmptyServiceProvider stands for "no provider" and becomes IS NULL; the other providers go
    ' into an IN list, and the two are joined with OR.
    If ServiceProviders.Any Then

      Dim lstServiceProviderConditions As New List(Of String)

      If ServiceProviders.Contains(ServiceProvider.EmptyServiceProvider) Then
        lstServiceProviderConditions.Add("<PrimaryTableAlias>.<ServiceProvider> IS NULL")
      End If

      ' With only EmptyServiceProvider selected, the IN part is never added, so the empty ID list
      ' below replaces nothing.
      If ServiceProviders.Except({ServiceProvider.EmptyServiceProvider}).Any Then
        lstServiceProviderConditions.Add("<PrimaryTableAlias>.<ServiceProvider> IN (<ServiceProviderIDs>)")
      End If

      Dim strWholeServiceProviderClause As String = String.Join(" OR ", lstServiceProviderConditions)
      strWholeServiceProviderClause = strWholeServiceProviderClause.Replace("<ServiceProvider>", ServiceProvider.ServiceProviderIDDescriptor.DatabaseColumnName)
      strWholeServiceProviderClause = strWholeServiceProviderClause.Replace("<ServiceProviderIDs>",
                                                                String.Join(",", ServiceProviders.Except({ServiceProvider.EmptyServiceProvider}).
                                                                                                  Select(Function(sp As ServiceProvider) GetSqlValueAsString(sp.ServiceProviderID))))
      lqbBuilder.FilterConditions.Add(String.Concat("(", strWholeServiceProviderClause, ")"))

    End If

    ' The alias placeholder is passed explicitly so the builder qualifies the service column on
    ' the primary table.
    lqbBuilder.AddIDInCollectionFilter(Activity.ServiceDescriptor, Services.Select(Function(s As Service) s.PrimaryKey), "<PrimaryTableAlias>")

    ' User.AllUser disables user filtering altogether. Otherwise EmptyUser becomes IS NULL and the
    ' other users become an IN list, optionally widened by the manager EXISTS clause.
    If Not Users.Contains(User.AllUser) And Users.Any Then

      Dim lstUserConditions As New List(Of String)

      If Users.Contains(User.EmptyUser) Then
        lstUserConditions.Add("<PrimaryTableAlias>.<User> IS NULL")
      End If

      If Users.Except({User.EmptyUser}).Any Then
        lstUserConditions.Add("<PrimaryTableAlias>.<User> IN (<UserIDs>)")

        If IncludeUsersManagedUsers Then
          Dim sbAccountManagerCondition As New StringBuilder(128)

          sbAccountManagerCondition.Append("EXISTS(SELECT NULL FROM <UserTable> u WHERE u.<ManagerID> IN (<UserIDs>) AND <PrimaryTableAlias>.<User> = u.<UserID>)")

          ' Brackets quote the table name because USER is a reserved SQL keyword.
          sbAccountManagerCondition.Replace("<UserTable>", "[User]")
          sbAccountManagerCondition.Replace("<ManagerID>", Person.ManagerDescriptor.DatabaseColumnName)
          sbAccountManagerCondition.Replace("<UserID>", User.UserIDDescriptor.DatabaseColumnName)
          lstUserConditions.Add(sbAccountManagerCondition.ToString)
        End If
      End If

      Dim strWholeUserClause As String = String.Join(" OR ", lstUserConditions)
      ' The placeholders are replaced after the join, so <UserIDs> inside the manager EXISTS
      ' clause is filled with the same ID list as the IN condition.
      strWholeUserClause = strWholeUserClause.Replace("<User>", Activity.UserDescriptor.DatabaseColumnName)
      strWholeUserClause = strWholeUserClause.Replace("<UserIDs>",
                                                      String.Join(",", Users.Except({User.EmptyUser}).
                                                                           Select(Function(u As User) GetSqlValueAsString(u.UserID))))
      lqbBuilder.FilterConditions.Add(String.Concat("(", strWholeUserClause, ")"))

    End If

    Return lqbBuilder
  End Function

  ''' <summary>
  ''' Derived classes return True so that the service type filter also matches the activity's defect
  ''' type column; the default matches only the service's type.
  ''' </summary>
  Protected Overridable Function WhenFilteringServiceTypeSupportDefectType() As Boolean
    Return False
  End Function


End Class
