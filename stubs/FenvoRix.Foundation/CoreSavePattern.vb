' Stand-in for FenvoRix.Foundation (the maker's framework, which can't be had): BusinessEntityBaseWithSavePattern, entities that write their own row.
Imports System.Data.SqlClient

Namespace FenvoRix.Foundation

    ''' <summary>
    ''' An entity that saves itself: antecedences first, then its own row (INSERT when new, UPDATE
    ''' when modified, DELETE when deleted), then its dependencies, all on the caller's connection
    ''' and transaction. The caller ends the save (EndSaveEntity) once the transaction commits.
    ''' </summary>
    Public MustInherit Class BusinessEntityBaseWithSavePattern
        Inherits BusinessEntityBase

        Protected Sub New()
            MyBase.New()
        End Sub

        ''' <summary>The row's columns: an insert builder for a new entity, an update builder otherwise.</summary>
        Protected Overridable Function GetSaveBuilder() As SqlBuilder
            If PersistenceState = IPersistenceState.PersistenceStateEnum.New Then Return New SaveCreatedSqlBuilder(Me)
            Return New SaveModifiedSqlBuilder(Me)
        End Function

        ''' <summary>When False, the entity's own row is neither written nor deleted.</summary>
        Protected Overridable Function ShouldPersistEntityToDatabase() As Boolean
            Return True
        End Function

        Protected Overridable Function SaveAntecedences(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
            Return 0
        End Function

        Protected Overridable Function SaveDependencies(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
            Return 0
        End Function

        ''' <summary>Saves the entity once per save (a second call while saving returns 0); returns the rows affected.</summary>
        Public Function SaveEntity(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
            If IsSaving Then Return 0
            BeginSaveEntity()
            Dim count = SaveAntecedences(sqlConn, sqlTrans)
            ' A deleted entity always reaches SaveDeletedEntity (which skips its own row when it is
            ' not persisted), so overrides can remove dependent rows.
            If PersistenceState = IPersistenceState.PersistenceStateEnum.Deleted Then
                count += SaveDeletedEntity(sqlConn, sqlTrans)
            ElseIf ShouldPersistEntityToDatabase() AndAlso PersistenceState <> IPersistenceState.PersistenceStateEnum.Clean Then
                count += GetSaveBuilder().UpdateDatabase(DatabaseTableName, sqlConn, sqlTrans)
            End If
            count += SaveDependencies(sqlConn, sqlTrans)
            Return count
        End Function

        ''' <summary>DELETE of the entity's row, one condition (parameter) per data key element.</summary>
        Protected Overridable Function SaveDeletedEntity(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
            If Not ShouldPersistEntityToDatabase() Then Return 0
            Using command = GetDeleteCommand()
                command.Connection = sqlConn
                command.Transaction = sqlTrans
                Return command.ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>The DELETE command (text and parameters) for the entity's row.</summary>
        Public Function GetDeleteCommand() As SqlCommand
            Dim command As New SqlCommand
            Dim conditions As New List(Of String)
            For Each element In DataKey.GetElements()
                Dim column = element.PropertyDescriptor.DatabaseColumnName
                conditions.Add(column & " = @" & column)
                command.Parameters.Add(CreateNewSqlParameter(element.PropertyDescriptor, DataHelperModule.ToDatabaseValue(element.GetValue())))
            Next
            command.CommandText = "DELETE FROM " & DatabaseTableName & " WHERE " & String.Join(" AND ", conditions)
            Return command
        End Function

        ''' <summary>Deletes the removed entities, then saves the others; returns the rows affected.</summary>
        Public Shared Function Save(Of TEntity As BusinessEntityBaseWithSavePattern)(entities As BusinessEntityCollection(Of TEntity), sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
            If entities Is Nothing Then Throw New ArgumentNullException(NameOf(entities))
            Dim count = SaveDeletedEntities(entities, sqlConn, sqlTrans)
            For Each entity In entities.ToList()
                count += entity.SaveEntity(sqlConn, sqlTrans)
            Next
            Return count
        End Function

        Public Shared Function SaveDeletedEntities(Of TEntity As BusinessEntityBaseWithSavePattern)(entities As BusinessEntityCollection(Of TEntity), sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
            If entities Is Nothing Then Throw New ArgumentNullException(NameOf(entities))
            Dim count = 0
            For Each entity In entities.DeleteBucket.ToList()
                count += entity.SaveEntity(sqlConn, sqlTrans)
            Next
            Return count
        End Function

    End Class

End Namespace
