' Builds SQL filters for loading workflows on top of the base business-entity load options,
' leaving table names and column descriptors to subclasses. GetPopulatedQueryBuilder makes the
' workflow table the primary table with alias "w" and adds a condition for each option that is
' set: statuses, executive report filter, a single ID, the activity filter, start date, status
' name and workflow name. Activity load options are created on first read of their property; once
' they exist they are returned as linked options, and if their filter table was created an EXISTS
' condition limits workflows to the filtered activities. GetExistsCondition produces the opposite
' link: a clause another entity's query can use to keep rows that have a matching workflow in this
' object's filter table.
Imports FenvoRix.Foundation
Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Linq
Imports System.Text

Public MustInherit Class WorkflowLoadOptions
  Inherits OnSiteBusinessEntityLoadOptions

#Region "Public Properties"
  ''' <summary>
  ''' Loads the specific Workflow
  ''' </summary>
  Public Property WorkflowID As Guid?
  ''' <summary>
  ''' List of workflow statuses to filter by
  ''' </summary>
  Public Property WorkflowStatuses As New List(Of WorkflowStatus)
  ''' <summary>
  ''' Filters on Workflow status name
  ''' </summary>
  Public Property WorkflowStatusName As String
  ''' <summary>
  ''' Executive report filter
  ''' </summary>
  Public Property ExecutiveReportFilter As ExecutiveReportFilter
  ''' <summary>
  ''' Start date load option
  ''' </summary>
  Public Property StartDate As DateRangePickerState
  ''' <summary>
  ''' Workflow name, applied as a LIKE filter when not null or empty.
  ''' </summary>
  Public Property Name As String

  Private m_ActivityLoadOptions As ActivityLoadOptions
  Public ReadOnly Property ActivityLoadOptions As ActivityLoadOptions
    Get
      ' Created on first read only. GetLinkedLoadOptions and the activity EXISTS check read the
      ' field, so they never create the options; the executive report filter reads the property
      ' and does.
      If m_ActivityLoadOptions Is Nothing Then m_ActivityLoadOptions = GetNewActivityLoadOptions()
      Return m_ActivityLoadOptions
    End Get
  End Property
#End Region

#Region "Public Methods"
  ''' <summary>
  ''' Returns an EXISTS clause matching a parent row when some workflow in the filter table has that
  ''' parent's ID. The &lt;Schema&gt; and &lt;PrimaryTableAlias&gt; placeholders are left unreplaced
  ''' here.
  ''' </summary>
  Public Function GetExistsCondition(workflowParentDescriptor As BusinessEntityPropertyDescriptor, workflowParentIDDescriptor As BusinessEntityPropertyDescriptor) As String
    Dim query As New StringBuilder(128)
    query.AppendLine("EXISTS (SELECT NULL FROM <FilteredWorkflowTable> fw INNER JOIN")
    query.AppendLine("                         <Schema>.<WorkflowTable> ON fw.<WorkflowID> = <Schema>.<WorkflowTable>.<WorkflowID>")
    query.AppendLine("        WHERE <Schema>.<WorkflowTable>.<WorkflowParent> = <PrimaryTableAlias>.<WorkflowParentID>)")

    ' The two descriptor arguments supply the parent column on the workflow table and the ID
    ' column on the caller's primary table.
    query.Replace("<FilteredWorkflowTable>", FilterTableName)
    query.Replace("<WorkflowTable>", GetWorkflowTableName())
    query.Replace("<WorkflowID>", GetWorkflowIDDescriptor.DatabaseColumnName)
    query.Replace("<WorkflowParent>", workflowParentDescriptor.DatabaseColumnName)
    query.Replace("<WorkflowParentID>", workflowParentIDDescriptor.DatabaseColumnName)
    Return query.ToString()
  End Function

#End Region

#Region "Protected Methods"
  Protected Overrides Function GetLinkedLoadOptions() As System.Collections.Generic.IEnumerable(Of BusinessEntityLoadOptions)
    Dim linkedOptions As IEnumerable(Of BusinessEntityLoadOptions) = MyBase.GetLinkedLoadOptions()
    ' Union drops a duplicate if the base list already contains the activity options.
    If m_ActivityLoadOptions IsNot Nothing Then linkedOptions = linkedOptions.Union(New BusinessEntityLoadOptions() {m_ActivityLoadOptions})
    Return linkedOptions
  End Function

  Protected Overrides Function GetPopulatedQueryBuilder() As LoadOptionsQueryBuilder
    Dim queryBuilder As LoadOptionsQueryBuilder = MyBase.GetPopulatedQueryBuilder()


    queryBuilder.PrimaryTable = New LoadOptionsQueryBuilderTable With {.TableAlias = "w", .TableName = GetWorkflowTableName()}
    queryBuilder.PrimaryKeyColumns.Add(GetWorkflowIDDescriptor)

    ' VB's And binds tighter than Or, so the status filter is skipped when AnyWorkflowStatus is
    ' listed, when both AllActive and AllInactive are listed (together they cover every status),
    ' or when the list is empty.
    Dim ignoreWorkflowStatus = WorkflowStatuses.Contains(WorkflowStatus.AnyWorkflowStatus)
    Dim includeAllActive = WorkflowStatuses.Contains(WorkflowStatus.AllActiveJobWorkflowStatus)
    Dim includeAllInactive = WorkflowStatuses.Contains(WorkflowStatus.AllInactiveJobWorkflowStatus)
    If Not (ignoreWorkflowStatus Or includeAllActive And includeAllInactive) And WorkflowStatuses.Any Then
      ' Removes the two marker entries so only concrete statuses remain for the IN list.
      Dim remainingStatuses = WorkflowStatuses.Except({WorkflowStatus.AllActiveJobWorkflowStatus, WorkflowStatus.AllInactiveJobWorkflowStatus}).ToList
      Dim conditions As New List(Of String)
      'translate Jobs > Active,All- Inactive into (all active conditions)
      If includeAllActive Or includeAllInactive Then
        Dim query As New StringBuilder(128)
        query.AppendLine("EXISTS (SELECT NULL FROM <WorkflowStatusTable> ws WHERE ws.<WorkflowStatusID> = <PrimaryTableAlias>.<WorkflowStatus> AND")
        query.AppendLine("                                                        ws.<IsActiveWorkflow> = <IsActiveWorkflowParameter>)")

        query.Replace("<WorkflowStatusTable>", GetWorkflowStatusTableName())
        query.Replace("<WorkflowStatusID>", WorkflowStatus.WorkflowStatusIDDescriptor.DatabaseColumnName)
        query.Replace("<WorkflowStatus>", Workflow.WorkflowStatusDescriptor.DatabaseColumnName)
        query.Replace("<IsActiveWorkflow>", WorkflowStatus.IsActiveWorkflowDescriptor.DatabaseColumnName)
        ' Only one marker can be present here, so the parameter is True for AllActive and False
        ' for AllInactive alone.
        query.Replace("<IsActiveWorkflowParameter>", queryBuilder.AddSqlParameter(includeAllActive).ParameterName)
        conditions.Add(query.ToString())
      End If

      If remainingStatuses.Any Then
        Dim query As New StringBuilder(128)
        query.AppendLine("<PrimaryTableAlias>.<WorkflowStatus> IN (<WorkflowStatusIDs>)")
        query.Replace("<WorkflowStatus>", Workflow.WorkflowStatusDescriptor.DatabaseColumnName)
        ' Status keys are written into the SQL as literals through GetSQLValueAsString instead of
        ' parameters.
        query.Replace("<WorkflowStatusIDs>", String.Join(", ", (From ws In remainingStatuses Select GetSQLValueAsString(Of Guid)(ws.PrimaryKey))))
        conditions.Add(query.ToString())
      End If

      ' Example: AllActive plus status S1 gives "(EXISTS(... IsActive = @p) OR w.Status IN (S1))";
      ' the parentheses keep the OR grouped next to other conditions.
      queryBuilder.FilterConditions.Add(String.Concat("(", String.Join(" OR ", conditions), ")"))
    End If

    If ExecutiveReportFilter IsNot Nothing AndAlso ExecutiveReportFilter.FilterItems.Any Then
      ' Reading ActivityLoadOptions here creates the activity options if needed, which also makes
      ' them linked.
      Dim filterQuery As SqlStringWithParameters = ExecutiveReportFilter.GetMainFilterSqlQuery(ActivityLoadOptions.GetActivityTableName(), ActivityLoadOptions.GetActivityWorkflowDescriptor.DatabaseColumnName, GetWorkflowIDDescriptor.DatabaseColumnName, queryBuilder.PrimaryTable.TableAlias, False)

      queryBuilder.AddFilter(filterQuery.SqlString)
      queryBuilder.FilterParameters.AddRange(filterQuery.SqlParameters)
    End If

    If WorkflowID IsNot Nothing Then
      queryBuilder.AddEqualityFilter(GetWorkflowIDDescriptor(), WorkflowID.Value)
    End If

    ' Adds the activity EXISTS condition only when activity options exist and their filter table
    ' was created.
    If m_ActivityLoadOptions IsNot Nothing AndAlso m_ActivityLoadOptions.WasFilterTableCreated Then
      queryBuilder.FilterConditions.Add(m_ActivityLoadOptions.GetExistsCondition(GetActivityWorkflowDescriptor(), GetWorkflowIDDescriptor()))
    End If

    ' The start-date condition and its parameters are added only when the picker state is active.
    If StartDate IsNot Nothing AndAlso StartDate.Active Then
      Dim sqlDate As SqlStringWithParameters = StartDate.GetSqlDateQuery(Workflow.StartDateDescriptor.DatabaseColumnName)
      queryBuilder.FilterConditions.Add(sqlDate.SqlString)
      queryBuilder.FilterParameters.AddRange(sqlDate.SqlParameters)
    End If

    'workflow status name load option
    If Not WorkflowStatusName.IsNullOrEmpty Then
      ' Substring match: the status name is passed as a parameter and wrapped in '%' on the SQL
      ' side, so "Open" matches "Reopened".
      Dim existsQuery As New StringBuilder(256)
      existsQuery.Append("(EXISTS(SELECT NULL FROM <Schema>.<WorkflowStatusTable> ws")
      existsQuery.Append(" WHERE ws.<WorkflowStatusID> = <PrimaryTableAlias>.<WorkflowStatus>")
      existsQuery.Append(" AND ws.<WsName> LIKE '%' + <Text> + '%'))")
      existsQuery.Replace("<WorkflowStatusTable>", GetWorkflowStatusTableName())
      existsQuery.Replace("<WorkflowStatusID>", WorkflowStatus.WorkflowStatusIDDescriptor.DatabaseColumnName)
      existsQuery.Replace("<WorkflowStatus>", Workflow.WorkflowStatusDescriptor.DatabaseColumnName)
      existsQuery.Replace("<WsName>", WorkflowStatus.NameDescriptor.DatabaseColumnName)
      existsQuery.Replace("<Text>", queryBuilder.AddSqlParameter(WorkflowStatusName).ParameterName)
      queryBuilder.AddFilter(existsQuery.ToString())
    End If

    If Not String.IsNullOrEmpty(Name) Then
      queryBuilder.AddLikeFilter(WorkflowNameDescriptor(), Name)
    End If

    Return queryBuilder
  End Function
#End Region

#Region "Must Override"
  ''' <summary>
  ''' Subclass hooks that supply the concrete activity options, table names and column descriptors
  ''' used throughout the query building above.
  ''' </summary>
  Protected MustOverride Function GetNewActivityLoadOptions() As ActivityLoadOptions
  Protected MustOverride Function GetWorkflowIDDescriptor() As BusinessEntityPropertyDescriptor
  Protected MustOverride Function GetWorkflowTableName() As String
  Protected MustOverride Function GetWorkflowStatusTableName() As String
  Public MustOverride Function GetActivityWorkflowDescriptor() As BusinessEntityPropertyDescriptor
  Protected MustOverride Function WorkflowNameDescriptor() As BusinessEntityPropertyDescriptor

#End Region

End Class
