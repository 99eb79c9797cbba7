' Gives a job its related collections, derived schedule and contract measures, combined error
' reporting, and its roles as root document container, message container and offline-synchronised
' entity. Most collection properties load on first access, either by building and caching a
' collection themselves or by calling late-load helpers, so reading a property can open a database
' connection. Error checks and error text walk the whole master/sub job network through
' JobsInMasterSubRelationshipIncludingMe, which shares one visited set across the walk. Contract
' timing flows from ContractEndComparisonDate into the calendar-day and work-day differences,
' which ContractProgressState then classifies. The document directory number is computed once
' inside its own transaction and then cached.
Imports FenvoRix.Foundation

Partial Public Class Job
    Inherits ProductionWorkflow(Of JobActivity)
    Implements IMessageContainer, _
        OfflineSyncLog.IOfflineSynchronisable, _
        ICustomControlValueContainer, _
        IRootDocumentContainer


    'This variable serves to store the value of the job End Date whilst loading. Does not store a dynamic value when job is not in loading state. It is needed as MaximumActivityPreferredCompletionDate is the culprit for the error.

    'Variables for the Document Directory Number descriptor.

    Private ReadOnlyJobs As ObjectModel.ReadOnlyCollection(Of Job)

    ''' <summary>
    ''' Builds the client enquiry collection on first access and caches it in m_ClientInquirers.
    ''' </summary>
    <BusinessEntityPropertyDescriptor>
    <PropertyPermissionToken(PermissionCodeEnum.ViewJobEnquiries)>
    Public ReadOnly Property ClientInquirers As BusinessEntityCollection(Of ClientJobEnquiry)
        Get
            ' Once a collection has been published, every later read returns it without touching
            ' the database.
            If m_ClientInquirers Is Nothing Then
                Dim inquirers As New BusinessEntityCollection(Of ClientJobEnquiry)
                ' A job that is loading or new gets an empty collection, and that empty collection
                ' is still cached below, so later reads do not query the database. Both conditions
                ' are evaluated because And does not short-circuit.
                If Not IsLoading And PersistenceState <> PersistenceStateEnum.[New] Then
                    Using sqlConn As SqlClient.SqlConnection = Connectivity.GetSqlConnection
                        sqlConn.Open()
                        ' The connection is opened and disposed within this Using block, and no
                        ' transaction is passed to the load.
                        inquirers.AddRangeFromDatabase(ClientJobEnquiry.Load(Me, sqlConn, Nothing))
                    End Using
                End If
                ' CompareExchange only stores the new collection if the field is still Nothing, so
                ' when two threads race the first one to finish wins and the other's collection is
                ' discarded. Both then return the same instance.
                Threading.Interlocked.CompareExchange(m_ClientInquirers, inquirers, Nothing)
            End If
            Return m_ClientInquirers
        End Get
    End Property

    <BusinessEntityPropertyDescriptor>
    Public ReadOnly Property DocumentDatabuildUdfLinks As PersistedList(Of JobDocumentDatabuildUdf)
        Get
            ' The late-load check runs on every read with both arguments Nothing, and
            ' m_DocumentDatabuildUdfLinks is read only after it returns.
            DocumentDatabuildUdfLinksAreLateLoaded(Nothing, Nothing)
            Return m_DocumentDatabuildUdfLinks
        End Get
    End Property

    <BusinessEntityPropertyDescriptor>
    Public ReadOnly Property Locations As BusinessEntityReferenceCollection(Of Location)
        Get
            ' Same pattern as DocumentDatabuildUdfLinks: an unconditional late-load check, then
            ' the backing field is returned.
            EnsureLocationsAreLateLoaded(Nothing, Nothing)
            Return m_Locations
        End Get
    End Property

    <BusinessEntityPropertyDescriptor>
    <PropertyPermissionToken(PermissionCodeEnum.ViewJobEnquiries)>
    Public ReadOnly Property PersonInquirers As BusinessEntityCollection(Of PersonJobEnquiry)
        Get
            ' The loader lambda ignores its token argument and loads person enquiries for this job
            ' with the connection and transaction it is given. The getter relies on the helper
            ' having filled m_PersonInquirers before the field is returned on the next line.
            LateLoadHelper.EnsureCollectionIsLateLoaded(Of PersonJobEnquiry, BusinessEntityCollection(Of PersonJobEnquiry))(Me, Function(conn, trans, token) PersonJobEnquiry.Load(Me, conn, trans), m_PersonInquirers, PersonInquirersDescriptor, Connectivity.GetConnection, Nothing, Nothing, Nothing, Nothing)
            Return m_PersonInquirers
        End Get
    End Property

    <BusinessEntityPropertyDescriptor>
    Public ReadOnly Property PersonRelationships As BusinessEntityCollection(Of PersonJobRelationship)
        Get
            ' Unlike Locations and DocumentDatabuildUdfLinks, the late-load method is called only
            ' while the field is still Nothing.
            If m_PersonRelationships Is Nothing Then
                EnsurePersonRelationshipsAreLateLoaded(Nothing, Nothing)
            End If
            Return m_PersonRelationships
        End Get
    End Property

    <BusinessEntityPropertyDescriptor>
    Public ReadOnly Property StoppageRequests As BusinessEntityCollection(Of JobStoppageRequest)
        Get
            ' Late-loads stoppage requests only while the field is still Nothing.
            If m_StoppageRequests Is Nothing Then
                EnsureJobStoppageRelationshipsAreLateLoaded(Nothing, Nothing)
            End If
            Return m_StoppageRequests
        End Get
    End Property

    Public ReadOnly Property SubJobs As ObjectModel.ReadOnlyCollection(Of Job)
        Get
            ' The read-only wrapper is created once. Because ReadOnlyCollection wraps the list
            ' rather than copying it, sub jobs added to InnerSubJobs later still show through
            ' SubJobs.
            If ReadOnlyJobs Is Nothing Then
                ReadOnlyJobs = New ObjectModel.ReadOnlyCollection(Of Job)(InnerSubJobs)
            End If
            Return ReadOnlyJobs
        End Get
    End Property

    Private ReadOnly Property InnerSubJobs As SubJobCollection
        Get
            ' Created empty on first access, then given an ascending sort on the sub job sequence
            ' property. Nothing in this getter loads sub jobs from the database.
            If m_InnerSubJobs Is Nothing Then
                m_InnerSubJobs = New SubJobCollection
                m_InnerSubJobs.ApplySort(SubJobSequenceDescrpitor.Name, ComponentModel.ListSortDirection.Ascending)
            End If
            Return m_InnerSubJobs
        End Get
    End Property

    <BusinessEntityPropertyDescriptor>
    Public ReadOnly Property Variations As VariationCollection
        <DebuggerStepThrough>
        Get
            ' Prefers the fully loaded collection. While the job is loading, it falls back to the
            ' collection held in m_VariationsWhileJobIsLoading.
            If m_Variations IsNot Nothing Then
                Return m_Variations
            ElseIf m_VariationsWhileJobIsLoading IsNot Nothing Then
                Return m_VariationsWhileJobIsLoading
            Else
                ' Throws when neither collection is set, so AcceptedVariations,
                ' AcceptedVariationsCount and TotalAcceptedVariationsCost all throw in that state
                ' as well.
                Throw New ArgumentNullException("Variations", "No Variation collection is defined.")
            End If
        End Get
    End Property

    Private ReadOnly Property AcceptedVariations As IEnumerable(Of JobVariation)
        Get
            ' A variation counts as accepted when ApprovalState.Integer2 is non-zero. A null value
            ' becomes 0 through GetValueOrDefault, so it is not accepted.
            Return Variations.Where(Function(v) v.ApprovalState.Integer2.GetValueOrDefault <> 0)
        End Get
    End Property

    <BusinessEntityPropertyDescriptor>
    Public ReadOnly Property AcceptedVariationsCount As Integer
        Get
            Return AcceptedVariations.Count
        End Get
    End Property

    Public ReadOnly Property ContractEndComparisonDate As Date
        <DebuggerStepThrough>
        Get
            ' Falls back to the latest activity completion date when comparing to an activity is
            ' switched off or no comparison activity is set. Or evaluates both operands here.
            If Not ContractCompareToActivity Or ContractComparisonActivity Is Nothing Then
                Return MaximumActivityPreferredCompletionDate
            End If
            Return ContractComparisonActivity.PreferredCompletionDate
        End Get
    End Property

    <BusinessEntityPropertyDescriptor>
    Public ReadOnly Property BaselineProgressState As TimelineProgressStatusEnum
        Get
            ' Zero or fewer work days relative to the baseline counts as on time, and anything
            ' positive counts as late.
            If PreferredRelativeToBaselineInWorkDays <= 0 Then
                Return TimelineProgressStatusEnum.OnTime
            End If
            Return TimelineProgressStatusEnum.Late
        End Get
    End Property

    <BusinessEntityPropertyDescriptor>
    Public ReadOnly Property ContractProgressState As TimelineProgressStatusEnum
        Get
            ' No contract end date means there is nothing to compare against.
            If Not ContractEndDate.HasValue Then
                Return TimelineProgressStatusEnum.NotApplicable
            ElseIf Not ContractActiveSections.HasFlag(Workflow.GetRelevantContractSections(ContractCalculation)) Then
                Return TimelineProgressStatusEnum.NotApplicable
            Else
                ' Example: -2 gives True and 3 gives False. When the work-day difference is
                ' Nothing because the comparison selection is inactive, the comparison yields
                ' Nothing, and GetValueOrDefault turns that into False, which reads as late.
                Dim isOnTime As Boolean? = PreferredRelativeToContractInWorkDays <= 0
                ' Once the comparison activity is complete, the same on-time test reports the
                ' Finished variants instead.
                If ContractComparisonActivity IsNot Nothing AndAlso ContractComparisonActivity.IsComplete Then
                    Return If(isOnTime.GetValueOrDefault, TimelineProgressStatusEnum.FinishedOnTime, TimelineProgressStatusEnum.FinishedLate)
                Else
                    Return If(isOnTime.GetValueOrDefault, TimelineProgressStatusEnum.OnTime, TimelineProgressStatusEnum.Late)
                End If
            End If
        End Get
    End Property

    <BusinessEntityPropertyDescriptor>
    Public ReadOnly Property PreferredRelativeToContractInCalendarDays As Integer?
        Get
            If Not ContractEndDate.HasValue Then
                Return Nothing
            ElseIf Not IsContractComparisonSelectionActive Then
                Return Nothing
            Else
                ' A positive result means the comparison date falls after the contract end. For
                ' example, three days after gives 3. TimeSpan.Days takes only the whole-day part,
                ' so any remainder under a day is dropped.
                Return (ContractEndComparisonDate - ContractEndDate.Value).Days
            End If
        End Get
    End Property

    <BusinessEntityPropertyDescriptor>
    Public ReadOnly Property PreferredRelativeToContractInWorkDays As Integer?
        Get
            If Not ContractEndDate.HasValue Then
                Return Nothing
            ElseIf Not IsContractComparisonSelectionActive Then
                Return Nothing
            Else
                ' Counts work days on the workflow calendar from the contract end to the
                ' comparison date, using the same argument order as the calendar-day version.
                ' ContractProgressState reads values at or below zero as on time.
                Return WorkflowCalendar.DifferenceInWorkDays(ContractEndDate.Value, ContractEndComparisonDate)
            End If
        End Get
    End Property

    <BusinessEntityPropertyDescriptor>
    Public ReadOnly Property StoppageCount As Integer
        Get
            Return TotalStoppageCount(Nothing)
        End Get
    End Property

    <BusinessEntityPropertyDescriptor>
    Public ReadOnly Property TotalAcceptedVariationsCost As Decimal
        Get
            Return AcceptedVariations.Sum(Function(av) av.FinalCostIncGst)
        End Get
    End Property

    <BusinessEntityPropertyDescriptor>
    Public ReadOnly Property TotalStoppageDays As Integer
        Get
            Return TotalStoppageDayCount(Nothing, True)
        End Get
    End Property

    ''' <summary>
    ''' The descriptor ties this property to the EndDate database column.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.DateTime, DatabaseColumnName:="EndDate")>
    Public Overrides ReadOnly Property MaximumActivityPreferredCompletionDate As Date
        Get
            ' Shallow loads return the stored EndDate value kept in m_EndDate instead of the base
            ' class value.
            If LoadType = LoadTypeEnum.Shallow Then
                Return m_EndDate
            Else
                Return MyBase.MaximumActivityPreferredCompletionDate
            End If
        End Get
    End Property

    Public Overrides Function GetAlias() As String
        ' The contract number serves as the job's alias.
        Return ContractNo
    End Function

    Public Overrides Function GetVerboseError(Optional indentation As Integer = 0) As System.Text.StringBuilder
        Dim errors As New System.Text.StringBuilder
        ' Builds a new set on each call, holding this job plus every job reachable through master
        ' and sub links. Each job in the set therefore contributes its own error text once.
        Dim jobsToCheckErrors = JobsInMasterSubRelationshipIncludingMe
        For Each job As Job In jobsToCheckErrors
            errors.Append(job.GetMyVerboseError(indentation))
        Next

        Return errors
    End Function

    Public Function GetVerboseErrorWithoutMasterSubJobs(Optional indentation As Integer = 0) As System.Text.StringBuilder
        Return GetMyVerboseError(indentation)
    End Function

    Private Function GetMyVerboseError(Optional indentation As Integer = 0) As System.Text.StringBuilder
        Dim errors As New System.Text.StringBuilder
        If HasErrors Then
            errors.AppendLine("Errors exist in the Following Job: " & ContractNo)
        End If

        ' The tab prefix is one level deeper than the given indentation. For example, indentation
        ' 0 gives one tab, and nested detail is requested at indentation + 1.
        Dim whitespace As String = StringExtensions.Repeat(vbTab, indentation + 1)
        errors.Append(MyBase.GetVerboseError(indentation))
        ' Each check below looks at the backing field first, so only a client, variations, defect
        ' activities or custom fields already held by this job are inspected.
        If m_Client IsNot Nothing AndAlso Client.HasErrors Then
            errors.Append(whitespace)
            errors.AppendLine("- The Jobs' Client """ & Client.IdentifyingString & """ has errors.")
            errors.Append(Client.GetVerboseError(indentation + 1).ToString)
        End If

        If m_Client IsNot Nothing AndAlso Client.PeopleHaveErrors Then
            errors.Append(whitespace)
            errors.AppendLine("- The Jobs' Client """ & Client.IdentifyingString & """ People have errors.")
        End If

        If m_Variations IsNot Nothing AndAlso Variations.HasErrors Then
            errors.Append(whitespace)
            errors.AppendLine("- The Jobs' Variations have errors.")
            errors.Append(Variations.GetVerboseErrors(indentation + 1).ToString)
        End If

        If m_DefectActivities IsNot Nothing AndAlso DefectActivities.HasErrors Then
            errors.Append(whitespace)
            errors.AppendLine("- The Jobs' Defect Activities have errors.")
            errors.Append(DefectActivities.GetVerboseErrors(indentation + 1).ToString)
        End If

        If m_CustomControlValues IsNot Nothing AndAlso CustomControlValues.HasErrors Then
            errors.Append(whitespace)
            errors.AppendLine("- The Jobs' Custom Fields have errors.")
        End If

        ' A fresh set is built on each call. Removing this job leaves only the related jobs, which
        ' are listed by contract number when any of them has its own errors.
        Dim jobsToCheckErrors As HashSet(Of Job) = JobsInMasterSubRelationshipIncludingMe
        jobsToCheckErrors.Remove(Me)
        If jobsToCheckErrors.Any(Function(j) j.HasErrorsInSelf) Then
            errors.Append(whitespace)
            errors.AppendLine("- Master / Sub Job(s) have errors:")
            For Each job As Job In jobsToCheckErrors
                If job.HasErrorsInSelf Then
                    errors.Append(whitespace)
                    errors.Append(whitespace)
                    errors.AppendLine("- " & job.ContractNo)
                End If
            Next
        End If

        Return errors
    End Function

    ''' <summary>
    ''' Inherited HasErrors function, applies the inherited errors but also applies any recursive checks for errors found within the master / sub job collection
    ''' </summary>
    Public Overrides ReadOnly Property HasErrors As Boolean
        Get
            ' A job reports errors when any job in its master/sub network has errors of its own,
            ' not just when it does itself.
            For Each job As Job In JobsInMasterSubRelationshipIncludingMe
                If job.HasErrorsInSelf Then Return True
            Next

            Return False
        End Get
    End Property

    Private Function HasErrorsInSelf() As Boolean
        If MyBase.HasErrors Then Return True

        If m_DefectActivities IsNot Nothing AndAlso DefectActivities.HasErrors Then Return True
        ' Both backing fields are checked because the Variations property throws when neither is
        ' set. Or evaluates both sides, which is harmless here because both are plain field reads.
        If (m_Variations IsNot Nothing Or m_VariationsWhileJobIsLoading IsNot Nothing) AndAlso Variations.HasErrors Then Return True
        If m_CustomControlValues IsNot Nothing AndAlso CustomControlValues.HasErrors Then Return True
        If m_Client IsNot Nothing AndAlso Client.HasErrors Then Return True
        If m_Client IsNot Nothing AndAlso Client.PeopleHaveErrors Then Return True

        Return False
    End Function

    ''' <summary>
    ''' Depth-first walk over master and sub links, where checkedJobs is the visited set shared by
    ''' all recursive calls. The recursive calls' return values are ignored and only the shared set
    ''' matters. Example: master M with sub jobs S1 and S2, called on S1, adds S1, then M, skips S1
    ''' when it is revisited, then adds S2, giving {S1, M, S2}.
    ''' </summary>
    Private Function JobsInMasterSubRelationshipIncludingMe(Optional checkedJobs As HashSet(Of Job) = Nothing) As HashSet(Of Job)
        If checkedJobs Is Nothing Then
            checkedJobs = New HashSet(Of Job)
        ElseIf checkedJobs.Contains(Me) Then
            ' Already visited, so stop here. This prevents endless recursion between a master and
            ' its sub jobs.
            Return Nothing
        End If
        checkedJobs.Add(Me)

        If IsMasterJob() Then
            For Each job As Job In m_InnerSubJobs
                job.JobsInMasterSubRelationshipIncludingMe(checkedJobs)
            Next
        End If

        If IsSubJob() Then
            MasterJob.JobsInMasterSubRelationshipIncludingMe(checkedJobs)
        End If

        Return checkedJobs
    End Function
    ''' <summary>
    ''' The job reports no enclosing workflow container.
    ''' </summary>
    Public Overrides ReadOnly Property WorkflowContainer As IDocumentContainer
        Get
            Return Nothing
        End Get
    End Property

    <BusinessEntityPropertyDescriptor>
    Public Overrides ReadOnly Property DocumentContainerDescription As String
        Get
            ' Concatenates client name, contract number and single-line address into the label
            ' shown for the job's documents.
            Return "Documents for Job [" + ClientName + " - " + ContractNo + " - " + Address.SingleLineAddress + "]"
        End Get
    End Property

    <BusinessEntityPropertyDescriptor>
    Public Overrides ReadOnly Property DocumentContainerId As String
        Get
            Return ContractNo
        End Get
    End Property

    Public Overrides ReadOnly Property DocumentContainerPrimaryKeyName As String
        Get
            Return JobIDDescriptor.DatabaseColumnName
        End Get
    End Property

    Public Overrides ReadOnly Property DocumentContainerPrefix As String
        Get
            Return "J"
        End Get
    End Property

    Public Overrides ReadOnly Property DocumentReferenceTable As String
        Get
            Return "JobDocument"
        End Get
    End Property

    Public ReadOnly Property DocumentDirectoryNumber As Integer Implements IRootDocumentContainer.DocumentDirectoryNumber
        Get
            ' The number is computed once and cached, so only the first read may open a
            ' connection.
            CalculateDocumentDirectoryNumber()
            Return m_DocumentDirectoryNumber.Value
        End Get
    End Property

    Public Overrides Function GetDocumentDirectory() As String Implements IMessageContainer.GetDocumentDirectory
        Return IRootDocumentContainerExtensions.CalculateDocumentDirectory(Me)
    End Function

    Public Overrides Function GetSubDocumentContainerViews(Optional sourceDocumentContainer As IDocumentContainer = Nothing) As IEnumerable(Of DocumentContainerView)
        Dim subDocumentContainerViews As New List(Of DocumentContainerView)
        ' When no source container is given, this job is used as the source for every view built
        ' below.
        Dim sourceDocContainer As IDocumentContainer = If(sourceDocumentContainer, Me)

        ' Only defect activities that have a service provider count. Providers are de-duplicated
        ' by data key, so a provider shared by several defects yields one view.
        subDocumentContainerViews.Add(DocumentContainerViewNodes.GetIdenfitierNode(Me, DefectActivities.Where(Function(da) da.ServiceProvider IsNot Nothing).Select(Function(da) da.ServiceProvider).Distinct(IDataKeySupport.GetComparerByDataKey).Select(Function(s) s.GetSingleContainerView(sourceDocContainer)), New Type() {GetType(DefectActivity), GetType(ServiceProvider)}, Nothing))
        subDocumentContainerViews.Add(DocumentContainerViewNodes.GetIdenfitierNode(Me, Messages.Select(Function(m) m.GetSingleContainerView(sourceDocContainer)), New Type() {GetType(Job), GetType(Message)}, Nothing))
        ' Gathers the messages of all defect activities into a single node, separate from the
        ' job's own messages.
        subDocumentContainerViews.Add(DocumentContainerViewNodes.GetIdenfitierNode(Me, DefectActivities.SelectMany(Function(da) da.Messages).Select(Function(m) m.GetSingleContainerView(sourceDocContainer)), New Type() {GetType(DefectActivity), GetType(Message)}, Nothing))

        If IsMasterJob() Then
            ' A master job gets a node listing its sub jobs, labelled with
            ' SubJobRelationshipDescription.
            subDocumentContainerViews.Add(DocumentContainerViewNodes.GetIdenfitierNode(Me, SubJobs.Select(Function(sj) sj.GetSingleContainerView(sourceDocContainer)), New Type() {MyBase.GetType()}, SubJobRelationshipDescription))
        End If

        If IsSubJob() Then
            Dim masterJobChainList As New List(Of Job)
            Dim currentMasterJob As Job = MasterJob

            ' Climbs from the immediate master while each master is itself a sub job, so the
            ' topmost job, which is not a sub job, is never added. Example: with chain A → B → C →
            ' D and D as this job, the list becomes [C, B].
            While currentMasterJob.IsSubJob
                masterJobChainList.Add(currentMasterJob)
                currentMasterJob = currentMasterJob.MasterJob
            End While

            ' Reversing puts the chain in top-down order, so the example becomes [B, C], labelled
            ' "Master 0" for B and "Master 1" for C.
            masterJobChainList.Reverse()

            Dim masterJobSequences = masterJobChainList.Select(Function(mjc, i) DocumentContainerViewNodes.GetIdenfitierNode(Me, New DocumentContainerView() _
                                                                 {DocumentContainerViewSingle.GetSingleContainerView(Me, mjc)}, _
                                                                 New Type() {MyBase.GetType()}, "Master " & i.ToString))

            subDocumentContainerViews.AddRange(masterJobSequences)
            ' Adds a node for this job's sibling sub jobs under the same master, excluding this
            ' job itself.
            subDocumentContainerViews.Add(DocumentContainerViewNodes.GetIdenfitierNode(Me, MasterJob.SubJobs.Where(Function(sj) sj IsNot Me).Select(Function(sj) sj.GetSingleContainerView(sourceDocContainer)), New Type() {MyBase.GetType()}, MasterJobRelationshipDescription))
        End If

        ' Reads Variations, so this throws when neither variation collection is set.
        subDocumentContainerViews.Add(DocumentContainerViewNodes.GetIdenfitierNode(Me, Variations.Select(Function(v) v.GetSingleContainerView(sourceDocContainer)), New Type() {GetType(JobVariation)}, Nothing))

        ' The base views are requested with Nothing rather than the source container. Union merges
        ' them with the views built here and drops duplicates.
        Return MyBase.GetSubDocumentContainerViews(Nothing).Union(subDocumentContainerViews)
    End Function

    Public Overrides Function CanToggleIsSynchronisedWithClientPortal() As Boolean
        Return True
    End Function
    Public Function GetDocumentDirectoryNumberDatabaseColumnName() As String Implements IRootDocumentContainer.GetDocumentDirectoryNumberDatabaseColumnName
        Return DocumentDirectoryNumberDescriptor.DatabaseColumnName
    End Function

    Public Function GetPrimaryKeyDatabaseTableName() As String Implements IRootDocumentContainer.GetPrimaryKeyDatabaseTableName
        ' Returns the JobID column name, the same value as DocumentContainerPrimaryKeyName and
        ' MessageContainerPrimaryKeyName.
        Return JobIDDescriptor.DatabaseColumnName
    End Function

    Public Function GetDocumentDirectoryNumberDatabaseSequence() As String Implements IRootDocumentContainer.GetDocumentDirectoryNumberDatabaseSequence
        Return "JobDocumentDirectoryNumber"
    End Function

    Public Function GetPrimaryKeyValue() As Guid Implements IRootDocumentContainer.GetPrimaryKeyValue
        Return JobID
    End Function

    Private Sub CalculateDocumentDirectoryNumber(Optional ByVal sqlConn As SqlClient.SqlConnection = Nothing, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing)
        ' Does nothing once a value has been stored, so repeated calls never reserve a second
        ' number.
        If m_DocumentDirectoryNumber.IsSet = False Then
            ' Without a caller-supplied connection, it opens its own connection and transaction
            ' and recurses into the Else branch. If the calculation throws, disposing the
            ' uncommitted transaction rolls it back.
            If sqlConn Is Nothing Then
                Using newConn As SqlClient.SqlConnection = Connectivity.GetSqlConnection
                    newConn.Open()
                    Using trans = newConn.BeginTransaction
                        CalculateDocumentDirectoryNumber(newConn, trans)
                        trans.Commit()
                    End Using
                End Using
            Else
                ' With a supplied connection and transaction, committing is left to the caller.
                ' The offline flag is passed through so the extension can choose how the number is
                ' obtained.
                m_DocumentDirectoryNumber.Value = IRootDocumentContainerExtensions.CalculateDocumentDirectoryNumber(Me, Connectivity.IsOffline, sqlConn, sqlTrans)
            End If
        End If
    End Sub

    Private Function GetDatabaseTableName() As String Implements IRootDocumentContainer.GetDatabaseTableName
        Return JOB_DATABASE_TABLE
    End Function

    Public Overrides Function GetPermissionAssister() As IDocumentContainer.DocumentPermissionAssister
        ' Builds a new permission assister on every call.
        Return New JobAndVariationDocumentPermissionAssister
    End Function

    Public ReadOnly Property Messages As MessageCollection(Of Message) Implements IMessageContainer.Messages
        Get
            ' The late-load check runs on each read, and MessageView reaches it through this
            ' property too.
            EnsureMessagesAreLateLoaded(Nothing, Nothing)
            Return m_JobMessages
        End Get
    End Property

    Public ReadOnly Property MessageView As CsMessageView(Of Message) Implements IMessageContainer.MessageView
        Get
            Return Messages.MessageView
        End Get
    End Property

    Public Overridable ReadOnly Property MessageContainerShortDescription As String Implements IMessageContainer.MessageContainerShortDescription
        Get
            Return DocumentContainerId
        End Get
    End Property

    Public ReadOnly Property MessageContainerPrimaryKeyName As String Implements IMessageContainer.MessageContainerPrimaryKeyName
        Get
            Return JobIDDescriptor.DatabaseColumnName
        End Get
    End Property

    Public ReadOnly Property MessageReferenceTable As String Implements IMessageContainer.MessageReferenceTable
        Get
            Return "JobMessage"
        End Get
    End Property

    Public ReadOnly Property IsMessageContainerActive As Boolean Implements IMessageContainer.IsMessageContainerActive
        Get
            ' The message container counts as active exactly when the workflow is active.
            Return ActiveWorkflow
        End Get
    End Property

    Public ReadOnly Property OfflineSyncTableName As String Implements OfflineSyncLog.IOfflineSynchronisable.OfflineSyncTableName
        Get
            ' Uses the same table constant that GetDatabaseTableName returns.
            Return JOB_DATABASE_TABLE
        End Get
    End Property

End Class
