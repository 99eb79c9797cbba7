' Stand-in for FenvoRix.Foundation (the maker's framework, which can't be had): the table, column, key and row builders of the upgrade scripts, which make the DDL and DML they describe.
Imports System.Data.SqlClient
Imports System.Text

Namespace FenvoRix.Foundation

    Partial Public MustInherit Class CsSqlScriptBase

        Public Enum SqlColumnActionedStateEnum
            None
            Added
            Existed
        End Enum

        ''' <summary>Gives the script whose transaction a builder uses: its own, or the one running.</summary>
        Public MustInherit Class ScriptPart
            Private ReadOnly m_Script As CsSqlScriptBase
            Protected Sub New(script As CsSqlScriptBase)
                m_Script = script
            End Sub
            Protected ReadOnly Property Script As CsSqlScriptBase
                Get
                    Dim s = If(m_Script, ExecutingScript)
                    If s Is Nothing Then Throw New InvalidOperationException("No upgrade script is running.")
                    Return s
                End Get
            End Property
        End Class

        Public Class SqlForeignKey
            Public Enum ForeignKeyDeleteRuleEnum
                NoAction
                Cascade
                SetNull
                OnDeleteCascade = Cascade
                OnDeleteSetNull = SetNull
            End Enum
            Public Property Name As String
            Public Property ReferencedTable As String
            Public Property ReferencedColumn As String
            Public Property DeleteRule As ForeignKeyDeleteRuleEnum

            Public Function GetSqlDefinition(tableName As String, columnName As String) As String
                Dim fkName = If(Name, "FK_" & tableName.Trim("["c, "]"c) & "_" & ReferencedTable.Trim("["c, "]"c) & "_" & columnName)
                Dim rule = If(DeleteRule = ForeignKeyDeleteRuleEnum.Cascade, " ON DELETE CASCADE", If(DeleteRule = ForeignKeyDeleteRuleEnum.SetNull, " ON DELETE SET NULL", ""))
                Return "CONSTRAINT " & Quote(fkName) & " FOREIGN KEY (" & Quote(columnName) & ") REFERENCES " & Quote(ReferencedTable) & " (" & Quote(ReferencedColumn) & ")" & rule
            End Function
        End Class

        ''' <summary>A primary key: its name and columns.</summary>
        Public Class SqlPrimaryKey
            Private ReadOnly m_Table As SqlTable
            Friend Sub New(table As SqlTable)
                m_Table = table
            End Sub
            Public Property Name As String
            Public Property Clustered As Boolean = True
            Public ReadOnly Property Columns As New List(Of (Name As String, SortOrder As SortOrder))

            Public Sub AddReferencedColumn(columnName As String, Optional sortOrder As SortOrder = SortOrder.Ascending)
                Columns.Add((columnName, sortOrder))
            End Sub

            Public Function GetSqlDefinition() As String
                Return "CONSTRAINT " & Quote(If(Name, "PK_" & m_Table.TableName.Trim("["c, "]"c))) & " PRIMARY KEY " & If(Clustered, "CLUSTERED", "NONCLUSTERED") & " (" &
                       String.Join(", ", Columns.Select(Function(c) Quote(c.Name) & If(c.SortOrder = SortOrder.Descending, " DESC", " ASC"))) & ")"
            End Function
        End Class

        ''' <summary>A column definition: its type, nullability, default, identity, keys.</summary>
        Public Class SqlColumn
            Friend Table As SqlTable

            Public Sub New()
            End Sub

            Public Sub New(columnName As String, sqlDbType As SqlDbType?, Optional maxLength As Integer = 0)
                Me.ColumnName = columnName
                Me.SqlDbType = sqlDbType
                Me.MaxLength = maxLength
            End Sub

            Public Property ColumnName As String
            Public Property SqlDbType As SqlDbType?
            Public Property MaxLength As Integer
            Public Property Precision As Integer
            Public Property Scale As Integer
            Public Property Nullable As CsSqlScript.NullableEnum = CsSqlScript.NullableEnum.NotNullable
            Public Property DefaultConstraintValue As String
            Public Property DropDefaultConstraintValue As Boolean
            Public Property IsSparse As Boolean
            Public Property IdentitySeed As Integer?
            Public Property IdentityIncrement As Integer
            Public Property ForeignKey As SqlForeignKey
            ''' <summary>What AddColumns did with the column: Added, or Existed (left as it was).</summary>
            Public Property ActionedState As SqlColumnActionedStateEnum

            Public ReadOnly Property IsNullable As Boolean
                Get
                    Return Nullable = CsSqlScript.NullableEnum.Nullable
                End Get
            End Property

            Public Function SetNullable(Optional isNullable As Boolean = True) As SqlColumn
                Nullable = If(isNullable, CsSqlScript.NullableEnum.Nullable, CsSqlScript.NullableEnum.NotNullable)
                Return Me
            End Function

            Public Function SetDefaultConstraintValue(value As String) As SqlColumn
                DefaultConstraintValue = value
                Return Me
            End Function

            ''' <summary>When True the column's existing default constraint is dropped when it is altered.</summary>
            Public Function SetDropDefaultConstraintValue(drop As Boolean) As SqlColumn
                DropDefaultConstraintValue = drop
                Return Me
            End Function

            Public Function SetIdentity(seed As Integer, increment As Integer) As SqlColumn
                IdentitySeed = seed
                IdentityIncrement = increment
                Return Me
            End Function

            Public Function SetSparse() As SqlColumn
                IsSparse = True
                Return Me
            End Function

            Public Function SetPrimaryKey(Optional primaryKeyName As String = Nothing, Optional sortOrder As SortOrder = SortOrder.Ascending) As SqlColumn
                If primaryKeyName IsNot Nothing Then Table.PrimaryKey.Name = primaryKeyName
                Table.PrimaryKey.AddReferencedColumn(ColumnName, sortOrder)
                Return Me
            End Function

            Public Function SetForeignKey(referencedColumn As SqlColumn, Optional deleteRule As SqlForeignKey.ForeignKeyDeleteRuleEnum = SqlForeignKey.ForeignKeyDeleteRuleEnum.NoAction, Optional foreignKeyName As String = Nothing) As SqlColumn
                ForeignKey = New SqlForeignKey With {.Name = foreignKeyName, .ReferencedTable = referencedColumn.Table.TableName, .ReferencedColumn = referencedColumn.ColumnName, .DeleteRule = deleteRule}
                Return Me
            End Function

            ''' <summary>The T-SQL type, e.g. nvarchar(50), decimal(10, 2), uniqueidentifier.</summary>
            Public Function GetTypeSql() As String
                Dim type = SqlDbType.Value
                Select Case type
                    Case System.Data.SqlDbType.NVarChar, System.Data.SqlDbType.VarChar, System.Data.SqlDbType.NChar, System.Data.SqlDbType.Char, System.Data.SqlDbType.VarBinary, System.Data.SqlDbType.Binary
                        Return type.ToString().ToLowerInvariant() & "(" & If(MaxLength > 0 AndAlso MaxLength <= 8000, MaxLength.ToString(), "max") & ")"
                    Case System.Data.SqlDbType.Decimal
                        Return "decimal(" & Precision.ToString() & ", " & Scale.ToString() & ")"
                    Case System.Data.SqlDbType.Variant
                        Return "sql_variant"
                    Case Else
                        Return type.ToString().ToLowerInvariant()
                End Select
            End Function

            ''' <summary>The column as it appears in CREATE TABLE / ADD: name, type, SPARSE, IDENTITY, NULL, DEFAULT.</summary>
            Public Function GetSqlDefinition(Optional withDefault As Boolean = True) As String
                Dim sb As New StringBuilder(Quote(ColumnName) & " " & GetTypeSql())
                If IsSparse Then sb.Append(" SPARSE")
                If IdentitySeed.HasValue Then sb.Append(" IDENTITY(" & IdentitySeed.Value.ToString() & ", " & IdentityIncrement.ToString() & ")")
                sb.Append(If(IsNullable, " NULL", " NOT NULL"))
                If withDefault AndAlso Not String.IsNullOrEmpty(DefaultConstraintValue) Then
                    sb.Append(" CONSTRAINT " & Quote("DF_" & Table.TableName.Trim("["c, "]"c) & "_" & ColumnName) & " DEFAULT (" & DefaultConstraintValue & ")")
                End If
                Return sb.ToString()
            End Function

            Public Function Exists() As Boolean
                Return Table.ColumnExists(ColumnName)
            End Function

            Public Sub DropColumn()
                Table.ExecuteDdl(Table.GetDropColumnSql(ColumnName))
            End Sub

            ''' <summary>Adds this column to its table when the table lacks it.</summary>
            Public Function AddColumn() As SqlColumn
                If Not Exists() Then
                    Table.ExecuteDdl("ALTER TABLE " & Table.SchemaTableWithBrackets & " ADD " & GetSqlDefinition())
                    If ForeignKey IsNot Nothing Then Table.ExecuteDdl(Table.GetAddForeignKeySql(Me))
                    ActionedState = SqlColumnActionedStateEnum.Added
                Else
                    ActionedState = SqlColumnActionedStateEnum.Existed
                End If
                Return Me
            End Function

            ''' <summary>ALTER COLUMN to this definition.</summary>
            Public Sub AlterColumn()
                For Each sqlText In Table.GetAlterColumnSql(Me)
                    Table.ExecuteDdl(sqlText)
                Next
            End Sub
        End Class

        ''' <summary>
        ''' A table and the columns defined on it. CreateTable, AddColumns, AlterColumns, DropColumns
        ''' and AddForeignKey(s) run the DDL for the defined columns and then forget them, so the
        ''' same object can define the next set.
        ''' </summary>
        Public Class SqlTable
            Inherits ScriptPart

            Private m_Columns As New List(Of SqlColumn)
            Private m_CurrentColumn As SqlColumn
            Private m_PendingForeignKey As SqlForeignKey

            Public Sub New()
                MyBase.New(Nothing)
                PrimaryKey = New SqlPrimaryKey(Me)
            End Sub

            Public Sub New(script As CsSqlScriptBase, tableName As String)
                MyBase.New(script)
                Me.TableName = tableName
                PrimaryKey = New SqlPrimaryKey(Me)
            End Sub

            Public Property TableName As String
            Public Property Schema As String = "dbo"
            Public ReadOnly Property PrimaryKey As SqlPrimaryKey

            ''' <summary>The script whose transaction this table's statements run on.</summary>
            Public Shadows ReadOnly Property ExecutingScript As CsSqlScriptBase
                Get
                    Return Script
                End Get
            End Property

            Public ReadOnly Property SchemaTableWithBrackets As String
                Get
                    Return Quote(Schema) & "." & Quote(TableName)
                End Get
            End Property

            Friend Sub ExecuteDdl(sqlText As String)
                Script.ExecuteCommand(sqlText)
            End Sub

            ' Column definitions

            Public Function DefineColumn(column As SqlColumn) As SqlColumn
                column.Table = Me
                m_Columns.RemoveAll(Function(c) String.Equals(c.ColumnName, column.ColumnName, StringComparison.OrdinalIgnoreCase))
                m_Columns.Add(column)
                m_CurrentColumn = column
                Return column
            End Function

            ''' <summary>Names an existing column (for a key, a drop or a rename) without a type.</summary>
            Public Function DefineColumn(columnName As String) As SqlColumn
                Return DefineColumn(New SqlColumn(columnName, Nothing))
            End Function

            Public Function DefineColumn(columnName As String, sqlDbType As SqlDbType, nullable As CsSqlScript.NullableEnum) As SqlColumn
                Return DefineColumn(New SqlColumn(columnName, sqlDbType) With {.Nullable = nullable})
            End Function

            Public Function DefineColumn(columnName As String, sqlDbType As SqlDbType, maxLength As Integer, nullable As CsSqlScript.NullableEnum) As SqlColumn
                Return DefineColumn(New SqlColumn(columnName, sqlDbType, maxLength) With {.Nullable = nullable})
            End Function

            Public Function DefineColumn(columnName As String, sqlDbType As SqlDbType, maxLength As Integer, precision As Integer, nullable As CsSqlScript.NullableEnum, defaultConstraintValue As String) As SqlColumn
                Return DefineColumn(New SqlColumn(columnName, sqlDbType, maxLength) With {.Precision = precision, .Nullable = nullable, .DefaultConstraintValue = defaultConstraintValue})
            End Function

            Public Function DefineUniqueIdentifierColumn(columnName As String) As SqlColumn
                Return DefineColumn(New SqlColumn(columnName, SqlDbType.UniqueIdentifier))
            End Function
            Public Function DefineNVarCharColumn(columnName As String, maxLength As Integer) As SqlColumn
                Return DefineColumn(New SqlColumn(columnName, SqlDbType.NVarChar, maxLength))
            End Function
            Public Function DefineVarCharColumn(columnName As String, maxLength As Integer) As SqlColumn
                Return DefineColumn(New SqlColumn(columnName, SqlDbType.VarChar, maxLength))
            End Function
            Public Function DefineIntColumn(columnName As String) As SqlColumn
                Return DefineColumn(New SqlColumn(columnName, SqlDbType.Int))
            End Function
            Public Function DefineBitColumn(columnName As String) As SqlColumn
                Return DefineColumn(New SqlColumn(columnName, SqlDbType.Bit))
            End Function
            Public Function DefineDateTimeColumn(columnName As String) As SqlColumn
                Return DefineColumn(New SqlColumn(columnName, SqlDbType.DateTime))
            End Function
            Public Function DefineDecimalColumn(columnName As String, precision As Integer, scale As Integer) As SqlColumn
                Return DefineColumn(New SqlColumn(columnName, SqlDbType.Decimal) With {.Precision = precision, .Scale = scale})
            End Function
            Public Function DefineXmlColumn(columnName As String) As SqlColumn
                Return DefineColumn(New SqlColumn(columnName, SqlDbType.Xml))
            End Function
            Public Function DefineVariantColumn(columnName As String) As SqlColumn
                Return DefineColumn(New SqlColumn(columnName, SqlDbType.Variant))
            End Function

            Public Function DefinePrimaryKeyColumn(column As SqlColumn) As SqlColumn
                Return column.SetPrimaryKey(Nothing, SortOrder.Ascending)
            End Function

            ''' <summary>Makes the defined column (a uniqueidentifier when not defined yet) the primary key, clustered or not.</summary>
            Public Function DefinePrimaryKeyColumn(columnName As String, clustered As Boolean) As SqlColumn
                Dim column = If(m_Columns.FirstOrDefault(Function(c) String.Equals(c.ColumnName, columnName, StringComparison.OrdinalIgnoreCase)), DefineUniqueIdentifierColumn(columnName))
                PrimaryKey.Clustered = clustered
                Return DefinePrimaryKeyColumn(column)
            End Function

            Public Sub DefineForeignKeyReferencedTable(referencedTable As String)
                EnsureForeignKey().ReferencedTable = referencedTable
            End Sub
            Public Sub DefineForeignKeyReferencedColumn(referencedColumn As String)
                EnsureForeignKey().ReferencedColumn = referencedColumn
            End Sub
            Public Sub DefineForeignKeyName(foreignKeyName As String)
                EnsureForeignKey().Name = foreignKeyName
            End Sub
            ''' <summary>The current column's key; a key begun before its column is defined goes to the next column defined.</summary>
            Private Function EnsureForeignKey() As SqlForeignKey
                If m_CurrentColumn Is Nothing Then
                    m_PendingForeignKey = If(m_PendingForeignKey, New SqlForeignKey)
                    Return m_PendingForeignKey
                End If
                If m_CurrentColumn.ForeignKey Is Nothing Then m_CurrentColumn.ForeignKey = If(m_PendingForeignKey, New SqlForeignKey)
                m_PendingForeignKey = Nothing
                Return m_CurrentColumn.ForeignKey
            End Function

            Public Sub ClearDefinedColumns()
                m_Columns = New List(Of SqlColumn)
                m_CurrentColumn = Nothing
                PrimaryKey.Columns.Clear()
                PrimaryKey.Name = Nothing
            End Sub

            Public Sub ClearTableInformation()
                ClearDefinedColumns()
            End Sub

            ' DDL text

            Public Function GetCreateTableSql() As String
                Dim parts = m_Columns.Select(Function(c) c.GetSqlDefinition()).ToList()
                If PrimaryKey.Columns.Any Then parts.Add(PrimaryKey.GetSqlDefinition())
                parts.AddRange(m_Columns.Where(Function(c) c.ForeignKey IsNot Nothing).Select(Function(c) c.ForeignKey.GetSqlDefinition(TableName, c.ColumnName)))
                Return "CREATE TABLE " & SchemaTableWithBrackets & " (" & vbCrLf & "    " & String.Join("," & vbCrLf & "    ", parts) & vbCrLf & ")"
            End Function

            Public Function GetAlterColumnSql(column As SqlColumn) As List(Of String)
                Dim result As New List(Of String)
                Dim constraintLookup = GetDefaultConstraintLookup(column.ColumnName)
                If column.DropDefaultConstraintValue Then result.Add(GetDropDefaultConstraintSql(column.ColumnName))
                result.Add("ALTER TABLE " & SchemaTableWithBrackets & " ALTER COLUMN " & column.GetSqlDefinition(withDefault:=False))
                If Not String.IsNullOrEmpty(column.DefaultConstraintValue) Then
                    result.Add("IF " & constraintLookup.Replace("SELECT d.name", "SELECT COUNT(*)") & " = 0 ALTER TABLE " & SchemaTableWithBrackets & " ADD CONSTRAINT " & Quote("DF_" & TableName.Trim("["c, "]"c) & "_" & column.ColumnName) & " DEFAULT (" & column.DefaultConstraintValue & ") FOR " & Quote(column.ColumnName))
                End If
                Return result
            End Function

            ''' <summary>The name of the column's default constraint (a scalar subquery; NULL without one).</summary>
            Private Function GetDefaultConstraintLookup(columnName As String) As String
                Return "(SELECT d.name FROM sys.default_constraints d INNER JOIN sys.columns c ON d.parent_object_id = c.object_id AND d.parent_column_id = c.column_id WHERE d.parent_object_id = OBJECT_ID(" & DataHelperModule.GetSqlValueAsString(SchemaTableWithBrackets) & ") AND c.name = " & DataHelperModule.GetSqlValueAsString(columnName) & ")"
            End Function

            Private Function GetDropDefaultConstraintSql(columnName As String) As String
                Return "DECLARE @df sysname = " & GetDefaultConstraintLookup(columnName) & "; IF @df IS NOT NULL EXEC('ALTER TABLE " & SchemaTableWithBrackets.Replace("'", "''") & " DROP CONSTRAINT [' + @df + ']')"
            End Function

            ''' <summary>Drops the column's default constraint first: SQL Server refuses to drop a column bound to one (Msg 5074).</summary>
            Public Function GetDropColumnSql(columnName As String) As String
                Return GetDropDefaultConstraintSql(columnName) & "; ALTER TABLE " & SchemaTableWithBrackets & " DROP COLUMN " & Quote(columnName)
            End Function

            Public Function GetAddForeignKeySql(column As SqlColumn) As String
                Return "ALTER TABLE " & SchemaTableWithBrackets & " ADD " & column.ForeignKey.GetSqlDefinition(TableName, column.ColumnName)
            End Function

            ' DDL

            Public Function Exists() As Boolean
                Return Script.Exists("SELECT NULL FROM sys.tables WHERE object_id = OBJECT_ID(" & DataHelperModule.GetSqlValueAsString(SchemaTableWithBrackets) & ")")
            End Function

            Public Function ColumnExists(columnName As String) As Boolean
                Return Script.Exists("SELECT NULL FROM sys.columns WHERE object_id = OBJECT_ID(" & DataHelperModule.GetSqlValueAsString(SchemaTableWithBrackets) & ") AND name = " & DataHelperModule.GetSqlValueAsString(columnName))
            End Function

            ''' <summary>Creates the table unless it exists; True when it was created.</summary>
            Public Function CreateTable() As Boolean
                Dim created = Not Exists()
                If created Then ExecuteDdl(GetCreateTableSql())
                ClearDefinedColumns()
                Return created
            End Function

            ''' <summary>Adds the defined columns the table lacks (ActionedState Added; the others Existed), with their foreign keys; returns the added ones.</summary>
            Public Function AddColumns() As List(Of SqlColumn)
                Dim added As New List(Of SqlColumn)
                For Each column In m_Columns
                    column.ActionedState = If(ColumnExists(column.ColumnName), SqlColumnActionedStateEnum.Existed, SqlColumnActionedStateEnum.Added)
                    If column.ActionedState = SqlColumnActionedStateEnum.Added Then added.Add(column)
                Next
                If added.Any Then ExecuteDdl("ALTER TABLE " & SchemaTableWithBrackets & " ADD " & String.Join(", ", added.Select(Function(c) c.GetSqlDefinition())))
                For Each column In added.Where(Function(c) c.ForeignKey IsNot Nothing)
                    ExecuteDdl(GetAddForeignKeySql(column))
                Next
                ClearDefinedColumns()
                Return added
            End Function

            Public Sub DropColumn(columnName As String)
                ExecuteDdl(GetDropColumnSql(columnName))
            End Sub

            Public Sub AlterColumns()
                For Each column In m_Columns
                    column.AlterColumn()
                Next
                ClearDefinedColumns()
            End Sub

            Public Sub DropColumns()
                For Each column In m_Columns
                    ExecuteDdl(GetDropColumnSql(column.ColumnName))
                Next
                ClearDefinedColumns()
            End Sub

            Public Sub DropTable()
                ExecuteDdl("DROP TABLE " & SchemaTableWithBrackets)
            End Sub

            Public Sub AddForeignKey()
                ExecuteDdl(GetAddForeignKeySql(m_CurrentColumn))
                ClearDefinedColumns()
            End Sub

            Public Sub AddForeignKeys()
                For Each column In m_Columns.Where(Function(c) c.ForeignKey IsNot Nothing)
                    ExecuteDdl(GetAddForeignKeySql(column))
                Next
                ClearDefinedColumns()
            End Sub

            Public Sub RenameColumn(oldColumnName As String, newColumnName As String)
                ExecuteDdl("EXEC sp_rename " & DataHelperModule.GetSqlValueAsString(SchemaTableWithBrackets & "." & Quote(oldColumnName)) & ", " & DataHelperModule.GetSqlValueAsString(newColumnName) & ", 'COLUMN'")
            End Sub

            ''' <summary>Defines the column as the database defines it (type, length, nullability); a missing one by name only (it does not Exist).</summary>
            Public Function GetColumn(columnName As String) As SqlColumn
                Using sqlCmd = Script.CreateCommand("SELECT DATA_TYPE, CHARACTER_MAXIMUM_LENGTH, NUMERIC_PRECISION, NUMERIC_SCALE, IS_NULLABLE FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_SCHEMA = @Schema AND TABLE_NAME = @Table AND COLUMN_NAME = @Column",
                                                   {New SqlParameter("@Schema", Schema.Trim("["c, "]"c)), New SqlParameter("@Table", TableName.Trim("["c, "]"c)), New SqlParameter("@Column", columnName)})
                    Using reader = sqlCmd.ExecuteReader()
                        If Not reader.Read() Then Return DefineColumn(columnName)
                        Dim typeName = reader.GetString(0).Replace("sql_variant", "Variant")
                        Dim column As New SqlColumn(columnName, CType([Enum].Parse(GetType(SqlDbType), typeName, True), SqlDbType)) With {
                            .MaxLength = If(reader.IsDBNull(1), 0, Convert.ToInt32(reader.GetValue(1))),
                            .Precision = If(reader.IsDBNull(2), 0, Convert.ToInt32(reader.GetValue(2))),
                            .Scale = If(reader.IsDBNull(3), 0, Convert.ToInt32(reader.GetValue(3))),
                            .Nullable = If(reader.GetString(4) = "YES", CsSqlScript.NullableEnum.Nullable, CsSqlScript.NullableEnum.NotNullable)}
                        Return DefineColumn(column)
                    End Using
                End Using
            End Function

            ' DML

            Public Function UpdateRecords(tableAlias As String) As SqlUpdateRow
                Return New SqlUpdateRow(Script, Me, tableAlias)
            End Function

            Public Function InsertRecord() As SqlInsertRow
                Return New SqlInsertRow(Script, Me)
            End Function

            Public Function DeleteRecords(tableAlias As String) As SqlDeleteRow
                Return New SqlDeleteRow(Script, Me, tableAlias)
            End Function
        End Class

        ''' <summary>The common part of the row builders: the values to set (as parameters) and the WHERE text.</summary>
        Public MustInherit Class SqlRowBase
            Inherits ScriptPart

            Protected ReadOnly m_Table As SqlTable
            Protected ReadOnly m_Values As New List(Of (Column As String, Value As Object, IsKey As Boolean))
            Protected m_Where As String

            Protected Sub New(script As CsSqlScriptBase, table As SqlTable)
                MyBase.New(script)
                m_Table = table
            End Sub

            Protected Function GetParameters() As IEnumerable(Of SqlParameter)
                Return m_Values.Select(Function(v, i) New SqlParameter("@v" & i.ToString(), DataHelperModule.ToDatabaseValue(v.Value)))
            End Function

            Public MustOverride Function GetSqlText() As String

            ''' <summary>Runs the statement (the description is printed); returns the rows it changed.</summary>
            Public Function Commit(description As String) As Integer
                Dim count = Script.ExecuteCommand(GetSqlText(), GetParameters())
                Script.OnPrint(description & " (" & count.ToString() & " rows)")
                Return count
            End Function
        End Class

        ''' <summary>UPDATE alias SET column = value, ... FROM table alias WHERE ...; a whole-table update must be allowed with SetIsWholeTableUpdate.</summary>
        Public Class SqlUpdateRow
            Inherits SqlRowBase

            Private m_IsWholeTableUpdate As Boolean
            Private ReadOnly m_Conditions As New List(Of String)

            Friend Sub New(script As CsSqlScriptBase, table As SqlTable, tableAlias As String)
                MyBase.New(script, table)
                Me.TableAlias = tableAlias
            End Sub

            Public Property TableAlias As String

            Private ReadOnly Property m_Alias As String
                Get
                    Return TableAlias
                End Get
            End Property

            Public Function [Set](columnName As String, value As Object) As SqlUpdateRow
                m_Values.Add((columnName, value, False))
                Return Me
            End Function

            ''' <summary>Adds a condition (conditions are joined by AND).</summary>
            Public Function Where(condition As String) As SqlUpdateRow
                m_Conditions.Add("(" & condition & ")")
                m_Where = String.Join(" AND ", m_Conditions)
                Return Me
            End Function

            ''' <summary>Adds alias.column op value, the value as a parameter.</summary>
            Public Function Where(columnName As String, op As Op, value As Object) As SqlUpdateRow
                m_Values.Add((Nothing, value, True))
                Return Where(m_Alias & "." & Quote(columnName) & If(op = Op.NotEqualTo, " <> ", If(op = Op.Like, " LIKE ", " = ")) & "@v" & (m_Values.Count - 1).ToString())
            End Function

            Public Function SetIsWholeTableUpdate(isWholeTableUpdate As Boolean) As SqlUpdateRow
                m_IsWholeTableUpdate = isWholeTableUpdate
                Return Me
            End Function

            Public WriteOnly Property IsWholeTableUpdate As Boolean
                Set(value As Boolean)
                    m_IsWholeTableUpdate = value
                End Set
            End Property

            Public Overrides Function GetSqlText() As String
                If String.IsNullOrWhiteSpace(m_Where) AndAlso Not m_IsWholeTableUpdate Then Throw New InvalidOperationException("An UPDATE of " & m_Table.TableName & " without WHERE needs SetIsWholeTableUpdate(True).")
                Return "UPDATE " & m_Alias & " SET " & String.Join(", ", m_Values.Select(Function(v, i) (v, i)).Where(Function(x) Not x.v.IsKey).Select(Function(x) m_Alias & "." & Quote(x.v.Column) & " = @v" & x.i.ToString())) &
                       " FROM " & m_Table.SchemaTableWithBrackets & " " & m_Alias & If(String.IsNullOrWhiteSpace(m_Where), "", " WHERE " & m_Where)
            End Function
        End Class

        ''' <summary>INSERT of one row; with key columns the row is inserted only when no row has those key values.</summary>
        Public Class SqlInsertRow
            Inherits SqlRowBase

            Friend Sub New(script As CsSqlScriptBase, table As SqlTable)
                MyBase.New(script, table)
            End Sub

            Public Function [Set](columnName As String, value As Object, Optional isKey As Boolean = False) As SqlInsertRow
                m_Values.Add((columnName, value, isKey))
                Return Me
            End Function

            Public Overrides Function GetSqlText() As String
                Dim insert = "INSERT INTO " & m_Table.SchemaTableWithBrackets & " (" & String.Join(", ", m_Values.Select(Function(v) Quote(v.Column))) & ") VALUES (" &
                             String.Join(", ", m_Values.Select(Function(v, i) "@v" & i.ToString())) & ")"
                Dim keys = m_Values.Select(Function(v, i) (v, i)).Where(Function(x) x.v.IsKey).ToList()
                If Not keys.Any Then Return insert
                Return "IF NOT EXISTS (SELECT NULL FROM " & m_Table.SchemaTableWithBrackets & " WHERE " & String.Join(" AND ", keys.Select(Function(k) Quote(k.v.Column) & " = @v" & k.i.ToString())) & ") " & insert
            End Function
        End Class

        ''' <summary>DELETE alias FROM table alias WHERE ...</summary>
        Public Class SqlDeleteRow
            Inherits SqlRowBase

            Private ReadOnly m_Alias As String

            Friend Sub New(script As CsSqlScriptBase, table As SqlTable, tableAlias As String)
                MyBase.New(script, table)
                m_Alias = tableAlias
            End Sub

            Public Function Where(condition As String) As SqlDeleteRow
                m_Where = If(m_Where Is Nothing, "", m_Where & " AND ") & "(" & condition & ")"
                Return Me
            End Function

            ''' <summary>Adds alias.column op value, the value as a parameter.</summary>
            Public Function Where(columnName As String, op As Op, value As Object) As SqlDeleteRow
                m_Values.Add((columnName, value, True))
                Return Where(m_Alias & "." & Quote(columnName) & If(op = Op.NotEqualTo, " <> ", If(op = Op.Like, " LIKE ", " = ")) & "@v" & (m_Values.Count - 1).ToString())
            End Function

            Public Overrides Function GetSqlText() As String
                If String.IsNullOrWhiteSpace(m_Where) Then Throw New InvalidOperationException("A DELETE from " & m_Table.TableName & " needs a WHERE.")
                Return "DELETE " & m_Alias & " FROM " & m_Table.SchemaTableWithBrackets & " " & m_Alias & " WHERE " & m_Where
            End Function
        End Class

    End Class

End Namespace
