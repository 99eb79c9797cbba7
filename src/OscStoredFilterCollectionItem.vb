' Writes a collection of stored filter collection items to the StoredFilterCollectionItem table
' and returns the total number of rows affected. Save walks the collection: each Created item goes
' through OnSiteSaveCreatedSqlBuilder and each Modified item through OnSiteSaveModifiedSqlBuilder,
' with BeginSaveEntity called first. After that pass, every entry in DeletedObjects is removed by
' a parameterized DELETE keyed on its ID. All statements share the caller's connection and
' optional transaction.
#Region " Imports "

Imports FenvoRix.Foundation
Imports System.Data.SqlClient

#End Region

Public Class OscStoredFilterCollectionItem
    Inherits CsStoredFilterCollectionItem

#Region " Constants "

    ''' <summary>
    ''' The table name used both by the builders' UpdateDatabase calls and by the DELETE text in
    ''' SaveDeleted.
    ''' </summary>
    Public Const STORED_FILTER_COLLECTION_ITEM_DATABASE_TABLE As String = "StoredFilterCollectionItem"

#End Region

#Region " Save "

    ''' <summary>
    ''' Shadows hides the base class Save, so only callers that name OscStoredFilterCollectionItem
    ''' reach this version. OscStoredFilterControl calls it for child items.
    ''' </summary>
    Public Shared Shadows Function Save(ByVal filterCollectionItemsToSave As BusinessEntityCollection(Of CsStoredFilterCollectionItem),
                                        ByVal sqlConn As SqlConnection,
                                        Optional ByVal sqlTrans As SqlTransaction = Nothing) As Integer

        Dim recsAffected As Integer = 0

        ' Items in any state other than Created or Modified are neither written nor counted.
        For Each filterCollectionItem In filterCollectionItemsToSave

            If filterCollectionItem.PersistenceState = PersistenceStateEnum.Created Then
                ' BeginSaveEntity runs before the SQL is built, once for each item that will
                ' actually be written.
                filterCollectionItem.BeginSaveEntity()
                recsAffected += SaveCreated(filterCollectionItem, sqlConn, sqlTrans)

            ElseIf filterCollectionItem.PersistenceState = PersistenceStateEnum.Modified Then
                filterCollectionItem.BeginSaveEntity()
                recsAffected += SaveModified(filterCollectionItem, sqlConn, sqlTrans)
            End If
        Next

        ' Perform a delete from database for any item that has been marked for deletion
        For Each deletedFilterCollectionItem As CsStoredFilterCollectionItem In filterCollectionItemsToSave.DeletedObjects
            ' Deletes run only after every insert and update has finished. SaveDeleted does not
            ' check PersistenceState, so anything in DeletedObjects is deleted.
            recsAffected += SaveDeleted(deletedFilterCollectionItem, sqlConn, sqlTrans)
        Next

        Return recsAffected

    End Function

    ''' <summary>
    ''' The state is rechecked here, so a call with an item that is not Created writes nothing and
    ''' returns 0. The primary key value is written from the entity's own
    ''' StoredFilterCollectionItemID.
    ''' </summary>
    Private Shared Function SaveCreated(ByVal storedFilterCollectionitem As CsStoredFilterCollectionItem,
                                        ByVal sqlConn As SqlConnection,
                                        ByVal sqlTrans As SqlTransaction) As Integer

        Dim recsAffected As Integer = 0

        If storedFilterCollectionitem.PersistenceState = PersistenceStateEnum.Created Then
            Dim sqlClauses As SqlBuilder = New OnSiteSaveCreatedSqlBuilder(storedFilterCollectionitem)

            sqlClauses.AddColumn(CsStoredFilterCollectionItem.StoredFilterCollectionItemIDDescriptor,
                                 storedFilterCollectionitem.StoredFilterCollectionItemID)
            ' The foreign key column stores the parent control's ID, so StoredFilterControl must
            ' not be Nothing at this point.
            sqlClauses.AddColumn(CsStoredFilterCollectionItem.StoredFilterControlDescriptor,
                                 storedFilterCollectionitem.StoredFilterControl.StoredFilterControlID)
            sqlClauses.AddColumn(CsStoredFilterCollectionItem.ItemIdentifierDescriptor, storedFilterCollectionitem.ItemIdentifier)
            sqlClauses.AddColumn(CsStoredFilterCollectionItem.ItemPropertyDescriptor, storedFilterCollectionitem.ItemProperty)
            ' Nothing is mapped to DBNull.Value so that a missing property value is stored as SQL
            ' NULL.
            sqlClauses.AddColumn(CsStoredFilterCollectionItem.PropertyValueDescriptor,
                                 If(storedFilterCollectionitem.PropertyValue Is Nothing, DBNull.Value, storedFilterCollectionitem.PropertyValue))

            recsAffected = sqlClauses.UpdateDatabase(STORED_FILTER_COLLECTION_ITEM_DATABASE_TABLE, sqlConn, sqlTrans)
        End If

        Return recsAffected

    End Function

    Private Shared Function SaveDeleted(ByVal storedFilterCollectionItem As CsStoredFilterCollectionItem,
                            ByVal sqlConn As SqlConnection,
                            ByVal sqlTrans As SqlTransaction) As Integer

        Dim recsAffected As Integer = 0

        Dim deleteSql As String =
                String.Format("DELETE FROM {0} WHERE {1} = @{1}",
                              STORED_FILTER_COLLECTION_ITEM_DATABASE_TABLE,
                              CsStoredFilterCollectionItem.StoredFilterCollectionItemIDDescriptor.DatabaseColumnName)

        Using sqlComm As New SqlCommand(deleteSql, sqlConn, sqlTrans)
            ' The timeout comes from the shared connectivity setting, not from the connection's
            ' default.
            sqlComm.CommandTimeout = OnSiteBusinessEntityBase.Connectivity.QueryTimeout
            sqlComm.Parameters.AddDescriptor(CsStoredFilterCollectionItem.StoredFilterCollectionItemIDDescriptor).Value = storedFilterCollectionItem.StoredFilterCollectionItemID

            ' The result is the number of rows ExecuteNonQuery reports, normally 1, or 0 if the
            ' row was already gone.
            recsAffected += sqlComm.ExecuteNonQuery()
        End Using

        Return recsAffected

    End Function

    ''' <summary>
    ''' Mirrors SaveCreated, but the ID is passed as the primary key that identifies the row rather
    ''' than as a column to write.
    ''' </summary>
    Private Shared Function SaveModified(ByVal storedFilterCollectionItem As CsStoredFilterCollectionItem,
                                         ByVal sqlConn As SqlConnection,
                                         ByVal sqlTrans As SqlTransaction) As Integer

        Dim recsAffected As Integer = 0

        If storedFilterCollectionItem.PersistenceState = PersistenceStateEnum.Modified Then
            Dim sqlClauses As New OnSiteSaveModifiedSqlBuilder(storedFilterCollectionItem)

            sqlClauses.AddPrimaryKey(CsStoredFilterCollectionItem.StoredFilterCollectionItemIDDescriptor, storedFilterCollectionItem.StoredFilterCollectionItemID)
            sqlClauses.AddColumn(CsStoredFilterCollectionItem.StoredFilterControlDescriptor, storedFilterCollectionItem.StoredFilterControl.StoredFilterControlID)
            sqlClauses.AddColumn(CsStoredFilterCollectionItem.ItemIdentifierDescriptor, storedFilterCollectionItem.ItemIdentifier)
            sqlClauses.AddColumn(CsStoredFilterCollectionItem.ItemPropertyDescriptor, storedFilterCollectionItem.ItemProperty)
            ' Same Nothing-to-DBNull mapping as the insert path, so an update can clear the stored
            ' value.
            sqlClauses.AddColumn(CsStoredFilterCollectionItem.PropertyValueDescriptor,
                                 If(storedFilterCollectionItem.PropertyValue Is Nothing, DBNull.Value, storedFilterCollectionItem.PropertyValue))

            recsAffected = sqlClauses.UpdateDatabase(STORED_FILTER_COLLECTION_ITEM_DATABASE_TABLE, sqlConn, sqlTrans)
        End If

        Return recsAffected

    End Function

#End Region

End Class
