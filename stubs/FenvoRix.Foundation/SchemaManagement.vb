' Stand-in for FenvoRix.Foundation (the maker's framework, which can't be had): the database schema upgrade (DatabaseSchemaManagement) and the script base that its scripts build on.
Imports System.Data.SqlClient

Namespace FenvoRix.Foundation

    ''' <summary>
    ''' Brings a database up to the newest script: every script whose version is above the
    ''' database's runs, in version order, inside one transaction that is committed at the end (or
    ''' rolled back when a script fails).
    ''' </summary>
    Public MustInherit Class DatabaseSchemaManagement

        Public Enum UpdateDatabaseResultEnum
            UserPermitted
            UserNotPermitted
            InvalidLogonName
            InvalidPassword
        End Enum

        Protected Sub New()
        End Sub

        ''' <summary>Written into the version row's audit text by the scripts.</summary>
        Public Property AuthenticationName As String

        Public Event Print(message As String)

        Protected MustOverride ReadOnly Property ActualDatabaseSchemaVersion(sqlTransaction As SqlTransaction) As Integer
        Public MustOverride ReadOnly Property SqlScripts As List(Of CsSqlScriptBase)
        Public MustOverride Function IsAuthenticationRequired(sqlConnection As SqlConnection, isOnlineDatabase As Boolean) As Boolean
        Public MustOverride Function CanUserLogonUpgradeDatabase(logonName As String, password As String, sqlConnection As SqlConnection, isOnlineDatabase As Boolean) As UpdateDatabaseResultEnum

        ''' <summary>The scripts above the database's version, lowest version first.</summary>
        Public Function GetScriptsToRun(databaseVersion As Integer) As List(Of CsSqlScriptBase)
            Return SqlScripts.Where(Function(s) s.SqlScriptVersion > databaseVersion).OrderBy(Function(s) s.SqlScriptVersion).ToList()
        End Function

        ''' <summary>Runs the needed scripts on the connection in one transaction; returns how many ran.</summary>
        Public Function UpdateDatabase(sqlConnection As SqlConnection) As Integer
            Dim opened = sqlConnection.State = ConnectionState.Closed
            If opened Then sqlConnection.Open()
            Try
                Using transaction = sqlConnection.BeginTransaction()
                    Dim scripts = GetScriptsToRun(ActualDatabaseSchemaVersion(transaction))
                    Try
                        For Each script In scripts
                            AddHandler script.Print, AddressOf OnScriptPrint
                            Try
                                script.AuthenticationName = AuthenticationName
                                script.Execute(transaction)
                            Finally
                                RemoveHandler script.Print, AddressOf OnScriptPrint
                            End Try
                        Next
                        transaction.Commit()
                    Catch
                        transaction.Rollback()
                        Throw
                    End Try
                    Return scripts.Count
                End Using
            Finally
                If opened Then sqlConnection.Close()
            End Try
        End Function

        ''' <summary>True when the query returns a row, on the transaction.</summary>
        Protected Function Exists(sqlQuery As String, sqlTransaction As SqlTransaction) As Boolean
            Using sqlCmd As New SqlCommand("IF EXISTS (" & sqlQuery & ") SELECT 1 ELSE SELECT 0", sqlTransaction.Connection, sqlTransaction)
                Return CInt(sqlCmd.ExecuteScalar()) = 1
            End Using
        End Function

        ''' <summary>The first row's column (SELECT TOP 1 column + fromClause) on the transaction; Nothing without a row.</summary>
        Protected Function [Select](Of T)(columnName As String, fromClause As String, sqlTransaction As SqlTransaction) As T
            Using sqlCmd As New SqlCommand("SELECT TOP 1 " & columnName & " " & fromClause, sqlTransaction.Connection, sqlTransaction)
                Return DataHelperModule.FromDatabaseValue(Of T)(sqlCmd.ExecuteScalar())
            End Using
        End Function

        Private Sub OnScriptPrint(message As String)
            RaiseEvent Print(message)
        End Sub
    End Class

    ''' <summary>
    ''' One upgrade script: its version, its steps (ExecuteSQLScriptStub) and the SQL they run on
    ''' the upgrade's transaction. Tables, columns and row changes are described with SqlTable,
    ''' SqlColumn and the row builders, which make the DDL and DML.
    ''' </summary>
    Partial Public MustInherit Class CsSqlScriptBase

        <ThreadStatic> Private Shared s_ExecutingScript As CsSqlScriptBase

        Protected Friend m_ActualChanges As Integer
        Protected Friend m_PossibleChanges As Integer

        Protected Sub New()
        End Sub

        ''' <summary>The script running on this thread; builders made without a script run their SQL through it.</summary>
        Public Shared ReadOnly Property ExecutingScript As CsSqlScriptBase
            Get
                Return s_ExecutingScript
            End Get
        End Property

        Public MustOverride ReadOnly Property SqlScriptVersion As Integer
        Public Overridable ReadOnly Property InDevelopment As Boolean
            Get
                Return False
            End Get
        End Property
        Public Property AuthenticationName As String
        Public ReadOnly Property DatabaseSqlTransaction As SqlTransaction
        Protected Overridable ReadOnly Property DefaultSchema As String
            Get
                Return "dbo"
            End Get
        End Property

        Public Event Print(message As String)

        Protected MustOverride Sub ExecuteSQLScriptStub()
        Protected MustOverride Function GetDatabaseSemaphore() As Guid?
        Protected MustOverride Sub SetDatabaseSemaphore(semaphoreID As Guid?)
        Protected MustOverride Function GetDatabaseVersion() As Integer
        Protected MustOverride Sub SetDatabaseVersion()

        Protected Friend Sub OnPrint(message As String)
            RaiseEvent Print(message)
        End Sub

        Protected Sub IncrementActualChanges()
            m_ActualChanges += 1
        End Sub

        Protected Sub IncrementPossibleChanges()
            m_PossibleChanges += 1
        End Sub

        ''' <summary>
        ''' Runs the script on the transaction: takes the database's semaphore (refused while another
        ''' upgrade holds it), runs the steps, writes the new version and frees the semaphore.
        ''' </summary>
        Public Sub Execute(sqlTransaction As SqlTransaction)
            Dim previous = s_ExecutingScript
            _DatabaseSqlTransaction = sqlTransaction
            s_ExecutingScript = Me
            Try
                If GetDatabaseSemaphore().HasValue Then Throw New InvalidOperationException("The database is being upgraded by another process.")
                SetDatabaseSemaphore(Guid.NewGuid())
                OnPrint("Running script " & SqlScriptVersion.ToString())
                ExecuteSQLScriptStub()
                SetDatabaseVersion()
                SetDatabaseSemaphore(Nothing)
            Finally
                s_ExecutingScript = previous
            End Try
        End Sub

        ''' <summary>A command on the script's transaction, with its text and parameters.</summary>
        Public Function CreateCommand(sqlText As String, Optional parameters As IEnumerable(Of SqlParameter) = Nothing) As SqlCommand
            Dim sqlCmd As New SqlCommand(sqlText)
            If DatabaseSqlTransaction IsNot Nothing Then
                sqlCmd.Connection = DatabaseSqlTransaction.Connection
                sqlCmd.Transaction = DatabaseSqlTransaction
            End If
            sqlCmd.CommandTimeout = 0
            If parameters IsNot Nothing Then sqlCmd.Parameters.AddRange(parameters.ToArray())
            Return sqlCmd
        End Function

        Public Function ExecuteCommand(sqlText As String, Optional parameters As IEnumerable(Of SqlParameter) = Nothing) As Integer
            Using sqlCmd = CreateCommand(sqlText, parameters)
                Return sqlCmd.ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>True when the query returns a row.</summary>
        Public Shared Function Exists(sqlQuery As String) As Boolean
            Using sqlCmd = ExecutingScript.CreateCommand("IF EXISTS (" & sqlQuery & ") SELECT 1 ELSE SELECT 0")
                Return CInt(sqlCmd.ExecuteScalar()) = 1
            End Using
        End Function

        ''' <summary>The first row's column: SELECT TOP 1 column + fromClause (FROM ... WHERE ...) on the running script; Nothing without a row.</summary>
        Public Shared Function [Select](Of T)(columnName As String, fromClause As String) As T
            Using sqlCmd = ExecutingScript.CreateCommand("SELECT TOP 1 " & columnName & " " & fromClause)
                Return DataHelperModule.FromDatabaseValue(Of T)(sqlCmd.ExecuteScalar())
            End Using
        End Function

        ''' <summary>A statement of the script (named in logs); Execute runs it.</summary>
        Public Class SQLOperation
            Inherits ScriptPart
            Public Sub New(script As CsSqlScriptBase)
                MyBase.New(script)
            End Sub
            Public Overridable Function Execute(sqlText As String) As Integer
                Return Script.ExecuteCommand(sqlText)
            End Function
        End Class

        ''' <summary>CREATE [NON]CLUSTERED INDEX name ON table (columns), run by On.</summary>
        Public Class SQLCreateIndexOperation
            Inherits SQLOperation
            Private ReadOnly m_IndexName As String
            Private ReadOnly m_Clustered As Boolean
            Public Sub New(script As CsSqlScriptBase, indexName As String, clustered As Boolean)
                MyBase.New(script)
                m_IndexName = indexName
                m_Clustered = clustered
            End Sub
            Public Function GetSqlText(tableName As String, columnNames As IEnumerable(Of String)) As String
                Return "CREATE " & If(m_Clustered, "CLUSTERED", "NONCLUSTERED") & " INDEX " & Quote(m_IndexName) & " ON " & Quote(tableName) & " (" & String.Join(", ", columnNames.Select(Function(c) Quote(c))) & ")"
            End Function
            Public Function [On](tableName As String, columnNames As IEnumerable(Of String)) As Integer
                Return Execute(GetSqlText(tableName, columnNames))
            End Function
        End Class

        Protected Function CreateClusteredIndex(indexName As String) As SQLCreateIndexOperation
            Return New SQLCreateIndexOperation(Me, indexName, True)
        End Function

        Protected Function CreateNonClusteredIndex(indexName As String) As SQLCreateIndexOperation
            Return New SQLCreateIndexOperation(Me, indexName, False)
        End Function

        ''' <summary>True when the table has the column.</summary>
        Public Shared Function ColumnExists(columnName As String, tableName As String) As Boolean
            Return ExecutingScript.Exists("SELECT NULL FROM sys.columns WHERE object_id = OBJECT_ID(" & DataHelperModule.GetSqlValueAsString(tableName) & ") AND name = " & DataHelperModule.GetSqlValueAsString(columnName))
        End Function

        Friend Shared Function Quote(name As String) As String
            Return "[" & name.Trim("["c, "]"c) & "]"
        End Function

    End Class

End Namespace
