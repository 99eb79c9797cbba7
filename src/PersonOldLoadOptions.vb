' Builds a T-SQL batch that fills a table variable, named by PERSON_FILTER_TABLE_NAME, with the
' IDs of people who match the optional criteria set on this object. GenerateFilterTableInformation
' checks each criterion in a fixed order. For each one that is set, it calls a generator that
' appends one CTE reading from the previous CTE and passes back its own name through a ByRef
' argument, so the CTEs form a chain that narrows the Person table step by step. Values go into
' the returned parameter list under GUID-based names, except the client and service provider IDs,
' which are written into the text. The nested PersonWorkflowSqlFilterGenerator produces a separate
' batch that fills a workflow-ID table variable, and the outer workflow CTE joins to it, so that
' batch has to run first within the same SQL batch.
Imports System.Text
Imports FenvoRix.Foundation
Imports System.Data.SqlClient

''' <summary>
''' Holds person search criteria; a property left at Nothing, False or empty adds no CTE, and
''' setting several combines them as an AND through the CTE chain.
''' </summary>
Public Class PersonOldLoadOptions

    ''' <summary>
    ''' Alias given to the previous table in the chain inside every CTE that uses the &lt;pt&gt;
    ''' placeholder; the client and service provider CTEs alias their source as t instead.
    ''' </summary>
    Private Const PREVIOUS_TABLE_ALIAS As String = "pt"
    
    Public Property EmailingList As EmailingList
    Public Property PersonFullName_Exact As String
    Public Property PersonID As Guid?
    ''' <summary>
    ''' ClientID and ServiceProviderID keep only people who have a relationship row for that client
    ''' or service provider.
    ''' </summary>
    Public Property ClientID As Guid?
    Public Property ServiceProviderID As Guid?
    ''' <summary>
    ''' Starts as an empty list, and an empty list produces no CTE because GeneratePeopleFilterCte
    ''' also tests Any before building anything.
    ''' </summary>
    Public Property ContactsIdToFilter As New List(Of Guid)
    Public Property InquirersForJob As Job
    ''' <summary>
    ''' When True, keeps only people with at least one open activity in an active workflow whose
    ''' predecessor activities are all completed.
    ''' </summary>
    Public Property HasToDoActivities As Boolean
    ''' <summary>
    ''' Entries are matched by UserID against the activity user column; User.EmptyUser in the list
    ''' stands for activities with no user.
    ''' </summary>
    Public Property ActivityUsers As List(Of User)
    Public Property PersonName As String
    ''' <summary>
    ''' User.EmptyUser, compared by reference, selects people with no salesperson; any other user is
    ''' matched by UserID.
    ''' </summary>
    Public Property Salesperson As User

    ''' <summary>
    ''' Statuses a person must have at least one workflow in; the sentinel statuses
    ''' AllActiveJobWorkflowStatus, AllInactiveJobWorkflowStatus and AnyWorkflowStatus widen the
    ''' match by the active flag.
    ''' </summary>
    Public Property ContainsWorkflowOfStatuses As List(Of WorkflowStatus)

    ''' <summary>
    ''' Name of the table variable the generated batch declares and fills; a table variable lives
    ''' only for its batch, so anything that reads it must run in the same batch as the returned
    ''' SQL.
    ''' </summary>
    Public Const PERSON_FILTER_TABLE_NAME As String = "@PersonFilterTable"

    ''' <summary>
    ''' Returns the batch text in Item1 and the parameters it refers to in Item2. Each generator
    ''' reads latestFilterCteTable as its source and overwrites it with its own CTE name, so the
    ''' order of these If checks sets the nesting; every CTE only keeps or repeats rows of its
    ''' source, so reordering does not change the final distinct IDs. CTE names are fixed, so each
    ''' generator may run at most once per batch.
    ''' </summary>
    Public Function GenerateFilterTableInformation() As Tuple(Of String, List(Of SqlClient.SqlParameter))
         
        ' NameOf yields the bare type name, so with no criteria set the final SELECT reads
        ' straight from the Person table and every person ID is inserted.
        Dim latestFilterCteTable As String = NameOf(Person)
        Dim latestSqlQueryParameters As New List(Of SqlParameter)
        Dim sqlCteFilters As New List(Of String)

        ' The ClientID and ServiceProviderID generators take no parameter list, because their
        ' values are written directly into the SQL text.
        If PersonID.HasValue Then GeneratePersonIdFilterCte(latestFilterCteTable, sqlCteFilters, latestSqlQueryParameters, latestFilterCteTable)
        If ClientID.HasValue Then GenerateClientIdFilterCte(latestFilterCteTable, sqlCteFilters, latestFilterCteTable)
        If ServiceProviderID.HasValue Then GenerateServiceProviderIdFilterCte(latestFilterCteTable, sqlCteFilters, latestFilterCteTable)
        ' The CTE joins to the table variable declared by the PersonWorkflowSqlFilter batch, which
        ' is not part of the text built here, so the caller must run that batch earlier within the
        ' same SQL batch.
        If PersonWorkflowSqlFilter IsNot Nothing Then PersonWorkflowSqlFilterCte(latestFilterCteTable, sqlCteFilters, latestSqlQueryParameters, latestFilterCteTable)
        If EmailingList IsNot Nothing Then GenerateEmailingListFilterCte(latestFilterCteTable, sqlCteFilters, latestSqlQueryParameters, latestFilterCteTable)
        If InquirersForJob IsNot Nothing Then GenerateInquiriersForJobCte(latestFilterCteTable, sqlCteFilters, latestSqlQueryParameters, latestFilterCteTable)
        If HasToDoActivities Then GenerateHasToDoActivitiesCte(latestFilterCteTable, sqlCteFilters, latestSqlQueryParameters, latestFilterCteTable)
        If ActivityUsers IsNot Nothing Then GenerateActivityUserCte(latestFilterCteTable, sqlCteFilters, latestSqlQueryParameters, latestFilterCteTable)
        If Salesperson IsNot Nothing Then GenerateSalespersonFilterCte(latestFilterCteTable, sqlCteFilters, latestSqlQueryParameters, latestFilterCteTable)
        If ContainsWorkflowOfStatuses IsNot Nothing Then GenerateContainsWorkflowStatusOfFilterCte(latestFilterCteTable, sqlCteFilters, latestSqlQueryParameters, latestFilterCteTable)
        If Not String.IsNullOrEmpty(PersonName) Then GeneratePersonNameFilterCte(latestFilterCteTable, sqlCteFilters, latestSqlQueryParameters, latestFilterCteTable)

        If Not ContactsIdToFilter.IsNullOrEmpty() Then GeneratePeopleFilterCte(latestFilterCteTable, sqlCteFilters, latestSqlQueryParameters, latestFilterCteTable)
        
        Dim sql As New StringBuilder(256)
        ' The DECLARE ends in a semicolon, which T-SQL requires before a statement that starts
        ' with WITH; its placeholders are replaced only after the whole text is assembled.
        sql.AppendLine("DECLARE <PersonFilterTable> TABLE (<PersonID> uniqueIdentifier NOT NULL);")

        If sqlCteFilters.Any() Then
            ' The first CTE gets the WITH prefix and the rest a comma, forming one WITH clause.
            ' Example: with PersonID and PersonName set, the text reads "WITH cte_PersonFilter AS
            ' (...)" and then ", cte_PersonNameFilter AS (...)", and the INSERT below selects from
            ' cte_PersonNameFilter. With no CTEs, the INSERT stands alone.
            sqlCteFilters.ForEachWithIndex(Function(cf, i) sql.AppendLine((If(i > 0, ", ", "WITH ")) & cf))
        End If

        sql.AppendLine("INSERT <PersonFilterTable>")
        ' DISTINCT is needed because the workflow, enquiry, subscription and status CTEs use inner
        ' joins, which repeat a person once per matching row.
        sql.AppendLine("SELECT DISTINCT <PersonID>")
         
        ' latestFilterCteTable holds the last CTE added, or Person when none was added.
        sql.AppendLine("FROM <LatestCteFilterTable>")

        ' Replacing after all appends covers the DECLARE, INSERT and SELECT lines together; the
        ' CTE bodies were already resolved by their generators.
        sql.Replace("<PersonFilterTable>", PERSON_FILTER_TABLE_NAME)
        sql.Replace("<PersonID>", Person.PersonIDDescriptor.DatabaseColumnName)
        sql.Replace("<LatestCteFilterTable>", latestFilterCteTable)
        Return New Tuple(Of String, List(Of SqlClient.SqlParameter))(sql.ToString(), latestSqlQueryParameters)
    End Function

    ''' <summary>
    ''' Keeps rows of the previous table whose person has a PersonWorkflow row with a workflow ID
    ''' listed in the nested generator's table variable. It adds no parameters; the nested batch
    ''' returns its own parameter list.
    ''' </summary>
    Private Sub PersonWorkflowSqlFilterCte(tableToFilter As String, sqlCteFilters As List(Of String), sqlParameters As List(Of SqlClient.SqlParameter), Optional ByRef tableNameForNextCteFilter As String = Nothing)
        If PersonWorkflowSqlFilter IsNot Nothing Then
            Dim sql As New StringBuilder(256)
            sql.AppendLine($"<PersonWorkflowSqlFilterCte> AS")
            sql.AppendLine("(")
            sql.AppendLine("    SELECT <pt>.*")
            sql.AppendLine("    FROM <TableToFitler> AS <pt>")
            ' Each placeholder ends with >, so replacing <Person> leaves <PersonID> untouched, and
            ' the order of the Replace calls below does not matter.
            sql.AppendLine("         INNER JOIN <PersonWorkflowTable> pw ON <pt>.<PersonID> = pw.<Person>")
            sql.AppendLine("         INNER JOIN <PersonWorkflowFilterTable> pwf ON pwf.<WorkflowID> = pw.<WorkflowID>")
            sql.AppendLine(")")

            sql.Replace("<PersonWorkflowSqlFilterCte>", "cte_PersonWorkflowSqlFilterCte")
            sql.Replace("<pt>", PREVIOUS_TABLE_ALIAS)
            sql.Replace("<TableToFitler>", tableToFilter)
            sql.Replace("<PersonWorkflowTable>", NameOf(PersonWorkflow))
            sql.Replace("<PersonWorkflowFilterTable>", PersonWorkflowSqlFilterGenerator.PERSON_WORKFLOW_TABLE_NAME)
            sql.Replace("<Person>", PersonWorkflow.PersonDescriptor.DatabaseColumnName)
            sql.Replace("<PersonID>", Person.PersonIDDescriptor.DatabaseColumnName)
            sql.Replace("<WorkflowID>", ContactWorkflow.WorkflowIDDescriptor.DatabaseColumnName)

            ' Updating the ByRef name links the next CTE to this one; without it the next filter
            ' would read the earlier table, and this CTE would be defined but bypassed.
            tableNameForNextCteFilter = "cte_PersonWorkflowSqlFilterCte"
            sqlCteFilters.Add(sql.ToString())
        End If
    End Sub

    ''' <summary>
    ''' When set, GenerateFilterTableInformation adds the workflow join; the generator's own batch
    ''' has to be produced and run separately.
    ''' </summary>
    Public Property PersonWorkflowSqlFilter As PersonWorkflowSqlFilterGenerator

    ''' <summary>
    ''' Builds a batch that fills PERSON_WORKFLOW_TABLE_NAME with workflow IDs from PersonWorkflow,
    ''' narrowed by status, name and a user's activities, using the same chained-CTE scheme as the
    ''' outer class.
    ''' </summary>
    Public Class PersonWorkflowSqlFilterGenerator

        Private Const PREVIOUS_TABLE_ALIAS As String = "pt"

        ''' <summary>
        ''' Declared by GenerateFilterTableSqlStatement_Internal and read by the outer
        ''' PersonWorkflowSqlFilterCte; both must be in one batch because a table variable ends with
        ''' its batch.
        ''' </summary>
        Public Const PERSON_WORKFLOW_TABLE_NAME As String = "@PersonWorkflowDatabaseTable"

        ''' <summary>
        ''' Starts the chain from cte_InitialFilter, which keeps PersonWorkflow rows whose workflow
        ''' ID occurs in dataIntersectTable and whose filterTableColumn value in dataIntersectTable
        ''' also occurs in initialFilterTable. The same column name is used on both sides of the
        ''' second join, so both tables must have a column called filterTableColumn.
        ''' </summary>
        Public Function GenerateFilterTableSqlStatement(initialFilterTable As String, filterTableColumn As String, dataIntersectTable As String) As Tuple(Of String, List(Of SqlClient.SqlParameter))
            Dim initialFilterSql As New StringBuilder(256)

            initialFilterSql.AppendLine($"<InitialFilterCte> AS")
            initialFilterSql.AppendLine("(")
            initialFilterSql.AppendLine($"    SELECT <w>.*")
            initialFilterSql.AppendLine($"    FROM <PersonWorkflowDatabaseTable> AS <w>")
            initialFilterSql.AppendLine($"         INNER JOIN <DataIntersectTable> <dt> ON <dt>.<WorkflowID> = <w>.<WorkflowID>")
            initialFilterSql.AppendLine($"         INNER JOIN <initialFilterTable> <ft> ON <ft>.<filterColumn> = <dt>.<filterColumn>")
            initialFilterSql.AppendLine(")")

            initialFilterSql.Replace("<InitialFilterCte>", "cte_InitialFilter")
            initialFilterSql.Replace("<ca>", "ca")
            initialFilterSql.Replace("<PersonWorkflowDatabaseTable>", NameOf(PersonWorkflow))
            initialFilterSql.Replace("<w>", "w")
            initialFilterSql.Replace("<DataIntersectTable>", dataIntersectTable)
            initialFilterSql.Replace("<dt>", "dt")
            initialFilterSql.Replace("<WorkflowID>", ContactWorkflow.WorkflowIDDescriptor.DatabaseColumnName)
            initialFilterSql.Replace("<initialFilterTable>", initialFilterTable)
            initialFilterSql.Replace("<ft>", "ft")
            initialFilterSql.Replace("<filterColumn>", filterTableColumn)

            ' The initial CTE is passed on already resolved, so the internal method only prefixes
            ' it with WITH and chains the remaining filters from cte_InitialFilter.
            Return GenerateFilterTableSqlStatement_Internal("cte_InitialFilter", initialFilterSql.ToString())

        End Function

        ''' <summary>
        ''' Starts the chain from the whole PersonWorkflow table, with no initial CTE.
        ''' </summary>
        Public Function GenerateFilterTableSqlStatement() As Tuple(Of String, List(Of SqlClient.SqlParameter))
            Return GenerateFilterTableSqlStatement_Internal(NameOf(PersonWorkflow), Nothing)
        End Function

        ''' <summary>
        ''' Adds the optional initial CTE, then the status, name and activity-user CTEs in that
        ''' order, each reading the previous one. The final INSERT copies workflow IDs from the last
        ''' CTE, or from initialFilterTable itself when no filter applies. There is no DISTINCT
        ''' here, so a workflow reached through several activities is inserted once per row; the
        ''' outer DISTINCT absorbs such repeats.
        ''' </summary>
        Private Function GenerateFilterTableSqlStatement_Internal(initialFilterTable As String, initialFilterTableSqlStatement As String) As Tuple(Of String, List(Of SqlClient.SqlParameter))
            Dim latestFilterCteTable As String = initialFilterTable
            Dim latestSqlQueryParameters As New List(Of SqlParameter)
            Dim sqlCteFilters As New List(Of String)


            Dim sql As New StringBuilder(256)
            ' The declaration is appended before the CTEs so that the statement ahead of WITH ends
            ' with its semicolon.
            sql.AppendLine("DECLARE <PersonWorkflowDatabaseTable> TABLE (<WorkflowID> uniqueIdentifier NOT NULL);")

            ' The initial CTE goes in first so that index 0, which receives the WITH prefix below,
            ' is this CTE.
            If Not String.IsNullOrEmpty(initialFilterTableSqlStatement) Then sqlCteFilters.Add(initialFilterTableSqlStatement)


            ' These run unconditionally; each checks its own property and leaves the list and the
            ' table name unchanged when that property is unset.
            GenerateWorkflowStatusCte(latestFilterCteTable, sqlCteFilters, latestSqlQueryParameters, latestFilterCteTable)
            GenerateWorkflowNameCte(latestFilterCteTable, sqlCteFilters, latestSqlQueryParameters, latestFilterCteTable)
            GenerateContainsActivityWithUserCte(latestFilterCteTable, sqlCteFilters, latestSqlQueryParameters, latestFilterCteTable)

            If sqlCteFilters.Any() Then
                sqlCteFilters.ForEachWithIndex(Function(cf, i) sql.AppendLine((If(i > 0, ", ", "WITH ")) & cf))
            End If


            sql.AppendLine("INSERT <PersonWorkflowDatabaseTable>")
            sql.AppendLine("SELECT <WorkflowID>")
            
            sql.AppendLine("FROM <LatestCteFilterTable>")
            
            sql.Replace("<PersonWorkflowDatabaseTable>", PERSON_WORKFLOW_TABLE_NAME)
            sql.Replace("<WorkflowID>", ContactWorkflow.WorkflowIDDescriptor.DatabaseColumnName)
            sql.Replace("<LatestCteFilterTable>", latestFilterCteTable)

            Return New Tuple(Of String, List(Of SqlClient.SqlParameter))(sql.ToString(), latestSqlQueryParameters)
        End Function

        ''' <summary>
        ''' Keeps workflows that have at least one PersonActivity row assigned to this user, matched
        ''' by UserID.
        ''' </summary>
        Public Property ContainsActivityWithUser As User

        ''' <summary>
        ''' The join on PersonActivity repeats a workflow once per matching activity, and the result
        ''' is passed on as rows of the previous table.
        ''' </summary>
        Private Sub GenerateContainsActivityWithUserCte(tableToFilter As String, sqlCteFilters As List(Of String), sqlParameters As List(Of SqlClient.SqlParameter), Optional ByRef tableNameForNextCteFilter As String = Nothing)
            If ContainsActivityWithUser IsNot Nothing Then
                Dim sql As New StringBuilder(256)
                sql.AppendLine($"<ContainsActivityWithUserCte> AS")
                sql.AppendLine("(")
                sql.AppendLine("    SELECT <pt>.*")
                sql.AppendLine("    FROM <TableToFitler> AS <pt>")
                sql.AppendLine("         INNER JOIN <PersonActivityTable> pa ON <pt>.<WorkflowID> = pa.<Workflow>")
                sql.AppendLine("    WHERE pa.<User> = <ParameterName>")
                sql.AppendLine(")")

                sql.Replace("<ContainsActivityWithUserCte>", "cte_ContainsActivityWithUser")
                sql.Replace("<pt>", "pt")
                sql.Replace("<TableToFitler>", tableToFilter)
                sql.Replace("<PersonActivityTable>", NameOf(PersonActivity))
                sql.Replace("<WorkflowID>", ContactWorkflow.WorkflowIDDescriptor.DatabaseColumnName)
                sql.Replace("<Workflow>", PersonActivity.PersonWorkflowDescriptor.DatabaseColumnName)
                sql.Replace("<User>", Activity.UserDescriptor.DatabaseColumnName)

                ' The user ID goes in as a uniquely named parameter added to the shared list, so
                ' it reaches the command together with the final text.
                Dim parameter As SqlClient.SqlParameter = CreateNewSqlParameter(ContainsActivityWithUser.UserID)
                sql.Replace("<ParameterName>", parameter.ParameterName)
                sqlParameters.Add(parameter)

                tableNameForNextCteFilter = "cte_ContainsActivityWithUser"
                sqlCteFilters.Add(sql.ToString())
            End If
        End Sub


        ''' <summary>
        ''' Substring match on the workflow name; Nothing or an empty string skips the filter.
        ''' </summary>
        Public Property WorkflowName As String

        Private Sub GenerateWorkflowNameCte(tableToFilter As String, sqlCteFilters As List(Of String), sqlParameters As List(Of SqlClient.SqlParameter), Optional ByRef tableNameForNextCteFilter As String = Nothing)
            If Not String.IsNullOrEmpty(WorkflowName) Then
                Dim sql As New StringBuilder(256)
                sql.AppendLine($"<WorkflowNameCte> AS")
                sql.AppendLine("(")
                sql.AppendLine("    SELECT <pt>.*")
                sql.AppendLine("    FROM <TableToFitler> AS <pt>")
                sql.AppendLine("    WHERE <WorkflowName> LIKE <ParameterName>")
                sql.AppendLine(")")

                sql.Replace("<WorkflowNameCte>", "cte_WorkflowName")
                sql.Replace("<pt>", "pt")
                sql.Replace("<TableToFitler>", tableToFilter)
                sql.Replace("<WorkflowName>", ContactWorkflow.NameDescriptor.DatabaseColumnName)

                ' Wrapping the value in % turns LIKE into a contains test: "Survey" becomes
                ' "%Survey%". Any % or _ in the name also acts as a LIKE wildcard.
                Dim parameter As SqlClient.SqlParameter = CreateNewSqlParameter("%" & WorkflowName & "%")
                sql.Replace("<ParameterName>", parameter.ParameterName)
                sqlParameters.Add(parameter)

                tableNameForNextCteFilter = "cte_WorkflowName"
                sqlCteFilters.Add(sql.ToString())
            End If
        End Sub

        ''' <summary>
        ''' Same sentinel rules as ContainsWorkflowOfStatuses in the outer class, applied to the
        ''' workflow's own status column.
        ''' </summary>
        Public Property WorkflowStatuses As List(Of WorkflowStatus)

        ''' <summary>
        ''' Joins each workflow to its ContactWorkflowStatus row, then ORs together the active-flag
        ''' conditions and an IN test on the listed status keys.
        ''' </summary>
        Private Sub GenerateWorkflowStatusCte(tableToFilter As String, sqlCteFilters As List(Of String), sqlParameters As List(Of SqlClient.SqlParameter), Optional ByRef tableNameForNextCteFilter As String = Nothing)
            If Not WorkflowStatuses.IsNullOrEmpty() Then
                Dim sql As New StringBuilder(256)
                sql.AppendLine($"<WorkflowStatusCte> AS")
                sql.AppendLine("(")
                sql.AppendLine("    SELECT <pt>.*")
                sql.AppendLine("    FROM <TableToFitler> AS <pt>")
                sql.AppendLine("        INNER JOIN <ContactWorkflowStatusTable> <ws> ON <ws>.<WorkflowStatusID> = <pt>.<WorkflowStatus>")
                Dim conditions As New List(Of String)

                ' Sentinels only widen the match: AllActive or Any adds "active flag = 1", and
                ' AllInactive or Any adds "= 0". Example: [AnyWorkflowStatus] gives "ws.flag = 1
                ' OR ws.flag = 0 OR pt.status in ('key')", which keeps every workflow whose status
                ' row joins.
                If WorkflowStatuses.Contains(WorkflowStatus.AllActiveJobWorkflowStatus) Or WorkflowStatuses.Contains(WorkflowStatus.AnyWorkflowStatus) Then conditions.Add("<ws>.<IsActiveWorkflow> = 1")
                If WorkflowStatuses.Contains(WorkflowStatus.AllInactiveJobWorkflowStatus) Or WorkflowStatuses.Contains(WorkflowStatus.AnyWorkflowStatus) Then conditions.Add("<ws>.<IsActiveWorkflow> = 0")

                Dim statusClause As New StringBuilder()
                ' The status primary keys are written into the text as quoted literals, so this
                ' CTE adds no SQL parameters. Example: keys k1 and k2 give "('k1','k2')". The list
                ' includes the sentinel entries' keys as well.
                statusClause.Append("('")
                statusClause.Append(String.Join("','", WorkflowStatuses.Select(Of Guid)(Function(ws) ws.PrimaryKey)))
                statusClause.Append("')")
                conditions.Add("<pt>.<WorkflowStatus> in " & statusClause.ToString())

                ' The ORed conditions are wrapped in parentheses, so a status passes if any single
                ' condition holds.
                Dim joinedConditions As String = String.Join(" OR ", conditions)
                sql.AppendLine("    WHERE (" & joinedConditions & ")")
                sql.AppendLine(")")
                sql.Replace("<ContactWorkflowStatusTable>", NameOf(ContactWorkflowStatus))
                sql.Replace("<WorkflowStatusTable", NameOf(ContactWorkflowStatus))
                sql.Replace("<ws>", "ws")
                sql.Replace("<WorkflowStatus>", Workflow.WorkflowStatusDescriptor.DatabaseColumnName)
                sql.Replace("<WorkflowStatusID>", WorkflowStatus.WorkflowStatusIDDescriptor.DatabaseColumnName)
                sql.Replace("<IsActiveWorkflow>", WorkflowStatus.IsActiveWorkflowDescriptor.DatabaseColumnName)

                sql.Replace("<WorkflowStatusCte>", "cte_WorkflowStatus")
                sql.Replace("<pt>", "pt")
                sql.Replace("<TableToFitler>", tableToFilter)

                tableNameForNextCteFilter = "cte_WorkflowStatus"
                sqlCteFilters.Add(sql.ToString())
            End If
        End Sub


        ''' <summary>
        ''' A nested class cannot call the outer class's instance method without an outer instance,
        ''' so this copy builds names the same way.
        ''' </summary>
        Private Function CreateNewSqlParameter(parameterValue As Object) As SqlClient.SqlParameter
            ' "@" plus a new GUID with its hyphens removed gives "@" followed by 32 hex digits; a
            ' fresh GUID per call keeps names from clashing when this list is merged with the
            ' outer class's list.
            Dim pname As String = "@" & Guid.NewGuid().ToString().Replace("-", String.Empty)
            Return New SqlClient.SqlParameter(pname, parameterValue)
        End Function
    End Class

    ''' <summary>
    ''' Keeps people who have a workflow with an activity whose user is in ActivityUsers, with
    ''' EmptyUser standing for no user. Traces: [EmptyUser] gives "pa.user IS NULL"; [u1, u2] gives
    ''' "pa.user IN ('u1','u2')"; [EmptyUser, u1] gives "IS NULL OR pa.user IN (...)", where the
    ''' list holds the UserID of both entries. User IDs are written into the text as quoted
    ''' literals, and sqlParameters is not used.
    ''' </summary>
    Private Sub GenerateActivityUserCte(tableToFilter As String, sqlCteFilters As List(Of String), sqlParameters As List(Of SqlClient.SqlParameter), Optional ByRef tableNameForNextCteFilter As String = Nothing)
        If Not ActivityUsers.IsNullOrEmpty Then
            Dim sql As New StringBuilder(256)
            sql.AppendLine($"<HasToDoActivitiesCte> AS")
            sql.AppendLine("(")
            sql.AppendLine("    SELECT <pt>.*")
            sql.AppendLine("    FROM <TableToFitler> AS <pt>")
            ' Three parentheses are opened here: the CTE body, the EXISTS, and the AND group
            ' below.
            sql.AppendLine("    WHERE EXISTS(SELECT NULL")
            sql.AppendLine("                 FROM <PersonWorkflowTable> pw ")
            sql.AppendLine("                      INNER JOIN <PersonActivityTable> pa ON pw.<WorkflowID> = pa.<Workflow>")
            sql.AppendLine("                 WHERE pw.<Person> = <pt>.<PersonID> AND (")
            If ActivityUsers.Contains(User.EmptyUser) Then
                sql.AppendLine("                       pa.<User> IS NULL")
                ' Append follows an AppendLine, so " OR" starts the next line and the IN clause is
                ' then appended onto that same line.
                If ActivityUsers.Count > 1 Then sql.Append(" OR")
            End If

            ' VB And binds tighter than Or, so this reads (Any And Not Contains EmptyUser) Or
            ' Count > 1; only a one-entry list holding EmptyUser skips the IN clause.
            If ActivityUsers.Any And Not ActivityUsers.Contains(User.EmptyUser) Or ActivityUsers.Count > 1 Then
                Dim userIdList = String.Join("','", ActivityUsers.Select(Function(u) u.UserID))
                sql.AppendLine("                       pa.<User> IN ('" & userIdList & "')")
            End If
            ' Closes the AND group, the EXISTS and the CTE body.
            sql.AppendLine(")))")

            sql.Replace("<PersonID>", Person.PersonIDDescriptor.DatabaseColumnName)
            sql.Replace("<User>", Activity.UserDescriptor.DatabaseColumnName)
            sql.Replace("<HasToDoActivitiesCte>", "cte_ActivityUser")
            sql.Replace("<pt>", PREVIOUS_TABLE_ALIAS)
            sql.Replace("<TableToFitler>", tableToFilter)
            sql.Replace("<PersonWorkflowTable>", NameOf(PersonWorkflow))
            sql.Replace("<PersonActivityTable>", NameOf(PersonActivity))
            sql.Replace("<WorkflowID>", ContactWorkflow.WorkflowIDDescriptor.DatabaseColumnName)
            sql.Replace("<Workflow>", PersonActivity.PersonWorkflowDescriptor.DatabaseColumnName)
            sql.Replace("<Person>", PersonWorkflow.PersonDescriptor.DatabaseColumnName)

            tableNameForNextCteFilter = "cte_ActivityUser"
            sqlCteFilters.Add(sql.ToString())
        End If
    End Sub
    ''' <summary>
    ''' Keeps people who have a PersonClientRelationship row for ClientID. The value is placed in
    ''' the text by GetSqlValueAsString rather than through a parameter, which is why this method
    ''' takes no parameter list.
    ''' </summary>
    Private Sub GenerateClientIdFilterCte(tableToFilter As String, sqlCteFilters As List(Of String), Optional ByRef tableNameForNextCteFilter As String = Nothing)
        If ClientID.HasValue Then
            Dim sql As New StringBuilder(256)
            sql.AppendLine($"<CteName> AS")
            sql.AppendLine("(")
            sql.AppendLine("    SELECT t.*")
            sql.AppendLine("    FROM <TableName> t")
            sql.AppendLine("    WHERE EXISTS (SELECT NULL FROM <PersonClientRelationshipTable> pcr WHERE pcr.<Person> = t.<PersonID> AND pcr.<Client> = <ClientValue>)")
            sql.AppendLine(")")

            sql.Replace("<CteName>", "cte_ClientFilter")
            sql.Replace("<PersonID>", Person.PersonIDDescriptor.DatabaseColumnName)
            sql.Replace("<TableName>", tableToFilter)
            sql.Replace("<PersonClientRelationshipTable>", NameOf(PersonClientRelationship))
            sql.Replace("<Person>", PersonRelationship.PersonDescriptor.DatabaseColumnName)
            sql.Replace("<Client>", PersonClientRelationship.ClientDescriptor.DatabaseColumnName)
            sql.Replace("<ClientValue>", GetSqlValueAsString(ClientID.Value))

            tableNameForNextCteFilter = "cte_ClientFilter"
            sqlCteFilters.Add(sql.ToString())
        End If
    End Sub

    ''' <summary>
    ''' Same shape as the client filter, checked against PersonServiceProviderRelationship and
    ''' ServiceProviderID.
    ''' </summary>
    Private Sub GenerateServiceProviderIdFilterCte(tableToFilter As String, sqlCteFilters As List(Of String), Optional ByRef tableNameForNextCteFilter As String = Nothing)
        If ServiceProviderID.HasValue Then
            Dim sql As New StringBuilder(256)
            sql.AppendLine($"<CteName> AS")
            sql.AppendLine("(")
            sql.AppendLine("    SELECT t.*")
            sql.AppendLine("    FROM <TableName> t")
            sql.AppendLine("    WHERE EXISTS (SELECT NULL FROM <PersonServiceProviderRelationshipTable> pspr WHERE pspr.<Person> = t.<PersonID> AND pspr.<ServiceProvider> = <ServiceProviderValue>)")
            sql.AppendLine(")")

            sql.Replace("<CteName>", "cte_ServiceProviderFilter")
            sql.Replace("<PersonID>", Person.PersonIDDescriptor.DatabaseColumnName)
            sql.Replace("<TableName>", tableToFilter)
            sql.Replace("<PersonServiceProviderRelationshipTable>", NameOf(PersonServiceProviderRelationship))
            sql.Replace("<Person>", PersonRelationship.PersonDescriptor.DatabaseColumnName)
            sql.Replace("<ServiceProvider>", PersonServiceProviderRelationship.ServiceProviderDescriptor.DatabaseColumnName)
            sql.Replace("<ServiceProviderValue>", GetSqlValueAsString(ServiceProviderID.Value))

            tableNameForNextCteFilter = "cte_ServiceProviderFilter"
            sqlCteFilters.Add(sql.ToString())
        End If
    End Sub

    ''' <summary>
    ''' Keeps people with at least one activity that has no completion date, belongs to a workflow
    ''' whose status is active, and has no predecessor activity that is still open. Example: if
    ''' activity B's only predecessor A is still open, B does not count; once A has a completion
    ''' date, B counts as long as B itself is open. An activity with no predecessor rows passes the
    ''' NOT EXISTS test.
    ''' </summary>
    Private Sub GenerateHasToDoActivitiesCte(tableToFilter As String, sqlCteFilters As List(Of String), sqlParameters As List(Of SqlClient.SqlParameter), Optional ByRef tableNameForNextCteFilter As String = Nothing)
        If HasToDoActivities Then
            Dim sql As New StringBuilder(256)
            sql.AppendLine($"<HasToDoActivitiesCte> AS")
            sql.AppendLine("(")
            sql.AppendLine("    SELECT <pt>.*")
            sql.AppendLine("    FROM <TableToFitler> AS <pt>")
            sql.AppendLine("    WHERE EXISTS (SELECT NULL ")
            sql.AppendLine("                  FROM <PersonWorkflowTable> pw ")
            sql.AppendLine("                       INNER JOIN <PersonActivityTable> pa ON pw.<WorkflowID> = pa.<Workflow> ")
            sql.AppendLine("                       INNER JOIN <ContactWorkflowStatusTable> cws ON pw.<WorkflowStatus> = cws.<WorkflowStatusID>")
            sql.AppendLine("                  WHERE pw.<Person> = <pt>.<PersonID> AND")
            sql.AppendLine("                        cws.<IsActiveWorkflow> = 1 AND")
            sql.AppendLine("                        pa.<CompletionDate> IS NULL AND")
            sql.AppendLine("                        NOT EXISTS(SELECT NULL")
            sql.AppendLine("                                   FROM <PersonActivityPredecessorTable> p")
            sql.AppendLine("                                        INNER JOIN <PersonActivityTable> ppa ON p.<PredecessorID> = ppa.<ActivityID>")
            sql.AppendLine("                                   WHERE p.<ActivityID> = pa.<ActivityID> AND ppa.<CompletionDate> IS NULL))")
            sql.AppendLine(")")

            sql.Replace("<HasToDoActivitiesCte>", "cte_HasToDoActivitesCte")
            sql.Replace("<pt>", PREVIOUS_TABLE_ALIAS)
            sql.Replace("<TableToFitler>", tableToFilter)
            sql.Replace("<Person>", PersonWorkflow.PersonDescriptor.DatabaseColumnName)
            sql.Replace("<PersonID>", Person.PersonIDDescriptor.DatabaseColumnName)
            sql.Replace("<WorkflowID>", ContactWorkflow.WorkflowIDDescriptor.DatabaseColumnName)
            sql.Replace("<Workflow>", PersonActivity.PersonWorkflowDescriptor.DatabaseColumnName)
            sql.Replace("<PersonWorkflowTable>", NameOf(PersonWorkflow))
            sql.Replace("<ContactWorkflowStatusTable>", NameOf(ContactWorkflowStatus))
            sql.Replace("<WorkflowStatus>", Workflow.WorkflowStatusDescriptor.DatabaseColumnName)
            sql.Replace("<WorkflowStatusID>", WorkflowStatus.WorkflowStatusIDDescriptor.DatabaseColumnName)
            sql.Replace("<IsActiveWorkflow>", WorkflowStatus.IsActiveWorkflowDescriptor.DatabaseColumnName)
            sql.Replace("<CompletionDate>", Activity.CompletionDateDescriptor.DatabaseColumnName)
            ' This table name is a literal string, while the other tables come from NameOf.
            sql.Replace("<PersonActivityPredecessorTable>", "PersonActivityPredecessor")
            sql.Replace("<PersonActivityTable>", NameOf(PersonActivity))
            sql.Replace("<PredecessorID>", Activity.Predecessor_PredecessorIDDescriptor.DatabaseColumnName)
            sql.Replace("<ActivityID>", Activity.ActivityIDDescriptor.DatabaseColumnName)

            tableNameForNextCteFilter = "cte_HasToDoActivitesCte"
            sqlCteFilters.Add(sql.ToString())
        End If
    End Sub

    ''' <summary>
    ''' Keeps people with a PersonJobEnquiry row for the job's JobID; the inner join repeats a
    ''' person once per enquiry, and the final DISTINCT removes the repeats.
    ''' </summary>
    Private Sub GenerateInquiriersForJobCte(tableToFilter As String, sqlCteFilters As List(Of String), sqlParameters As List(Of SqlClient.SqlParameter), Optional ByRef tableNameForNextCteFilter As String = Nothing)
        If InquirersForJob IsNot Nothing Then
            Dim sql As New StringBuilder(256)
            sql.AppendLine($"<InquirersForJobFilterCte> AS")
            sql.AppendLine("(")
            sql.AppendLine("    SELECT <pt>.*")
            sql.AppendLine("    FROM <TableToFitler> AS <pt>")
            sql.AppendLine("        INNER JOIN <PersonEnquiryTable> pe ON <pt>.<PersonID> = pe.<Person>")
            sql.AppendLine("    WHERE pe.<JobID> = <ParameterName>")
            sql.AppendLine(")")

            sql.Replace("<InquirersForJobFilterCte>", "cte_InquiriersForJob")
            sql.Replace("<pt>", PREVIOUS_TABLE_ALIAS)
            sql.Replace("<PersonID>", Person.PersonIDDescriptor.DatabaseColumnName)
            sql.Replace("<TableToFitler>", tableToFilter)
            sql.Replace("<PersonEnquiryTable>", NameOf(PersonJobEnquiry))
            sql.Replace("<JobID>", JobEnquiry(Of Person).JobIDDescriptor.DatabaseColumnName)
            sql.Replace("<Person>", PersonJobEnquiry.PersonIDDescriptor.DatabaseColumnName)

            Dim sqlParam As SqlClient.SqlParameter = CreateNewSqlParameter(InquirersForJob.JobID)
            sql.Replace("<ParameterName>", sqlParam.ParameterName)
            sqlParameters.Add(sqlParam)

            tableNameForNextCteFilter = "cte_InquiriersForJob"
            sqlCteFilters.Add(sql.ToString())
        End If
    End Sub

    ''' <summary>
    ''' Narrows the source to the person whose ID equals PersonID, or to no rows if that ID is
    ''' absent from the source.
    ''' </summary>
    Private Sub GeneratePersonIdFilterCte(tableToFilter As String, sqlCteFilters As List(Of String), sqlParameters As List(Of SqlClient.SqlParameter), Optional ByRef tableNameForNextCteFilter As String = Nothing)
        If PersonID.HasValue Then
            Dim sql As New StringBuilder(256)
            sql.AppendLine($"<PersonFilterCte> AS")
            sql.AppendLine("(")
            sql.AppendLine("    SELECT <pt>.*")
            sql.AppendLine("    FROM <TableToFitler> AS <pt>")
            sql.AppendLine("    WHERE <pt>.<PersonID> = <ParameterName>")
            sql.AppendLine(")")

            sql.Replace("<PersonFilterCte>", "cte_PersonFilter")
            sql.Replace("<pt>", PREVIOUS_TABLE_ALIAS)
            sql.Replace("<PersonID>", Person.PersonIDDescriptor.DatabaseColumnName)
            sql.Replace("<TableToFitler>", tableToFilter)

            ' PersonID is Guid?; boxing a Nullable that has a value boxes the Guid itself, so the
            ' parameter carries a plain Guid.
            Dim sqlParam As SqlClient.SqlParameter = CreateNewSqlParameter(PersonID)
            sql.Replace("<ParameterName>", sqlParam.ParameterName)
            sqlParameters.Add(sqlParam)

            tableNameForNextCteFilter = "cte_PersonFilter"
            sqlCteFilters.Add(sql.ToString())
        End If
    End Sub
    ''' <summary>
    ''' Keeps people subscribed to the emailing list, matched on its EmailingListID through
    ''' PersonSubscription; several subscription rows repeat the person until the final DISTINCT.
    ''' </summary>
    Private Sub GenerateEmailingListFilterCte(tableToFilter As String, sqlCteFilters As List(Of String), sqlParameters As List(Of SqlClient.SqlParameter), Optional ByRef tableNameForNextCteFilter As String = Nothing)
        If EmailingList IsNot Nothing Then
            Dim sql As New StringBuilder(256)
            sql.AppendLine($"<EmailingListFilterCte> AS")
            sql.AppendLine("(")
            sql.AppendLine("    SELECT <pt>.*")
            sql.AppendLine("    FROM <TableToFitler> AS <pt>")
            sql.AppendLine("        INNER JOIN <PersonSubscriptionTable> ps ON <pt>.<PersonID> = ps.<Person>")
            sql.AppendLine("    WHERE ps.<EmailingListID> = <ParameterName>")
            sql.AppendLine(")")

            sql.Replace("<EmailingListFilterCte>", "cte_SuscriptionFilter")
            sql.Replace("<pt>", PREVIOUS_TABLE_ALIAS)
            sql.Replace("<PersonID>", Person.PersonIDDescriptor.DatabaseColumnName)
            sql.Replace("<TableToFitler>", tableToFilter)
            sql.Replace("<PersonSubscriptionTable>", NameOf(PersonSubscription))
            sql.Replace("<Person>", PersonSubscription.ContactIDDescriptor.DatabaseColumnName)
            ' Inside this class the bare name EmailingList refers to the property, so the type's
            ' shared descriptor is reached through its fully qualified Global name.
            sql.Replace("<EmailingListID>", Global.FenvoRix.OnSiteBusinessEntities.EmailingList.EmailingListIDDescriptor.DatabaseColumnName)
            
            Dim sqlParam As SqlClient.SqlParameter = CreateNewSqlParameter(EmailingList.EmailingListID)
            sql.Replace("<ParameterName>", sqlParam.ParameterName)
            sqlParameters.Add(sqlParam)

            tableNameForNextCteFilter = "cte_SuscriptionFilter"
            sqlCteFilters.Add(sql.ToString())
        End If
    End Sub


    ''' <summary>
    ''' Matches PersonName as a substring of the full name built from the first, middle and last
    ''' names.
    ''' </summary>
    Private Sub GeneratePersonNameFilterCte(tableToFilter As String, sqlCteFilters As List(Of String), sqlParameters As List(Of SqlClient.SqlParameter), Optional ByRef tableNameForNextCteFilter As String = Nothing)
        If Not String.IsNullOrEmpty(PersonName) Then
            Dim sql As New StringBuilder(256)
            sql.AppendLine($"<PersonNameFilterCte> AS")
            sql.AppendLine("(")
            sql.AppendLine("    SELECT <pt>.*")
            sql.AppendLine("    FROM <TableToFitler> AS <pt>")
            ' With the default null concatenation setting, each present part gets a leading space,
            ' a NULL part becomes '', and STUFF then removes the first character. Example: "Ann",
            ' NULL, "Lee" gives " Ann Lee", then "Ann Lee", so a search for "n L" matches.
            sql.AppendLine("    WHERE STUFF(COALESCE(' ' + <pt>.<FirstName>, '') + ")
            sql.AppendLine("                COALESCE(' ' + <pt>.<MiddleNames>, '') + ")
            sql.AppendLine("                COALESCE(' ' + <pt>.<LastName>, ''), 1, 1, '') LIKE <ParameterName>")
            sql.AppendLine(")")

            sql.Replace("<TableToFitler>", tableToFilter)
            sql.Replace("<pt>", PREVIOUS_TABLE_ALIAS)

            sql.Replace("<FirstName>", Person.FirstNameDescriptor.DatabaseColumnName)
            sql.Replace("<MiddleNames>", Person.MiddleNamesDescriptor.DatabaseColumnName)
            sql.Replace("<LastName>", Person.LastNameDescriptor.DatabaseColumnName)
            ' The % wrapping makes this a contains test, and any % or _ inside PersonName acts as
            ' a wildcard.
            Dim sqlParameter As SqlClient.SqlParameter = CreateNewSqlParameter("%" & PersonName & "%")
            sql.Replace("<ParameterName>", sqlParameter.ParameterName)
            sqlParameters.Add(sqlParameter)
            sql.Replace("<PersonNameFilterCte>", "cte_PersonNameFilter")

            tableNameForNextCteFilter = "cte_PersonNameFilter"
            sqlCteFilters.Add(sql.ToString())
        End If
    End Sub

    Private Sub GenerateSalespersonFilterCte(tableToFilter As String, sqlCteFilters As List(Of String), sqlParameters As List(Of SqlClient.SqlParameter), Optional ByRef tableNameForNextCteFilter As String = Nothing)
        If Salesperson IsNot Nothing Then
            Dim sql As New StringBuilder(256)
            sql.AppendLine($"<SalespersonFilterCte> AS")
            sql.AppendLine("(")
            sql.AppendLine("    SELECT <pt>.*")
            sql.AppendLine("    FROM <TableToFitler> AS <pt>")

            ' Is compares references, so only the EmptyUser instance itself selects people with no
            ' salesperson; a different User object with the same UserID takes the parameter
            ' branch.
            If Salesperson Is User.EmptyUser Then
                sql.AppendLine("    WHERE <pt>.<Salesperson> IS NULL")
            Else
                sql.AppendLine("    WHERE <pt>.<Salesperson> = <ParameterName>")
                ' The parameter placeholder is replaced right here because it appears only in this
                ' branch.
                Dim sqlParam As SqlClient.SqlParameter = CreateNewSqlParameter(Salesperson.UserID)
                sql.Replace("<ParameterName>", sqlParam.ParameterName)
                sqlParameters.Add(sqlParam)
            End If
            sql.AppendLine(")")

            sql.Replace("<TableToFitler>", tableToFilter)
            sql.Replace("<pt>", PREVIOUS_TABLE_ALIAS)
            sql.Replace("<Salesperson>", Contact.SalespersonDescriptor.DatabaseColumnName)
            sql.Replace("<SalespersonFilterCte>", "cte_SalespersonFilter")

            tableNameForNextCteFilter = "cte_SalespersonFilter"
            sqlCteFilters.Add(sql.ToString())
        End If
    End Sub

    Private Sub GeneratePeopleFilterCte(tableToFilter As String, sqlCteFilters As List(Of String), sqlParameters As List(Of SqlClient.SqlParameter), Optional ByRef tableNameForNextCteFilter As String = Nothing)
        If ContactsIdToFilter.Any Then
            Dim sql As New StringBuilder(256)
            sql.AppendLine($"<PeopleFilterCte> AS")
            sql.AppendLine("(")
            sql.AppendLine("    SELECT <pt>.*")
            sql.AppendLine("    FROM <TableToFitler> AS <pt>")
            sql.AppendLine("    WHERE <pt>.<PersonID> IN (<Parameters>)")
            sql.AppendLine(")")

            sql.Replace("<TableToFitler>", tableToFilter)
            sql.Replace("<pt>", PREVIOUS_TABLE_ALIAS)
            sql.Replace("<PersonID>", Person.PersonIDDescriptor.DatabaseColumnName)

            sql.Replace("<PeopleFilterCte>", "cte_People")

            Dim parameters As New List(Of SqlParameter)(ContactsIdToFilter.Select(Function(id) CreateNewSqlParameter(id)))

            sql.Replace("<Parameters>", String.Join(", ", parameters.Select(Function(p) p.ParameterName)))
            sqlParameters.AddRange(parameters)
            
            tableNameForNextCteFilter = "cte_People"
            sqlCteFilters.Add(sql.ToString())
        End If
    End Sub

    ''' <summary>
    ''' Keeps people who have at least one PersonWorkflow whose status matches, using the same
    ''' sentinel and IN rules as the nested GenerateWorkflowStatusCte but reading the status from
    ''' the person's workflow rows. A person appears once per matching workflow until the final
    ''' DISTINCT.
    ''' </summary>
    Private Sub GenerateContainsWorkflowStatusOfFilterCte(tableToFilter As String, sqlCteFilters As List(Of String), sqlParameters As List(Of SqlClient.SqlParameter), Optional ByRef tableNameForNextCteFilter As String = Nothing)
        If Not ContainsWorkflowOfStatuses.IsNullOrEmpty() Then
            Dim sql As New StringBuilder(256)
            sql.AppendLine($"<ContainsWorkflowStatusOfFilterCte> AS")
            sql.AppendLine("(")
            sql.AppendLine("    SELECT <pt>.*")
            sql.AppendLine("    FROM <TableToFitler> AS <pt>")
            sql.AppendLine("         INNER JOIN <PersonWorkflowTable> <pw> ON <pt>.<PersonID> = <pw>.<Person>")
            sql.AppendLine("        INNER JOIN <ContactWorkflowStatusTable> <ws> ON <ws>.<WorkflowStatusID> = <pw>.<WorkflowStatus>")

            Dim conditions As New List(Of String)

            ' Example: [AllActiveJobWorkflowStatus] gives "ws.flag = 1 OR pw.status IN ('key')",
            ' so any person with a workflow in an active status passes.
            If ContainsWorkflowOfStatuses.Contains(WorkflowStatus.AllActiveJobWorkflowStatus) Or ContainsWorkflowOfStatuses.Contains(WorkflowStatus.AnyWorkflowStatus) Then conditions.Add("<ws>.<IsActiveWorkflow> = 1")
            If ContainsWorkflowOfStatuses.Contains(WorkflowStatus.AllInactiveJobWorkflowStatus) Or ContainsWorkflowOfStatuses.Contains(WorkflowStatus.AnyWorkflowStatus) Then conditions.Add("<ws>.<IsActiveWorkflow> = 0")

            If ContainsWorkflowOfStatuses.Any Then
                Dim statusClause As New StringBuilder()
                statusClause.Append("('")
                statusClause.Append(String.Join("','", ContainsWorkflowOfStatuses.Select(Of Guid)(Function(ws) ws.PrimaryKey)))
                statusClause.Append("')")
                conditions.Add("<pw>.<WorkflowStatus> IN " & statusClause.ToString())
            End If
            Dim joinedConditions As String = String.Join(" OR ", conditions)
            ' The conditions are not wrapped in parentheses here; since the clause holds only ORs,
            ' the result is the same as in the nested version.
            sql.AppendLine("WHERE " & joinedConditions)
            sql.Replace("<ContactWorkflowStatusTable>", NameOf(ContactWorkflowStatus))
            sql.Replace("<WorkflowStatusTable", NameOf(ContactWorkflowStatus))
            sql.Replace("<ws>", "ws")
            sql.Replace("<WorkflowStatusID>", WorkflowStatus.WorkflowStatusIDDescriptor.DatabaseColumnName)
            sql.Replace("<WorkflowStatus>", Workflow.WorkflowStatusDescriptor.DatabaseColumnName)
            sql.Replace("<IsActiveWorkflow>", WorkflowStatus.IsActiveWorkflowDescriptor.DatabaseColumnName)
            ' The closing parenthesis comes after the status replacements; the remaining
            ' placeholders, including those in the earlier join lines, are resolved below.
            sql.AppendLine(")")

            sql.Replace("<TableToFitler>", tableToFilter)
            sql.Replace("<pt>", PREVIOUS_TABLE_ALIAS)
            sql.Replace("<pw>", "pw")
            sql.Replace("<PersonWorkflowTable>", NameOf(PersonWorkflow))
            sql.Replace("<PersonID>", Person.PersonIDDescriptor.DatabaseColumnName)
            sql.Replace("<Person>", PersonWorkflow.PersonDescriptor.DatabaseColumnName)
            sql.Replace("<WorkflowStatus>", Workflow.WorkflowStatusDescriptor.DatabaseColumnName)

            sql.Replace("<ContainsWorkflowStatusOfFilterCte>", "cte_ContainsWorkflowStatusOf")
            tableNameForNextCteFilter = "cte_ContainsWorkflowStatusOf"
            sqlCteFilters.Add(sql.ToString())
        End If
    End Sub

    ''' <summary>
    ''' Parameter names are "@" plus a fresh GUID without hyphens, so parameters from every
    ''' generator, and from the nested generator's own list, can share one command without name
    ''' clashes.
    ''' </summary>
    Private Function CreateNewSqlParameter(parameterValue As Object) As SqlClient.SqlParameter
        Dim pname As String = "@" & Guid.NewGuid().ToString().Replace("-", String.Empty)
        Return New SqlClient.SqlParameter(pname, parameterValue)
    End Function
End Class
