' Stand-in for FenvoRix.Foundation (the maker's framework, which can't be had): the save builders that write an entity's row (INSERT / UPDATE) with parameters.
Imports System.Data.SqlClient
Imports System.Text

Namespace FenvoRix.Foundation

    ''' <summary>One column of a save: its descriptor, value, key flag, NULL rules and post-save functions.</summary>
    Public Class SqlBuilderColumn
        Private ReadOnly m_ValueFunction As Func(Of Object)
        Friend ReadOnly PostSaveFunctions As New List(Of Func(Of SqlConnection, SqlTransaction, Integer))

        Public Sub New(propertyDescriptor As BusinessEntityPropertyDescriptor, valueFunction As Func(Of Object))
            Me.PropertyDescriptor = propertyDescriptor
            m_ValueFunction = valueFunction
        End Sub

        Public ReadOnly Property PropertyDescriptor As BusinessEntityPropertyDescriptor
        Public Property IsPrimaryKeyColumn As Boolean
        ''' <summary>When True an empty Guid is written as NULL.</summary>
        Public Property SaveGuidEmptyAsNull As Boolean
        ''' <summary>When True Date.MinValue is written as NULL.</summary>
        Public Property SaveDateTimeMinValueAsNull As Boolean
        ''' <summary>When True an empty or white-space string is written as NULL.</summary>
        Public Property SaveStringEmptyOrWhiteSpaceAsNull As Boolean
        ''' <summary>When True Integer.MinValue is written as NULL.</summary>
        Public Property SaveIntegerMinValueAsNull As Boolean
        ''' <summary>A parameter only: used by the text (e.g. a precondition) but not written as a column.</summary>
        Public Property IsParameterOnly As Boolean

        Public ReadOnly Property ColumnName As String
            Get
                Return PropertyDescriptor.DatabaseColumnName
            End Get
        End Property

        Public ReadOnly Property ParameterName As String
            Get
                Return "@" & ColumnName
            End Get
        End Property

        Public Sub AddPostSaveFunction(postSaveFunction As Func(Of SqlConnection, SqlTransaction, Integer))
            PostSaveFunctions.Add(postSaveFunction)
        End Sub

        ''' <summary>The value as it goes to the database: Nothing becomes DBNull, enums their number.</summary>
        Public Function GetDatabaseValue() As Object
            Dim value = m_ValueFunction()
            ' A value given as a function (a lambda passed as the value) is read now.
            If TypeOf value Is [Delegate] Then value = DirectCast(value, [Delegate]).DynamicInvoke()
            If SaveDateTimeMinValueAsNull AndAlso TypeOf value Is Date AndAlso CDate(value) = Date.MinValue Then Return DBNull.Value
            If SaveStringEmptyOrWhiteSpaceAsNull AndAlso TypeOf value Is String AndAlso String.IsNullOrWhiteSpace(CStr(value)) Then Return DBNull.Value
            If SaveIntegerMinValueAsNull AndAlso TypeOf value Is Integer AndAlso CInt(value) = Integer.MinValue Then Return DBNull.Value
            Return DataHelperModule.ToDatabaseValue(value, SaveGuidEmptyAsNull)
        End Function

        Public Function GetParameter() As SqlParameter
            Return DataHelperModule.CreateParameter(PropertyDescriptor, ParameterName, GetDatabaseValue())
        End Function
    End Class

    ''' <summary>
    ''' Collects the columns of one row and writes them. Each column becomes a parameter named
    ''' "@" + column name. GetCommand gives the command (text and parameters) without running it;
    ''' UpdateDatabase runs the pre-save functions, the command and then the post-save functions on
    ''' the caller's connection and transaction, and returns the sum of their counts.
    ''' </summary>
    Public MustInherit Class SqlBuilder

        Public Class SqlSaveBuilderColumn
            Inherits SqlBuilderColumn
            Public Sub New(propertyDescriptor As BusinessEntityPropertyDescriptor, valueFunction As Func(Of Object))
                MyBase.New(propertyDescriptor, valueFunction)
            End Sub
        End Class

        Private ReadOnly m_Columns As New List(Of SqlSaveBuilderColumn)
        Private ReadOnly m_PreSaveFunctions As New List(Of Func(Of SqlConnection, SqlTransaction, Integer))
        Private ReadOnly m_PostSaveFunctions As New List(Of Func(Of SqlConnection, SqlTransaction, Integer))

        Protected Sub New()
        End Sub

        Protected Sub New(businessEntity As BusinessEntityBase)
            Me.BusinessEntity = businessEntity
        End Sub

        Public ReadOnly Property BusinessEntity As BusinessEntityBase
        Public Property CommandTimeout As Integer = 30


        Protected ReadOnly Property WrittenColumns As IEnumerable(Of SqlSaveBuilderColumn)
            Get
                Return m_Columns.Where(Function(c) Not c.IsParameterOnly)
            End Get
        End Property

        ''' <summary>
        ''' The columns marked as primary key; with none marked, the elements of the entity's data
        ''' key (which identifies its row), or none for an entity without a data key.
        ''' </summary>
        Protected ReadOnly Property PrimaryKeyColumns As IEnumerable(Of SqlSaveBuilderColumn)
            Get
                Dim marked = WrittenColumns.Where(Function(c) c.IsPrimaryKeyColumn).ToList()
                If marked.Any OrElse BusinessEntity?.DataKey Is Nothing Then Return marked
                Return BusinessEntity.DataKey.GetElements().Select(Function(e) If(WrittenColumns.FirstOrDefault(Function(c) String.Equals(c.ColumnName, e.PropertyDescriptor.DatabaseColumnName, StringComparison.OrdinalIgnoreCase)),
                                                                                  New SqlSaveBuilderColumn(e.PropertyDescriptor, Function() e.GetValue()) With {.IsPrimaryKeyColumn = True}))
            End Get
        End Property

        Private Function AddSaveColumn(propertyDescriptor As BusinessEntityPropertyDescriptor, valueFunction As Func(Of Object)) As SqlSaveBuilderColumn
            Dim column As New SqlSaveBuilderColumn(propertyDescriptor, valueFunction)
            ' A property that the entity does not use for saving (IsPropertyUsed, Save) writes no column.
            If BusinessEntity IsNot Nothing AndAlso Not BusinessEntity.IsPropertyUsedForSave(propertyDescriptor) Then Return column
            ' A column given twice keeps its latest value (the base adds the audit columns first).
            m_Columns.RemoveAll(Function(c) String.Equals(c.ColumnName, propertyDescriptor.DatabaseColumnName, StringComparison.OrdinalIgnoreCase))
            m_Columns.Add(column)
            Return column
        End Function

        Public Overridable Function AddColumn(propertyDescriptor As BusinessEntityPropertyDescriptor, value As Object) As SqlSaveBuilderColumn
            Return AddSaveColumn(propertyDescriptor, Function() value)
        End Function

        ''' <summary>The value is read when the command is made, not now.</summary>
        Public Function AddColumn(Of T)(propertyDescriptor As BusinessEntityPropertyDescriptor, valueFunction As Func(Of T)) As SqlSaveBuilderColumn
            Return AddSaveColumn(propertyDescriptor, Function() valueFunction())
        End Function

        ''' <summary>A local date written as UTC.</summary>
        Public Function AddUtcDateColumn(propertyDescriptor As BusinessEntityPropertyDescriptor, value As Date?) As SqlSaveBuilderColumn
            Return AddSaveColumn(propertyDescriptor, Function() If(value.HasValue, CObj(value.Value.ToUniversalTime), Nothing))
        End Function

        Public Function AddPrimaryKey(propertyDescriptor As BusinessEntityPropertyDescriptor, value As Object) As SqlSaveBuilderColumn
            Dim column = AddColumn(propertyDescriptor, value)
            column.IsPrimaryKeyColumn = True
            Return column
        End Function

        ''' <summary>Adds a parameter that the SQL text (e.g. PreCondition) uses, without writing a column.</summary>
        Public Function AddParameter(propertyDescriptor As BusinessEntityPropertyDescriptor, value As Object) As SqlSaveBuilderColumn
            Dim column = AddSaveColumn(propertyDescriptor, Function() value)
            column.IsParameterOnly = True
            Return column
        End Function

        ''' <summary>Returns the builder itself (for files that do not import the extension).</summary>
        Public Function GetSelf() As SqlBuilder
            Return Me
        End Function

        Public Function Self() As SqlBuilder
            Return Me
        End Function

        Public Function GetSelf(Of TSelf As SqlBuilder)() As TSelf
            Return DirectCast(Me, TSelf)
        End Function

        Public Sub AddPreSaveFunction(preSaveFunction As Func(Of SqlConnection, SqlTransaction, Integer))
            m_PreSaveFunctions.Add(preSaveFunction)
        End Sub

        Public Sub AddPostSaveFunction(postSaveFunction As Func(Of SqlConnection, SqlTransaction, Integer))
            m_PostSaveFunctions.Add(postSaveFunction)
        End Sub

        ''' <summary>The T-SQL that writes the row into the table.</summary>
        Public MustOverride Function GetSqlText(databaseTableName As String) As String

        ''' <summary>The command, with its text and parameters, without a connection and without running it.</summary>
        Public Function GetCommand(databaseTableName As String) As SqlCommand
            Dim sqlCmd As New SqlCommand(GetSqlText(databaseTableName)) With {.CommandTimeout = CommandTimeout}
            For Each column In m_Columns.Concat(PrimaryKeyColumns.Where(Function(k) Not m_Columns.Contains(k)))
                sqlCmd.Parameters.Add(column.GetParameter())
            Next
            Return sqlCmd
        End Function

        Public Function UpdateDatabase(databaseTableName As String, sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
            Dim count As Integer = 0
            For Each f In m_PreSaveFunctions
                count += f(sqlConn, sqlTrans)
            Next
            Using sqlCmd = GetCommand(databaseTableName)
                sqlCmd.Connection = sqlConn
                sqlCmd.Transaction = sqlTrans
                count += sqlCmd.ExecuteNonQuery()
            End Using
            ' A modified save runs the post-save functions of the columns whose property changed only.
            For Each f In m_Columns.Where(Function(c) Not TypeOf Me Is SaveModifiedSqlBuilder OrElse BusinessEntity.HasPropertyChanged(c.PropertyDescriptor)).SelectMany(Function(c) c.PostSaveFunctions).Concat(m_PostSaveFunctions).ToList()
                count += f(sqlConn, sqlTrans)
            Next
            Return count
        End Function

        Public Function UpdateDatabase(sqlTrans As SqlTransaction, databaseTableName As String) As Integer
            Return UpdateDatabase(databaseTableName, sqlTrans.Connection, sqlTrans)
        End Function

        ''' <summary>Turns the write into an upsert: an existing row with the primary key is updated instead.</summary>
        Public Sub ChangeInsertToUpdateIfPrimaryKeyExists()
            UpdateIfPrimaryKeyExists = True
        End Sub

        Public Property UpdateIfPrimaryKeyExists As Boolean

        Protected Function GetInsertText(databaseTableName As String) As String
            Dim columns = WrittenColumns.ToList()
            Return "INSERT INTO " & databaseTableName & " (" & String.Join(", ", columns.Select(Function(c) "[" & c.ColumnName & "]")) & ")" & vbCrLf &
                   "VALUES (" & String.Join(", ", columns.Select(Function(c) c.ParameterName)) & ")"
        End Function

        Protected Function GetUpdateText(databaseTableName As String) As String
            Dim keys = PrimaryKeyColumns.ToList()
            If keys.Count = 0 Then Throw New InvalidOperationException("An UPDATE of " & databaseTableName & " needs a primary key column.")
            Dim setColumns = WrittenColumns.Where(Function(c) Not c.IsPrimaryKeyColumn).ToList()
            Dim sb As New StringBuilder(256)
            sb.Append("UPDATE ").AppendLine(databaseTableName)
            ' With nothing but the key to write, the key is set to itself so the row still counts.
            sb.Append("SET ").AppendLine(String.Join(", ", If(setColumns.Any, setColumns, keys).Select(Function(c) "[" & c.ColumnName & "] = " & c.ParameterName)))
            sb.Append(GetKeyWhereText())
            Return sb.ToString()
        End Function

        Protected Function GetKeyWhereText() As String
            Return "WHERE " & String.Join(" AND ", PrimaryKeyColumns.Select(Function(c) "[" & c.ColumnName & "] = " & c.ParameterName))
        End Function

    End Class

    ''' <summary>Writes a new row: INSERT, only when PreCondition holds if one is given.</summary>
    Public Class SaveCreatedSqlBuilder
        Inherits SqlBuilder

        Public Sub New()
        End Sub

        Public Sub New(businessEntity As BusinessEntityBase)
            MyBase.New(businessEntity)
        End Sub

        ''' <summary>A T-SQL condition; the INSERT runs only when it is true.</summary>
        Public Property PreCondition As String

        Public Overrides Function GetSqlText(databaseTableName As String) As String
            Dim insertText = GetInsertText(databaseTableName)
            If UpdateIfPrimaryKeyExists AndAlso PrimaryKeyColumns.Any Then
                insertText = "IF EXISTS (SELECT NULL FROM " & databaseTableName & " " & GetKeyWhereText() & ")" & vbCrLf &
                             GetUpdateText(databaseTableName) & vbCrLf & "ELSE" & vbCrLf & insertText
            End If
            If String.IsNullOrWhiteSpace(PreCondition) Then Return insertText
            Return "IF " & PreCondition.Trim() & vbCrLf & "BEGIN" & vbCrLf & insertText & vbCrLf & "END"
        End Function
    End Class

    ''' <summary>Writes a changed row: UPDATE ... WHERE primary key columns.</summary>
    Public Class SaveModifiedSqlBuilder
        Inherits SqlBuilder

        Public Sub New(businessEntity As BusinessEntityBase)
            MyBase.New(businessEntity)
        End Sub

        Public Overrides Function GetSqlText(databaseTableName As String) As String
            Return GetUpdateText(databaseTableName)
        End Function
    End Class

End Namespace
