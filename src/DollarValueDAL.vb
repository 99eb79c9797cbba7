' Loads and saves the DollarValue lines of jobs and workflow templates in SQL Server, splitting
' each set into an expense and an income collection by the ValueCategory column. Job lines are
' handled incrementally: loaded rows keep their JobDollarValueID and start UnChanged, and
' SaveAllJobDollarValues inserts, updates or deletes each item by its ObjectState before resetting
' every item to UnChanged. Template saving instead deletes all rows for the template and reinserts
' both collections. Both save methods run inside a caller-supplied transaction. Template loading
' and DeleteJobDollarValue open their own connections.
Imports System.Data.SqlClient
Imports FenvoRix.Foundation

Public Class DollarValueDAL

    ''' <summary>
    ''' Fills both ByRef collections from dbo.JobDollarValue for one job, in Sequence order. Called
    ''' without a connection, it opens one and calls itself with it, so the read below runs only in
    ''' that inner call. When a connection is given, any transaction passed with it is attached to
    ''' the command.
    ''' </summary>
    Public Shared Sub GetAllJobDollarValues(ByVal __Job As Job, ByRef __ExpenseDollarValues As DollarValueCollection, ByRef __IncomeDollarValues As DollarValueCollection, Optional ByVal sqlConn As SqlConnection = Nothing, Optional ByVal sqlTrans As SqlTransaction = Nothing)

        If sqlConn Is Nothing Then
            Using cn = OnSiteBusinessEntityBase.Connectivity.GetSqlConnection
                cn.Open()

                GetAllJobDollarValues(__Job, __ExpenseDollarValues, __IncomeDollarValues, cn)
            End Using
            ' Without this Return, the code below would run a second time with no connection and
            ' fail.
            Return
        End If

        ' The caller's variables are replaced, not appended to; if a later row throws, they
        ' already hold the rows read so far.
        __ExpenseDollarValues = New DollarValueCollection
        __IncomeDollarValues = New DollarValueCollection

        ' Rows arrive sorted by Sequence, so each collection's list order matches its Sequence
        ' values.
        Dim sql As String = "SELECT JobID, " _
                          & "ValueCategory, " _
                          & "Sequence, " _
                          & "EstimatedAmount, " _
                          & "ActualAmount, " _
                          & "Description, " _
                          & "ActivityID, " _
                          & "JobDollarValueID " _
                          & "FROM   dbo.JobDollarValue " _
                          & "WHERE  JobID = @JobID " _
                          & "Order By Sequence Asc"

        ' When a transaction is passed, the read sees that transaction's own uncommitted writes.
        Using comm As SqlCommand = New SqlCommand(sql, sqlConn, sqlTrans)

            comm.Parameters.Add("@JobID", SqlDbType.UniqueIdentifier).Value = __Job.JobID

            Using reader As SqlDataReader = comm.ExecuteReader()

                ' Ordinals are looked up once so that the loop reads columns by position.
                Dim ordJobID As Integer = reader.GetOrdinal("JobID")
                Dim ordValueCategory As Integer = reader.GetOrdinal("ValueCategory")
                Dim ordSequence As Integer = reader.GetOrdinal("Sequence")
                Dim ordEstimatedAmount As Integer = reader.GetOrdinal("EstimatedAmount")
                Dim ordActualAmount As Integer = reader.GetOrdinal("ActualAmount")
                Dim ordDescription As Integer = reader.GetOrdinal("Description")
                Dim ordActivityID As Integer = reader.GetOrdinal("ActivityID")
                Dim ordDollarValueID As Integer = reader.GetOrdinal("JobDollarValueID")

                While reader.Read

                    Dim dv As DollarValue

                    With reader

                        Dim description As String
                        ' A NULL description becomes String.Empty, so Description is never Nothing
                        ' for a loaded row.
                        If .IsDBNull(ordDescription) Then
                            description = String.Empty
                        Else
                            description = .GetString(ordDescription)
                        End If

                        ' Both constructors keep the stored JobDollarValueID and set UnChanged; a
                        ' NULL ActivityID leaves ActivityID as Guid.Empty.
                        If .IsDBNull(ordActivityID) Then
                            dv = New DollarValue(.GetInt32(ordSequence), _
                                                 .GetDecimal(ordEstimatedAmount), _
                                                 .GetDecimal(ordActualAmount), _
                                                 .GetGuid(ordDollarValueID), _
                                                 description)
                        Else
                            dv = New DollarValue(.GetInt32(ordSequence), _
                                                  .GetDecimal(ordEstimatedAmount), _
                                                  .GetDecimal(ordActualAmount), _
                                                  description, _
                                                  .GetGuid(ordDollarValueID), _
                                                  .GetGuid(ordActivityID))
                        End If

                        ' Category 0 goes to the expense collection and 1 to income; any other
                        ' code throws and stops the load partway through.
                        Select Case reader.GetInt32(ordValueCategory)
                            Case DollarValue.e_ValueCategory.Expense
                                __ExpenseDollarValues.Add(dv)

                            Case DollarValue.e_ValueCategory.Income
                                __IncomeDollarValues.Add(dv)

                            Case Else
                                Throw New ArgumentOutOfRangeException("DollarValue.ValueCategory")
                        End Select
                    End With

                End While

            End Using

        End Using
    End Sub

    ''' <summary>
    ''' Loads template lines on its own connection with no transaction. The query selects no row
    ''' key, so the constructors below give each item a new DollarValueID and the Added state, and
    ''' every call returns fresh objects with fresh keys.
    ''' </summary>
    Public Shared Sub GetAllWorkflowTemplateDollarValues(ByVal __WorkflowTemplate As WorkflowTemplate, _
                                                         ByRef __ExpenseDollarValues As DollarValueCollection, _
                                                         ByRef __IncomeDollarValues As DollarValueCollection)

        __ExpenseDollarValues = New DollarValueCollection
        __IncomeDollarValues = New DollarValueCollection

        Dim sql As String = "SELECT WorkflowTemplateID, " _
                          & "ValueCategory, " _
                          & "Sequence, " _
                          & "EstimatedAmount, " _
                          & "ActualAmount, " _
                          & "Description, " _
                          & "ActivityID " _
                          & "FROM   dbo.WorkflowTemplateDollarValue " _
                          & "WHERE  WorkflowTemplateID = @WorkflowTemplateID " _
                          & "Order By Sequence Asc"

        Using cn As SqlConnection = OnSiteBusinessEntityBase.Connectivity.GetSqlConnection
            Using comm As SqlCommand = New SqlCommand
                comm.Connection = cn
                comm.CommandText = sql

                comm.Parameters.Add("@WorkflowTemplateID", SqlDbType.UniqueIdentifier).Value = __WorkflowTemplate.WorkflowTemplateID

                ' The connection opens only after the command is built; the Using blocks close it
                ' even if reading throws.
                comm.Connection.Open()

                Using reader As SqlDataReader = comm.ExecuteReader()

                    Dim ordJobID As Integer = reader.GetOrdinal("WorkflowTemplateID")
                    Dim ordValueCategory As Integer = reader.GetOrdinal("ValueCategory")
                    Dim ordSequence As Integer = reader.GetOrdinal("Sequence")
                    Dim ordEstimatedAmount As Integer = reader.GetOrdinal("EstimatedAmount")
                    Dim ordActualAmount As Integer = reader.GetOrdinal("ActualAmount")
                    Dim ordDescription As Integer = reader.GetOrdinal("Description")
                    Dim ordActivityID As Integer = reader.GetOrdinal("ActivityID")

                    While reader.Read

                        Dim dv As DollarValue

                        With reader

                            Dim description As String
                            If .IsDBNull(ordDescription) Then
                                description = String.Empty
                            Else
                                description = .GetString(ordDescription)
                            End If

                            ' Same NULL handling as the job loader: a missing ActivityID leaves
                            ' ActivityID as Guid.Empty.
                            If .IsDBNull(ordActivityID) Then
                                dv = New DollarValue(.GetInt32(ordSequence), _
                                                     .GetDecimal(ordEstimatedAmount), _
                                                     .GetDecimal(ordActualAmount), _
                                                     description)
                            Else
                                dv = New DollarValue(.GetInt32(ordSequence), _
                                                     .GetDecimal(ordEstimatedAmount), _
                                                     .GetDecimal(ordActualAmount), _
                                                     description, _
                                                     .GetGuid(ordActivityID))
                            End If

                            ' Same category split as the job loader; an unknown code throws.
                            Select Case reader.GetInt32(ordValueCategory)
                                Case DollarValue.e_ValueCategory.Expense
                                    __ExpenseDollarValues.Add(dv)

                                Case DollarValue.e_ValueCategory.Income
                                    __IncomeDollarValues.Add(dv)

                                Case Else
                                    Throw New ArgumentOutOfRangeException("DollarValue.ValueCategoty")
                            End Select
                        End With

                    End While

                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Replaces every stored line of a template with the two collections, inside the caller's
    ''' transaction. Item ObjectState is neither consulted nor reset here. Any exception is caught
    ''' and reported only as False, which leaves the transaction open with whatever statements
    ''' already ran, so the caller decides whether to roll back.
    ''' </summary>
    Public Shared Function SaveAllWorkflowTemplateDollarValues(ByVal __WorkflowTemplate As WorkflowTemplate, _
                                                               ByVal __ExpenseDollarValues As DollarValueCollection, _
                                                               ByVal __IncomeDollarValues As DollarValueCollection, _
                                                               ByVal __Transaction As SqlTransaction) As Boolean
        Try

            'Delete all dollar values from the database for this workflow template
            Dim sqlDelete As String = "DELETE FROM WorkflowTemplateDollarValue " _
                               & "WHERE WorkflowTemplateID = @WorkflowTemplateID"

            ' Deleting first means the inserts below rebuild the full set rather than add to it;
            ' with both collections empty, the template ends with no lines.
            Using comm As SqlCommand = New SqlCommand(sqlDelete, __Transaction.Connection, __Transaction)
                comm.Parameters.Add("@WorkflowTemplateID", SqlDbType.UniqueIdentifier).Value = __WorkflowTemplate.WorkflowTemplateID
                comm.ExecuteNonQuery()
            End Using

            'Insert all current dollar values for this workflow template
            Dim sqlInsert As String = "INSERT INTO  WorkflowTemplateDollarValue " _
                                    & "       (WorkflowTemplateID, " _
                                    & "ValueCategory, " _
                                    & "Sequence, " _
                                    & "EstimatedAmount, " _
                                    & "ActualAmount, " _
                                    & "Description, " _
                                    & "ActivityID) " _
                                    & "VALUES (@WorkflowTemplateID, " _
                                    & "@ValueCategory, " _
                                    & "@Sequence, " _
                                    & "@EstimatedAmount, " _
                                    & "@ActualAmount, " _
                                    & "@Description, " _
                                    & "@ActivityID)"

            Using comm As SqlCommand = New SqlCommand(sqlInsert, __Transaction.Connection, __Transaction)

                Dim paramWorkflowTemplateID As SqlParameter = comm.Parameters.Add("@WorkflowTemplateID", SqlDbType.UniqueIdentifier)
                Dim paramValueCategory As SqlParameter = comm.Parameters.Add("@ValueCategory", SqlDbType.Int)
                Dim paramSequence As SqlParameter = comm.Parameters.Add("@Sequence", SqlDbType.Int)
                Dim paramEstimatedAmount As SqlParameter = comm.Parameters.Add("@EstimatedAmount", SqlDbType.Money)
                Dim paramActualAmount As SqlParameter = comm.Parameters.Add("@ActualAmount", SqlDbType.Money)
                Dim paramDescription As SqlParameter = comm.Parameters.Add("@Description", SqlDbType.VarChar, 200)
                Dim paramActivityID As SqlParameter = comm.Parameters.Add("@ActivityID", SqlDbType.UniqueIdentifier)

                ' One prepared INSERT is reused for every item, and only the parameter values
                ' change between executions.
                comm.Prepare()

                For Each dv As DollarValue In __ExpenseDollarValues
                    paramWorkflowTemplateID.Value = __WorkflowTemplate.WorkflowTemplateID
                    ' The stored category comes from which collection holds the item: 0 here for
                    ' expense and 1 in the income loop below.
                    paramValueCategory.Value = CInt(DollarValue.e_ValueCategory.Expense)
                    paramSequence.Value = dv.Sequence
                    paramEstimatedAmount.Value = dv.EstimatedAmount
                    paramActualAmount.Value = dv.ActualAmount
                    paramDescription.Value = DBNullString(dv.Description)
                    paramActivityID.Value = DBNullGuid(dv.ActivityID)
                    comm.ExecuteNonQuery()
                Next

                For Each dv As DollarValue In __IncomeDollarValues
                    paramWorkflowTemplateID.Value = __WorkflowTemplate.WorkflowTemplateID
                    paramValueCategory.Value = CInt(DollarValue.e_ValueCategory.Income)
                    paramSequence.Value = dv.Sequence
                    paramEstimatedAmount.Value = dv.EstimatedAmount
                    paramActualAmount.Value = dv.ActualAmount
                    paramDescription.Value = DBNullString(dv.Description)
                    paramActivityID.Value = DBNullGuid(dv.ActivityID)
                    comm.ExecuteNonQuery()
                Next
            End Using

            ' Reached only if the delete and every insert completed.
            Return True

        Catch ex As Exception

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the pending changes of a job's lines in the caller's transaction, choosing per item
    ''' by ObjectState: Added inserts, Modified updates and adds an OfflineSyncLog entry,
    ''' ToBeRemoved deletes, and any other state writes nothing. Returns the rows affected by those
    ''' statements plus whatever OfflineSyncLog.Insert returns.
    ''' </summary>
    Public Shared Function SaveAllJobDollarValues(ByVal job As Job, ByVal expenseDollarValues As DollarValueCollection, ByVal incomeDollarValues As DollarValueCollection, ByVal transaction As SqlTransaction) As Integer
        Dim affecedRows As Integer = 0

        Dim sqlInsertCommand As String = "INSERT INTO  JobDollarValue " _
                                       & "       (JobID, " _
                                       & "ValueCategory, " _
                                       & "Sequence, " _
                                       & "EstimatedAmount, " _
                                       & "ActualAmount, " _
                                       & "Description, " _
                                       & "ActivityID, " _
                                       & "JobDollarValueID) " _
                                       & "VALUES (@JobID, " _
                                       & "@ValueCategory, " _
                                       & "@Sequence, " _
                                       & "@EstimatedAmount, " _
                                       & "@ActualAmount, " _
                                       & "@Description, " _
                                       & "@ActivityID, " _
                                       & "@JobDollarValueID)"

        ' The update writes only Sequence, the amounts and Description, so ValueCategory and
        ' ActivityID keep their inserted values even if the item later moves to the other
        ' collection or changes activity.
        Dim sqlUpdateCommand As String = "UPDATE  JobDollarValue " _
                                       & "SET     Sequence = @Sequence, " _
                                       & "EstimatedAmount = @EstimatedAmount, " _
                                       & " ActualAmount = @ActualAmount, " _
                                       & "Description = @Description " _
                                       & "WHERE   JobDollarValueID = @JobDollarValueID"


        Dim sqlDeleteCommand As String = "DELETE FROM JobDollarValue " _
                                       & "WHERE JobDollarValueID = @JobDollarValueID"

        ' The three commands share the caller's connection and transaction; they are built once
        ' and reused with new parameter values for each item.
        Using insertCommand As SqlCommand = New SqlCommand(sqlInsertCommand, transaction.Connection, transaction)
            Using updateCommand As SqlCommand = New SqlCommand(sqlUpdateCommand, transaction.Connection, transaction)
                Using deleteCommand As SqlCommand = New SqlCommand(sqlDeleteCommand, transaction.Connection, transaction)

                    ' Despite the paramCommon prefix, these parameters belong to the insert
                    ' command only; the update and delete commands have their own.
                    Dim paramCommon_JobID As SqlParameter = insertCommand.Parameters.Add("@JobID", SqlDbType.UniqueIdentifier)
                    Dim paramCommon_ValueCategory As SqlParameter = insertCommand.Parameters.Add("@ValueCategory", SqlDbType.Int)
                    Dim paramCommon_Sequence As SqlParameter = insertCommand.Parameters.Add("@Sequence", SqlDbType.Int)
                    Dim paramCommon_EstimatedAmount As SqlParameter = insertCommand.Parameters.Add("@EstimatedAmount", SqlDbType.Money)
                    Dim paramCommon_ActualAmount As SqlParameter = insertCommand.Parameters.Add("@ActualAmount", SqlDbType.Money)
                    Dim paramCommon_Description As SqlParameter = insertCommand.Parameters.Add("@Description", SqlDbType.VarChar, 200)
                    Dim paramCommon_DollarValueID As SqlParameter = insertCommand.Parameters.Add("@JobDollarValueID", SqlDbType.UniqueIdentifier)
                    Dim paramCommon_ActivityID As SqlParameter = insertCommand.Parameters.Add("@ActivityID", SqlDbType.UniqueIdentifier)

                    Dim paramUpdateSequence As SqlParameter = updateCommand.Parameters.Add("@Sequence", SqlDbType.Int)
                    Dim paramUpdateEstimatedAmount As SqlParameter = updateCommand.Parameters.Add("@EstimatedAmount", SqlDbType.Money)
                    Dim paramUpdateActualAmount As SqlParameter = updateCommand.Parameters.Add("@ActualAmount", SqlDbType.Money)
                    Dim paramUpdateDescription As SqlParameter = updateCommand.Parameters.Add("@Description", SqlDbType.VarChar, 200)
                    Dim paramUpdateDollarValueID As SqlParameter = updateCommand.Parameters.Add("@JobDollarValueID", SqlDbType.UniqueIdentifier)

                    Dim paramDeleteDollarValueID As SqlParameter = deleteCommand.Parameters.Add("@JobDollarValueID", SqlDbType.UniqueIdentifier)

                    For Each dv As DollarValue In expenseDollarValues

                        Select Case dv.ObjectState
                            Case DollarValue.ObjectStateEnum.Added
                                paramCommon_JobID.Value = job.JobID
                                ' Expense is stored as 0; the income loop below stores 1 with
                                ' otherwise identical code.
                                paramCommon_ValueCategory.Value = CInt(DollarValue.e_ValueCategory.Expense)
                                paramCommon_Sequence.Value = dv.Sequence
                                paramCommon_EstimatedAmount.Value = dv.EstimatedAmount
                                paramCommon_ActualAmount.Value = dv.ActualAmount
                                ' On insert, Description and ActivityID pass through DBNullString
                                ' and DBNullGuid, while the update path sends Description
                                ' directly.
                                paramCommon_Description.Value = DBNullString(dv.Description)
                                paramCommon_ActivityID.Value = DBNullGuid(dv.ActivityID)
                                ' The insert uses the object's own key, so the in-memory
                                ' DollarValueID and the row's JobDollarValueID agree and later
                                ' updates and deletes find the row.
                                paramCommon_DollarValueID.Value = dv.DollarValueID
                                affecedRows += insertCommand.ExecuteNonQuery()

                            Case DollarValue.ObjectStateEnum.Modified
                                paramUpdateSequence.Value = dv.Sequence
                                paramUpdateEstimatedAmount.Value = dv.EstimatedAmount
                                paramUpdateActualAmount.Value = dv.ActualAmount
                                paramUpdateDescription.Value = dv.Description
                                paramUpdateDollarValueID.Value = dv.DollarValueID
                                ' A sync log entry is written only on this update path; inserts
                                ' and deletes add none here.
                                affecedRows += updateCommand.ExecuteNonQuery()

                                'log the change to the dollar value for synchronization
                                affecedRows += OfflineSyncLog.Insert(dv,
                                                                     OfflineSyncLog.ActionEnum.Update,
                                                                     transaction.Connection,
                                                                     transaction)

                            Case DollarValue.ObjectStateEnum.ToBeRemoved
                                paramDeleteDollarValueID.Value = dv.DollarValueID
                                ' A delete that matches no row adds 0 to the count and raises no
                                ' error.
                                affecedRows += deleteCommand.ExecuteNonQuery()
                        End Select

                    Next

                    For Each dv As DollarValue In incomeDollarValues
                        Select Case dv.ObjectState
                            Case DollarValue.ObjectStateEnum.Added
                                paramCommon_JobID.Value = job.JobID
                                paramCommon_ValueCategory.Value = CInt(DollarValue.e_ValueCategory.Income)
                                paramCommon_Sequence.Value = dv.Sequence
                                paramCommon_EstimatedAmount.Value = dv.EstimatedAmount
                                paramCommon_ActualAmount.Value = dv.ActualAmount
                                paramCommon_Description.Value = DBNullString(dv.Description)
                                paramCommon_ActivityID.Value = DBNullGuid(dv.ActivityID)
                                paramCommon_DollarValueID.Value = dv.DollarValueID
                                affecedRows += insertCommand.ExecuteNonQuery()

                            Case DollarValue.ObjectStateEnum.Modified
                                paramUpdateSequence.Value = dv.Sequence
                                paramUpdateEstimatedAmount.Value = dv.EstimatedAmount
                                paramUpdateActualAmount.Value = dv.ActualAmount
                                paramUpdateDescription.Value = dv.Description
                                paramUpdateDollarValueID.Value = dv.DollarValueID
                                affecedRows += updateCommand.ExecuteNonQuery()

                                'log the change to the dollar value for synchronization
                                affecedRows += OfflineSyncLog.Insert(dv,
                                                                     OfflineSyncLog.ActionEnum.Update,
                                                                     transaction.Connection,
                                                                     transaction)

                            Case DollarValue.ObjectStateEnum.ToBeRemoved
                                paramDeleteDollarValueID.Value = dv.DollarValueID
                                affecedRows += deleteCommand.ExecuteNonQuery()
                        End Select

                    Next
                End Using
            End Using
        End Using

        ' Reset only once every statement has run, so a second save with no edits writes
        ' nothing.
        For Each dv As DollarValue In expenseDollarValues
            ' An exception above skips this loop and leaves every state as it was, so a repeated
            ' save sends the same statements. Deleted items stay in their collection, now marked
            ' UnChanged.
            dv.ObjectState = DollarValue.ObjectStateEnum.UnChanged
        Next
        For Each dv As DollarValue In incomeDollarValues
            dv.ObjectState = DollarValue.ObjectStateEnum.UnChanged
        Next

        ' Example: one added expense line and one edited income line give 1 + 1, plus the value
        ' OfflineSyncLog.Insert returned.
        Return affecedRows
    End Function

    ''' <summary>
    ''' Deletes one job line by its key on a new connection of its own, so the delete commits at
    ''' once and is not part of any save transaction. Returns the rows deleted: 1 for a stored line,
    ''' 0 when no row has that key. DollarValueCollection.RemoveItem calls it on every removal.
    ''' </summary>
    Public Shared Function DeleteJobDollarValue(ByVal __DollarValue As DollarValue) As Integer
        Dim affectedRows As Integer = 0

        Dim sql As String = "DELETE FROM JobDollarValue " _
                          & "WHERE JobDollarValueID = @JobDollarValueID"

        Using cn As SqlConnection = OnSiteBusinessEntityBase.Connectivity.GetSqlConnection
            Using comm As SqlCommand = New SqlCommand(sql, cn)
                comm.Parameters.Add("@JobDollarValueID", SqlDbType.UniqueIdentifier).Value = __DollarValue.DollarValueID
                cn.Open()
                affectedRows = comm.ExecuteNonQuery
            End Using
        End Using

        Return affectedRows
    End Function

End Class
