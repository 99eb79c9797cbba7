' Turns rows from SQL readers and load builders into job activities, their question answers,
' predecessor links, job calendar events, variations and variation-affected activities, and
' attaches each object to the job, variation or calendar it belongs to. The loaders share
' Guid-keyed dictionaries. jobDictionary decides which reader rows are kept. LoadVariations fills
' the variation dictionary, which LoadActivities reads, and both of their dictionaries are read by
' LoadVariationAffectedActivities, so the calls must run in that order. The reader-based loaders
' check an optional CancellationTokenSource before each row and return 0 when cancelled, leaving
' anything already attached in place. The builder-based loaders hand the token to their builder
' instead.
Imports FenvoRix.Foundation
Imports System.Text
Imports FenvoRix.Foundation.DataFormatting
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Threading

Partial Public Class Job
    Inherits ProductionWorkflow(Of JobActivity)
    Implements IMessageContainer, OfflineSyncLog.IOfflineSynchronisable, ICustomControlValueContainer, IRootDocumentContainer

    ''' <summary>
    ''' Reads one result set of activity rows. For each row it creates the activity class chosen by
    ''' the type column, fills it while in load mode, and registers it under its ID in
    ''' jobActivityDictionary. Work-chain links are resolved only after the last row, so a row may
    ''' point to a previous activity that appears later in the reader or that was already in
    ''' jobActivityDictionary. The returned count is the size of jobActivityDictionary, so entries
    ''' present before the call are included.
    ''' </summary>
    Private Shared Function LoadActivities(sqlReader As SqlDataReader, jobDictionary As Dictionary(Of Guid, Job), jobActivityDictionary As Dictionary(Of Guid, JobActivity), jobVariationDictionary As Dictionary(Of Guid, JobVariation), serviceDictionary As Dictionary(Of Guid, Service), serviceProviderDictionary As Dictionary(Of Guid, ServiceProvider), activitiesNeedingServiceProviders As List(Of KeyValuePair(Of JobActivity, Guid)), defectCategories As IEnumerable(Of DefectCategory), userDictionary As IDictionary(Of Guid, User), cancellationTokenSource As CancellationTokenSource) As Integer
        DataContext.GetEntities(Of ServiceType)().ToDictionary(Function(st) st.PrimaryKey)

        With sqlReader
            ' Holds each activity's previous-activity ID until every row has been read. Resolving
            ' inside the loop would miss previous activities whose rows come later.
            Dim workChainLinks As New Dictionary(Of Activity, Guid)

            ' Ordinals are resolved once by descriptor, before the loop, so each row reads its
            ' columns by position rather than by name.
            Dim activityIDOrdinal As Integer = .GetOrdinal(Activity.ActivityIDDescriptor)
            Dim sequenceOrdinal As Integer = .GetOrdinal(Activity.SequenceDescriptor)
            Dim serviceOrdinal As Integer = .GetOrdinal(Activity.ServiceDescriptor)
            Dim serviceProviderOrdinal As Integer = .GetOrdinal(Activity.ServiceProviderDescriptor)
            Dim offsetOrdinal As Integer = .GetOrdinal(Activity.OffsetDescriptor)
            Dim durationOrdinal As Integer = .GetOrdinal(Activity.DurationDescriptor)
            Dim milestoneOrdinal As Integer = .GetOrdinal(Activity.MilestoneDescriptor)
            Dim serviceDescriptionOverrideOrdinal As Integer = .GetOrdinal(Activity.ServiceDescriptionFreeTextOverrideDescriptor)
            Dim userOrdinal As Integer = .GetOrdinal(Activity.UserDescriptor)
            Dim reforecastBaselinesOrdinal As Integer = .GetOrdinal(Activity.ReforecastBaselinesDescriptor)
            Dim workChainPreviousOrdinal As Integer = .GetOrdinal(Activity.WorkChainPreviousActivityDescriptor)
            Dim notApplicableOrdinal As Integer = .GetOrdinal(Activity.NotApplicableDescriptor)
            Dim masterSubBulkChangeableOrdinal As Integer = .GetOrdinal(Activity.MasterSubBulkChangeableDescriptor)
            Dim isContractTriggerOrdinal As Integer = .GetOrdinal(Activity.IsContractTriggerDescriptor)
            Dim isContractComparisonOrdinal As Integer = .GetOrdinal(Activity.IsContractComparisonDescriptor)
            Dim clientPortalContractWeightOrdinal As Integer = .GetOrdinal(Activity.ClientPortalContractWeightDescriptor)
            Dim clientPortalProgressOrdinal As Integer = .GetOrdinal(Activity.ClientPortalProgressActivityDescriptor)
            Dim linkedJobActivityOrdinal As Integer = .GetOrdinal(DefectActivity.LinkedJobActivityDescriptor)
            Dim propagateBookedStartOrdinal As Integer = .GetOrdinal(Activity.ShouldWorkChainPropagateBookedStartDateDescriptor)
            Dim propagateCompletionNAOrdinal As Integer = .GetOrdinal(Activity.ShouldWorkChainPropagateCompletionNADescriptor)
            Dim autoCarbonCopyOrdinal As Integer = .GetOrdinal(Activity.AutoCarbonCopyUponCompletionDescriptor)
            Dim linkedAppointmentOrdinal As Integer = .GetOrdinal(Activity.LinkedAppointmentItemReferenceDescriptor)
            Dim createdByOrdinal As Integer = .GetOrdinal(OnSiteBusinessEntityBaseWithSavePattern.CreatedByDescriptor)
            Dim createdOnOrdinal As Integer = .GetOrdinal(OnSiteBusinessEntityBaseWithSavePattern.CreatedOnDescriptor)
            Dim messageIndicatorOrdinal As Integer = .GetOrdinal(Activity.MessageIndicatorDescriptor)
            Dim jobOrdinal As Integer = .GetOrdinal(JobActivity.JobDescriptor)
            Dim baselineOffsetOrdinal As Integer = .GetOrdinal(Activity.BaselineOffsetDescriptor)
            Dim baselineDurationOrdinal As Integer = .GetOrdinal(Activity.BaselineDurationDescriptor)
            Dim bookedStartDateOrdinal As Integer = .GetOrdinal(Activity.BookedStartDateDescriptor)
            Dim forecastedStartDateOrdinal As Integer = .GetOrdinal(Activity.ForecastedStartDateDescriptor)
            Dim startDateOrdinal As Integer = .GetOrdinal(Activity.StartDateDescriptor)
            Dim bookedCompletionDateOrdinal As Integer = .GetOrdinal(Activity.BookedCompletionDateDescriptor)
            Dim completionDateOrdinal As Integer = .GetOrdinal(Activity.CompletionDateDescriptor)
            Dim lateCompletionOrdinal As Integer = .GetOrdinal(Activity.LateCompletionDescriptor)
            Dim forecastedCompletionDateOrdinal As Integer = .GetOrdinal(Activity.ForecastedCompletionDateDescriptor)
            Dim stoppageOrdinal As Integer = .GetOrdinal(JobActivity.StoppageDescriptor)
            Dim jobActivityTypeOrdinal As Integer = .GetOrdinal(JobActivity.JobActivityTypeDescriptor)
            Dim variationOrdinal As Integer = .GetOrdinal(JobVariationActivity.VariationDescriptor)

            Dim parentJob As Job = Nothing

            defectCategories.ToDictionary(Function(dc) dc.PrimaryKey)

            ' Cancellation is checked before each row. Returning 0 leaves the activities already
            ' created in the job collections and jobActivityDictionary, and it skips the
            ' work-chain pass below.
            While .Read()
                If cancellationTokenSource IsNot Nothing AndAlso cancellationTokenSource.IsCancellationRequested Then
                    Return 0
                End If

                ' Rows for jobs not in jobDictionary are skipped entirely. parentJob is reused
                ' across iterations and is overwritten by each lookup.
                If jobDictionary.TryGetValue(.GetGuid(jobOrdinal), parentJob) Then
                    Dim loadedActivity As JobActivity = Nothing
                    Dim defectAct As DefectActivity = Nothing
                    Dim variationAct As JobVariationActivity = Nothing

                    ' A NULL type is read with 0 as the fallback and so reaches Case Else. Types 2
                    ' and 1 are added at once to the job's Activities or DefectActivities, while
                    ' type 3 is attached to its variation further down. A type 1 row is also kept
                    ' in defectAct, so only defect rows read the linked-job-activity column.
                    ' BeginLoadEntity is called before any property is set.
                    Select Case .GetInt32(jobActivityTypeOrdinal, 0)
                        Case 2
                            loadedActivity = New JobActivity()
                            loadedActivity.BeginLoadEntity()
                            parentJob.Activities.AddFromDataBase(loadedActivity)
                        Case 1
                            defectAct = New DefectActivity()
                            defectAct.BeginLoadEntity()
                            loadedActivity = defectAct
                            parentJob.DefectActivities.AddFromDataBase(defectAct)
                        Case 3
                            variationAct = New JobVariationActivity()
                            variationAct.BeginLoadEntity()
                            loadedActivity = variationAct
                        Case Else
                            Throw New ArgumentOutOfRangeException(JobActivity.JobActivityTypeDescriptor.Name, "JobActivityType must be 1 (DefectActivity) or 2 (JobActivity) or 3 (JobVariationActivity).")
                    End Select

                    loadedActivity.m_ActivityID = .GetGuid(activityIDOrdinal)
                    ' The service is read through the dictionary indexer, so a service ID missing
                    ' from serviceDictionary raises KeyNotFoundException rather than leaving
                    ' Service empty.
                    loadedActivity.Service = serviceDictionary(.GetGuid(serviceOrdinal))
                    ' A NULL provider leaves ServiceProvider untouched. A provider ID not found in
                    ' serviceProviderDictionary is queued with that ID in
                    ' activitiesNeedingServiceProviders. Because the property is passed ByRef, the
                    ' failed TryGetValue writes Nothing back to it.
                    If Not .IsDBNull(serviceProviderOrdinal) Then
                        If Not serviceProviderDictionary.TryGetValue(.GetGuid(serviceProviderOrdinal), loadedActivity.ServiceProvider) Then
                            activitiesNeedingServiceProviders.Add(New KeyValuePair(Of JobActivity, Guid)(loadedActivity, .GetGuid(serviceProviderOrdinal)))
                        End If
                    End If
                    loadedActivity.Sequence = .GetInt32(sequenceOrdinal)
                    loadedActivity.Offset = .GetInt32(offsetOrdinal)
                    loadedActivity.Duration = .GetInt32(durationOrdinal)
                    loadedActivity.Milestone = .GetBoolean(milestoneOrdinal)
                    loadedActivity.ServiceDescriptionFreeTextOverride = .GetString(serviceDescriptionOverrideOrdinal, CType(Nothing, String))
                    ' A user not found in userDictionary leaves User as Nothing, through the same
                    ' ByRef copy-back.
                    userDictionary.TryGetValue(.GetGuid(userOrdinal, Guid.Empty), loadedActivity.User)
                    loadedActivity.ReforecastBaselines = .GetBoolean(reforecastBaselinesOrdinal, False)
                    ' Only the previous activity's ID is kept here; the object itself is attached
                    ' in the loop after the reader is exhausted.
                    If Not .IsDBNull(workChainPreviousOrdinal) Then
                        workChainLinks.Add(loadedActivity, .GetGuid(workChainPreviousOrdinal))
                    End If
                    loadedActivity.NotApplicable = .GetBoolean(notApplicableOrdinal)
                    loadedActivity.MasterSubBulkChangeable = .GetBoolean(masterSubBulkChangeableOrdinal)
                    loadedActivity.LinkedAppointmentItemReferenceID = .GetNullableGuid(linkedAppointmentOrdinal)
                    loadedActivity.BaselineOffset = .GetInt32(baselineOffsetOrdinal)
                    loadedActivity.BaselineDuration = .GetInt32(baselineDurationOrdinal)
                    loadedActivity.BookedStartDate = .GetNullableDateTime(bookedStartDateOrdinal)
                    ' The forecast dates are read without a NULL fallback, unlike the booked,
                    ' start and completion dates on the neighbouring lines.
                    loadedActivity.SetForecastedStartDate(.GetDateTime(forecastedStartDateOrdinal))
                    loadedActivity.StartDate = .GetNullableDateTime(startDateOrdinal)
                    loadedActivity.BookedCompletionDate = .GetNullableDateTime(bookedCompletionDateOrdinal)
                    loadedActivity.SetForecastedCompletionDate(.GetDateTime(forecastedCompletionDateOrdinal))
                    loadedActivity.CompletionDate = .GetNullableDateTime(completionDateOrdinal)
                    loadedActivity.LateCompletion = .GetString(lateCompletionOrdinal, String.Empty)
                    ' A NULL stoppage is read as 0 before the cast to StoppageTypeEnum.
                    loadedActivity.Stoppage = CType(.GetInt32(stoppageOrdinal, 0), JobActivity.StoppageTypeEnum)
                    loadedActivity.IsContractTrigger = .GetBoolean(isContractTriggerOrdinal)
                    loadedActivity.IsContractComparison = .GetBoolean(isContractComparisonOrdinal)
                    loadedActivity.ClientPortalContractWeight = .GetNullableInt32(clientPortalContractWeightOrdinal)
                    loadedActivity.ClientPortalProgressActivity = .GetNullableBoolean(clientPortalProgressOrdinal)
                    loadedActivity.AutoCarbonCopyUponCompletion = .GetBoolean(autoCarbonCopyOrdinal)
                    loadedActivity.m_MessageIndicator = CType(.GetInt32(messageIndicatorOrdinal), Activity.MessageIndicatorEnum)
                    ' The linked job activity is stored as a nullable ID rather than as an object,
                    ' and only for defect activities.
                    If defectAct IsNot Nothing Then
                        defectAct.LinkedJobActivityIDOnLoad = .GetNullableGuid(linkedJobActivityOrdinal)
                    End If
                    loadedActivity.SetCreatedByWhileLoading(.GetString(createdByOrdinal))
                    ' ToLocalTime treats the column as UTC. A NULL falls back to the current UTC
                    ' time before the conversion.
                    loadedActivity.CreatedOn = .GetDateTime(createdOnOrdinal, DateTime.UtcNow).ToLocalTime()
                    loadedActivity.ShouldWorkChainPropagateBookedStartDate = .GetBoolean(propagateBookedStartOrdinal)
                    loadedActivity.ShouldWorkChainPropagateCompletionNA = .GetBoolean(propagateCompletionNAOrdinal)

                    ' Plain and defect activities get the job directly. A variation activity
                    ' instead gets the variation named by its variation column and is added to
                    ' that variation's Activities, so jobVariationDictionary must already hold the
                    ' variations that LoadVariations fills.
                    If Not TypeOf loadedActivity Is JobVariationActivity Then
                        loadedActivity.Job = parentJob
                    Else
                        jobVariationDictionary.TryGetValue(.GetGuid(variationOrdinal, Guid.Empty), variationAct.Variation)
                        variationAct.Variation.Activities.AddFromDataBase(variationAct)
                    End If

                    ' Add throws on a duplicate activity ID, including an ID already placed in the
                    ' dictionary before this call.
                    jobActivityDictionary.Add(loadedActivity.PrimaryKey, loadedActivity)
                End If
            End While

            ' Each stored ID is looked up among all loaded activities, and an ID with no match
            ' sets WorkChainPreviousActivity to Nothing. For example, rows A then B, with B
            ' pointing to A and A pointing to an absent C, give B's previous as A and A's previous
            ' as Nothing.
            For Each link As KeyValuePair(Of Activity, Guid) In workChainLinks
                Dim previousActivity As JobActivity = Nothing
                jobActivityDictionary.TryGetValue(link.Value, previousActivity)
                link.Key.WorkChainPreviousActivity = previousActivity
            Next
            workChainLinks.Clear()
        End With

        Return jobActivityDictionary.Count
    End Function

    ''' <summary>
    ''' Loads the answers for the activities of the jobs in jobFilterTable through a load builder
    ''' given both dictionaries, then adds each answer to its ParentActivity's QuestionAnswers. It
    ''' returns the number of answers, or 0 when none are found.
    ''' </summary>
    Private Shared Function LoadActivityQuestionAnswers(activityDictionary As Dictionary(Of Guid, JobActivity), serviceQuestionDictionary As Dictionary(Of Guid, ServiceQuestion), jobFilterTable As String, cancellationTokenSource As CancellationTokenSource, sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
        Using timer As New DebugLoadTimer("Activity QuestionAnswers")
            Dim loadBuilder As SqlLoadBuilderWithContext(Of JobActivityQuestionAnswer) = JobActivityQuestionAnswer.GetLoadBuilder(Of JobActivity)(activityDictionary, serviceQuestionDictionary)
            ' The token is handed to the builder; this method makes no per-row check of its own.
            If cancellationTokenSource IsNot Nothing Then
                loadBuilder.CancellationToken = cancellationTokenSource.Token
            End If

            ' The template joins the answer table to JobActivity and then to the job filter table,
            ' so only answers belonging to filtered jobs are returned. Each placeholder is
            ' replaced by a table name, the builder's alias, or a column name taken from a
            ' descriptor.
            Dim joinQuery As New StringBuilder(128)
            joinQuery.AppendLine("JOIN <JobActivityTable> AS ja ON <DatabaseTableAlias>.<JobActivity> = ja.<JobActivityID>")
            joinQuery.AppendLine("JOIN <JobFilterTable> AS fj   ON ja.<Job> = fj.<JobID>")
            joinQuery.Replace("<JobActivityTable>", "JobActivity")
            joinQuery.Replace("<DatabaseTableAlias>", loadBuilder.DatabaseTableAlias)
            joinQuery.Replace("<JobActivity>", QuestionAnswer.ActivityDescriptor.DatabaseColumnName)
            joinQuery.Replace("<JobActivityID>", Activity.ActivityIDDescriptor.DatabaseColumnName)
            joinQuery.Replace("<JobFilterTable>", jobFilterTable)
            joinQuery.Replace("<Job>", JobActivity.JobDescriptor.DatabaseColumnName)
            joinQuery.Replace("<JobID>", JobIDDescriptor.DatabaseColumnName)
            loadBuilder.DatabaseTableJoinQuery = joinQuery.ToString()
            loadBuilder.DatabaseTable = "JobActivityQuestionAnswer"

            Dim answers As List(Of JobActivityQuestionAnswer) = loadBuilder.Load(sqlConn, sqlTrans)
            ' For an empty result LoadedRecords stays unset, so GetValueOrDefault in the return
            ' yields 0.
            If Not answers.IsNullOrEmpty() Then
                timer.LoadedRecords = answers.Count
                answers.ForEach(Sub(q) q.ParentActivity.QuestionAnswers.AddFromDataBase(q))
            End If

            Return timer.LoadedRecords.GetValueOrDefault
        End Using
    End Function

    ''' <summary>
    ''' Loads predecessor links from the JobActivityPredecessor table for jobs in jobFilterTable,
    ''' with the builder given activityDictionary. It then lets each link associate its source with
    ''' its destination and returns the number of links loaded.
    ''' </summary>
    Private Shared Function LoadPredecessors(activityDictionary As Dictionary(Of Guid, JobActivity), jobFilterTable As String, cancellationTokenSource As CancellationTokenSource, sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
        Using timer As New DebugLoadTimer("Predecessors and Successors")
            Dim loadBuilder As NewOnSiteSqlLoadBuilder(Of ActivityStartLink) = ActivityStartLink.GetLoadBuilder(Of JobActivity)("JobActivityPredecessor", JobActivity.Predecessor_WorkflowIDDescriptor, activityDictionary)
            If cancellationTokenSource IsNot Nothing Then
                loadBuilder.CancellationToken = cancellationTokenSource.Token
            End If

            Dim joinQuery As New StringBuilder(128)
            ' The join matches the link's predecessor workflow column against job IDs, so a link
            ' is loaded only when its predecessor workflow is one of the filtered jobs.
            joinQuery.AppendLine("JOIN <JobFilterTable> AS fj ON <PredecessorTableAlias>.<PredecessorWorkflow> = fj.<JobID>")
            joinQuery.Replace("<JobFilterTable>", jobFilterTable)
            joinQuery.Replace("<PredecessorTableAlias>", loadBuilder.SqlTableAlias)
            joinQuery.Replace("<PredecessorWorkflow>", JobActivity.Predecessor_WorkflowIDDescriptor.DatabaseColumnName)
            joinQuery.Replace("<JobID>", JobIDDescriptor.DatabaseColumnName)
            loadBuilder.SqlTableJoinQuery = joinQuery.ToString()

            Dim links As List(Of ActivityStartLink) = loadBuilder.Load(sqlConn, sqlTrans)
            links.ForEach(Sub(x) x.AssociateSourceToDestination())

            timer.LoadedRecords = links?.Count
            Return timer.LoadedRecords.GetValueOrDefault
        End Using
    End Function

    ''' <summary>
    ''' Adds each job's own non-work-day events to its workflow calendar. Rows whose job is not in
    ''' jobDictionary are skipped. Columns that the repeat cycle or end type leave unused hold NULL
    ''' and are read the way NonWorkDayEvent.GetLoadBuilder reads them. Returns the number of events
    ''' added, or 0 when cancelled.
    ''' </summary>
    Private Shared Function LoadJobNonWorkDayEvents(sqlReader As SqlDataReader, jobDictionary As Dictionary(Of Guid, Job), cancellationTokenSource As CancellationTokenSource) As Integer
        ' Counts only the events added by this call, unlike the dictionary-size counts returned by
        ' LoadActivities and LoadVariations.
        Dim loadedCount As Integer = 0

        With sqlReader
            Dim eventIdOrdinal As Integer = .GetOrdinal(NonWorkDayEvent.EventIDDescriptor)
            Dim jobIdOrdinal As Integer = .GetOrdinal(JobIDDescriptor)
            Dim nameOrdinal As Integer = .GetOrdinal(NonWorkDayEvent.NameDescriptor)
            Dim nonWorkDayOrdinal As Integer = .GetOrdinal(NonWorkDayEvent.NonWorkDayDescriptor)
            Dim startDateOrdinal As Integer = .GetOrdinal(NonWorkDayEvent.StartDateDescriptor)
            Dim repeatCycleOrdinal As Integer = .GetOrdinal(NonWorkDayEvent.RepeatCycleDescriptor)
            Dim repeatEveryOrdinal As Integer = .GetOrdinal(NonWorkDayEvent.RepeatEveryDescriptor)
            Dim endOccurencesOrdinal As Integer = .GetOrdinal(NonWorkDayEvent.EndOccurencesDescriptor)
            Dim endDateOrdinal As Integer = .GetOrdinal(NonWorkDayEvent.EndDateDescriptor)
            Dim mondayOrdinal As Integer = .GetOrdinal(NonWorkDayEvent.MondayDescriptor)
            Dim tuesdayOrdinal As Integer = .GetOrdinal(NonWorkDayEvent.TuesdayDescriptor)
            Dim wednesdayOrdinal As Integer = .GetOrdinal(NonWorkDayEvent.WednesdayDescriptor)
            Dim thursdayOrdinal As Integer = .GetOrdinal(NonWorkDayEvent.ThursdayDescriptor)
            Dim fridayOrdinal As Integer = .GetOrdinal(NonWorkDayEvent.FridayDescriptor)
            Dim saturdayOrdinal As Integer = .GetOrdinal(NonWorkDayEvent.SaturdayDescriptor)
            Dim sundayOrdinal As Integer = .GetOrdinal(NonWorkDayEvent.SundayDescriptor)
            Dim monthlyOptionOrdinal As Integer = .GetOrdinal(NonWorkDayEvent.MonthlyOptionDescriptor)

            While .Read()
                If cancellationTokenSource IsNot Nothing AndAlso cancellationTokenSource.IsCancellationRequested Then
                    Return 0
                End If

                Dim parentJob As Job = Nothing
                If jobDictionary.TryGetValue(.GetGuid(jobIdOrdinal), parentJob) Then
                    Dim jobEvent As New NonWorkDayJobEvent
                    jobEvent.BeginLoadEntity()
                    ' The key is built from the event ID through GetNewElement with the event ID
                    ' descriptor, which gives a one-element Guid key.
                    jobEvent.DataKey = New DataKey(Of Guid) With {.Element1 = .GetNewElement(Of Guid)(NonWorkDayEvent.EventIDDescriptor, sqlReader.GetGuid(eventIdOrdinal))}
                    jobEvent.Name = .GetString(nameOrdinal, String.Empty)
                    jobEvent.NonWorkDay = .GetBoolean(nonWorkDayOrdinal)
                    jobEvent.StartDate = .GetDateTime(startDateOrdinal)
                    ' The cycle is read first: it decides which of the following columns apply.
                    jobEvent.RepeatCycle = CType(.GetInt32(repeatCycleOrdinal), NonWorkDayEvent.RepeatCycleEnum)
                    ' RepeatEvery is read only for repeating events, and a NULL there becomes 0.
                    ' When RepeatCycle is None the property keeps the event's default.
                    If jobEvent.RepeatCycle <> NonWorkDayEvent.RepeatCycleEnum.None Then jobEvent.RepeatEvery = .GetNullableInt32(repeatEveryOrdinal).GetValueOrDefault
                    ' Day flags are read only for weekly events, and a NULL day becomes False.
                    If jobEvent.RepeatCycle = NonWorkDayEvent.RepeatCycleEnum.Weekly Then
                        jobEvent.Monday = .GetNullableBoolean(mondayOrdinal).GetValueOrDefault
                        jobEvent.Tuesday = .GetNullableBoolean(tuesdayOrdinal).GetValueOrDefault
                        jobEvent.Wednesday = .GetNullableBoolean(wednesdayOrdinal).GetValueOrDefault
                        jobEvent.Thursday = .GetNullableBoolean(thursdayOrdinal).GetValueOrDefault
                        jobEvent.Friday = .GetNullableBoolean(fridayOrdinal).GetValueOrDefault
                        jobEvent.Saturday = .GetNullableBoolean(saturdayOrdinal).GetValueOrDefault
                        jobEvent.Sunday = .GetNullableBoolean(sundayOrdinal).GetValueOrDefault
                    End If
                    ' For monthly events, a NULL option falls back to DayOfMonth before the cast.
                    If jobEvent.RepeatCycle = NonWorkDayEvent.RepeatCycleEnum.Monthly Then jobEvent.MonthlyOption = CType(.GetNullableInt32(monthlyOptionOrdinal).GetValueOrDefault(NonWorkDayEvent.MonthlyOptionEnum.DayOfMonth), NonWorkDayEvent.MonthlyOptionEnum)
                    ' The end type has no column of its own: it follows from which end column is
                    ' filled, and with neither it stays Never.
                    If Not .IsDBNull(endOccurencesOrdinal) Then
                        jobEvent.EndOccurences = .GetInt32(endOccurencesOrdinal)
                        jobEvent.EndType = NonWorkDayEvent.EndTypeEnum.AfterOccurences
                    End If
                    If Not .IsDBNull(endDateOrdinal) Then
                        jobEvent.EndDate = .GetDateTime(endDateOrdinal)
                        jobEvent.EndType = NonWorkDayEvent.EndTypeEnum.OnDate
                    End If
                    ' The event's Calendar is set to the job's calendar before the event joins
                    ' that calendar's Events.
                    jobEvent.Calendar = parentJob.WorkflowCalendar
                    parentJob.WorkflowCalendar.Events.AddFromDataBase(jobEvent)
                    ' The count rises only for rows whose job was found, so skipped rows do not
                    ' affect the result.
                    loadedCount += 1
                End If
            End While
        End With

        Return loadedCount
    End Function

    ''' <summary>
    ''' Builds a JobVariation for each row whose parent job is in jobDictionary, adds it to the
    ''' job's Variations, and registers it by VariationId in variationDictionary, which
    ''' LoadActivities and LoadVariationAffectedActivities read later. The returned value is the
    ''' dictionary's size, so entries present before the call are counted too.
    ''' </summary>
    Private Shared Function LoadVariations(sqlReader As SqlDataReader, jobDictionary As Dictionary(Of Guid, Job), variationDictionary As Dictionary(Of Guid, JobVariation), cancellationTokenSource As CancellationTokenSource) As Integer
        With sqlReader
            ' The approval and reason domains are fetched once, before the loop; each row's
            ' integer code then indexes them.
            Dim approvalDomain As Domain = DomainCollection.Instance()(DomainEnum.VariationApprovals)
            Dim reasonDomain As Domain = DomainCollection.Instance()(DomainEnum.VariationReasons)

            Dim variationIdOrdinal As Integer = .GetOrdinal(JobVariation.VariationIdDescriptor)
            Dim parentJobOrdinal As Integer = .GetOrdinal(JobVariation.ParentJobDescriptor)
            Dim variationNumberOrdinal As Integer = .GetOrdinal(JobVariation.VariationNumberDescriptor)
            Dim startDateOrdinal As Integer = .GetOrdinal(Workflow.StartDateDescriptor)
            Dim costExGstOrdinal As Integer = .GetOrdinal(JobVariation.CostExGstDescriptor)
            Dim hasBeenInvoicedOrdinal As Integer = .GetOrdinal(JobVariation.HasBeenInvoicedDescriptor)
            Dim invoiceNumberOrdinal As Integer = .GetOrdinal(JobVariation.InvoiceNumberDescriptor)
            Dim gstOrdinal As Integer = .GetOrdinal(JobVariation.GstDescriptor)
            Dim referenceOrdinal As Integer = .GetOrdinal(JobVariation.ReferenceDescriptor)
            Dim summaryOrdinal As Integer = .GetOrdinal(JobVariation.SummaryDescriptor)
            Dim createdOnOrdinal As Integer = .GetOrdinal(OnSiteBusinessEntityBaseWithSavePattern.CreatedOnDescriptor)
            Dim createdByOrdinal As Integer = .GetOrdinal(JobVariation.CreatedByDescriptor)
            Dim lastUpdatedOnOrdinal As Integer = .GetOrdinal(OnSiteBusinessEntityBaseWithSavePattern.LastUpdatedOnDescriptor)
            Dim lastUpdatedByOrdinal As Integer = .GetOrdinal(OnSiteBusinessEntityBaseWithSavePattern.LastUpdatedByDescriptor)
            ' The approval and reason codes are read by literal column names rather than by
            ' descriptors.
            Dim approvalCodeOrdinal As Integer = .GetOrdinal("VariationApprovalCode")
            Dim approvalUpdatedByOrdinal As Integer = .GetOrdinal(JobVariation.ApprovalStateLastUpdatedByDescriptor)
            Dim approvalUpdatedOnOrdinal As Integer = .GetOrdinal(JobVariation.ApprovalStateLastUpdatedOnDescriptor)
            Dim markUpPercentageOrdinal As Integer = .GetOrdinal(JobVariation.MarkUpPercentageDescriptor)
            Dim reasonCodeOrdinal As Integer = .GetOrdinal("VariationReasonCode")
            Dim synchronisedByGatewayOrdinal As Integer = .GetOrdinal(BusinessEntityBase.SynchronisedByGatewayDescriptor.DatabaseColumnName)

            While .Read()
                If cancellationTokenSource IsNot Nothing AndAlso cancellationTokenSource.IsCancellationRequested Then
                    Return 0
                End If

                Dim parentJob As Job = Nothing
                If jobDictionary.TryGetValue(.GetGuid(parentJobOrdinal), parentJob) Then
                    ' The ID, parent job, number and creator go through the constructor. The
                    ' remaining fields are set after BeginLoadEntity.
                    Dim variation As New JobVariation(.GetGuid(variationIdOrdinal), parentJob, .GetInt32(variationNumberOrdinal), .GetString(createdByOrdinal, CType(Nothing, String)))
                    variation.BeginLoadEntity()
                    ' CreatedOn and LastUpdatedOn are converted with ToLocalTime, so both columns
                    ' are treated as UTC. Unlike in LoadActivities, CreatedOn has no NULL fallback
                    ' here.
                    variation.CreatedOn = .GetDateTime(createdOnOrdinal).ToLocalTime()
                    variation.StartDate = .GetDateTime(startDateOrdinal)
                    variation.Reference = .GetString(referenceOrdinal, String.Empty)
                    variation.HasBeenInvoiced = .GetBoolean(hasBeenInvoicedOrdinal)
                    variation.InvoiceNumber = .GetString(invoiceNumberOrdinal, String.Empty)
                    variation.CostExGst = .GetDecimal(costExGstOrdinal)
                    variation.Gst = .GetDecimal(gstOrdinal)
                    variation.Summary = .GetString(summaryOrdinal)
                    variation.LastUpdatedOn = .GetDateTime(lastUpdatedOnOrdinal).ToLocalTime()
                    variation.LastUpdatedBy = .GetString(lastUpdatedByOrdinal, CType(Nothing, String))
                    variation.MarkUpPercentage = .GetDecimal(markUpPercentageOrdinal)
                    variation.SynchronisedByGateway = CType(.GetInt32(synchronisedByGatewayOrdinal), GatewayApplicationEnum)
                    ' The approval state, its updater and its update time are set together through
                    ' SetVariationApproval. The updater and time may be NULL.
                    variation.SetVariationApproval(approvalDomain(.GetInt32(approvalCodeOrdinal)), .GetNullableString(approvalUpdatedByOrdinal, CType(Nothing, String)), .GetNullableDateTime(approvalUpdatedOnOrdinal))
                    variation.Reason = reasonDomain(.GetInt32(reasonCodeOrdinal))
                    parentJob.Variations.AddFromDataBase(variation)
                    ' Add throws on a duplicate VariationId.
                    variationDictionary.Add(variation.VariationId, variation)
                End If
            End While
        End With

        Return variationDictionary.Count
    End Function

    ''' <summary>
    ''' Reads variation-to-activity ID pairs and adds each matching activity to its variation's
    ''' AffectedActivities, so LoadVariations and LoadActivities must have filled both dictionaries
    ''' first. A row counts only when both IDs are found. For example, three rows where one activity
    ''' ID is unknown return 2.
    ''' </summary>
    Private Shared Function LoadVariationAffectedActivities(sqlReader As SqlDataReader, variationDictionary As Dictionary(Of Guid, JobVariation), jobActivityDictionary As Dictionary(Of Guid, JobActivity), cancellationTokenSource As CancellationTokenSource) As Integer
        Dim loadedCount As Integer = 0

        With sqlReader
            ' The two columns are found by literal names, not by descriptors.
            Dim variationIdOrdinal As Integer = .GetOrdinal("VariationId")
            Dim activityIdOrdinal As Integer = .GetOrdinal("ActivityID")

            While .Read()
                If cancellationTokenSource IsNot Nothing AndAlso cancellationTokenSource.IsCancellationRequested Then
                    Return 0
                End If

                Dim variation As JobVariation = Nothing
                If variationDictionary.TryGetValue(.GetGuid(variationIdOrdinal), variation) Then
                    Dim affectedActivity As JobActivity = Nothing
                    If jobActivityDictionary.TryGetValue(.GetGuid(activityIdOrdinal), affectedActivity) Then
                        variation.AffectedActivities.AddFromDataBase(affectedActivity)
                        loadedCount += 1
                    End If
                End If
            End While
        End With

        Return loadedCount
    End Function

End Class
