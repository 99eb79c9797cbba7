' Holds the selections and option lists for a workflow report covering jobs, job variations and
' contact workflows. Initialize fills the Selectable lists from the database and domain
' collections and sets default selections. The load-option methods turn the selections into
' options for fetching candidate records, and the MeetsFilter methods then check each loaded
' record in memory, sharing two private helpers for the user and job-level checks.
' GetStoredSearchFilterStateRestore maps every selection to a named stored expression so
' UpdateValues and RestoreValues can save and reload them. Restored approval and reason codes are
' looked up in the Selectable lists, so Initialize must run before RestoreValues.
Imports System.Data.SqlClient
Imports FenvoRix.Foundation

''' <summary>
''' Class containing all of the selections made on the 'Standard Filters' tab in the Executive Workflow Report.
''' This applies to both the Job and the Job Variation workflow report.
''' </summary>
Public Class WorkflowExecutiveReportStandardFilterState

	''' <summary>
	''' Each Is...Enabled flag decides whether its list is applied at all. When a flag is off, its
	''' list stays stored but is ignored by the load options and the MeetsFilter checks.
	''' </summary>
	Public Property IsAssignedUsersEnabled As Boolean
	''' <summary>
	''' The property is ReadOnly, so the list reference cannot be replaced, but callers and restore
	''' code change its contents.
	''' </summary>
	Public ReadOnly Property AssignedUsers As New List(Of User)
	''' <summary>
	''' Has an effect only while IsAssignedUsersEnabled is True; every use below tests both flags
	''' together.
	''' </summary>
	Public Property WithActiveActivities As Boolean
	Public Property IncludeMasterSubJobs As Boolean

	Public ReadOnly Property JobWorkflowStatuses As New List(Of WorkflowStatus)
	Public Property IsJobWorkflowStatusesEnabled As Boolean

	''' <summary>
	''' The date ranges are settable rather than ReadOnly because restoring replaces them with newly
	''' deserialised instances.
	''' </summary>
	Public Property VariationCreatedOnDate As New DateRangePickerState
	Public Property VariationLastUpdatedOn As New DateRangePickerState
	Public Property VariationReasons As New List(Of Code)
	Public Property IsVariationReasonsEnabled As Boolean
	Public Property VariationApprovalStates As New List(Of Code)
	Public Property IsVariationApprovalStatesEnabled As Boolean

	Public Property IsRegionsEnabled As Boolean
	Public ReadOnly Property Regions As New List(Of Region)

	Public Property IsMasterSubJobRelationshipsEnabled As Boolean
	Public ReadOnly Property MasterSubJobRelationships As New List(Of SubJobRelationship)

	Public Property WorkflowStartDate As New DateRangePickerState
	Public ReadOnly Property ContactWorkflowStatuses As New List(Of WorkflowStatus)
	Public Property IsContactWorkflowStatusesEnabled As Boolean

	''' <summary>
	''' These are the options offered for selection, filled by Initialize; the restore mapping also
	''' reads them.
	''' </summary>
	Public ReadOnly Property SelectableAssignedUsers As New List(Of User)
	Public ReadOnly Property SelectableJobWorkflowStatuses As New List(Of WorkflowStatus)
	Public ReadOnly Property SelectableContactWorkflowStatuses As New List(Of WorkflowStatus)
	Public ReadOnly Property SelectableRegions As New List(Of Region)
	Public ReadOnly Property SelectableMasterSubJobRelationships As New List(Of SubJobRelationship)
	Public ReadOnly Property SelectableVariationReasons As New List(Of Code)
	Public ReadOnly Property SelectableVariationApprovalStates As New List(Of Code)

	''' <summary>
	''' Gives the client and person options the same workflow settings; ContactWorkflowStatuses are
	''' not applied here and are checked only in ContactWorkflowMeetsFilter.
	''' </summary>
	Public Function GetContactLoadOptions() As (ClientLoadOptions, PersonLoadOptions)
		Dim contactLoadOptions As New ValueTuple(Of ClientLoadOptions, PersonLoadOptions)(New ClientLoadOptions, New PersonLoadOptions)

		' Both tuple items are visited through their shared ContactLoadOptions type, so each one
		' receives identical settings.
		For Each loadOption As ContactLoadOptions In {contactLoadOptions.Item1, contactLoadOptions.Item2}
			loadOption.LoadWorkflows = True 'Only load workflows for the Contacts in question
			loadOption.WorkflowLoadOptions.StartDate = Me.WorkflowStartDate

			If Me.IsAssignedUsersEnabled Then
				loadOption.WorkflowLoadOptions.ActivityLoadOptions.Users.AddRange(Me.AssignedUsers)

				If Me.WithActiveActivities Then
					' With active-only on, loaded activities are limited by a range of type
					' NullCompletionDate, i.e. activities with no completion date.
					loadOption.WorkflowLoadOptions.ActivityLoadOptions.CompletionDateState = New DateRangePickerState With {.Active = True, .DateType = DateRangePickerState.DateTypeEnum.NullCompletionDate}
				End If
			End If
		Next

		Return contactLoadOptions
	End Function

	''' <summary>
	''' Generates a path must be used with the Job.Load method to load the Jobs that meet this filter.
	''' </summary>
	Public Function GenerateJobLoadOptions() As JobLoadOptions
		' Narrows the database load; JobMeetsFilter applies the matching checks to each loaded job
		' in memory.
		Dim loadOptions As New JobLoadOptions With {
			.IncludeQuestionAnswers = False,
			.WithNoLock = True
		}

		'Setup the Workflow Activities Filter
		If Me.IsAssignedUsersEnabled Then
			loadOptions.ActivityLoadOptions.Users.AddRange(Me.AssignedUsers)

			' CType needs ActivityLoadOptions to be an AllJobActivitiesLoadOptions at run time,
			' otherwise it throws InvalidCastException.
			CType(loadOptions.ActivityLoadOptions, JobLoadOptions.AllJobActivitiesLoadOptions).OnlyRetrieveActiveActivities = Me.WithActiveActivities
		End If

		If Me.IsRegionsEnabled Then
			loadOptions.Regions = Me.Regions
		End If

		If Me.IsMasterSubJobRelationshipsEnabled Then
			loadOptions.RelationshipToMasterJob.AddRange(Me.MasterSubJobRelationships)
		End If

		If Me.IsJobWorkflowStatusesEnabled Then
			loadOptions.WorkflowStatuses = Me.JobWorkflowStatuses
		End If

		Return loadOptions
	End Function

	''' <summary>
	''' Generates a path must be used with the Job.Load method to load the Job Variations that meet this filter.
	''' </summary>
	Public Function GenerateJobVariationLoadOptions() As JobLoadOptions
		'Variation Specific Filters
		Dim loadOptions As JobLoadOptions = Me.GenerateJobLoadOptions

		' Starts from the job options, so every job-level filter also applies to variations;
		' HasVariationActivities is set even when the user filter is off.
		CType(loadOptions.ActivityLoadOptions, JobLoadOptions.AllJobActivitiesLoadOptions).HasVariationActivities = True

		' The date ranges are always passed, with no enabled flag in front of them; only approvals
		' and reasons are gated.
		loadOptions.JobVariationLoadOptions.VariationLastUpdatedOn = Me.VariationLastUpdatedOn
		loadOptions.JobVariationLoadOptions.VariationCreatedOn = Me.VariationCreatedOnDate
		loadOptions.JobVariationLoadOptions.OnlyIncludeJobsWithVariations = True

		If Me.IsVariationApprovalStatesEnabled Then
			loadOptions.JobVariationLoadOptions.VariationApprovals = Me.VariationApprovalStates
		End If

		If Me.IsVariationReasonsEnabled Then
			loadOptions.JobVariationLoadOptions.VariationReasons = Me.VariationReasons
		End If

		Return loadOptions
	End Function

	''' <summary>
	''' Builds a fresh getter/setter mapping and lets the stored filter read the current values
	''' through it.
	''' </summary>
	Public Sub UpdateValues(filterToUpdate As StoredSearchFilter)
		filterToUpdate.UpdateStoredValues(Me.GetStoredSearchFilterStateRestore)
	End Sub

	''' <summary>
	''' Uses the same mapping in reverse: date ranges are replaced, and list contents are refilled
	''' from the stored filter.
	''' </summary>
	Public Sub RestoreValues(storedSearchToRestore As StoredSearchFilter)
		Me.GetStoredSearchFilterStateRestore.RestoreValues(storedSearchToRestore)
	End Sub

#Region "Initialise/Query"
	''' <summary>
	''' Clears and refills each Selectable list, then adds default selections; pseudo-options sit at
	''' fixed positions ahead of or after the loaded data.
	''' </summary>
	Public Sub Initialize(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing)
		'Assigned Users filter
		Dim userList As List(Of User) = User.AllUsers.ToList
		' EmptyUser at index 0 is the "unassigned" option; WorkflowActivitiesMeetsFilter matches
		' it against activities whose User is Nothing.
		userList.Insert(0, User.EmptyUser)

		Me.SelectableAssignedUsers.Clear()
		Me.SelectableAssignedUsers.AddRange(userList)

		'Report Filters
		Me.SelectableJobWorkflowStatuses.Clear()
		' The Any, All active and All inactive pseudo-statuses take indices 0 to 2, and the loaded
		' statuses follow in Sequence order.
		Me.SelectableJobWorkflowStatuses.Insert(0, WorkflowStatus.AnyWorkflowStatus)
		Me.SelectableJobWorkflowStatuses.Insert(1, WorkflowStatus.AllActiveJobWorkflowStatus)
		Me.SelectableJobWorkflowStatuses.Insert(2, WorkflowStatus.AllInactiveJobWorkflowStatus)
		Me.SelectableJobWorkflowStatuses.AddRange(JobWorkflowStatus.Load(sqlConn, sqlTrans).OrderBy(Function(x) x.Sequence))

		Me.SelectableContactWorkflowStatuses.Clear()
		' The contact list reuses the same job pseudo-status objects, so WorkflowStatus.IsWithin
		' receives the same markers for contacts.
		Me.SelectableContactWorkflowStatuses.Insert(0, WorkflowStatus.AnyWorkflowStatus)
		Me.SelectableContactWorkflowStatuses.Insert(1, WorkflowStatus.AllActiveJobWorkflowStatus)
		Me.SelectableContactWorkflowStatuses.Insert(2, WorkflowStatus.AllInactiveJobWorkflowStatus)
		Me.SelectableContactWorkflowStatuses.AddRange(ContactWorkflowStatus.Load(sqlConn, sqlTrans).OrderBy(Function(x) x.Sequence))

		Me.SelectableRegions.Clear() 'Load the Regions
		Me.SelectableRegions.AddRange(Region.Load(sqlConn, sqlTrans))
		' AnyRegion is appended after the loaded regions rather than placed first.
		Me.SelectableRegions.Add(Region.AnyRegion)

		Me.SelectableMasterSubJobRelationships.Clear()
		Me.SelectableMasterSubJobRelationships.AddRange(SubJobRelationship.Load(sqlConn, sqlTrans).OrderBy(Function(x) x.Description)) 'Load the Master/Sub-Job Relationships

		Me.SelectableVariationApprovalStates.Clear()
		Me.SelectableVariationApprovalStates.AddRange(DomainCollection.Instance.Item(DomainEnum.VariationApprovals))
		' The domain codes are added first, so these three inserts push them along; with five
		' loaded codes, the list ends up with eight entries, and the loaded codes sit at indices 3
		' to 7.
		Me.SelectableVariationApprovalStates.Insert(0, JobVariation.AnyApproval)
		Me.SelectableVariationApprovalStates.Insert(1, JobVariation.AllActiveApprovals)
		Me.SelectableVariationApprovalStates.Insert(2, JobVariation.AllInactiveApprovals)

		Me.SelectableVariationReasons.AddRange(DomainCollection.Instance.Item(DomainEnum.VariationReasons).OrderBy(Function(x) x.Name))

		'Default Selections
		Me.AssignedUsers.Add(User.CurrentlyLoggedInUser)

		' Defaults: the current user is preselected but IsAssignedUsersEnabled stays False, so it
		' has no effect until the flag is set; job and contact statuses start as all-active and
		' enabled.
		Me.JobWorkflowStatuses.Add(WorkflowStatus.AllActiveJobWorkflowStatus)
		Me.IsJobWorkflowStatusesEnabled = True

		Me.ContactWorkflowStatuses.Add(WorkflowStatus.AllActiveJobWorkflowStatus)
		Me.IsContactWorkflowStatusesEnabled = True
	End Sub
#End Region

#Region "Filter Methods"
	''' <summary>
	''' Returns False at the first failing check, in this order: activity users, parent job filters,
	''' active approval, created and updated ranges, approval states, reasons. WorkflowStartDate is
	''' not checked here.
	''' </summary>
	Public Function VariationMeetsFilter(variation As JobVariation) As Boolean
		'First check the Workflow Activity based filters. This includes the Completion Date and the User filter.
		If WorkflowActivitiesMeetsFilter(variation) = False Then
			Return False
		End If

		'Check the Job filters
		If JobMeetsSimilarWorkflowFilters(variation.ParentJob) = False Then
			Return False
		End If

		'Check that the Job has a workflow that is active
		If Me.IsAssignedUsersEnabled And Me.WithActiveActivities And (variation.ApprovalState.Boolean1.GetValueOrDefault = False) Then
			' VB's And does not short-circuit, so variation.ApprovalState is dereferenced here
			' even when the user filter is off. A Boolean1 of Nothing counts as inactive through
			' GetValueOrDefault.
			Return False
		End If

		'Variation Specific Workflow Filters
		If Me.VariationCreatedOnDate.IsValidDate(variation.CreatedOn, True) = False Then
			Return False
		End If

		If Me.VariationLastUpdatedOn.IsValidDate(variation.LastUpdatedOn, True) = False Then
			Return False
		End If

		' An empty selection list places no restriction on approval states, just as an empty
		' reasons list does at 216.
		If Me.IsVariationApprovalStatesEnabled And Me.VariationApprovalStates.Any Then
			' Selecting AnyApproval accepts every state.
			If Me.VariationApprovalStates.Contains(JobVariation.AnyApproval) = False Then
				Dim activeApprovals As Boolean = Me.VariationApprovalStates.Contains(JobVariation.AllActiveApprovals)

				Dim inactiveApprovals As Boolean = Me.VariationApprovalStates.Contains(JobVariation.AllInactiveApprovals)

				' Selecting both AllActive and AllInactive also accepts every state, since each
				' Boolean1 is either true or not.
				If (activeApprovals And inactiveApprovals) = False Then
					' A variation passes if its state is listed explicitly, or if AllActive is
					' selected and Boolean1 is True, or if AllInactive is selected and Boolean1 is
					' False or Nothing. For example, with {AllActiveApprovals, X} selected, state
					' Y with Boolean1 True passes, and Y with Boolean1 False fails.
					If (Me.VariationApprovalStates.Contains(variation.ApprovalState) = False) And Not (activeApprovals And variation.ApprovalState.Boolean1.GetValueOrDefault) And Not (inactiveApprovals And (variation.ApprovalState.Boolean1.GetValueOrDefault = False)) Then
						'Is Meant to contain Active Approvals but Variation Approval State is not active
						'Is Meant to contain Inactive Approvals but Variation Approval State is active
						Return False
					End If
				End If
			End If
		End If

		If Me.IsVariationReasonsEnabled And Me.VariationReasons.Any Then
			If (Me.VariationReasons.Contains(variation.Reason)) = False Then
				Return False
			End If
		End If

		Return True
	End Function

	''' <summary>
	''' Checks run in this order: activity users, job start date against WorkflowStartDate, then the
	''' shared job-level filters.
	''' </summary>
	Public Function JobMeetsFilter(job As Job) As Boolean
		'First check the Workflow Activity based filters. This includes the Completion Date and the User filter.
		If WorkflowActivitiesMeetsFilter(job) = False Then
			Return False
		End If

		'Check the Job start date
		If Me.WorkflowStartDate.IsValidDate(job.StartDate, True) = False Then
			Return False
		End If

		'Check the Job filters
		If JobMeetsSimilarWorkflowFilters(job) = False Then
			Return False
		End If

		Return True
	End Function

	''' <summary>
	''' Contacts get only the activity, start date and contact status checks; region, relationship
	''' and job status filters do not apply to them.
	''' </summary>
	Public Function ContactWorkflowMeetsFilter(contactWorkflow As Workflow) As Boolean
		'First check the Workflow Activity based filters. This includes the Completion Date and the User filter.
		If WorkflowActivitiesMeetsFilter(contactWorkflow) = False Then
			Return False
		End If

		'Check the Contact start date
		If Me.WorkflowStartDate.IsValidDate(contactWorkflow.StartDate, True) = False Then
			Return False
		End If

		'Check the Contact Workflow status
		If Me.IsContactWorkflowStatusesEnabled And Me.ContactWorkflowStatuses.Any Then
			' How the pseudo-status entries match is decided by WorkflowStatus.IsWithin.
			If (WorkflowStatus.IsWithin(contactWorkflow.WorkflowStatus, Me.ContactWorkflowStatuses)) = False Then
				Return False
			End If
		End If

		Return True 'On all other circumstances the Contact Workflow meets the filters
	End Function

	''' <summary>
	''' Function that checks that the general <c>Workflow</c> activity based filters. 
	''' </summary>
	Private Function WorkflowActivitiesMeetsFilter(workflow As Workflow) As Boolean
		If Me.IsAssignedUsersEnabled Then
			' A selected EmptyUser means "unassigned", so activities with no user count as
			' matches.
			Dim containsUnasignedOption As Boolean = Me.AssignedUsers.Contains(User.EmptyUser)

			' Passes if any activity's user is selected. Unlike the other lists, an empty
			' AssignedUsers with the flag on rejects everything, and so does a workflow with no
			' activities. Example: with {EmptyUser} selected and activity users [A, Nothing], the
			' Nothing user matches.
			If (workflow.Activities.Select(Function(a) a.User).Any(Function(u) Me.AssignedUsers.Contains(u) Or (containsUnasignedOption And (u Is Nothing)))) = False Then
				Return False
			End If

			' This check is separate from the user match, so the incomplete activity need not
			' belong to a selected user.
			If Me.WithActiveActivities And ((workflow.Activities.Any(Function(x) (x.IsComplete = False))) = False) Then
				Return False
			End If
		End If

		Return True
	End Function

	''' <summary>
	''' Function that checks the <c>Job</c> based filter options that either Job or Variation workflows can make use. For example Workflow Status.
	''' </summary>
	Private Function JobMeetsSimilarWorkflowFilters(job As Job) As Boolean
		'Check that the Job has a workflow that is active
		If Me.IsAssignedUsersEnabled And Me.WithActiveActivities And ((job.WorkflowStatus.IsActiveWorkflow = True) = False) Then
			' Rejects the job when user filtering with active-only is on and the job's workflow
			' status is not an active workflow.
			Return False
		End If

		'Check the Master/Sub-Job relationship
		If Me.IsMasterSubJobRelationshipsEnabled And Me.MasterSubJobRelationships.Any Then
			' Only runs when at least one relationship is selected; the matching rule is in
			' SubJobRelationship.
			If SubJobRelationship.JobMeetsSubJobRelationshipFilter(job, Me.MasterSubJobRelationships) = False Then
				Return False
			End If
		End If

		If Me.IsJobWorkflowStatusesEnabled And Me.JobWorkflowStatuses.Any Then
			If (WorkflowStatus.IsWithin(job.WorkflowStatus, Me.JobWorkflowStatuses)) = False Then
				Return False
			End If
		End If

		If Me.IsRegionsEnabled And Me.Regions.Any Then
			' An empty Regions list places no restriction, even while IsRegionsEnabled is True.
			If (Region.IsRegionInList(job.Region, Me.Regions)) = False Then
				Return False
			End If
		End If

		Return True 'On all other circumstances the Job meets the filters
	End Function

#End Region

#Region "Misc."
	''' <summary>
	''' Retrieves the <see cref="StoredSearchFilterState">Restore</see> state for this Executive Workflow Report Filter instance.
	''' </summary>
	Private Function GetStoredSearchFilterStateRestore() As StoredSearchFilterState
		' Each entry pairs a name with a getter and a setter, so one state object serves both
		' saving (UpdateValues) and restoring (RestoreValues).
		Dim state As New StoredSearchFilterState

		state.AddSingleExpression("WithActiveActivities").Initialize(Of Boolean)(Function() Me.WithActiveActivities, Sub(i) Me.WithActiveActivities = i)

		state.AddSingleExpression("IncludeMasterSubJobs").Initialize(Of Boolean)(Function() Me.IncludeMasterSubJobs, Sub(i) Me.IncludeMasterSubJobs = i)

		' Date ranges are stored as Serialise strings. Restoring assigns a new instance, so
		' objects already holding the old range, such as earlier load options, do not see the
		' change.
		state.AddSingleExpression("VariationLastUpdatedOn").Initialize(Of String)(Function() DateRangePickerState.Serialise(Me.VariationLastUpdatedOn), Sub(i) Me.VariationLastUpdatedOn = DateRangePickerState.Deserialise(i))
		state.AddSingleExpression("VariationCreatedOnDate").Initialize(Of String)(Function() DateRangePickerState.Serialise(Me.VariationCreatedOnDate), Sub(i) Me.VariationCreatedOnDate = DateRangePickerState.Deserialise(i))

		state.AddSingleExpression("WorkflowStartDate").Initialize(Of String)(Function() DateRangePickerState.Serialise(Me.WorkflowStartDate), Sub(i) Me.WorkflowStartDate = DateRangePickerState.Deserialise(i))

		' User, status, region and relationship selections are registered by primary key, along
		' with their matching Selectable list.
		state.AddCollectionExpression("AssignedUsers").InitializeForIPrimaryKey(Of User)(Function() Me.AssignedUsers, Function() Me.SelectableAssignedUsers)
		state.AddSingleExpression("IsAssignedUsersEnabled").Initialize(Of Boolean)(Function() Me.IsAssignedUsersEnabled, Sub(i) Me.IsAssignedUsersEnabled = i)

		state.AddCollectionExpression("JobWorkflowStatuses").InitializeForIPrimaryKey(Of WorkflowStatus)(Function() Me.JobWorkflowStatuses, Function() Me.SelectableJobWorkflowStatuses)
		state.AddSingleExpression("IsJobWorkflowStatusesEnabled").Initialize(Of Boolean)(Function() Me.IsJobWorkflowStatusesEnabled, Sub(i) Me.IsJobWorkflowStatusesEnabled = i)

		state.AddCollectionExpression("Regions").InitializeForIPrimaryKey(Of Region)(Function() Me.Regions, Function() Me.SelectableRegions)
		state.AddSingleExpression("IsRegionsEnabled").Initialize(Of Boolean)(Function() Me.IsRegionsEnabled, Sub(i) Me.IsRegionsEnabled = i)

		state.AddCollectionExpression("MasterSubJobRelationships").InitializeForIPrimaryKey(Of SubJobRelationship)(Function() Me.MasterSubJobRelationships, Function() Me.SelectableMasterSubJobRelationships)
		state.AddSingleExpression("IsMasterSubJobRelationshipsEnabled").Initialize(Of Boolean)(Function() Me.IsMasterSubJobRelationshipsEnabled, Sub(i) Me.IsMasterSubJobRelationshipsEnabled = i)

		state.AddCollectionExpression("ContactWorkflowStatuses").InitializeForIPrimaryKey(Of WorkflowStatus)(Function() Me.ContactWorkflowStatuses, Function() Me.SelectableContactWorkflowStatuses)
		state.AddSingleExpression("IsContactWorkflowStatusesEnabled").Initialize(Of Boolean)(Function() Me.IsContactWorkflowStatusesEnabled, Sub(i) Me.IsContactWorkflowStatusesEnabled = i)

		' Approval codes are stored as CodeNumber integers and mapped back to the first selectable
		' code with that number; a number with no match becomes Nothing. Clear plus AddRange keeps
		' the same list instance.
		state.AddCollectionExpression("VariationApprovalStates").SetRestoreFunctionality(Of Code)(Function() Me.VariationApprovalStates, Sub(i)
																											 Me.VariationApprovalStates.Clear()
																											 Me.VariationApprovalStates.AddRange(i)
																										 End Sub).SetConversionMethods(Of Code, Integer)(Function(x) x.CodeNumber, Function(x) Me.SelectableVariationApprovalStates.FirstOrDefault(Function(z) z.CodeNumber = x))
		state.AddSingleExpression("IsVariationApprovalStatesEnabled").Initialize(Of Boolean)(Function() Me.IsVariationApprovalStatesEnabled, Sub(i) Me.IsVariationApprovalStatesEnabled = i)

		' Reasons are stored and restored the same way as approvals, by CodeNumber through
		' SelectableVariationReasons.
		state.AddCollectionExpression("VariationReasons").SetRestoreFunctionality(Of Code)(Function() Me.VariationReasons, Sub(i)
																							   Me.VariationReasons.Clear()
																							   Me.VariationReasons.AddRange(i)
																						   End Sub).SetConversionMethods(Of Code, Integer)(Function(x) x.CodeNumber, Function(x) Me.SelectableVariationReasons.FirstOrDefault(Function(z) z.CodeNumber = x))
		state.AddSingleExpression("IsVariationReasonsEnabled").Initialize(Of Boolean)(Function() Me.IsVariationReasonsEnabled, Sub(i) Me.IsVariationReasonsEnabled = i)

		Return state.GetSelf
	End Function
#End Region

End Class
