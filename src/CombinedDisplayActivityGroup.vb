' Collects the activities of one job, or of one contact's workflows, for combined display,
' narrowing them with the activity search filter options supplied at construction.
' GetDynamicActivities chooses the job path or the contact path. Each path applies its own
' workflow-status filtering and then the shared GetFilteredActivities chain, which ends with the
' caller-settable AdditionalActivityFilter. Each surviving activity is wrapped in a
' CombinedDisplayActivity that refers back to this group. Construction subscribes to reforecast
' events from the job and its variations, or from the contact's workflows, and re-raises them as
' GroupedWorkflowReforecasted; DisconnectEvents removes those handlers from the same sources.
Imports FenvoRix.Foundation

Public Class CombinedDisplayActivityGroup
    Inherits DynamicEntity(Of Job, Contact)

    ''' <summary>
    ''' Contract number descriptor of the job, registered under the alias of the first entity so it
    ''' can be bound as a property of the group.
    ''' </summary>
    Public Shared ReadOnly Job_ContractNoDescriptor As BusinessEntityPropertyDescriptor = DynamicEntity.GetDynamicBusinessEntityPropertyDescriptor(DynamicEntity(Of Job).GetEntity1Alias, Job.ContractNoDescriptor)

    ''' <summary>
    ''' Raised with the group as sender when any subscribed job, variation or contact workflow
    ''' reports that reforecasting is complete.
    ''' </summary>
    Public Event GroupedWorkflowReforecasted As EventHandler(Of EventArgs)

    ''' <summary>
    ''' Set once in the constructor and read by every filtering method, so it must not be Nothing
    ''' when GetDynamicActivities runs.
    ''' </summary>
    Private m_ActivityFilterOptions As ActivitySearchFilterState.ActivitySearchFilterLoadOptions
    ''' <summary>
    ''' Optional caller predicate; Nothing means no extra restriction (see
    ''' AdditionalActivityFilter).
    ''' </summary>
    Private m_AdditionalActivityFilter As Func(Of Activity, Boolean)

    ''' <summary>
    ''' The entities are assigned before ConnectEvents because ConnectEvents chooses its event
    ''' sources by checking whether Entity1 is set.
    ''' </summary>
    Private Sub New(entity1 As Job, entity2 As Contact, activityFilterOptions As ActivitySearchFilterState.ActivitySearchFilterLoadOptions)
        Me.Entity1 = entity1
        Me.Entity2 = entity2
        m_ActivityFilterOptions = activityFilterOptions
        ConnectEvents()
    End Sub

    ''' <summary>
    ''' Contact-only group: Entity1 stays Nothing, so every member follows the contact branch.
    ''' </summary>
    Public Sub New(contact As Contact, activityFilterOptions As ActivitySearchFilterState.ActivitySearchFilterLoadOptions)
        Me.New(Nothing, contact, activityFilterOptions)
    End Sub

    ''' <summary>
    ''' The job's client is stored as Entity2, but because Entity1 is set the job branch always
    ''' takes precedence; job must not be Nothing since job.Client is read here.
    ''' </summary>
    Public Sub New(job As Job, activityFilterOptions As ActivitySearchFilterState.ActivitySearchFilterLoadOptions)
        Me.New(job, job.Client, activityFilterOptions)
    End Sub

    ''' <summary>
    ''' A job group always reports "Job", even though it also holds the client; a contact group
    ''' reports its runtime type name split into words.
    ''' </summary>
    Public ReadOnly Property GroupFriendlyName As String
        Get
            If Entity1 IsNot Nothing Then
                Return "Job"
            ElseIf Entity2 IsNot Nothing Then
                Return Entity2.GetType.Name.ToSpaceSeperatedPascalCaseString
            Else
                Return "Unknown"
            End If
        End Get
    End Property
    Public Property AdditionalActivityFilter As Func(Of Activity, Boolean)
        Get
            ' Falls back to an accept-all lambda so the final Where in GetFilteredActivities never
            ' receives Nothing.
            Return If(m_AdditionalActivityFilter, Function(x) True)
        End Get
        Set
            m_AdditionalActivityFilter = Value
        End Set
    End Property

    ''' <summary>
    ''' The filtered activities are copied into the list, but the closing Select is deferred, so
    ''' each enumeration of the result creates new CombinedDisplayActivity wrappers.
    ''' </summary>
    Public Function GetDynamicActivities() As IEnumerable(Of CombinedDisplayActivity)
        Dim activities = New List(Of Activity)
        If Entity1 IsNot Nothing Then
            activities.AddRange(GetFilteredJobActivities(Entity1.GetAllActivities))
        Else
            ' Contact path: workflows are filtered first, then the activities of the remaining
            ' workflows are flattened and filtered.
            activities.AddRange(GetFilteredContactActivities(GetFilteredContactWorkflows(Entity2.Workflows).SelectMany(Function(c) c.Activities)))
        End If
        Return activities.Select(Function(a) New CombinedDisplayActivity(a, Me))
    End Function

    ''' <summary>
    ''' Job takes precedence over contact; the exception is thrown only when both entities are
    ''' Nothing.
    ''' </summary>
    Public Function GetIDocumentContainer() As IDocumentContainer
        If Entity1 IsNot Nothing Then
            Return Entity1
        ElseIf Entity2 IsNot Nothing Then
            Return Entity2
        End If
        Throw New Exception("Unable to get the Document Container for the Group.")
    End Function

    Public Function GetIEmailRecipientContainer() As IEmailRecipientContainer
        If Entity1 IsNot Nothing Then
            Return Entity1
        ElseIf Entity2 IsNot Nothing Then
            ' TryCast returns Nothing, rather than throwing, when the contact's runtime type does
            ' not implement IEmailRecipientContainer.
            Return TryCast(Entity2, IEmailRecipientContainer)
        End If
        Throw New Exception("Unable to get the Document Container for the Group.")
    End Function

    Public Function GetIMessageContainer() As IMessageContainer
        If Entity1 IsNot Nothing Then
            Return Entity1
        ElseIf Entity2 IsNot Nothing Then
            Return Entity2
        End If
        Throw New Exception("Unable to get the Message Container for the Group.")
    End Function

    ''' <summary>
    ''' Mirrors ConnectEvents, but re-reads variations and workflows now, so removal targets the
    ''' current collections rather than those captured at construction.
    ''' </summary>
    Public Sub DisconnectEvents()
        If Entity1 IsNot Nothing Then
            RemoveHandler Entity1.ReforecastActivitiesComplete, AddressOf OnGroupedWorkflowReforecasted
            RemoveHandler Entity1.ReforecastDefectActivitiesComplete, AddressOf OnGroupedWorkflowReforecasted
            Entity1.Variations.ToList.ForEach(Sub(v) RemoveHandler v.ReforecastActivitiesComplete, AddressOf OnGroupedWorkflowReforecasted)
            Exit Sub
        End If
        Entity2.Workflows.ToList.ForEach(Sub(w) RemoveHandler w.ReforecastActivitiesComplete, AddressOf OnGroupedWorkflowReforecasted)
    End Sub
#Region " Private Methods "
    ''' <summary>
    ''' Workflow-level filters for the contact path: a status set and a case-insensitive substring
    ''' of the workflow name; an empty status list or empty name leaves that criterion off.
    ''' </summary>
    Private Function GetFilteredContactWorkflows(Of TWorkflow As ContactWorkflow)(workflows As IEnumerable(Of TWorkflow)) As IEnumerable(Of TWorkflow)
        With m_ActivityFilterOptions.ContactWorkflowLoadOptions

            'Workflow Status
            If .WorkflowStatuses.IsNullOrEmpty = False Then
                ' Hashing the statuses gives fast lookups inside the deferred Where.
                Dim workflowStatuses = New HashSet(Of WorkflowStatus)(.WorkflowStatuses)
                workflows = workflows.Where(Function(w) WorkflowStatus.IsWithin(w.WorkflowStatus, workflowStatuses))
            End If
            'Workflow Name
            If String.IsNullOrEmpty(.Name) = False Then workflows = workflows.Where(Function(w) w.Name.Contains(.Name, StringComparison.CurrentCultureIgnoreCase))

        End With
        Return workflows
    End Function
    Private Function GetFilteredJobActivities(Of TActivity As {Activity})(activities As IEnumerable(Of TActivity)) As IEnumerable(Of TActivity)
        Dim jobLoadOptions = m_ActivityFilterOptions.JobLoadOptions
        If jobLoadOptions IsNot Nothing Then
            ' The CType requires ActivityLoadOptions to be an AllJobActivitiesLoadOptions,
            ' otherwise an InvalidCastException is thrown.
            With CType(jobLoadOptions.ActivityLoadOptions, JobLoadOptions.AllJobActivitiesLoadOptions)
                'Job Activity - Workflow status
                activities = GetFilteredActivitiesByWorkflowStatus(activities, .WorkflowStatuses)
                ' Variation activities survive only when their variation's ActiveWorkflow is True;
                ' other activity types always pass this step.
                If jobLoadOptions.JobVariationLoadOptions.OnlyLoadAcceptedVariationActivities Then activities = activities.Where(Function(x) If(TypeOf x Is JobVariationActivity, TryCast(x, JobVariationActivity).Variation.ActiveWorkflow, True))
            End With
        End If
        Return GetFilteredActivities(activities)
    End Function
    Private Function GetFilteredContactActivities(Of TActivity As {Activity})(activities As IEnumerable(Of TActivity)) As IEnumerable(Of TActivity)
        ' Client options win over person options; when both are Nothing, status filtering is
        ' skipped and only the shared filters apply.
        Dim clientLoadOption = If(m_ActivityFilterOptions.ClientLoadOptions, m_ActivityFilterOptions.PersonLoadOptions)
        If clientLoadOption IsNot Nothing Then
            'All Client Activities - Workflow status
            activities = GetFilteredActivitiesByWorkflowStatus(activities, clientLoadOption.WorkflowLoadOptions.ActivityLoadOptions.WorkflowStatuses)
        End If
        Return GetFilteredActivities(activities)
    End Function
    ''' <summary>
    ''' Each step wraps the sequence in another Where, so nothing is evaluated until enumeration and
    ''' an activity must pass every criterion.
    ''' </summary>
    Private Function GetFilteredActivities(Of TActivity As {Activity})(activities As IEnumerable(Of TActivity)) As IEnumerable(Of TActivity)
        'Different activity types
        If m_ActivityFilterOptions.JobLoadOptions IsNot Nothing Then
            With CType(m_ActivityFilterOptions.JobLoadOptions.ActivityLoadOptions, JobLoadOptions.AllJobActivitiesLoadOptions)

                If .HasJobActivities = False Then
                    ' Compares exact runtime types, so only plain JobActivity instances are
                    ' dropped; subclasses are governed by their own flags below.
                    activities = activities.Where(Function(x) x.GetType IsNot GetType(JobActivity))
                End If
                If .HasDefectActivities = False Then
                    activities = activities.Where(Function(x) TypeOf x IsNot DefectActivity)
                End If
                If .HasVariationActivities = False Then
                    activities = activities.Where(Function(x) TypeOf x IsNot JobVariationActivity)
                End If
            End With
        End If
        'Service Providers 
        If m_ActivityFilterOptions.ActivityServiceProviderHasProblem = True Then
            activities = activities.Where(Function(x) x.ServiceProvider IsNot Nothing).
                Where(Function(x) x.ServiceProvider.ProblemState IsNot ServiceProvider.Options.EntityOkProblemStateCode)
        ElseIf m_ActivityFilterOptions.ActivityServiceProviderHasProblem IsNot Nothing Then
            activities = activities.Where(Function(x) x.ServiceProvider IsNot Nothing).
                Where(Function(x) x.ServiceProvider.ProblemState Is ServiceProvider.Options.EntityOkProblemStateCode)

        End If

        'Activity Details
        With m_ActivityFilterOptions.ActivityLoadOptions

            If .IsMilestoneActivity Then activities = activities.Where(Function(x) x.Milestone)
            If .AllPredecessorActivitiesAreComplete = True Then activities = activities.Where(Function(x) Activity.AreAllPredecessorsComplete(x, Nothing))

            If .IsNotApplicableActivity IsNot Nothing Then
                ' Nothing leaves both applicable and not-applicable activities in.
                activities = activities.Where(Function(a) a.NotApplicable = .IsNotApplicableActivity.Value)
            End If
            ' Activities without a service provider are dropped before their provider's compliance
            ' state is compared.
            If m_ActivityFilterOptions.ActivityServiceProviderCompliance IsNot Nothing Then activities = activities.Where(Function(x) x.ServiceProvider IsNot Nothing).
                                             Where(Function(x) x.ServiceProvider.ComplianceState = m_ActivityFilterOptions.ActivityServiceProviderCompliance.Value)

            ' Reused for every date range below: a Nothing picker state accepts any date,
            ' otherwise the picker's IsValidDate decides.
            Dim forecastedStartDatePredicate = Function(dateRangePickerState As DateRangePickerState, date1 As Date?) If(dateRangePickerState Is Nothing, True, dateRangePickerState.IsValidDate(date1, True))
            activities = activities.Where(Function(a) forecastedStartDatePredicate(.ForecastedStartDateState, a.ForecastedStartDate))

            activities = activities.Where(Function(a) forecastedStartDatePredicate(.BookedStartDateState, a.BookedStartDate))
            activities = activities.Where(Function(a) forecastedStartDatePredicate(.StartDateState, a.StartDate))

            activities = activities.Where(Function(a) forecastedStartDatePredicate(.ForecastedCompletionDateState, a.ForecastedCompletionDate))

            activities = activities.Where(Function(a) forecastedStartDatePredicate(.BookedCompletionDateState, a.BookedCompletionDate))
            activities = activities.Where(Function(a) forecastedStartDatePredicate(.CompletionDateState, a.CompletionDate))

            activities = activities.Where(Function(a) forecastedStartDatePredicate(.PreferredStartDate, a.PreferredStartDate))
            activities = activities.Where(Function(a) forecastedStartDatePredicate(.PreferredCompletionDate, a.PreferredCompletionDate))

            'Service Type
            If .ServiceTypes.Any Then
                Dim serviceTypes = New HashSet(Of ServiceType)(.ServiceTypes)
                ' Defect activities are matched by their defect type instead of their service's
                ' type.
                activities = activities.Where(Function(a) serviceTypes.Contains(If(TypeOf (a) Is DefectActivity, TryCast(a, DefectActivity).DefectType, a.Service.Type)))
            End If
            'Service Provider
            If .ServiceProviders.Any Then
                ' Providers are compared by data key, not by reference.
                Dim serviceProviders = New HashSet(Of ServiceProvider)(.ServiceProviders, CType(IDataKeySupport.GetComparerByDataKey, IEqualityComparer(Of ServiceProvider)))
                ' An activity without a provider is tested as EmptyServiceProvider, so it passes
                ' only when that placeholder is among the selected providers.
                activities = activities.Where(Function(a) serviceProviders.Contains(If(a.ServiceProvider, ServiceProvider.EmptyServiceProvider)))
            End If
            'Service
            If .Services.Any Then
                ' Services are also compared by data key.
                Dim services = New HashSet(Of Service)(.Services, CType(IDataKeySupport.GetComparerByDataKey, IEqualityComparer(Of Service)))
                activities = activities.Where(Function(a) services.Contains(a.Service))
            End If

            'Only Real Users are taken into account (filtering by the AllUser is achieved with UserLoadOption.None)
            If .Users.Any And .Users.Contains(User.AllUser) = False Then
                Dim users = New HashSet(Of User)(.Users)
                ' Unassigned activities are tested as EmptyUser and pass only when that user is
                ' selected.
                activities = activities.Where(Function(a) users.Contains(If(a.User, User.EmptyUser)))
            End If

            ' For each filter, FirstOrDefault finds the answer whose question key matches the
            ' filter's Entity1 key (Nothing if unanswered), and IsValidQA must accept it; the
            ' first failing filter rejects the activity, and no filters means accept.
            Dim isAnswerToServiceQuestionFilterValid = Function(serviceQuestionFilters As IEnumerable(Of ServiceQuestionFilter), questionAnswers As IEnumerable(Of QuestionAnswer))
                                                           If serviceQuestionFilters.IsNullOrEmpty Then Return True
                                                           For Each serviceQuestionFilter In serviceQuestionFilters
                                                               Dim questionAnswer = questionAnswers.Where(Function(x) x.Question.PrimaryKey.Equals(serviceQuestionFilter.Entity1.PrimaryKey)).FirstOrDefault
                                                               If serviceQuestionFilter.IsValidQA(questionAnswer) = False Then
                                                                   Return False
                                                               End If
                                                           Next
                                                           Return True
                                                       End Function

            ' Only filters relevant to the current activity are applied; they are collected per
            ' activity during enumeration.
            activities = activities.Where(Function(a) isAnswerToServiceQuestionFilterValid(m_ActivityFilterOptions.ServiceQuestionFilters.Where(Function(x) x.IsRelevantToActivity(a)).ToList, a.QuestionAnswers))

        End With
        ' The caller's predicate runs last, after all option-driven filters.
        Return activities.Where(AdditionalActivityFilter)
    End Function
    ''' <summary>
    ''' With a non-empty status list, an activity with no calculatable status is always excluded.
    ''' Example: with only AllActiveJobWorkflowStatus in the list, an active status not listed
    ''' itself is kept, while an inactive one is kept only if AllInactiveJobWorkflowStatus is
    ''' listed. AnyWorkflowStatus admits every activity that has a status.
    ''' </summary>
    Private Function GetFilteredActivitiesByWorkflowStatus(Of TActivity As {Activity})(activities As IEnumerable(Of TActivity), workflowStatuses As IEnumerable(Of WorkflowStatus)) As IEnumerable(Of TActivity)
        If workflowStatuses.IsNullOrEmpty = False Then
            Dim workflowStatusHash = New HashSet(Of WorkflowStatus)(workflowStatuses)

            activities = activities.Where(Function(a) If(a.GetCalculatableWorkflowStatus Is Nothing, False,
                                            If(workflowStatusHash.Contains(WorkflowStatus.AnyWorkflowStatus), True,
                                            If(workflowStatusHash.Contains(a.GetCalculatableWorkflowStatus), True,
                                            If(a.GetCalculatableWorkflowStatus.IsActiveWorkflow, workflowStatusHash.Contains(WorkflowStatus.AllActiveJobWorkflowStatus),
                                               workflowStatusHash.Contains(WorkflowStatus.AllInactiveJobWorkflowStatus))))))
            Return activities
        Else
            Return activities
        End If
    End Function
#End Region
#Region " Events "
    ''' <summary>
    ''' Forwards the original event arguments but replaces the sender with this group.
    ''' </summary>
    Private Sub OnGroupedWorkflowReforecasted(sender As Object, eventArgs As EventArgs)
        RaiseEvent GroupedWorkflowReforecasted(Me, eventArgs)
    End Sub
#End Region

#Region " Construction "
    ''' <summary>
    ''' Variations and workflows are copied with ToList at this moment, so any added later are not
    ''' subscribed; the contact branch needs Entity2 to be set.
    ''' </summary>
    Private Sub ConnectEvents()
        If Entity1 IsNot Nothing Then
            AddHandler Entity1.ReforecastActivitiesComplete, AddressOf OnGroupedWorkflowReforecasted
            AddHandler Entity1.ReforecastDefectActivitiesComplete, AddressOf OnGroupedWorkflowReforecasted
            Entity1.Variations.ToList.ForEach(Sub(v) AddHandler v.ReforecastActivitiesComplete, AddressOf OnGroupedWorkflowReforecasted)
            Exit Sub
        End If
        Entity2.Workflows.ToList.ForEach(Sub(w) AddHandler w.ReforecastActivitiesComplete, AddressOf OnGroupedWorkflowReforecasted)
    End Sub
#End Region
End Class
