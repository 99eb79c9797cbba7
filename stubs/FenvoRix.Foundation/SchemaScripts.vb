' Stand-in for FenvoRix.Foundation (the maker's framework, which can't be had): the two kinds of upgrade script (CsSqlScript and CsSqlScriptV2) with the helpers their steps call.
Imports System.Data.SqlClient
Imports System.Text

Namespace FenvoRix.Foundation

    ''' <summary>The first kind of script: SqlTable objects on the running script, entries built field by field.</summary>
    Public MustInherit Class CsSqlScript
        Inherits CsSqlScriptBase

        Public Enum NullableEnum
            NotNullable
            Nullable
            No = NotNullable
            IsNotNullable = NotNullable
            NotAllowed = NotNullable
            Yes = Nullable
            IsNullable = Nullable
            Allowed = Nullable
            NullableColumn = Nullable
        End Enum

        Protected Sub New()
        End Sub

        ''' <summary>The running script's transaction.</summary>
        Protected Shared ReadOnly Property s_SqlTransaction As SqlTransaction
            Get
                Return ExecutingScript.DatabaseSqlTransaction
            End Get
        End Property

        ''' <summary>Runs a statement on the running script's transaction.</summary>
        Public Class SQLCustomOperation
            Public Function ExecuteCommand(sqlText As String) As Integer
                Return ExecutingScript.ExecuteCommand(sqlText)
            End Function
        End Class

        ''' <summary>UPDATE table SET (text) WHERE (text), run when Where is given.</summary>
        Public Class SqlStatement
            Private ReadOnly m_Script As CsSqlScriptBase
            Private ReadOnly m_TableName As String
            Private ReadOnly m_IsDelete As Boolean
            Private m_Set As String

            Friend Sub New(script As CsSqlScriptBase, tableName As String, isDelete As Boolean)
                m_Script = script
                m_TableName = tableName
                m_IsDelete = isDelete
            End Sub

            Public Function [Set](assignments As String) As SqlStatement
                m_Set = assignments
                Return Me
            End Function

            Public Function Where(condition As String) As Integer
                Return m_Script.ExecuteCommand(If(m_IsDelete, "DELETE FROM " & Quote(m_TableName), "UPDATE " & Quote(m_TableName) & " SET " & m_Set) & " WHERE " & condition)
            End Function
        End Class

        Protected Function Update(tableName As String) As SqlStatement
            Return New SqlStatement(Me, tableName, False)
        End Function

        Protected Function DeleteFrom(tableName As String) As SqlStatement
            Return New SqlStatement(Me, tableName, True)
        End Function

        ''' <summary>A condition of an entry: text with its parameters, joined by And.</summary>
        Public Class SqlCondition
            Friend ReadOnly Parts As New List(Of String)
            Friend ReadOnly Values As New List(Of Object)

            Private Function AddPart(text As String, value As Object) As SqlCondition
                If value IsNot Nothing Then
                    Values.Add(value)
                    text &= " @w" & (Values.Count - 1).ToString()
                End If
                Parts.Add(text)
                Return Me
            End Function

            Friend Function AddComparison(columnName As String, op As Op, value As Object) As SqlCondition
                If DataHelperModule.ToDatabaseValue(value) Is DBNull.Value Then Return AddPart(columnName & If(op = Op.NotEqualTo, " IS NOT NULL", " IS NULL"), Nothing)
                Return AddPart(columnName & If(op = Op.NotEqualTo, " <>", If(op = Op.Like, " LIKE", " =")), value)
            End Function

            Public Function [And](columnName As String, op As Op, value As Object) As SqlCondition
                Return AddComparison(columnName, op, value)
            End Function

            Public Function [And](columnName As String, nullOp As NullOp) As SqlCondition
                Return AddPart(columnName & If(nullOp = NullOp.IsNull, " IS NULL", " IS NOT NULL"), Nothing)
            End Function

            Public Function [And](condition As String) As SqlCondition
                Return AddPart("(" & condition & ")", Nothing)
            End Function
        End Class

        ''' <summary>
        ''' One row of a table given field by field (key fields find the row): CreateEntry inserts
        ''' it, UpdateEntry updates the matching rows, DeleteEntry deletes them. Each clears the
        ''' fields and conditions afterwards so the object can describe the next row.
        ''' </summary>
        Public Class CreateUpdateDeleteEntry
            Private ReadOnly m_Fields As New List(Of (Name As String, Value As Object, IsKey As Boolean))
            Private ReadOnly m_Conditions As New List(Of SqlCondition)

            Public Property TableName As String
            Public Property EntryAlias As String

            Public Sub AddField(fieldName As String, value As Object, isKey As Boolean)
                m_Fields.Add((fieldName, value, isKey))
            End Sub

            Public Function Where(columnName As String, op As Op, value As Object) As SqlCondition
                Return New SqlCondition().AddComparison(columnName, op, value)
            End Function

            Public Function Where(columnName As String, nullOp As NullOp) As SqlCondition
                Return New SqlCondition().And(columnName, nullOp)
            End Function

            Public Function AddWhere(condition As SqlCondition) As SqlCondition
                If Not m_Conditions.Contains(condition) Then m_Conditions.Add(condition)
                Return condition
            End Function

            ''' <summary>Uses the condition (once, even when AddWhere already added it).</summary>
            Public Function Where(condition As SqlCondition) As SqlCondition
                Return AddWhere(condition)
            End Function

            Public Function AddWhere(columnName As String, op As Op, value As Object) As SqlCondition
                Return AddWhere(Where(columnName, op, value))
            End Function

            Public Function AddWhere(columnName As String, nullOp As NullOp) As SqlCondition
                Return AddWhere(Where(columnName, nullOp))
            End Function

            ''' <summary>The statement and its parameters: "INSERT", "UPDATE" or "DELETE".</summary>
            Public Function GetSqlText(kind As String, onlyWhenMissing As Boolean, parameters As List(Of SqlParameter)) As String
                Dim fieldParameter = Function(i As Integer) As String
                                         parameters.Add(New SqlParameter("@f" & i.ToString(), DataHelperModule.ToDatabaseValue(m_Fields(i).Value)))
                                         Return "@f" & i.ToString()
                                     End Function
                Dim names = Enumerable.Range(0, m_Fields.Count).Select(Function(i) fieldParameter(i)).ToList()
                Dim conditions As New List(Of String)
                For i = 0 To m_Fields.Count - 1
                    If m_Fields(i).IsKey Then conditions.Add(Quote(m_Fields(i).Name) & " = " & names(i))
                Next
                For c = 0 To m_Conditions.Count - 1
                    Dim condition = m_Conditions(c)
                    Dim text = String.Join(" AND ", condition.Parts)
                    For v = condition.Values.Count - 1 To 0 Step -1
                        Dim name = "@c" & c.ToString() & "_" & v.ToString()
                        text = text.Replace("@w" & v.ToString(), name)
                        parameters.Add(New SqlParameter(name, DataHelperModule.ToDatabaseValue(condition.Values(v))))
                    Next
                    conditions.Add("(" & text & ")")
                Next
                Dim whereText = If(conditions.Any, " WHERE " & String.Join(" AND ", conditions), "")
                Select Case kind
                    Case "INSERT"
                        Dim insert = "INSERT INTO " & TableName & " (" & String.Join(", ", m_Fields.Select(Function(f) Quote(f.Name))) & ") VALUES (" & String.Join(", ", names) & ")"
                        Return If(onlyWhenMissing AndAlso conditions.Any, "IF NOT EXISTS (SELECT NULL FROM " & TableName & whereText & ") ", "") & insert
                    Case "UPDATE"
                        Return "UPDATE " & TableName & " SET " & String.Join(", ", Enumerable.Range(0, m_Fields.Count).Where(Function(i) Not m_Fields(i).IsKey).Select(Function(i) Quote(m_Fields(i).Name) & " = " & names(i))) & whereText
                    Case Else
                        Return "DELETE FROM " & TableName & whereText
                End Select
            End Function

            Private Function Run(kind As String, onlyWhenMissing As Boolean, countChange As Boolean) As Integer
                Dim parameters As New List(Of SqlParameter)
                Dim sqlText = GetSqlText(kind, onlyWhenMissing, parameters)
                Dim script = ExecutingScript
                Dim count = script.ExecuteCommand(sqlText, parameters)
                If countChange Then
                    script.m_PossibleChanges += 1
                    If count > 0 Then script.m_ActualChanges += 1
                End If
                If EntryAlias IsNot Nothing Then script.OnPrint(EntryAlias)
                m_Fields.Clear()
                m_Conditions.Clear()
                Return count
            End Function

            ''' <summary>Inserts the row; with onlyWhenMissing, only when no row has its key fields.</summary>
            Public Function CreateEntry(onlyWhenMissing As Boolean) As Integer
                Return Run("INSERT", onlyWhenMissing, True)
            End Function

            Public Function UpdateEntry(countChange As Boolean, Optional printAlias As Boolean = True) As Integer
                Return Run("UPDATE", False, countChange)
            End Function

            Public Function DeleteEntry(countChange As Boolean, Optional printAlias As Boolean = True) As Integer
                Return Run("DELETE", False, countChange)
            End Function
        End Class

    End Class

    ''' <summary>The second kind of script: tables and columns defined or referenced through the script itself.</summary>
    Public MustInherit Class CsSqlScriptV2
        Inherits CsSqlScriptBase

        Protected Sub New()
        End Sub

        ''' <summary>A table to create.</summary>
        Public Function DefineTable(tableName As String) As SqlTable
            Return DefineTable(DefaultSchema, tableName)
        End Function

        Public Function DefineTable(schema As String, tableName As String) As SqlTable
            Return New SqlTable(Me, tableName) With {.Schema = schema}
        End Function

        ''' <summary>A table that exists, to change.</summary>
        Public Function ReferenceTable(tableName As String) As SqlTable
            Return ReferenceTable(DefaultSchema, tableName)
        End Function

        Public Function ReferenceTable(schema As String, tableName As String) As SqlTable
            Return New SqlTable(Me, tableName) With {.Schema = schema}
        End Function

        ''' <summary>An existing column, e.g. the target of a foreign key.</summary>
        Public Function ReferenceTableColumn(tableName As String, columnName As String) As SqlColumn
            Return ReferenceTable(tableName).DefineColumn(columnName)
        End Function

        Public Function ReferenceTableColumn(schema As String, tableName As String, columnName As String) As SqlColumn
            Return ReferenceTable(schema, tableName).DefineColumn(columnName)
        End Function

        ''' <summary>Runs a statement on the script's transaction.</summary>
        Public Class SqlCustomCommand
            Inherits ScriptPart
            Implements IDisposable

            Public Sub Dispose() Implements IDisposable.Dispose
            End Sub

            Public Sub New(script As CsSqlScriptBase)
                MyBase.New(script)
            End Sub

            Public Function ExecuteCommand(sqlText As String) As Integer
                Return Script.ExecuteCommand(sqlText)
            End Function
        End Class

    End Class

End Namespace
