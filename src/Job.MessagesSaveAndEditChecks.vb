' Loads job messages and their recipients from data readers, and runs a job's save pipeline:
' deletion, entities the job refers to saved before it, child collections saved after it, and a
' gateway audit row after activity changes. The two loaders share dictionaries supplied by the
' caller. LoadJobMessages fills messageDictionary and queues service providers and parent messages
' it cannot resolve yet. LoadMessageRecipients then finds messages in that same dictionary, so it
' must run after LoadJobMessages. The remaining shared functions answer permission and state
' questions that decide whether editing actions are offered.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports FenvoRix.Foundation
Imports FenvoRix.Foundation.FoundationModule
Imports System.ComponentModel.DataAnnotations
Imports FenvoRix.OnSiteBusinessEntities.Inspections
Partial Public Class Job
    Inherits ProductionWorkflow(Of JobActivity)
    Implements IMessageContainer
    Implements OfflineSyncLog.IOfflineSynchronisable
    Implements ICustomControlValueContainer
    Implements IRootDocumentContainer

#Region "Standard Shared Defines"
    ''' <summary>
    ''' Reads one row per message and attaches each message to its job from jobDictionary; rows for
    ''' jobs not in the dictionary are skipped. A lookup that can't be resolved yet is not a
    ''' failure: missing service providers go into messagesNeedingServiceProviders and parent links
    ''' into messagesNeedingParents, for the caller to resolve once all messages exist. Returns 0 if
    ''' cancellation is requested during the read, otherwise the size of messageDictionary, which
    ''' includes any entries the caller had already put in it.
    ''' </summary>
    Private Shared Shadows Function LoadJobMessages(ByVal sqlReader As SqlClient.SqlDataReader,
                                                 ByVal jobDictionary As Dictionary(Of Guid, Job),
                                                 ByVal userDictionary As IDictionary(Of Guid, User),
                                                 ByVal serviceProviderDictionary As Dictionary(Of Guid, ServiceProvider),
                                                 ByVal messagesNeedingServiceProviders As List(Of KeyValuePair(Of Message, Guid)),
                                                 ByVal messageDictionary As Dictionary(Of Guid, Message),
                                                 ByVal messagesNeedingParents As ConcurrentBagOfValues(Of Guid, Message),
                                                 ByVal cancellationTokenSource As Threading.CancellationTokenSource) As Integer
        With sqlReader
            ' Ordinals are resolved once, before the loop, so each row reads its columns by index
            ' rather than by name.
            Dim idTaskOrdinal As Integer = .GetOrdinal(JobIDDescriptor)
            Dim idMessageOrdinal As Integer = .GetOrdinal(Message.MessageIDDescriptor)
            Dim idFromUser As Integer = .GetOrdinal(Message.FromUserDescriptor)
            Dim idServiceProvider As Integer = .GetOrdinal(Message.ServiceProviderDescriptor)
            Dim idMessageType As Integer = .GetOrdinal(Message.MessageTypeDescriptor)
            Dim idEnteredDate As Integer = .GetOrdinal(Message.EnteredDateDescriptor)
            Dim idSubject As Integer = .GetOrdinal(Message.SubjectDescriptor)
            Dim idMessageText As Integer = .GetOrdinal(Message.MessageTextDescriptor)
            Dim idPersistentAlert As Integer = .GetOrdinal(Message.PersistentAlertDescriptor)
            Dim idNotifyEveryone As Integer = .GetOrdinal(Message.NotifyEveryoneDescriptor)
            Dim idParentMessage As Integer = .GetOrdinal(Message.ParentMessageDescriptor)

            Do While .Read()
                ' Cancellation is checked on every row; a cancelled load returns 0 and leaves in
                ' place whatever messages were already attached.
                If cancellationTokenSource IsNot Nothing Then
                    If cancellationTokenSource.IsCancellationRequested Then Return 0
                End If

                Dim job As Job = Nothing
                If jobDictionary.TryGetValue(.GetGuid(idTaskOrdinal), job) = True Then
                    Dim jobMessage As New Message(.GetGuid(idMessageOrdinal))
                    ' Load mode is entered before any property is assigned, the same order used
                    ' for recipients in LoadMessageRecipients.
                    jobMessage.BeginLoadEntity()
                    ' The property is passed ByRef, so Visual Basic writes the lookup result back:
                    ' an unknown sender leaves FromUser as Nothing rather than raising an error.
                    userDictionary.TryGetValue(.GetGuid(idFromUser), jobMessage.FromUser)
                    If .IsDBNull(idServiceProvider) = False Then
                        ' The same write-back happens here. When the provider isn't cached yet,
                        ' the property ends up as Nothing, and the message and the wanted ID are
                        ' queued so the caller can fill it in later.
                        If serviceProviderDictionary.TryGetValue(.GetGuid(idServiceProvider), jobMessage.ServiceProvider) = False Then
                            messagesNeedingServiceProviders.Add(New KeyValuePair(Of Message, Guid)(jobMessage, .GetGuid(idServiceProvider)))
                        End If
                    End If
                    jobMessage.MessageType = CType(.GetInt32(idMessageType), Message.MessageTypeEnum)
                    jobMessage.EnteredDate = .GetDateTime(idEnteredDate)
                    ' Subject uses the overload with a fallback value, whereas MessageText is
                    ' assigned only when the column is not null and otherwise keeps the Message
                    ' default.
                    jobMessage.Subject = .GetString(idSubject, String.Empty)
                    If .IsDBNull(idMessageText) = False Then jobMessage.MessageText = .GetString(idMessageText)
                    jobMessage.PersistentAlert = .GetBoolean(idPersistentAlert)
                    jobMessage.NotifyEveryone = .GetBoolean(idNotifyEveryone)
                    ' The parent container is set before the message is added to the job's
                    ' collection.
                    jobMessage.ParentContainer = job
                    job.Messages.AddFromDataBase(jobMessage)
                    ' The parent may be a message that has not been read yet, so the link is
                    ' recorded against the parent ID instead of being resolved now.
                    If TypeOf .GetValue(idParentMessage) IsNot DBNull Then
                        messagesNeedingParents.Add(.GetGuid(idParentMessage), jobMessage)
                    End If

                    ' Dictionary.Add throws on a duplicate key, so each message ID must appear
                    ' only once across everything loaded into this dictionary.
                    messageDictionary.Add(jobMessage.MessageID, jobMessage)
                End If
            Loop
        End With

        Return messageDictionary.Count
    End Function

    ''' <summary>
    ''' Attaches recipients to messages already in messageDictionary, so it depends on
    ''' LoadJobMessages having run first; rows whose message isn't in the dictionary are skipped.
    ''' Unlike LoadJobMessages, it returns only the number of recipients added by this call, or 0 on
    ''' cancellation.
    ''' </summary>
    Private Shared Shadows Function LoadMessageRecipients(ByVal sqlReader As SqlClient.SqlDataReader,
                                                       ByVal userDictionary As IDictionary(Of Guid, User),
                                                       ByVal messageDictionary As Dictionary(Of Guid, Message),
                                                       ByVal cancellationTokenSource As Threading.CancellationTokenSource) As Integer
        Dim count As Integer = 0
        With sqlReader
            Dim idMessageOrdinal As Integer = .GetOrdinal(Message.MessageIDDescriptor)
            Dim idMessageRecipient As Integer = .GetOrdinal(MessageRecipient.MessageRecipientDescriptor)
            Dim idOpenedDate As Integer = .GetOrdinal(MessageRecipient.OpenedDateDescriptor)
            Dim idAcknowledgedDate As Integer = .GetOrdinal(MessageRecipient.AcknowledgedDateDescriptor)

            Do While .Read()
                If cancellationTokenSource IsNot Nothing Then
                    If cancellationTokenSource.IsCancellationRequested Then Return 0
                End If

                Dim message As Message = Nothing
                If messageDictionary.TryGetValue(.GetGuid(idMessageOrdinal), message) = True Then
                    Dim user As User = Nothing
                    ' An unknown recipient user leaves user as Nothing, and the recipient is still
                    ' created with that Nothing user.
                    userDictionary.TryGetValue(.GetGuid(idMessageRecipient), user)
                    Dim recipient As New MessageRecipient(user, message)
                    recipient.BeginLoadEntity()
                    ' Null acknowledged and opened dates come back as Date.MinValue, so that value
                    ' is how a missing date appears on the recipient.
                    recipient.AcknowledgedDate = .GetDateTime(idAcknowledgedDate, Date.MinValue)
                    recipient.OpenedDate = .GetDateTime(idOpenedDate, Date.MinValue)
                    message.MessageRecipients.Add(recipient)
                    count += 1
                End If
            Loop
        End With
        Return count
    End Function

    ''' <summary>
    ''' Deletes the job and everything that hangs off it on the caller's connection and optional
    ''' transaction, and adds up the affected rows from each step. It throws
    ''' InvalidOperationException before any SQL runs if the application is offline or the job was
    ''' loaded Shallow. The order is: raw SQL cleanup of link tables, then child collections through
    ''' RemoveAll followed by Save, then the audit log, inspections, the job row through the base
    ''' class, and finally the address.
    ''' </summary>
    Protected Overrides Function SaveDeleted(sqlConn As SqlClient.SqlConnection, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        ' We want to be entirely self-sufficient in the event of implicit direct saving to database.
        Dim affectedRowCount As Integer = 0
        If OnSiteBusinessEntityBase.Connectivity.IsOffline = True Then Throw New InvalidOperationException("Jobs can not be removed while in offline mode.")
        If MyBase.LoadType = Workflow.LoadTypeEnum.Shallow Then Throw New InvalidOperationException("Jobs can not be removed while loaded Shallow.")

        ' Remove all documents and document UDF links
        EnsureDocumentsAreLateLoaded(sqlConn, sqlTrans)
        ' These collections are loaded before anything is removed, so the later RemoveAll calls
        ' have the stored members to work on.
        EnsureDatabuildOrdersAreLateLoaded(sqlConn, sqlTrans)
        EnsureOrdersAreLateLoaded(sqlConn, sqlTrans)

        Using rmCmd As New SqlClient.SqlCommand
            rmCmd.Connection = sqlConn
            rmCmd.Transaction = sqlTrans
            ' Within this job's activities, the linked job activity column is set to NULL, so no
            ' activity row is left pointing at another one while the job's rows are removed.
            rmCmd.CommandText = String.Format("UPDATE {0} SET {1} = NULL WHERE {2} = @{2}",
                                 "JobActivity",
                                 DefectActivity.LinkedJobActivityDescriptor.DatabaseColumnName,
                                 JobActivity.JobDescriptor.DatabaseColumnName)
            rmCmd.Parameters.AddDescriptor(JobActivity.JobDescriptor).Value = JobID
            rmCmd.ExecuteNonQuery()
        End Using

        Using rmCmd As New SqlClient.SqlCommand
            rmCmd.Connection = sqlConn
            rmCmd.Transaction = sqlTrans
            Dim locationJobParam As SqlClient.SqlParameter = CreateNewSqlParameter(JobIDDescriptor, JobID, Nothing)
            rmCmd.Parameters.Add(locationJobParam)
            ' Only the link rows between this job and its locations are deleted; this SQL does not
            ' touch the location rows themselves.
            rmCmd.CommandText = String.Format("DELETE FROM {0} WHERE {1} = {2}",
                                      JOB_LOCATION_DATABASE_TABLE,
                                      JobLocationJobIDColumn.DatabaseColumnName,
                                      locationJobParam.ParameterName)
            affectedRowCount += rmCmd.ExecuteNonQuery()
        End Using

        Using rmCmd As New SqlClient.SqlCommand
            rmCmd.Connection = sqlConn
            rmCmd.Transaction = sqlTrans
            Dim stoppageJobParam As SqlClient.SqlParameter = CreateNewSqlParameter(JobIDDescriptor, JobID, Nothing)
            rmCmd.Parameters.Add(stoppageJobParam)
            rmCmd.CommandText = String.Format("DELETE FROM {0} WHERE {1} = {2}",
                                      "JobStoppageRequest",
                                      JobStoppageRequest.JobIDDescriptor.DatabaseColumnName,
                                      stoppageJobParam.ParameterName)
            affectedRowCount += rmCmd.ExecuteNonQuery()
        End Using

        Using rmCmd As New SqlClient.SqlCommand
            rmCmd.Connection = sqlConn
            rmCmd.Transaction = sqlTrans


            Dim idJobParam As SqlClient.SqlParameter = CreateNewSqlParameter(JobIDDescriptor, JobID, Nothing)
            rmCmd.Parameters.Add(idJobParam)
            rmCmd.CommandText = String.Format("DELETE FROM {0} WHERE {1} = {2}",
                                  "JobDocumentDatabuildUdf",
                                  JobDocumentDatabuildUdf.JobDescriptor.DatabaseColumnName,
                                  idJobParam.ParameterName)
            affectedRowCount += rmCmd.ExecuteNonQuery()
            ' The in-memory link list is cleared to match the deleted rows, so SaveDependencies,
            ' which saves this list whenever it is not Nothing, has nothing left to write.
            If m_DocumentDatabuildUdfLinks IsNot Nothing Then m_DocumentDatabuildUdfLinks.Clear()

        End Using

        ' Each child collection follows the same pattern: mark every member as removed, then let
        ' the collection's save delete them, and add the affected rows to the total.
        Variations.RemoveAll()
        affectedRowCount += OnSiteBusinessEntityBaseWithSavePattern.SaveDeleted(Variations, sqlConn, sqlTrans)

        DefectActivities.Clear()
        affectedRowCount += Save(DefectActivities, sqlConn, sqlTrans)

        ' Messages are late-loaded here, just before their removal, rather than together with the
        ' other collections above.
        EnsureMessagesAreLateLoaded(sqlConn, sqlTrans)
        Messages.RemoveAll()
        affectedRowCount += Save(Messages, sqlConn, sqlTrans)

        Orders.RemoveAll()
        affectedRowCount += Save(Orders, sqlConn, sqlTrans)

        Documents.RemoveAll()
        ' Documents are deleted through Document.Save for the whole job, not through a collection
        ' save.
        affectedRowCount += Document.Save(Me, sqlConn, sqlTrans)

        DatabuildOrders.RemoveAll()
        affectedRowCount += Save(DatabuildOrders, sqlConn, sqlTrans)

        DatabuildClaimSchedule.RemoveAll()
        affectedRowCount += Save(DatabuildClaimSchedule, sqlConn, sqlTrans)

        ClientInquirers.RemoveAll()
        affectedRowCount += Save(ClientInquirers, sqlConn, sqlTrans)

        PersonInquirers.RemoveAll()
        affectedRowCount += Save(PersonInquirers, sqlConn, sqlTrans)

        ' Custom control values and person relationships are late-loaded only when their backing
        ' fields are still Nothing.
        If m_CustomControlValues Is Nothing Then EnsureCustomControlValuesAreLateLoaded(sqlConn, sqlTrans)
        CustomControlValues.RemoveAll()
        affectedRowCount += Save(CustomControlValues, sqlConn, sqlTrans)

        If m_PersonRelationships Is Nothing Then EnsurePersonRelationshipsAreLateLoaded(sqlConn, sqlTrans)
        PersonRelationships.RemoveAll()
        affectedRowCount += Save(PersonRelationships, sqlConn, sqlTrans)

        ' Clear out any synchronisation audit log entries.
        Dim rmBuilder As New Text.StringBuilder(128)
        ' Placeholders in the SQL text are swapped for the real table, column and parameter names,
        ' so the parameter added below must be named "@" plus JobIDDescriptor.Name to match.
        rmBuilder.AppendLine("DELETE FROM <HalcyonJobActiviyAuditTable>")
        rmBuilder.AppendLine("WHERE <HJobID> = @<JobID>")
        rmBuilder.Replace("<HalcyonJobActiviyAuditTable>", JOB_ACTIVITY_UPDATE_AUDIT_DATABASE_TABLE)
        rmBuilder.Replace("<HJobID>", HalcyonJobIDColumn.DatabaseColumnName)
        rmBuilder.Replace("<JobID>", JobIDDescriptor.Name)
        Using rmCmd As New SqlClient.SqlCommand(rmBuilder.ToString(), sqlConn, sqlTrans)
            rmCmd.Parameters.AddWithValue(String.Concat("@", JobIDDescriptor.Name), JobID)
            affectedRowCount += rmCmd.ExecuteNonQuery()
        End Using

        ' Inspections are not a collection on the job, so they are loaded by job ID, with this job
        ' passed in CachedJobs, and each one is then deleted in turn.
        Dim loadOptions As New InspectionLoadOptions
        loadOptions.CachedJobs = New Job() {Me}
        loadOptions.JobIDs = New Guid() {Me.JobID}
        Dim inspectionList As List(Of Inspection) = Inspection.Load(loadOptions, _
                                                                    New InspectionRetrieverFromDatabase, _
                                                                    sqlConn, sqlTrans)
        affectedRowCount += inspectionList.Sum(Function(n) OnSiteBusinessEntityBaseWithSavePattern.SaveDeleted(n, sqlConn, sqlTrans))
        ' The job's own row is deleted after all its dependants, and the address after the job.
        ' This is the reverse of SaveAntecedences, which saves the address before the job.
        affectedRowCount += MyBase.SaveDeleted(sqlConn, sqlTrans)
        affectedRowCount += OnSiteBusinessEntityBaseWithSavePattern.SaveDeleted(Me.Address, sqlConn, sqlTrans)
        LogFile.EnterInformation(NameOf(Job) & ".SaveDeleted", String.Concat("Job '", GetAlias(), "' has been removed from the database"))
        Return affectedRowCount
    End Function

    ''' <summary>
    ''' Saves the entities the job refers to before the job itself, after whatever the base class
    ''' saves. The client is saved only if it was loaded.
    ''' </summary>
    Protected Overrides Function SaveAntecedences(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Dim affectedRowCount As Integer = MyBase.SaveAntecedences(sqlConn, sqlTrans)
        If m_Client IsNot Nothing Then affectedRowCount += Me.Client.SaveEntity(sqlConn, sqlTrans)
        ' For a created job, the Address property is read even when m_Address is Nothing, so a new
        ' job always has its address saved first.
        If m_Address IsNot Nothing Or PersistenceState = IPersistenceState.PersistenceStateEnum.Created Then affectedRowCount += Me.Address.SaveEntity(sqlConn, sqlTrans)
        Return affectedRowCount
    End Function

    ''' <summary>
    ''' Saves child collections after the job row. A collection is saved only when its backing field
    ''' is set, so collections that were never loaded are not fetched from the database just to be
    ''' saved. Variations are saved before the base dependencies, and the rest after.
    ''' </summary>
    Protected Overrides Function SaveDependencies(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Dim affectedRecordCount As Integer = 0
        If m_Variations IsNot Nothing Then affectedRecordCount += Save(Variations, sqlConn, sqlTrans)
        affectedRecordCount += MyBase.SaveDependencies(sqlConn, sqlTrans)
        If m_DocumentDatabuildUdfLinks IsNot Nothing Then affectedRecordCount += Save(m_DocumentDatabuildUdfLinks, sqlConn, sqlTrans)
        If m_JobMessages IsNot Nothing Then affectedRecordCount += Save(m_JobMessages, sqlConn, sqlTrans)
        If m_DatabuildOrders IsNot Nothing Then affectedRecordCount += Save(m_DatabuildOrders, sqlConn, sqlTrans)
        If m_Orders IsNot Nothing Then affectedRecordCount += Save(m_Orders, sqlConn, sqlTrans)
        If m_DefectActivities IsNot Nothing Then affectedRecordCount += Save(DefectActivities, sqlConn, sqlTrans)
        If m_ClientInquirers IsNot Nothing Then affectedRecordCount += Save(ClientInquirers, sqlConn, sqlTrans)
        If m_PersonInquirers IsNot Nothing Then affectedRecordCount += Save(PersonInquirers, sqlConn, sqlTrans)
        If m_CustomControlValues IsNot Nothing Then affectedRecordCount += Save(m_CustomControlValues, sqlConn, sqlTrans)
        If m_PersonRelationships IsNot Nothing Then affectedRecordCount += Save(m_PersonRelationships, sqlConn, sqlTrans)
        If m_Locations IsNot Nothing Then
            ' Location links live in a join table, so new links are inserted and removed links
            ' deleted from the collection's insert and delete buckets, instead of saving the
            ' locations themselves.
            affectedRecordCount += Locations.InsertBucket.Sum(Function(n) SaveCreatedLocationReference(n, sqlConn, sqlTrans))
            affectedRecordCount += Locations.DeleteBucket.Sum(Function(n) SaveDeletedLocationReference(n, sqlConn, sqlTrans))
        End If


        ' Master jobs and sub-jobs are saved together only on a Deep load: a master saves its
        ' sub-jobs, and a sub-job saves its master.
        If LoadType = LoadTypeEnum.Deep Then
            If IsMasterJob() Then SaveEntities(m_InnerSubJobs, sqlConn, sqlTrans)
            If IsSubJob() Then affectedRecordCount += MasterJob.SaveEntity(sqlConn, sqlTrans)
        End If

        Return affectedRecordCount
    End Function

    ''' <summary>
    ''' Runs after activity rows are saved. When that save touched at least one row and the gateway
    ''' sync option is on, the job's gateway audit row is upserted with the database's UTC time, and
    ''' an offline sync audit item is added. When zero rows were affected, nothing extra is written
    ''' and only the base result is returned.
    ''' </summary>
    Protected Overrides Function PostActivityRecordsSaved(ByVal affectedRowsDuringActSave As Integer, _
                                                          sqlConn As SqlClient.SqlConnection, _
                                                          Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Dim affectedRows As Integer = MyBase.PostActivityRecordsSaved(affectedRowsDuringActSave, sqlConn, sqlTrans)

        If affectedRowsDuringActSave > 0 And Options.SynchronisedWithHalcyonMaximizerGateway = True Then
            ' Add an item to the Activity list - this is used to update the gateway and so Maximizer.
            Dim builder As New Text.StringBuilder(128)
            ' IF EXISTS chooses between update and insert in a single batch, so the job keeps one
            ' audit row that only has its timestamp refreshed.
            builder.AppendLine("IF EXISTS(SELECT TOP 1 NULL FROM <JobActivityAuditTable> WHERE <HJobID> = @<JobID>)")
            builder.AppendLine("    UPDATE <JobActivityAuditTable>")
            builder.AppendLine("    SET <ActivityLastUpdatedOn> = getutcdate()")
            builder.AppendLine("    WHERE <HJobID> = @<JobID>")
            builder.AppendLine("ELSE")
            builder.AppendLine("    INSERT INTO <JobActivityAuditTable> (<HJobID>)")
            builder.AppendLine("    VALUES (@<JobID>)")
            builder.Replace("<JobActivityAuditTable>", JOB_ACTIVITY_UPDATE_AUDIT_DATABASE_TABLE)
            builder.Replace("<HJobID>", HalcyonJobIDColumn.Name)
            builder.Replace("<JobID>", JobIDDescriptor.Name)
            builder.Replace("<ActivityLastUpdatedOn>", HalcyonActivityLastUpdatedOn.DatabaseColumnName)
            Using sqlCmd As New SqlClient.SqlCommand(builder.ToString(), sqlConn, sqlTrans)
                sqlCmd.Parameters.AddWithValue(String.Concat("@", JobIDDescriptor.Name), JobID)
                affectedRows += sqlCmd.ExecuteNonQuery()
            End Using
            affectedRows += OfflineSyncLog.InsertHalcyonAuditItem(Me, sqlConn, sqlTrans)
        End If
        Return affectedRows
    End Function

    ''' <summary>
    ''' Removes only the join-table row between this job and the location. It passes the
    ''' job-location table and columns, plus whether locations may be edited offline.
    ''' </summary>
    Private Function SaveDeletedLocationReference(location As Location, sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Return Location.SaveDeletedReference(location, JobID, JOB_LOCATION_DATABASE_TABLE,
                                 JobLocationJobIDColumn.DatabaseColumnName,
                                 JobLocationLocationIDColumn.DatabaseColumnName,
                                 LocationsDescriptor.EditableOffline, sqlConn, sqlTrans)
    End Function

    ''' <summary>
    ''' Counterpart of SaveDeletedLocationReference that inserts the join-table row for a newly
    ''' linked location.
    ''' </summary>
    Private Function SaveCreatedLocationReference(location As Location, sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Return Location.SaveCreatedReferenace(location, JobID, JOB_LOCATION_DATABASE_TABLE,
                                 JobLocationJobIDColumn.DatabaseColumnName,
                                 JobLocationLocationIDColumn.DatabaseColumnName,
                                 LocationsDescriptor.EditableOffline, sqlConn, sqlTrans)
    End Function

#End Region

#Region "JIRAs"
    ' SC-37
    Protected Shared Shadows Function IsPropertyUsedInClass(propertyDescriptor As BusinessEntityPropertyDescriptor, intent As IsPropertyUsedIntentEnum) As Boolean
        ' Decides whether a property counts as used by Job. The gateway sync descriptor always
        ' counts. The contract and start-date descriptors count only when the intent is
        ' CanUserEdit. With CanUserEdit and a descriptor outside that list, control falls through
        ' to the second Select rather than returning. For example, ContractDurationDescriptor
        ' returns True for CanUserEdit, but for any other intent it falls through to
        ' Workflow.IsPropertyUsedInClass.
        Select Case True
            Case propertyDescriptor Is SynchronisedByGatewayDescriptor : Return True
            Case intent = IsPropertyUsedIntentEnum.CanUserEdit
                Select Case True
                    Case propertyDescriptor Is Workflow.ContractCalculationDescriptor : Return True
                    Case propertyDescriptor Is Workflow.ContractStartDateFixedDescriptor : Return True
                    Case propertyDescriptor Is Workflow.ContractStartDateDescriptor : Return True
                    Case propertyDescriptor Is Workflow.ContractDurationFixedDescriptor : Return True
                    Case propertyDescriptor Is Workflow.ContractDurationDescriptor : Return True
                    Case propertyDescriptor Is Workflow.ContractEndDateFixedDescriptor : Return True
                    Case propertyDescriptor Is Workflow.ContractEndDateDescriptor : Return True
                    Case propertyDescriptor Is Workflow.ContractStartUsesTriggerActivitiesDescriptor : Return True
                    Case propertyDescriptor Is Workflow.ContractStartIsOffsetDescriptor : Return True
                    Case propertyDescriptor Is Workflow.ContractStartOffsetDescriptor : Return True
                    Case propertyDescriptor Is Workflow.ContractCompareToActivityDescriptor : Return True
                    Case propertyDescriptor Is Workflow.StartDateDescriptor : Return True
                    Case propertyDescriptor Is Workflow.GlobalCalendarDescriptor : Return True
                End Select
        End Select
        ' Descriptors listed here count for every intent; anything else is decided by Workflow.
        Select Case True
            Case propertyDescriptor Is Workflow.ContractEotAllowanceDaysDescriptor : Return True
            Case propertyDescriptor Is Workflow.ContractActiveSectionsDescriptor : Return True
            Case propertyDescriptor Is NextAutoVariationReferenceDescriptor : Return True
            Case propertyDescriptor Is Workflow.WorkflowStatusDescriptor : Return True
            Case propertyDescriptor Is Workflow.WorkflowStatusLastUpdatedByDescriptor : Return True
            Case propertyDescriptor Is Workflow.WorkflowStatusLastUpdatedOnDescriptor : Return True
            Case propertyDescriptor Is LastUpdatedByDescriptor : Return True
            Case propertyDescriptor Is LastUpdatedOnDescriptor : Return True
            Case Else : Return Workflow.IsPropertyUsedInClass(propertyDescriptor, intent)
        End Select
    End Function

    ' SC-148
    Public Overrides Function CanEditContractDetails() As Boolean
        ' The base rule is checked first and can veto. With no logged-in user the answer is True,
        ' so code running without a user session is not blocked by the permission check below.
        If MyBase.CanEditContractDetails = False Then Return False
        If User.CurrentlyLoggedInUser Is Nothing Then Return True

        ' start SC-550 optimise for each object for online/offline access
        ' Make call to cached list of permissions 
        Return User.CurrentlyLoggedInUser.PermissionGroup.HasPermission(PermissionCodeEnum.ControlEditJobContract)
        ' End SC-550 optimise for each object for online/offline access
    End Function
#End Region

    ''' <summary>
    ''' Checks access with two fresh Job instances, so the answer cannot depend on the state of any
    ''' real job. The sub-job goes through BeginLoadEntity and EndLoadEntity first, as if it had
    ''' been loaded.
    ''' </summary>
    Public Shared Function CanAddExistingJobAsSubJob() As Boolean
        Dim job As New Job
        Dim subJob As New Job
        subJob.BeginLoadEntity()
        subJob.EndLoadEntity()
        Return CanAccessMethod(Sub() job.AddExistingJobAsSubJob(subJob))
    End Function

    Public Shared Function CanUnlinkSubJob() As Boolean
        Dim job As New Job
        ' Same approach as CanAddExistingJobAsSubJob, using a fresh job.
        Return CanAccessMethod(Sub() job.UnlinkFromMasterJob())
    End Function

    Private Function CannotChangeDatabuildCode() As Boolean
        ' True when offline, when sync with that gateway is switched off, or when that gateway
        ' already synchronises this job; any one of these is enough.
        Return OnSiteBusinessEntityBase.Connectivity.IsOffline Or Not (Options.SynchronisedWithDatabuildGateway) Or SynchronisedByGateway.Contains(GatewayApplicationEnum.DatabuildGateway)
    End Function

    Public Shared Function CanResequenceActivities() As Boolean
        ' Allowed for the controller user, or for a logged-in user holding
        ' ConfigureOptionsAndWorkflows. With no logged-in user who is not the controller, the
        ' answer is False. Even when allowed, the result also requires online connectivity.
        If (User.CurrentlyLoggedInUser Is User.Controller OrElse (User.CurrentlyLoggedInUser IsNot Nothing AndAlso User.CurrentlyLoggedInUser.PermissionGroup.HasPermission(PermissionCodeEnum.ConfigureOptionsAndWorkflows) = True)) = False Then
            Return False
        End If
        Return OnSiteBusinessEntityBase.Connectivity.IsOnline
    End Function

    ''' <summary>
    ''' Returns True only when every check passes: the job is not Nothing, the option code is
    ''' enabled through Integer1 = 1, ContractNo can be set, and the current ContractNo is not
    ''' already in the generated format.
    ''' </summary>
    Public Shared Function CanGenerateNewContractNo(ByVal job As Job) As Boolean
        If job Is Nothing Then
            Return False
        End If

        Dim code As Code
        code = Options.JobContractNoCode
        If code.Integer1 <> 1 Then 'I should check 0 or 1(false or true)
            Return False
        End If

        ' The lambda lets CanSetProperty identify ContractNo as the property being checked.
        If Not CanSetProperty(Function() job.ContractNo) Then

            Return False
        End If

        ' Field1 and Field2 are escaped so their characters match literally, giving prefix, one or
        ' more digits, then suffix, anchored at both ends. For example, with Field1 "C" and Field2
        ' "/A" the pattern is ^C[0-9]+/A$. "C123/A" matches, so the method returns False, while
        ' "C/A" (no digits) or "TBA" does not match, so it returns True.
        Dim searchExpression As String

        ' Regex Reference: http://www.codeproject.com/KB/string/Pattern.aspx
        searchExpression = String.Format("^{0}[0-9]+{1}$", Text.RegularExpressions.Regex.Escape(code.Field1), Text.RegularExpressions.Regex.Escape(code.Field2))
        'This is the contract No regular expression check code For the Job

        Return Not Text.RegularExpressions.Regex.IsMatch(job.ContractNo, searchExpression)

    End Function

End Class
