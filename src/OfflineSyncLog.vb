' Records data changes made while disconnected as rows of the SyncLog table, and later replays
' them against the online database. Every public Insert helper maps its entity's keys onto the ID,
' ID2, ID3, PropertyName and DocumentContainerPrimaryKeyName slots and passes them to
' InsertRecord. InsertRecord logs nothing while Connectivity reports online; otherwise
' SyncLogEntry.SaveCreated merges the new entry with rows already logged for the same keys. For
' up-sync, Load reads the log in SyncLogID order and PrepareLogEntriesForUpSync reorders it.
' UpdateOfflineValueToOnlineDatabase then copies one logged column's current offline value to the
' online row.
Imports FenvoRix.Foundation

Public Class OfflineSyncLog

  ''' <summary>
  ''' Schema prefix for the table name in the SELECT and UPDATE statements that GetOfflineValue and
  ''' GetOfflineValueToOnlineDatabaseQuery build.
  ''' </summary>
  Public Const SNYC_LOG_DATABASE_TABLE As String = "SyncLog"
  Public Const SCHEMA As String = "dbo"
  ''' <summary>
  ''' GetOfflineValue selects exactly one column, so its value is always at ordinal 0.
  ''' </summary>
  Private Const FIRST_COLUMN As Integer = 0

  ''' <summary>
  ''' Puts the log into the order used for up-sync and renumbers each entry's SyncLogID to match
  ''' that order. The entries passed in are changed in place. Example: ids 1
  ''' AppointmentItemReference insert, 2 JobActivity insert X, 3 Documents update, 4 Job update
  ''' become AppointmentItemReference insert, X insert, Job update, Documents update, and a new
  ''' update of X's linked-activity column.
  ''' </summary>
  Public Shared Function PrepareLogEntriesForUpSync(syncLogEntriesToPrepare As List(Of SyncLogEntry)) As IEnumerable(Of SyncLogEntry)
    ' Null or empty input returns an empty sequence rather than Nothing.
    If syncLogEntriesToPrepare.IsNullOrEmpty() Then
      Return Enumerable.Empty(Of SyncLogEntry)()
    End If

    Dim sequencedEntries As New SequencedList(Of SequencedSyncLogEntry)
    Dim entriesToAddLast As New List(Of SyncLogEntry)
    Dim entriesToAddFirst As New List(Of SyncLogEntry)

    ' Sorting by SyncLogID first means entries that stay in the main list keep the order in which
    ' they were logged.
    For Each entry As SyncLogEntry In syncLogEntriesToPrepare.OrderBy(Function(x) x.SyncLogID)
      Dim handled As Boolean = False
      ' JobActivity entries that match neither branch below, such as deletes or updates of other
      ' columns, leave handled False and keep their logged position.
      If String.Equals(entry.TableName, "JobActivity") Then
        ' An update of the linked-activity column is held back until every other entry has been
        ' placed.
        If String.Equals(entry.PropertyName, DefectActivity.LinkedJobActivityDescriptor.DatabaseColumnName) And entry.Action = ActionEnum.Update Then
          handled = True
          entriesToAddLast.Add(entry)
        ElseIf entry.Action = ActionEnum.Insert Then
          handled = True
          sequencedEntries.Add(New SequencedSyncLogEntry(entry))
          entriesToAddLast.Add(New SyncLogEntry With {
                                 .TableName = entry.TableName,
                                 .ID = entry.ID,
                                 .Action = ActionEnum.Update,
                                 .PropertyName = DefectActivity.LinkedJobActivityDescriptor.DatabaseColumnName})
        End If
      ElseIf String.Equals(entry.TableName, "Documents") And entry.Action = ActionEnum.Update Then
        handled = True
        entriesToAddLast.Add(entry)
      ElseIf String.Equals(entry.TableName, "AppointmentItemReference") And entry.Action = ActionEnum.Delete Then
        handled = True
        entriesToAddLast.Add(entry)
      ElseIf String.Equals(entry.TableName, "AppointmentItemReferenceRecipient") And entry.Action = ActionEnum.Delete Then
        handled = True
        entriesToAddLast.Add(entry)
      ElseIf String.Equals(entry.TableName, "AppointmentItemReference") And entry.Action = ActionEnum.Insert Then
        handled = True
        entriesToAddFirst.Add(entry)
      End If

      ' Any entry not claimed by a special case keeps its relative position in the main list.
      If Not handled Then
        sequencedEntries.Add(New SequencedSyncLogEntry(entry))
      End If
    Next

    ' Each entry is inserted at index 0 in turn, so the front-loaded entries end up in reverse
    ' SyncLogID order. Ids 5 then 9 give 9, 5, then the rest.
    entriesToAddFirst.Select(Function(x) New SequencedSyncLogEntry(x)).ToList().ForEach(Sub(x) sequencedEntries.Insert(0, x))
    ' Deferred entries are appended in the order they were met, after every entry in the main
    ' list.
    sequencedEntries.AddRange(entriesToAddLast.Select(Function(x) New SequencedSyncLogEntry(x)))
    sequencedEntries.Resequence()
    ' Copies the sequence numbers that Resequence assigned back into SyncLogID on the wrapped
    ' entries, which are the same objects the caller passed in.
    sequencedEntries.ToList().ForEach(Sub(x) x.SourceSyncLogEntry.SyncLogID = x.Sequence)

    ' Unwraps the entries into a new list in their final order.
    Return sequencedEntries.Select(Function(x) x.SourceSyncLogEntry).ToList()
  End Function

  ''' <summary>
  ''' Builds an UPDATE that writes the offline database's current value of the logged column into
  ''' the online row. The offline value is read when this method is called, not when the change was
  ''' logged. Example: table Job, property Status, key column JobID gives "UPDATE dbo.Job SET Status
  ''' = &lt;offline value&gt; WHERE JobID = &lt;ID&gt;".
  ''' </summary>
  Public Shared Function GetOfflineValueToOnlineDatabaseQuery(syncLogEntry As SyncLogEntry, primaryKeyColumnName As String, offlineSqlConn As SqlClient.SqlConnection) As String
    If syncLogEntry.Action = ActionEnum.Update And Not String.IsNullOrEmpty(syncLogEntry.PropertyName) Then
      ' Only ID is used in the WHERE clause; ID2 and ID3 are ignored here.
      Return String.Format("UPDATE {0}.{1} SET {2} = {3} WHERE {4} = {5}",
                           SCHEMA,
                           syncLogEntry.TableName,
                           syncLogEntry.PropertyName,
                           GetSqlValueAsString(GetOfflineValue(syncLogEntry, primaryKeyColumnName, offlineSqlConn)),
                           primaryKeyColumnName,
                           GetSqlValueAsString(syncLogEntry.ID))
    End If
    ' Inserts, deletes and updates with no property name produce no query.
    Return Nothing
  End Function

  ''' <summary>
  ''' Reads the logged column of the row whose primary key equals the entry's ID from the offline
  ''' connection. It returns Nothing when the entry is not a property update, when no row matches,
  ''' or when the column is database NULL.
  ''' </summary>
  Public Shared Function GetOfflineValue(syncLogEntry As SyncLogEntry, primaryKeyColumnName As String, offlineSqlConn As SqlClient.SqlConnection) As Object
    If syncLogEntry.Action = ActionEnum.Update And Not String.IsNullOrEmpty(syncLogEntry.PropertyName) Then
      Dim sql As String = String.Format("SELECT {0} FROM {1}.{2} WHERE {3} = {4}",
                                        syncLogEntry.PropertyName,
                                        SCHEMA,
                                        syncLogEntry.TableName,
                                        primaryKeyColumnName,
                                        GetSqlValueAsString(syncLogEntry.ID))
      Using cmd As New SqlClient.SqlCommand(sql, offlineSqlConn) With {.CommandTimeout = OnSiteBusinessEntityBase.Connectivity.QueryTimeout}
        Using reader As SqlClient.SqlDataReader = cmd.ExecuteReader()
          ' Returns inside the loop, so only the first row is read. The Using blocks still dispose
          ' the reader and the command on that return.
          While reader.Read()
            Return If(reader.IsDBNull(FIRST_COLUMN), Nothing, reader.GetValue(FIRST_COLUMN))
          End While
        End Using
      End Using
    End If
    Return Nothing
  End Function

  ''' <summary>
  ''' The value is read on the offline connection, outside onlineSqlTrans. Only the online UPDATE
  ''' takes part in the optional transaction.
  ''' </summary>
  Public Shared Sub UpdateOfflineValueToOnlineDatabase(syncLogEntry As SyncLogEntry, primaryKeyColumnName As String, offlineSqlConn As SqlClient.SqlConnection, onlineSqlConn As SqlClient.SqlConnection, Optional onlineSqlTrans As SqlClient.SqlTransaction = Nothing)
    Dim query As String = GetOfflineValueToOnlineDatabaseQuery(syncLogEntry, primaryKeyColumnName, offlineSqlConn)
    ' A null or blank query means the entry was not a property update, so nothing is sent online.
    If Not String.IsNullOrWhiteSpace(query) Then
      Using cmd As New SqlClient.SqlCommand(query, onlineSqlConn, onlineSqlTrans) With {.CommandTimeout = OnSiteBusinessEntityBase.Connectivity.QueryTimeout}
        cmd.ExecuteNonQuery()
      End Using
    End If
  End Sub

  ''' <summary>
  ''' Logs a whole-row change for an entity. PropertyName stays Nothing, and that is how SaveCreated
  ''' and the up-sync code tell it apart from a single-column update.
  ''' </summary>
  Public Shared Function Insert(entity As IOfflineSynchronisable, action As ActionEnum, sqlConn As SqlClient.SqlConnection, sqlTrans As SqlClient.SqlTransaction) As Integer
    Return InsertRecord(entity.OfflineSyncTableName, entity.PrimaryKey, Nothing, Nothing, Nothing, Nothing, action, sqlConn, sqlTrans)
  End Function

  ''' <summary>
  ''' Logs a change to one column of an entity, using the descriptor's database column name as
  ''' PropertyName.
  ''' </summary>
  Public Shared Function Insert(entity As IOfflineSynchronisable, propertyDescriptor As BusinessEntityPropertyDescriptor, action As ActionEnum, sqlConn As SqlClient.SqlConnection, sqlTrans As SqlClient.SqlTransaction) As Integer
    Return InsertRecord(entity.OfflineSyncTableName, entity.PrimaryKey, Nothing, Nothing, propertyDescriptor.DatabaseColumnName, Nothing, action, sqlConn, sqlTrans)
  End Function

  ''' <summary>
  ''' Whole-row entry for a table that has no IOfflineSynchronisable entity. Unlike the next
  ''' overload, it does not check the action.
  ''' </summary>
  Public Shared Function InsertNonIOfflineSynchronisableEntry(tableName As String, primaryKey As Guid, action As ActionEnum, sqlConn As SqlClient.SqlConnection, sqlTrans As SqlClient.SqlTransaction) As Integer
    Return InsertRecord(tableName, primaryKey, Nothing, Nothing, Nothing, Nothing, action, sqlConn, sqlTrans)
  End Function

  ''' <summary>
  ''' Enforces the same shape rules as the entity overloads. Insert and Delete must cover the whole
  ''' row, and Update must name exactly one column.
  ''' </summary>
  Public Shared Function InsertNonIOfflineSynchronisableEntry(tableName As String, primaryKey As Guid, propertyDescriptor As BusinessEntityPropertyDescriptor, action As ActionEnum, sqlConn As SqlClient.SqlConnection, sqlTrans As SqlClient.SqlTransaction) As Integer
    If action = ActionEnum.Insert And propertyDescriptor IsNot Nothing Then
      Throw New ArgumentException("Cannot insert a single property into the " & tableName & " table.")
    End If
    If action = ActionEnum.Update And propertyDescriptor Is Nothing Then
      Throw New ArgumentException("Cannot update a whole entry in the " & tableName & " table.")
    End If
    If action = ActionEnum.Delete And propertyDescriptor IsNot Nothing Then
      Throw New ArgumentException("Cannot delete a single property from the " & tableName & " table.")
    End If

    Dim propertyName As String = Nothing
    If propertyDescriptor IsNot Nothing Then
      propertyName = propertyDescriptor.DatabaseColumnName
    End If
    Return InsertRecord(tableName, primaryKey, Nothing, Nothing, propertyName, Nothing, action, sqlConn, sqlTrans)
  End Function

  ''' <summary>
  ''' For this table the PropertyName slot holds the filter's identifier text, and the owner's key
  ''' goes into ID2.
  ''' </summary>
  Public Shared Function InsertStoredSearchFilterEntry(storedSearchFilter As StoredSearchFilter, action As ActionEnum, sqlConn As SqlClient.SqlConnection, sqlTrans As SqlClient.SqlTransaction) As Integer
    Return InsertRecord("StoredSearchFilter", storedSearchFilter.StoredSearchFilterID, storedSearchFilter.FilterOwner.PrimaryKey, Nothing, storedSearchFilter.Identifier.ToString(), Nothing, action, sqlConn, sqlTrans)
  End Function

  ''' <summary>
  ''' The relationship's data key must have exactly two elements: the first becomes ID and the last
  ''' becomes ID2. Any other count throws before anything is written, and an empty key already fails
  ''' at First().
  ''' </summary>
  Public Shared Function InsertContactRelationshipReference(referencedTable As String, personRelationship As PersonRelationship, action As ActionEnum, sqlConn As SqlClient.SqlConnection, sqlTrans As SqlClient.SqlTransaction, Optional alteredProperty As BusinessEntityPropertyDescriptor = Nothing) As Integer
    Dim keyElements As List(Of DataKeyElement) = personRelationship.DataKey.GetElements().ToList()
    Dim primaryKey1 As Guid = CType(keyElements.First().GetValue(), Guid)
    Dim primaryKey2 As Guid?
    If keyElements.Count = 2 Then
      primaryKey2 = CType(keyElements.Last().GetValue(), Guid)
    Else
      Throw New NotImplementedException("Support for a datakey Count of " & keyElements.Count.ToString() & " has not been implemented for PersonRelationships.")
    End If
    Return InsertRecord(referencedTable, primaryKey1, primaryKey2, Nothing, If(alteredProperty Is Nothing, Nothing, alteredProperty.DatabaseColumnName), Nothing, action, sqlConn, sqlTrans)
  End Function

  Public Shared Function InsertSubscriptionReference(Of TContact As Contact)(subscription As Subscription(Of TContact), action As ActionEnum, sqlConn As SqlClient.SqlConnection, sqlTrans As SqlClient.SqlTransaction, Optional propertyDescriptor As BusinessEntityPropertyDescriptor = Nothing) As Integer
    Return InsertRecord(subscription.GetSubscriptionDatabaseTableName(), subscription.EmailingListID, subscription.ContactID, Nothing, If(propertyDescriptor Is Nothing, Nothing, propertyDescriptor.DatabaseColumnName), Nothing, action, sqlConn, sqlTrans)
  End Function

  ''' <summary>
  ''' Logs only a group that is still in the EntryCreated state, as an Insert. Any other state
  ''' returns 0 and logs nothing.
  ''' </summary>
  Public Shared Function InsertCreatedJobStoppageRequestGroupReference(jobStoppageRequestGroup As JobStoppageRequestGroup, sqlConn As SqlClient.SqlConnection, sqlTrans As SqlClient.SqlTransaction) As Integer
    If jobStoppageRequestGroup.PersistenceState <> IPersistenceState.PersistenceStateEnum.EntryCreated Then
      Return 0
    End If
    Return InsertRecord("JobStoppageRequestGroup", jobStoppageRequestGroup.JobStoppageRequestGroupID, Nothing, Nothing, Nothing, Nothing, ActionEnum.Insert, sqlConn, sqlTrans)
  End Function

  Public Shared Function InsertCreatedJobStoppageRequestReference(jobStoppageRequest As JobStoppageRequest, sqlConn As SqlClient.SqlConnection, sqlTrans As SqlClient.SqlTransaction) As Integer
    If jobStoppageRequest.PersistenceState <> IPersistenceState.PersistenceStateEnum.EntryCreated Then
      Return 0
    End If
    ' A stoppage request is identified by its group ID plus the job ID, not by a key of its own.
    Return InsertRecord("JobStoppageRequest", jobStoppageRequest.JobStoppageRequestGroupID, jobStoppageRequest.JobID, Nothing, Nothing, Nothing, ActionEnum.Insert, sqlConn, sqlTrans)
  End Function

  Public Shared Function InsertContactCategoryReference(tableName As String, contactCategory As ContactCategory, linkedContact As Contact, action As ActionEnum, sqlConn As SqlClient.SqlConnection, sqlTrans As SqlClient.SqlTransaction) As Integer
    Return InsertRecord(tableName, contactCategory.PrimaryKey, linkedContact.PrimaryKey, Nothing, Nothing, Nothing, action, sqlConn, sqlTrans)
  End Function

  Public Shared Function InsertDocumentReference(docContainer As IDocumentContainer, document As Document, action As ActionEnum, sqlConn As SqlClient.SqlConnection, sqlTrans As SqlClient.SqlTransaction) As Integer
    ' The container is cast to IPrimaryKey(Of Guid), so a container without a Guid primary key
    ' throws InvalidCastException. The container's key column name is stored with the entry.
    Return InsertRecord(docContainer.DocumentReferenceTable, CType(docContainer, IPrimaryKey(Of Guid)).PrimaryKey, document.PrimaryKey, Nothing, Nothing, docContainer.DocumentContainerPrimaryKeyName, action, sqlConn, sqlTrans)
  End Function

  Public Shared Function InsertActivityPredecessor(activity As Activity, predecessor As Activity, action As ActionEnum, sqlConn As SqlClient.SqlConnection, sqlTrans As SqlClient.SqlTransaction) As Integer
    Return InsertRecord(activity.GetPredecessorDatabaseTableName(), activity.PrimaryKey, predecessor.PrimaryKey, Nothing, Nothing, Nothing, action, sqlConn, sqlTrans)
  End Function

  Public Shared Function InsertJobVariationAffectedActivityReference(variation As JobVariation, activity As JobActivity, action As ActionEnum, sqlConn As SqlClient.SqlConnection, sqlTrans As SqlClient.SqlTransaction) As Integer
    Return InsertRecord("JobVariationAffectedActivity", variation.VariationId, activity.PrimaryKey, Nothing, Nothing, Nothing, action, sqlConn, sqlTrans)
  End Function

  Public Shared Function InsertMessageReference(msgContainer As IMessageContainer, childMessage As Message, action As ActionEnum, sqlConn As SqlClient.SqlConnection, sqlTrans As SqlClient.SqlTransaction) As Integer
    Return InsertRecord(msgContainer.MessageReferenceTable, CType(msgContainer, IPrimaryKey(Of Guid)).PrimaryKey, childMessage.PrimaryKey, Nothing, Nothing, msgContainer.MessageContainerPrimaryKeyName, action, sqlConn, sqlTrans)
  End Function

  Public Shared Function InsertMessageRecipient(parentMessage As Message, recipient As MessageRecipient, action As ActionEnum, sqlConn As SqlClient.SqlConnection, sqlTrans As SqlClient.SqlTransaction) As Integer
    Return InsertRecord("MessageAlertRecipient", parentMessage.PrimaryKey, recipient.Recipient.UserID, Nothing, Nothing, Message.MessageIDDescriptor.DatabaseColumnName, action, sqlConn, sqlTrans)
  End Function

  Public Shared Function InsertQuestionAnswer(tableName As String, activity As Activity, questionAnswer As QuestionAnswer, action As ActionEnum, sqlConn As SqlClient.SqlConnection, sqlTrans As SqlClient.SqlTransaction) As Integer
    Return InsertRecord(tableName, activity.PrimaryKey, questionAnswer.Question.PrimaryKey, Nothing, Nothing, Nothing, action, sqlConn, sqlTrans)
  End Function

  Public Shared Function InsertHistoricFileReference(documentHistoricFile As DocumentHistoricFile, parentDocumentID As Guid, action As ActionEnum, sqlConn As SqlClient.SqlConnection, sqlTrans As SqlClient.SqlTransaction) As Integer
    Return InsertRecord("DocumentHistoricFile", documentHistoricFile.HistoricFileID, parentDocumentID, Nothing, Nothing, Nothing, action, sqlConn, sqlTrans)
  End Function

  Public Shared Function InsertLocationReference(referenceTableName As String, owningObjectIdColumnName As String, owningObjectID As Guid, location As Location, action As ActionEnum, sqlConn As SqlClient.SqlConnection, sqlTrans As SqlClient.SqlTransaction) As Integer
    Return InsertRecord(referenceTableName, owningObjectID, location.LocationID, Nothing, Nothing, owningObjectIdColumnName, action, sqlConn, sqlTrans)
  End Function

  Public Shared Function InsertPersonServiceProviderRelationshipServiceTypeReference(personServiceProviderRelationship As PersonServiceProviderRelationship, serviceType As ServiceType, action As ActionEnum, sqlConn As SqlClient.SqlConnection, sqlTrans As SqlClient.SqlTransaction) As Integer
    ' A three-part key: person in ID, service provider in ID2, service type in ID3.
    Return InsertRecord("PersonServiceProviderRelationshipWorkReleaseServiceType", personServiceProviderRelationship.Person.PersonID, personServiceProviderRelationship.ServiceProvider.ServiceProviderID, serviceType.PrimaryKey, Nothing, Nothing, action, sqlConn, sqlTrans)
  End Function

  Public Shared Function InsertPersonServiceProviderRelationshipRegionReference(referenceTableName As String, owningObjectIdColumnName As String, person As Person, serviceProvider As ServiceProvider, region As Region, Action As ActionEnum, sqlConn As SqlClient.SqlConnection, sqlTrans As SqlClient.SqlTransaction) As Integer
    Return InsertRecord(referenceTableName, person.PersonID, serviceProvider.ServiceProviderID, region.PrimaryKey, Nothing, owningObjectIdColumnName, Action, sqlConn, sqlTrans)
  End Function

  Public Shared Function InsertQuickFilter(quickFilter As CsQuickFilter, action As ActionEnum, sqlConn As SqlClient.SqlConnection, sqlTrans As SqlClient.SqlTransaction) As Integer
    Return InsertRecord("QuickFilter", quickFilter.QuickFilterOwnerID, quickFilter.StoredFilterID, Nothing, Nothing, CsQuickFilter.QuickFilterOwnerIDDescriptor.DatabaseColumnName, action, sqlConn, sqlTrans)
  End Function

  Public Shared Function InsertQuickSearch(quickSearch As UserQuickStoredSearchFilter, action As ActionEnum, sqlConn As SqlClient.SqlConnection, sqlTrans As SqlClient.SqlTransaction) As Integer
    Return InsertRecord("UserQuickStoredSearchFilter", quickSearch.UserID, quickSearch.StoredSearchFilterID, Nothing, Nothing, StoredSearchFilter.StoredSearchFilterIDDescriptor.DatabaseColumnName, action, sqlConn, sqlTrans)
  End Function

  Public Shared Function InsertCustomControlValue(customControlValue As CustomControlValue, action As ActionEnum, sqlConn As SqlClient.SqlConnection, sqlTrans As SqlClient.SqlTransaction) As Integer
    ' Both data keys are cast to DataKey(Of Guid). Any other key type throws InvalidCastException
    ' before anything is logged.
    Dim customControlKey As DataKey(Of Guid) = CType(customControlValue.CustomControl.DataKey, DataKey(Of Guid))
    Dim containerKey As DataKey(Of Guid) = CType(customControlValue.CustomControlValueContainer.DataKey, DataKey(Of Guid))
    ' The custom control's key goes into ID and the container's key into ID2. The container key's
    ' column name is recorded so the container column can be identified.
    Return InsertRecord(customControlValue.CustomControlValueContainer.CustomControlValueDatabaseTable, customControlKey.Element1.Value, containerKey.Element1.Value, Nothing, Nothing, CType(containerKey.Element1, DataKeyElement).PropertyDescriptor.DatabaseColumnName, action, sqlConn, sqlTrans)
  End Function

  Public Shared Function InsertJobEnquiry(Of TContact As Contact)(jobEnquiry As JobEnquiry(Of TContact), action As ActionEnum, sqlConn As SqlClient.SqlConnection, sqlTrans As SqlClient.SqlTransaction) As Integer
    Return InsertRecord(jobEnquiry.GetJobEnquiryDatabaseTableName(), jobEnquiry.ContactID, jobEnquiry.JobID, Nothing, Nothing, Nothing, action, sqlConn, sqlTrans)
  End Function

  ''' <summary>
  ''' Always logged as an Insert keyed only by the job's ID.
  ''' </summary>
  Public Shared Function InsertHalcyonAuditItem(job As Job, sqlConn As SqlClient.SqlConnection, sqlTrans As SqlClient.SqlTransaction) As Integer
    Return InsertRecord("JobActivityUpdateAudit", job.JobID, Nothing, Nothing, Nothing, Nothing, ActionEnum.Insert, sqlConn, sqlTrans)
  End Function

  Public Shared Function InsertInspectionAnswerServiceTypeDefectExclusion(inspectionAnswerID As Guid, serviceTypeID As Guid, action As ActionEnum, sqlConn As SqlClient.SqlConnection, sqlTrans As SqlClient.SqlTransaction) As Integer
    Return InsertRecord("InspectionAnswerDefectCreationExcludedServiceTypes", inspectionAnswerID, serviceTypeID, Nothing, Nothing, Nothing, action, sqlConn, sqlTrans)
  End Function

  ''' <summary>
  ''' All logging goes through this one point. The return value is the number of SyncLog rows
  ''' written, which is 0 when the entry is skipped or merged away.
  ''' </summary>
  Private Shared Function InsertRecord(tableName As String, primaryKey1 As Guid, primaryKey2 As Guid?, primaryKey3 As Guid?, propertyName As String, documentContainerPrimaryKeyName As String, action As ActionEnum, sqlConn As SqlClient.SqlConnection, sqlTrans As SqlClient.SqlTransaction) As Integer
    ' While connectivity reports online, nothing is logged.
    If OnSiteBusinessEntityBase.Connectivity.IsOnline() Then
      Return 0
    End If
    ' A new SyncLogEntry starts in whatever persistence state BusinessEntityBase gives it.
    ' SaveCreated writes only when that state is EntryCreated.
    Return (New SyncLogEntry With {
              .TableName = tableName,
              .ID = primaryKey1,
              .ID2 = primaryKey2,
              .ID3 = primaryKey3,
              .PropertyName = propertyName,
              .Action = action,
              .DocumentContainerPrimaryKeyName = documentContainerPrimaryKeyName}).SaveCreated(sqlConn, sqlTrans)
  End Function

  ''' <summary>
  ''' Reads the whole log oldest first by SyncLogID, with every column filled. This is the list
  ''' PrepareLogEntriesForUpSync expects.
  ''' </summary>
  Public Shared Function Load(sqlConn As SqlClient.SqlConnection) As List(Of SyncLogEntry)
    Dim sb As New System.Text.StringBuilder(256)
    sb.AppendLine("SELECT SyncLogID, TableName, ID, ID2, PropertyName, SyncAction, DocumentContainerPrimaryKeyName, ID3")
    sb.AppendLine("FROM   SyncLog ")
    sb.AppendLine("ORDER  BY SyncLogID")
    Using cmd As New SqlClient.SqlCommand(sb.ToString(), sqlConn)
      Return ExecuteLoadCommand(cmd)
    End Using
  End Function

  ''' <summary>
  ''' Column ordinals are looked up once, before the row loop. A result with no rows returns an
  ''' empty list, never Nothing.
  ''' </summary>
  Private Shared Function ExecuteLoadCommand(sqlCommand As SqlClient.SqlCommand) As List(Of SyncLogEntry)
    Dim entries As New List(Of SyncLogEntry)
    Using reader As SqlClient.SqlDataReader = sqlCommand.ExecuteReader()
      If reader.HasRows Then
        Dim syncLogIDOrdinal As Integer = reader.GetOrdinal("SyncLogID")
        Dim tableNameOrdinal As Integer = reader.GetOrdinal("TableName")
        Dim idOrdinal As Integer = reader.GetOrdinal("ID")
        Dim id2Ordinal As Integer = reader.GetOrdinal("ID2")
        Dim id3Ordinal As Integer = reader.GetOrdinal("ID3")
        Dim propertyNameOrdinal As Integer = reader.GetOrdinal("PropertyName")
        Dim syncActionOrdinal As Integer = reader.GetOrdinal("SyncAction")
        Dim documentContainerPrimaryKeyNameOrdinal As Integer = reader.GetOrdinal("DocumentContainerPrimaryKeyName")

        While reader.Read()
          Dim entry As New SyncLogEntry()
          entry.SyncLogID = reader.GetInt32(syncLogIDOrdinal)
          entry.TableName = reader.GetString(tableNameOrdinal)
          entry.ID = reader.GetGuid(idOrdinal)
          ' ID2, ID3, PropertyName and DocumentContainerPrimaryKeyName may be NULL in the table.
          ' The nullable readers turn NULL into Nothing instead of throwing.
          entry.ID2 = reader.GetNullableGuid(id2Ordinal)
          entry.ID3 = reader.GetNullableGuid(id3Ordinal)
          entry.PropertyName = reader.GetString(propertyNameOrdinal, Nothing)
          ' Decodes the single-character codes written through GetActionChar. Any other code
          ' leaves Action at its default, Insert.
          Select Case reader.GetString(syncActionOrdinal)
            Case "I"
              entry.Action = ActionEnum.Insert
            Case "U"
              entry.Action = ActionEnum.Update
            Case "D"
              entry.Action = ActionEnum.Delete
          End Select
          entry.DocumentContainerPrimaryKeyName = reader.GetString(documentContainerPrimaryKeyNameOrdinal, Nothing)
          entries.Add(entry)
        End While
      End If
    End Using
    Return entries
  End Function

  ''' <summary>
  ''' Wraps a log entry so that SequencedList can reorder and number it without changing
  ''' SyncLogEntry. The entry itself is held by reference.
  ''' </summary>
  Private Class SequencedSyncLogEntry
    Implements ISequencedItem, IAlias

    Private _SourceSyncLogEntry As SyncLogEntry

    Public Sub New(sourceEntry As SyncLogEntry)
      _SourceSyncLogEntry = sourceEntry
    End Sub

    Public ReadOnly Property SourceSyncLogEntry As SyncLogEntry
      Get
        Return _SourceSyncLogEntry
      End Get
    End Property

    Public Property Sequence As Integer Implements ISequencedItem.Sequence

    ''' <summary>
    ''' Returning True asks the list to renumber whenever an item is inserted, such as the inserts
    ''' at index 0 during preparation.
    ''' </summary>
    Public Function ShouldResequenceAfterInsert() As Boolean Implements ISequencedItem.ShouldResequenceAfterInsert
      Return True
    End Function

    Public Function GetAlias() As String Implements IAlias.GetAlias
      Return SourceSyncLogEntry.GetAlias()
    End Function
  End Class

  ''' <summary>
  ''' Implemented by entities that the plain Insert overloads can log directly, with their Guid key
  ''' as ID and this table name as TableName.
  ''' </summary>
  Public Interface IOfflineSynchronisable
    Inherits IPrimaryKey(Of Guid)
    ReadOnly Property OfflineSyncTableName As String
  End Interface

  ' Note: made to be public so unit tests have access to it
  Public Class SyncLogEntry
    Inherits BusinessEntityBase

    ''' <summary>
    ''' The table that SaveCreated checks, deletes from and inserts into.
    ''' </summary>
    Public Const SYNC_LOG_DATABASE_TABLE As String = "SyncLog"

    ' ------------------------------------------------------
    ' Properties
    ' ------------------------------------------------------

#Region "Property Descriptors"

    ''' <summary>
    ''' The descriptors supply column names, SQL types and sizes, both for SaveCreated's parameters
    ''' and columns and for the loader below.
    ''' </summary>
    Public Shared ReadOnly SyncLogIDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(x As SyncLogEntry) x.SyncLogID)
    Public Shared ReadOnly TableNameDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(x As SyncLogEntry) x.TableName)
    Public Shared ReadOnly IDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(x As SyncLogEntry) x.ID)
    Public Shared ReadOnly ID2Descriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(x As SyncLogEntry) x.ID2)
    Public Shared ReadOnly ID3Descriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(x As SyncLogEntry) x.ID3)
    Public Shared ReadOnly PropertyNameDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(x As SyncLogEntry) x.PropertyName)
    Public Shared ReadOnly ActionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(x As SyncLogEntry) x.Action)
    Public Shared ReadOnly DocumentContainerPrimaryKeyNameDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(x As SyncLogEntry) x.DocumentContainerPrimaryKeyName)

#End Region

    ' Constructors 
    ' -----------------------
    Public Sub New()
      ' Starting TableName as an empty string keeps GetAlias and the TableName parameter from
      ' being Nothing on a fresh entry.
      Me.TableName = String.Empty
    End Sub

    Public Overrides Function GetAlias() As String
      Return "Table Name: " & Me.TableName & " Action: " & Me.Action.ToString() & " Property Name: " & Me.PropertyName
    End Function


    '  Properties
    '  -----------------------
    <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
    Public Property SyncLogID As Integer

    ''' <summary>
    ''' Database table affected
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.VarChar, MaxLength:=100)>
    Public Property TableName As String

    ''' <summary>
    ''' The ID affected -  ID of the table
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
    Public Property ID As Guid

    ''' <summary>
    ''' The ID affected - ID of the parent of the table for a parent child relationship with the ID property
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, IsNullable:=True)>
    Public Property ID2 As Guid?

    ''' <summary>
    ''' Used for multi-key structures
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, IsNullable:=True)>
    Public Property ID3 As Guid?

    ''' <summary>
    ''' If null then entire table affected
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.VarChar, MaxLength:=50, IsNullable:=True)>
    Public Property PropertyName As String

    ''' <summary>
    ''' Stored in the SyncAction column as one character ('I', 'U' or 'D'), not as the enum's
    ''' integer value.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.Char, DatabaseColumnName:="SyncAction", MaxLength:=1)>
    Public Property Action As OfflineSyncLog.ActionEnum

    <BusinessEntityPropertyDescriptor(SqlDbType.VarChar, MaxLength:=50, IsNullable:=True)>
    Public Property DocumentContainerPrimaryKeyName As String

    ''' <summary>
    ''' Produces the character codes that ExecuteLoadCommand decodes. It reads the entry's own
    ''' Action and throws for any value outside the three defined ones.
    ''' </summary>
    Private Function GetActionChar(action As ActionEnum) As Char
      If Me.Action = ActionEnum.Update Then
        Return "U"c
      ElseIf Me.Action = ActionEnum.Insert Then
        Return "I"c
      ElseIf Me.Action = ActionEnum.Delete Then
        Return "D"c
      Else
        Throw New ArgumentException("Action is not in a valid state.", "action")
      End If
    End Function


    ''' <summary>
    ''' Only SyncLogID is registered with the loader here. OfflineSyncLog.Load is the reader that
    ''' fills every column.
    ''' </summary>
    Public Shared Function Load(sqlConn As SqlClient.SqlConnection, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As List(Of SyncLogEntry)
      Dim loader = New NewOnSiteSqlLoadBuilder(Of SyncLogEntry) With
           {
             .BusinessEntityConstructorFunction = Function() New SyncLogEntry(),
             .SqlTable = "SyncLog"}
      ' The setter copies the value read from the database into the new entry's SyncLogID.
      loader.AddColumn(SyncLogIDDescriptor, Sub(s As SyncLogEntry, ValueFromDatabase As Integer) s.SyncLogID = ValueFromDatabase)
      loader.Load(sqlConn, sqlTrans)
      Return loader.LoadedItems
    End Function

    ''' <summary>
    ''' Writes this entry unless an earlier row with the same keys already covers it. Insert and
    ''' Delete also remove earlier rows for those keys. Returns the rows written, or 0 when the
    ''' entry is not in EntryCreated state or is merged into existing rows.
    ''' </summary>
    Friend Function SaveCreated(sqlConn As SqlClient.SqlConnection, sqlTrans As SqlClient.SqlTransaction) As Integer
      Dim affectedRows As Integer = 0
      ' Entries in any other persistence state are never written.
      If Me.PersistenceState = IPersistenceState.PersistenceStateEnum.EntryCreated Then
        Dim createEntry As Boolean = False
        Dim sb As New System.Text.StringBuilder(256)
        ' We cannot save a single entry more than once per sync so we need to check whether we have already synced this one before so we can update it if need be, or not save it at all.

        sb.Append("SELECT CASE").AppendLine()
        sb.Append("    WHEN NOT EXISTS(SELECT NULL FROM ").AppendLine(SYNC_LOG_DATABASE_TABLE)
        sb.Append("                        WHERE TableName = @TableName AND ID = @ID ")
        ' ID2 and ID3 filters are added only when this entry has them. An entry without ID2
        ' therefore matches existing rows with any ID2.
        If Me.ID2.HasValue Then
          sb.Append("AND ID2 = @ID2 ")
        End If
        If Me.ID3.HasValue Then
          sb.Append("AND ID3 = @ID3 ")
        End If
        ' The batch's first result is 1 when the entry should be written and 0 when an existing
        ' row already covers it. The added condition depends on the action.
        If Me.Action = ActionEnum.Update Then
          ' An update is skipped if a row with the same keys is an insert or delete, or is an
          ' update of the same column. Example: a logged Status update blocks another Status
          ' update but not a Name update.
          sb.Append("AND (SyncAction != 'U' OR PropertyName = @PropertyName)")
        ElseIf Me.Action = ActionEnum.Insert Then
          ' This condition never matches, so NOT EXISTS is always true and an insert is always
          ' written after the cleanup below.
          sb.Append("AND 1 = 0")
        ElseIf Me.Action = ActionEnum.Delete Then
          ' If Me.Action is delete then check if we have already inserted this one so we delete that record.
          sb.Append("AND SyncAction = 'I'")
        End If
        sb.AppendLine(")")
        sb.AppendLine("    THEN 1")
        sb.AppendLine("    ELSE 0")
        sb.AppendLine("END")
        ' The DELETE runs after the check in the same batch and clears every row for these keys.
        ' An insert then replaces earlier entries. A delete that follows a logged insert leaves no
        ' rows, because the check returned 0; otherwise it replaces earlier updates with a single
        ' delete.
        If Me.Action = ActionEnum.Insert Or Me.Action = ActionEnum.Delete Then
          sb.Append(";").AppendLine()
          sb.Append("DELETE FROM ").AppendLine(SYNC_LOG_DATABASE_TABLE)
          sb.Append("WHERE TableName = @TableName AND ID = @ID ").AppendLine()
          If Me.ID2.HasValue Then
            sb.AppendLine("AND ID2 = @ID2 ")
          End If
          If Me.ID3.HasValue Then
            sb.AppendLine("AND ID3 = @ID3 ")
          End If
        End If

        ' All five parameters are added whatever the action, even those that the generated SQL
        ' does not use.
        Using cmd = New SqlClient.SqlCommand(sb.ToString(), sqlConn, sqlTrans)

          cmd.Parameters.AddDescriptor(TableNameDescriptor).Value = TableName
          cmd.Parameters.AddDescriptor(IDDescriptor).Value = ID
          cmd.Parameters.AddDescriptor(ID2Descriptor).Value = DBNullGuid(Me.ID2)
          cmd.Parameters.AddDescriptor(ID3Descriptor).Value = DBNullGuid(Me.ID3)
          cmd.Parameters.AddDescriptor(PropertyNameDescriptor).Value = DBNullString(Me.PropertyName)

          'check action
          createEntry = CBool(cmd.ExecuteScalar())
        End Using

        ' Only when the check returned 1 is the row inserted, with the action stored through
        ' GetActionChar.
        If createEntry Then
          Dim builder As SqlBuilder = New OnSiteSaveCreatedSqlBuilder(Me)
          builder.AddColumn(TableNameDescriptor, Me.TableName)
          builder.AddColumn(IDDescriptor, Me.ID)
          builder.AddColumn(ID2Descriptor, Me.ID2)
          builder.AddColumn(ID3Descriptor, Me.ID3)
          builder.AddColumn(PropertyNameDescriptor, Me.PropertyName)
          builder.AddColumn(ActionDescriptor, GetActionChar(Me.Action))
          builder.AddColumn(DocumentContainerPrimaryKeyNameDescriptor, Me.DocumentContainerPrimaryKeyName)

          affectedRows = builder.UpdateDatabase(SYNC_LOG_DATABASE_TABLE, sqlConn, sqlTrans)
        End If
      End If
      Return affectedRows
    End Function

  End Class

  ''' <summary>
  ''' The numbers are used only in memory. The database keeps the character codes from
  ''' GetActionChar.
  ''' </summary>
  Public Enum ActionEnum As Integer
    Insert = 0
    Update = 1
    Delete = 2
  End Enum

End Class
