''' <summary>
''' Records changed rows in a GatewayQueue table, each with its key, its table name and an insert,
''' update or delete action, and later moves those rows from the offline database to the online one.
''' Both methods do nothing unless the gateway synchronisation option is set. InsertIntoQueue writes
''' inside the caller's transaction. SyncQueueToOnlineServer reads every offline queue row, inserts
''' each one into the online queue under the online transaction, and then deletes the copied rows
''' from the offline queue by ID.
''' </summary>
Public Class GatewayQueue

#Region " Constants "
  ' Static Queries 
  Private Const READ_GATEWAY_QUEUE_QUERY As String = "SELECT ReferenceID, TableName, QueryAction, GatewayQueueID FROM GatewayQueue"
  Private Const INSERT_GATEWAY_QUEUE_QUERY As String = "INSERT INTO GatewayQueue (ReferenceID, TableName, QueryAction) VALUES (@ReferenceID, @TableName, @QueryAction)"
#End Region

#Region "Methods"
  Public Shared Sub InsertIntoQueue(primaryKey As Guid, tableName As String, queryAction As QueryActionEnum, transaction As SqlClient.SqlTransaction)
    If OnSiteBusinessEntityBase.Options().SynchronisedWithBusinessCraftGateway Then
      ' The command runs on the transaction's own connection, so the queue row commits or rolls
      ' back with the caller's data change.
      Using command = New SqlClient.SqlCommand(INSERT_GATEWAY_QUEUE_QUERY, transaction.Connection, transaction)
        command.Parameters.Add("@ReferenceID", SqlDbType.UniqueIdentifier).Value = primaryKey
        command.Parameters.Add("@TableName", SqlDbType.VarChar, 50).Value = tableName
        ' The enum is stored as its integer, so a Delete is written as 2 and is read back by
        ' GetInt32 during sync.
        command.Parameters.Add("@QueryAction", SqlDbType.Int).Value = queryAction

        command.ExecuteNonQuery()
      End Using
    End If
  End Sub
  Public Shared Sub SyncQueueToOnlineServer(offlineConnection As SqlClient.SqlConnection, onlineTransaction As SqlClient.SqlTransaction)
    If OnSiteBusinessEntityBase.Options().SynchronisedWithBusinessCraftGateway Then
      ' IDs are gathered first because the offline connection is busy with the open reader while
      ' rows are copied, so the deletes must wait until the reader closes.
      Dim copiedQueueIds As New System.Collections.Generic.List(Of Object)
      ' VERIFY THAT THERE IS ACTUALLY ROWS IN THE QUEUE
      Using cmd As New SqlClient.SqlCommand(READ_GATEWAY_QUEUE_QUERY, offlineConnection)

        Using reader As SqlClient.SqlDataReader = cmd.ExecuteReader()

          ' When the queue is empty nothing is written online, and the delete below removes nothing.
          If reader.HasRows Then

            'READ FROM THE GATEWAYQUEUE TABLE IN THE OFFLINE DB AND WRITE THE VALUES TO THE ONLINE DB
            Dim primaryKeyOrdinal = reader.GetOrdinal("ReferenceID")
            Dim tableNameOrdinal = reader.GetOrdinal("TableName")
            Dim queryActionOrdinal = reader.GetOrdinal("QueryAction")
            Dim queueIdOrdinal = reader.GetOrdinal("GatewayQueueID")

            Using onlineCmd As New SqlClient.SqlCommand(INSERT_GATEWAY_QUEUE_QUERY, onlineTransaction.Connection, onlineTransaction)
              ' INSERT COMMAND
              onlineCmd.Parameters.Add("@ReferenceID", SqlDbType.UniqueIdentifier)
              onlineCmd.Parameters.Add("@TableName", SqlDbType.VarChar, 50)
              onlineCmd.Parameters.Add("@QueryAction", SqlDbType.Int)

              While reader.Read()
                onlineCmd.Parameters("@ReferenceID").Value = reader.GetGuid(primaryKeyOrdinal)
                onlineCmd.Parameters("@TableName").Value = reader.GetString(tableNameOrdinal)
                onlineCmd.Parameters("@QueryAction").Value = reader.GetInt32(queryActionOrdinal)

                onlineCmd.ExecuteNonQuery()
                ' Recorded only after the online insert succeeds; if the insert throws, the
                ' exception leaves the method and no offline row is deleted.
                copiedQueueIds.Add(reader.GetValue(queueIdOrdinal))
              End While
            End Using

          End If

        End Using
      End Using

      'CLEAR THE QUEUE
      For Each queueId In copiedQueueIds
        Using cmd As New SqlClient.SqlCommand("DELETE FROM GatewayQueue WHERE GatewayQueueID = @GatewayQueueID", offlineConnection)
          ' Runs after the reader is disposed, and removes only the rows copied online.
          cmd.Parameters.AddWithValue("@GatewayQueueID", queueId)
          cmd.ExecuteNonQuery()
        End Using
      Next
    End If
  End Sub

#End Region

#Region "Enums"
  Public Enum QueryActionEnum
    Update = 0
    Insert = 1
    Delete = 2
  End Enum
#End Region
End Class
