' Writes stored filter controls to the StoredFilterControl table and cascades the work to each
' control's FilterCollection through OscStoredFilterCollectionItem.Save. For each enumerated
' control, Save first inserts or updates the control row and then saves its child items. Child
' rows carry the control's ID, so the parent row is written before them. Controls in
' DeletedObjects have their children removed and saved before the control's own DELETE runs. Row
' counts from both tables are summed into a single return value.
#Region " Imports "

Imports FenvoRix.Foundation
Imports System.Data.SqlClient

#End Region

Public Class OscStoredFilterControl
    Inherits CsStoredFilterControl

#Region " Constants "

    ''' <summary>
    ''' The table name used by the builders and by the DELETE in SaveDeleted.
    ''' </summary>
    Public Const STORED_FILTER_CONTROL_DATABASE_TABLE As String = "StoredFilterControl"

#End Region

#Region " Save "

    ''' <summary>
    ''' Shadows hides the base class Save, so callers must name OscStoredFilterControl to get the
    ''' cascade to child items.
    ''' </summary>
    Public Shared Shadows Function Save(ByVal filterControlsToSave As BusinessEntityCollection(Of CsStoredFilterControl),
                                        ByVal sqlConn As SqlConnection,
                                        Optional ByVal sqlTrans As SqlTransaction = Nothing) As Integer

        Dim recsAffected As Integer = 0

        For Each filterControl In filterControlsToSave

            If filterControl.PersistenceState = PersistenceStateEnum.Created Then
                filterControl.BeginSaveEntity()
                recsAffected += SaveCreated(filterControl, sqlConn, sqlTrans)

            ElseIf filterControl.PersistenceState = PersistenceStateEnum.Modified Then
                filterControl.BeginSaveEntity()
                recsAffected += SaveModified(filterControl, sqlConn, sqlTrans)
            End If

            ' Runs for every enumerated control, including unchanged ones, so child edits under an
            ' unmodified control are still saved.
            recsAffected += SaveDependencies(filterControl, sqlConn, sqlTrans)
        Next

        ' Perform a delete from database for any item that has been marked for deletion
        For Each deletedFilterControl As CsStoredFilterControl In filterControlsToSave.DeletedObjects
            ' Deleted controls are handled after all live controls and their children have been
            ' saved.
            recsAffected += SaveDeleted(deletedFilterControl, sqlConn, sqlTrans)
        Next

        Return recsAffected

    End Function

    ''' <summary>
    ''' Returns 0 without writing anything unless the control is Created.
    ''' </summary>
    Private Shared Function SaveCreated(ByVal storedFilterControl As CsStoredFilterControl,
                                        ByVal sqlConn As SqlConnection,
                                        ByVal sqlTrans As SqlTransaction) As Integer

        Dim recsAffected As Integer = 0

        If storedFilterControl.PersistenceState = PersistenceStateEnum.Created Then
            Dim sqlClauses As SqlBuilder = New OnSiteSaveCreatedSqlBuilder(storedFilterControl)

            sqlClauses.AddColumn(CsStoredFilterControl.StoredFilterControlIDDescriptor, storedFilterControl.StoredFilterControlID)
            ' Stores the parent filter's ID, so StoredFilter must not be Nothing.
            sqlClauses.AddColumn(CsStoredFilterControl.StoredFilterDescriptor, storedFilterControl.StoredFilter.StoredFilterID)
            sqlClauses.AddColumn(CsStoredFilterControl.ControlNameDescriptor, storedFilterControl.ControlName)
            sqlClauses.AddColumn(CsStoredFilterControl.ControlPropertyDescriptor, storedFilterControl.ControlProperty)
            ' A Nothing value becomes SQL NULL through DBNull.Value.
            sqlClauses.AddColumn(CsStoredFilterControl.PropertyValueDescriptor, If(storedFilterControl.PropertyValue Is Nothing, DBNull.Value, storedFilterControl.PropertyValue))

            recsAffected = sqlClauses.UpdateDatabase(STORED_FILTER_CONTROL_DATABASE_TABLE, sqlConn, sqlTrans)
        End If

        Return recsAffected

    End Function

    Private Shared Function SaveDeleted(ByVal storedFilterControl As CsStoredFilterControl,
                            ByVal sqlConn As SqlConnection,
                            ByVal sqlTrans As SqlTransaction) As Integer

        Dim recsAffected As Integer = 0

        Dim deleteSql As String =
                String.Format("DELETE FROM {0} WHERE {1} = @{1}",
                              STORED_FILTER_CONTROL_DATABASE_TABLE,
                              CsStoredFilterControl.StoredFilterControlIDDescriptor.DatabaseColumnName)

        ' The command is built here but executed only after the child rows have been handled.
        Using sqlComm As New SqlCommand(deleteSql, sqlConn, sqlTrans)
            sqlComm.CommandTimeout = OnSiteBusinessEntityBase.Connectivity.QueryTimeout
            sqlComm.Parameters.AddDescriptor(CsStoredFilterControl.StoredFilterControlIDDescriptor).Value = storedFilterControl.StoredFilterControlID

            ' Before running the delete statement, we need to delete all of the related filter records.
            storedFilterControl.FilterCollection.RemoveAll()
            ' The child deletes are counted in the total and run on the same connection and
            ' transaction as the parent DELETE.
            recsAffected += OscStoredFilterCollectionItem.Save(storedFilterControl.FilterCollection, sqlConn, sqlTrans)

            ' The control row is deleted last. If the child save throws, this line is never
            ' reached.
            recsAffected += sqlComm.ExecuteNonQuery()
        End Using

        Return recsAffected

    End Function

    ''' <summary>
    ''' Skips the child save entirely when there is nothing to write. For example, a control with
    ''' zero items and zero deleted items returns 0 without calling
    ''' OscStoredFilterCollectionItem.Save.
    ''' </summary>
    Private Shared Function SaveDependencies(ByVal storedFilterControl As CsStoredFilterControl,
                                             ByVal sqlConn As SqlConnection,
                                             ByVal sqlTrans As SqlTransaction) As Integer

        Dim recsAffected As Integer = 0

        ' DeletedObjects is checked as well, because a collection whose items were all removed is
        ' empty but still has deletes to perform.
        If storedFilterControl.FilterCollection.Any OrElse storedFilterControl.FilterCollection.DeletedObjects.Any Then
            recsAffected += OscStoredFilterCollectionItem.Save(storedFilterControl.FilterCollection, sqlConn, sqlTrans)
        End If

        Return recsAffected

    End Function

    ''' <summary>
    ''' The ID serves as the primary key for locating the row, while the parent filter ID, name,
    ''' property and value are all rewritten.
    ''' </summary>
    Private Shared Function SaveModified(ByVal storedFilterControl As CsStoredFilterControl,
                                         ByVal sqlConn As SqlConnection,
                                         ByVal sqlTrans As SqlTransaction) As Integer

        Dim recsAffected As Integer = 0

        If storedFilterControl.PersistenceState = PersistenceStateEnum.Modified Then
            Dim sqlClauses As New OnSiteSaveModifiedSqlBuilder(storedFilterControl)

            sqlClauses.AddPrimaryKey(CsStoredFilterControl.StoredFilterControlIDDescriptor, storedFilterControl.StoredFilterControlID)
            sqlClauses.AddColumn(CsStoredFilterControl.StoredFilterDescriptor, storedFilterControl.StoredFilter.StoredFilterID)
            sqlClauses.AddColumn(CsStoredFilterControl.ControlNameDescriptor, storedFilterControl.ControlName)
            sqlClauses.AddColumn(CsStoredFilterControl.ControlPropertyDescriptor, storedFilterControl.ControlProperty)
            sqlClauses.AddColumn(CsStoredFilterControl.PropertyValueDescriptor, If(storedFilterControl.PropertyValue Is Nothing, DBNull.Value, storedFilterControl.PropertyValue))

            recsAffected = sqlClauses.UpdateDatabase(STORED_FILTER_CONTROL_DATABASE_TABLE, sqlConn, sqlTrans)
        End If

        Return recsAffected

    End Function

#End Region

End Class
