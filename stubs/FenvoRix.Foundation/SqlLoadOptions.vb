' Stand-in for FenvoRix.Foundation (the maker's framework, which can't be had): the query side of BusinessEntityLoadOptions (its query builder and its temporary filter table).
Imports System.Data.SqlClient
Imports System.Text
Imports System.Threading

Namespace FenvoRix.Foundation

    ''' <summary>A piece of T-SQL and the parameters it names.</summary>
    Public Class SqlStringWithParameters
        Public Property SqlString As String
        Public Property SqlParameters As New List(Of SqlParameter)
    End Class

    Partial Public MustInherit Class BusinessEntityLoadOptions

        Private Shared s_FilterTableNumber As Integer
        Private m_FilterTableName As String

        ''' <summary>The schema put in for the &lt;Schema&gt; token.</summary>
        Public Property Schema As String = "dbo"
        ''' <summary>When True the filter query reads its tables WITH (NOLOCK).</summary>
        Public Property WithNoLock As Boolean
        ''' <summary>When True the filter table has a second column, MeetsFilterCriteria (bit), 1 for the rows the filter selects.</summary>
        Public Property IncludeMeetsFilterCriteriaColumn As Boolean
        ''' <summary>When True the filter table's key columns are its primary key.</summary>
        Public Property CreatePrimaryKeyOnTempTable As Boolean
        Public ReadOnly Property WasFilterTableCreated As Boolean

        ''' <summary>The session temporary table that holds the keys of the entities these options select.</summary>
        Public ReadOnly Property FilterTableName As String
            Get
                If m_FilterTableName Is Nothing Then m_FilterTableName = "#" & Me.GetType().Name & "_Filter" & Interlocked.Increment(s_FilterTableNumber).ToString()
                Return m_FilterTableName
            End Get
        End Property

        ''' <summary>The primary table, its key columns and the filters of these options; subclasses add theirs.</summary>
        Protected Overridable Function GetPopulatedQueryBuilder() As LoadOptionsQueryBuilder
            Return New LoadOptionsQueryBuilder()
        End Function

        ''' <summary>Options whose filter tables are made first, because this query refers to them.</summary>
        Protected Overridable Function GetLinkedLoadOptions() As IEnumerable(Of BusinessEntityLoadOptions)
            Return Enumerable.Empty(Of BusinessEntityLoadOptions)()
        End Function

        ''' <summary>True to make the filter table even when no filter is set.</summary>
        Protected Overridable Function ForceFilterTableCreation() As Boolean
            Return False
        End Function

        ''' <summary>A new command for the filter table's statements.</summary>
        Protected Overridable Function GetSqlCommand() As SqlCommand
            Return New SqlCommand()
        End Function

        ''' <summary>Called after the filter table is filled; subclasses add rows to it.</summary>
        Protected Overridable Sub OnFilterTableCreated(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing)
        End Sub

        ''' <summary>The statements that make and fill the filter table, or Nothing when no filter is set and none is forced.</summary>
        Public Function GetFilterTableSql() As SqlStringWithParameters
            Dim queryBuilder = GetPopulatedQueryBuilder()
            If Not queryBuilder.FilterConditions.Any AndAlso Not ForceFilterTableCreation() Then Return Nothing
            Dim columns = queryBuilder.PrimaryKeyColumns.Select(Function(c) "[" & c.DatabaseColumnName & "] " & SqlColumnTypeText(c) & " NOT NULL").ToList()
            If CreatePrimaryKeyOnTempTable Then columns.Add("PRIMARY KEY (" & String.Join(", ", queryBuilder.PrimaryKeyColumns.Select(Function(c) "[" & c.DatabaseColumnName & "]")) & ")")
            If IncludeMeetsFilterCriteriaColumn Then columns.Insert(queryBuilder.PrimaryKeyColumns.Count, "MeetsFilterCriteria bit NOT NULL")
            Dim sb As New StringBuilder(512)
            sb.Append("CREATE TABLE ").Append(FilterTableName).Append(" (").Append(String.Join(", ", columns)).AppendLine(");")
            If queryBuilder.CteStatements.Any Then sb.Append("WITH ").AppendLine(String.Join("," & vbCrLf, queryBuilder.CteStatements.Select(Function(c) c.Trim())))
            sb.Append("INSERT INTO ").AppendLine(FilterTableName)
            sb.Append(queryBuilder.GetSelectSql(IncludeMeetsFilterCriteriaColumn, WithNoLock))
            Return New SqlStringWithParameters With {.SqlString = queryBuilder.ReplaceTokens(sb.ToString(), Schema, WithNoLock), .SqlParameters = queryBuilder.FilterParameters.ToList()}
        End Function

        ''' <summary>
        ''' Makes the filter tables of the linked options, then this one (when a filter is set or
        ''' forced) on the caller's connection. Disposing the result drops them again.
        ''' </summary>
        Public Function CreateAndPopulateFilterTable(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As LoadOptionsFilterTable
            Dim created As New List(Of BusinessEntityLoadOptions)
            CreateFilterTables(sqlConn, sqlTrans, created, New HashSet(Of BusinessEntityLoadOptions))
            Return New LoadOptionsFilterTable(FilterTableName, created, sqlConn, sqlTrans)
        End Function

        Private Sub CreateFilterTables(sqlConn As SqlConnection, sqlTrans As SqlTransaction, created As List(Of BusinessEntityLoadOptions), visited As HashSet(Of BusinessEntityLoadOptions))
            If Not visited.Add(Me) Then Return
            For Each linked In GetLinkedLoadOptions().Where(Function(o) o IsNot Nothing)
                linked.CreateFilterTables(sqlConn, sqlTrans, created, visited)
            Next
            Dim filterSql = GetFilterTableSql()
            If filterSql Is Nothing Then Return
            Using sqlCmd = GetSqlCommand()
                sqlCmd.Connection = sqlConn
                sqlCmd.Transaction = sqlTrans
                sqlCmd.CommandText = filterSql.SqlString
                For Each p In filterSql.SqlParameters
                    sqlCmd.Parameters.Add(DirectCast(DirectCast(p, ICloneable).Clone(), SqlParameter))
                Next
                sqlCmd.ExecuteNonQuery()
            End Using
            _WasFilterTableCreated = True
            created.Add(Me)
            OnFilterTableCreated(sqlConn, sqlTrans)
        End Sub

        Private Shared Function SqlColumnTypeText(descriptor As BusinessEntityPropertyDescriptor) As String
            Dim type = If(descriptor.DatabaseType, SqlDbType.UniqueIdentifier)
            Select Case type
                Case SqlDbType.NVarChar, SqlDbType.VarChar, SqlDbType.NChar, SqlDbType.Char
                    Return type.ToString().ToLowerInvariant() & "(" & If(descriptor.MaxLength > 0, descriptor.MaxLength.ToString(), "max") & ")"
                Case Else
                    Return type.ToString().ToLowerInvariant()
            End Select
        End Function

        ''' <summary>Drops the filter tables it was given when disposed, and marks their options as without one.</summary>
        Public Class LoadOptionsFilterTable
            Implements IDisposable

            Private ReadOnly m_Created As List(Of BusinessEntityLoadOptions)
            Private ReadOnly m_SqlConn As SqlConnection
            Private ReadOnly m_SqlTrans As SqlTransaction

            Friend Sub New(filterTableName As String, created As List(Of BusinessEntityLoadOptions), sqlConn As SqlConnection, sqlTrans As SqlTransaction)
                Me.FilterTableName = filterTableName
                m_Created = created
                m_SqlConn = sqlConn
                m_SqlTrans = sqlTrans
            End Sub

            ''' <summary>The table of the options it was made for.</summary>
            Public ReadOnly Property FilterTableName As String

            Public Sub Dispose() Implements IDisposable.Dispose
                For Each options In m_Created
                    Using sqlCmd As New SqlCommand("IF OBJECT_ID('tempdb.." & options.FilterTableName & "') IS NOT NULL DROP TABLE " & options.FilterTableName, m_SqlConn, m_SqlTrans)
                        sqlCmd.ExecuteNonQuery()
                    End Using
                    options._WasFilterTableCreated = False
                Next
                m_Created.Clear()
            End Sub
        End Class

        ''' <summary>A table of the filter query: the primary table, or a joined one with its JOIN text.</summary>
        Public Class LoadOptionsQueryBuilderTable
            Public Property TableName As String
            Public Property TableAlias As String
            Public Property TableJoinQuery As String
        End Class

        ''' <summary>
        ''' The SELECT of the keys of the entities that pass every filter condition. Conditions may
        ''' use the tokens &lt;PrimaryTableAlias&gt;, &lt;PrimaryTable&gt; and &lt;Schema&gt;; values go in as parameters.
        ''' </summary>
        Public Class LoadOptionsQueryBuilder
            Private Shared s_ParameterNumber As Integer

            Public Property PrimaryTable As LoadOptionsQueryBuilderTable
            Public ReadOnly Property PrimaryKeyColumns As New List(Of BusinessEntityPropertyDescriptor)
            Public ReadOnly Property JoinTables As New List(Of LoadOptionsQueryBuilderTable)
            Public ReadOnly Property FilterConditions As New List(Of String)
            Public ReadOnly Property FilterParameters As New List(Of SqlParameter)
            ''' <summary>Common table expressions ("name AS (...)") put before the INSERT.</summary>
            Public ReadOnly Property CteStatements As New List(Of String)

            Public Function AddSqlParameter(value As Object) As SqlParameter
                Dim parameter As New SqlParameter("@lo" & Interlocked.Increment(s_ParameterNumber).ToString(), DataHelperModule.ToDatabaseValue(value))
                FilterParameters.Add(parameter)
                Return parameter
            End Function

            Public Sub AddFilter(condition As String)
                FilterConditions.Add(condition)
            End Sub

            Private Shared Function ColumnOf(descriptor As BusinessEntityPropertyDescriptor) As String
                Return "<PrimaryTableAlias>.[" & descriptor.DatabaseColumnName & "]"
            End Function

            ''' <summary>Column = value; no filter when the value is Nothing.</summary>
            Public Sub AddEqualityFilter(Of T)(descriptor As BusinessEntityPropertyDescriptor, value As T)
                If value Is Nothing Then Return
                AddFilter(ColumnOf(descriptor) & " = " & AddSqlParameter(value).ParameterName)
            End Sub

            ''' <summary>Column LIKE '%text%'; no filter for empty text.</summary>
            Public Sub AddLikeFilter(descriptor As BusinessEntityPropertyDescriptor, text As String)
                If String.IsNullOrEmpty(text) Then Return
                AddFilter(ColumnOf(descriptor) & " LIKE '%' + " & AddSqlParameter(text).ParameterName & " + '%'")
            End Sub

            Public Sub AddIsNotNullFilter(descriptor As BusinessEntityPropertyDescriptor)
                AddFilter(ColumnOf(descriptor) & " IS NOT NULL")
            End Sub

            ''' <summary>Column IN (the values, one parameter each); an empty (or no) collection adds no filter.</summary>
            Public Sub AddIDInCollectionFilter(Of T)(descriptor As BusinessEntityPropertyDescriptor, values As IEnumerable(Of T), Optional tableAlias As String = "<PrimaryTableAlias>")
                If values Is Nothing OrElse Not values.Any Then Return
                AddFilter(tableAlias & ".[" & descriptor.DatabaseColumnName & "] IN (" & String.Join(", ", values.Select(Function(v) AddSqlParameter(v).ParameterName)) & ")")
            End Sub

            ''' <summary>
            ''' EXISTS a row of the table whose otherColumn equals the primary table's column (and,
            ''' when given, whose filterColumn equals the value).
            ''' </summary>
            Public Sub AddExistsInTableFilter(tableName As String, primaryTableColumn As BusinessEntityPropertyDescriptor, otherTableColumn As BusinessEntityPropertyDescriptor, Optional filterColumn As BusinessEntityPropertyDescriptor = Nothing, Optional filterValue As Object = Nothing)
                Dim sb As New StringBuilder("EXISTS (SELECT NULL FROM " & tableName & " x WHERE x.[" & otherTableColumn.DatabaseColumnName & "] = " & ColumnOf(primaryTableColumn))
                If filterColumn IsNot Nothing Then sb.Append(" AND x.[" & filterColumn.DatabaseColumnName & "] = " & AddSqlParameter(filterValue).ParameterName)
                AddFilter(sb.Append(")").ToString())
            End Sub

            ''' <summary>The date (the first non-NULL of the columns) within the state's range; no filter for an inactive state.</summary>
            Public Sub AddDateRangeFilter(descriptors As IEnumerable(Of BusinessEntityPropertyDescriptor), dateRangeState As DateRangePickerState)
                If dateRangeState Is Nothing OrElse Not dateRangeState.Active Then Return
                Dim columns = descriptors.Select(Function(d) ColumnOf(d)).ToList()
                AddStateFilter(dateRangeState.GetSqlDateQuery(If(columns.Count = 1, columns(0), "COALESCE(" & String.Join(", ", columns) & ")")))
            End Sub

            Public Sub AddDateRangeFilter(descriptor As BusinessEntityPropertyDescriptor, dateRangeState As DateRangePickerState)
                AddDateRangeFilter({descriptor}, dateRangeState)
            End Sub

            ''' <summary>The number within the state's range; no filter for an inactive state.</summary>
            Public Sub AddNumberRangeFilter(descriptor As BusinessEntityPropertyDescriptor, numberRangeState As NumberRangePickerState)
                If numberRangeState Is Nothing OrElse Not numberRangeState.Active Then Return
                AddStateFilter(numberRangeState.GetSqlNumberQuery(ColumnOf(descriptor)))
            End Sub

            Private Sub AddStateFilter(condition As SqlStringWithParameters)
                If condition Is Nothing OrElse String.IsNullOrWhiteSpace(condition.SqlString) Then Return
                FilterParameters.AddRange(condition.SqlParameters)
                AddFilter(condition.SqlString)
            End Sub

            ''' <summary>SELECT DISTINCT the key columns (and 1 for MeetsFilterCriteria) FROM the primary table, joins and conditions.</summary>
            Public Function GetSelectSql(includeMeetsFilterCriteria As Boolean, withNoLock As Boolean) As String
                Dim sb As New StringBuilder(512)
                sb.Append("SELECT DISTINCT ").Append(String.Join(", ", PrimaryKeyColumns.Select(Function(c) ColumnOf(c))))
                If includeMeetsFilterCriteria Then sb.Append(", 1")
                sb.AppendLine()
                sb.Append("FROM <Schema>.[").Append(PrimaryTable.TableName.Trim("["c, "]"c)).Append("] <PrimaryTableAlias>")
                If withNoLock Then sb.Append(" WITH (NOLOCK)")
                sb.AppendLine()
                For Each joinTable In JoinTables
                    sb.AppendLine(joinTable.TableJoinQuery)
                Next
                If FilterConditions.Any Then sb.Append("WHERE ").AppendLine(String.Join(vbCrLf & "  AND ", FilterConditions.Select(Function(c) "(" & c.Trim() & ")")))
                Return sb.ToString()
            End Function

            Public Function ReplaceTokens(sqlText As String, schema As String, withNoLock As Boolean) As String
                Return New StringBuilder(sqlText).Replace("<PrimaryTableAlias>", PrimaryTable.TableAlias).Replace("<PrimaryTable>", PrimaryTable.TableName).Replace("<Schema>", schema).
                    Replace("<WITH NOLOCK>", If(withNoLock, "WITH (NOLOCK)", String.Empty)).ToString()
            End Function
        End Class

    End Class

End Namespace
