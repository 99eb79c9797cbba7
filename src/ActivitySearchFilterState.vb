Imports FenvoRix.Foundation

''' <summary>
''' Holds the search criteria and the lists they are picked from. Call Initialize before restoring a
''' stored search or building load options, because most selectable lists stay Nothing until then.
''' Each Is...Active flag decides whether its matching criterion reaches the load options; the
''' selected values are kept either way.
''' </summary>
Public Class ActivitySearchFilterState
    Inherits OnSiteBusinessEntityBase
    ''' <summary>
    ''' All counts as every type in PopulateJobLoadOptions, PopulateClientLoadOptions and
    ''' PopulatePersonLoadOptions. When IsActivityTypesActive is False the selection is treated as
    ''' {All}.
    ''' </summary>
    Enum ActivityTypeEnum
        ''' <summary>
        ''' All is 0, the default of the enum, so an uninitialised ActivityTypeEnum value counts as
        ''' All. Whenever All is in the selection, every Populate method builds its options,
        ''' whatever else is selected.
        ''' </summary>
        All = 0
        ''' <summary>
        ''' Job, Defect and Variation each set one Has...Activities flag on the job's activity
        ''' options. Selecting any one of the three is enough for PopulateJobLoadOptions to build
        ''' JobLoadOptions.
        ''' </summary>
        Job = 1
        Defect = 2
        Variation = 3
        ''' <summary>
        ''' Client is checked only by PopulateClientLoadOptions. Selecting it without All builds
        ''' ClientLoadOptions and nothing for persons.
        ''' </summary>
        Client = 4
        ''' <summary>
        ''' Person is checked only by PopulatePersonLoadOptions. For example, {Person} builds
        ''' PersonLoadOptions and leaves the client and job options Nothing.
        ''' </summary>
        Person = 5
    End Enum

    ''' <summary>
    ''' The value comes from the region at the top of a field's ParentControl chain, not from the
    ''' field itself.
    ''' </summary>
    Enum JobCustomFieldTypeEnum
        ''' <summary>
        ''' Returned when the top of the parent chain is the instance from
        ''' GetJobCustomControlRegion. Its ToString text is what CustomFieldType formats.
        ''' </summary>
        Job = 0
        ''' <summary>
        ''' Returned when the top of the parent chain is the client region instance, so this field
        ''' belongs to the job's client and not to the job.
        ''' </summary>
        JobClient = 1
    End Enum

    ''' <summary>
    ''' Brackets an empty load between BeginLoadEntity and EndLoadEntity. In Visual Basic the field
    ''' initialisers run before this body, so every selection list below already exists as an empty
    ''' list when the constructor finishes. The Selectable and All lists are not created here; they
    ''' remain Nothing until Initialize runs.
    ''' </summary>
    Public Sub New()
        BeginLoadEntity()
        EndLoadEntity()
    End Sub

    ''' <summary>
    ''' This is an auto-property, so its setter raises no OnPropertyChanged of its own, unlike the
    ''' trimmed string properties further down. It is saved and restored under its descriptor's
    ''' Name.
    ''' </summary>
    <BusinessEntityPropertyDescriptor()>
    Public Property IsActivityTypesActive As Boolean
    ''' <summary>
    ''' The descriptor is built from a lambda over the property. Its Name is the key that
    ''' GetStoredSearchFilterStateRestore saves this value under.
    ''' </summary>
    Public Shared ReadOnly IsActivityTypesActiveDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ActivitySearchFilterState, Boolean)(Function(a) a.IsActivityTypesActive)

    ''' <summary>
    ''' Starts empty. If IsActivityTypesActive is True and this list stays empty, no type matches,
    ''' so the job, client and person options are all left Nothing.
    ''' </summary>
    Private m_ActivityTypes As New CsBindingList(Of ActivityTypeEnum)
    ''' <summary>
    ''' This descriptor is declared above the property it reads. That is harmless, because the
    ''' lambda only refers to the property and does not run while the shared fields initialise.
    ''' </summary>
    Public Shared ReadOnly ActivityTypesDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ActivitySearchFilterState, CsBindingList(Of ActivityTypeEnum))(Function(a) a.ActivityTypes)
    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property ActivityTypes As CsBindingList(Of ActivityTypeEnum)
        Get
            Return m_ActivityTypes
        End Get
    End Property
    ''' <summary>
    ''' There is no Active flag for this list. PopulateActivityLoadOptions appends its users to
    ''' every activity options object it fills, and an empty list adds nothing. On restore, saved
    ''' keys are matched against m_SelectableActivityUsers, which includes EmptyUser.
    ''' </summary>
    Private m_ActivityUsers As New CsBindingList(Of User)
    Public Shared ReadOnly ActivityUsersDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ActivitySearchFilterState, CsBindingList(Of User))(Function(a) a.ActivityUsers)
    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property ActivityUsers As CsBindingList(Of User)
        Get
            Return m_ActivityUsers
        End Get
    End Property

    ''' <summary>
    ''' Used twice. It is appended to every activity options object, and it narrows
    ''' GetSelectableServices through the service types of the providers it holds.
    ''' EmptyServiceProvider can be selected here but does not trigger that narrowing.
    ''' </summary>
    Private m_ServiceProviders As New CsBindingList(Of ServiceProvider)
    Public Shared ReadOnly ServiceProvidersDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ActivitySearchFilterState, CsBindingList(Of ServiceProvider))(Function(a) a.ServiceProviders)
    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property ServiceProviders As CsBindingList(Of ServiceProvider)
        Get
            Return m_ServiceProviders
        End Get
    End Property
    ''' <summary>
    ''' Appended to every activity options object, with no Active flag. Restore matches its keys
    ''' against m_SelectableServices.
    ''' </summary>
    Private m_Services As New CsBindingList(Of Service)
    Public Shared ReadOnly ServicesDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ActivitySearchFilterState, CsBindingList(Of Service))(Function(a) a.Services)
    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property Services As CsBindingList(Of Service)
        Get
            Return m_Services
        End Get
    End Property
    ''' <summary>
    ''' Narrows GetSelectableServices even when no provider is selected, and is appended to every
    ''' activity options object.
    ''' </summary>
    Private m_ServiceTypes As New CsBindingList(Of ServiceType)
    Public Shared ReadOnly ServiceTypesDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ActivitySearchFilterState, CsBindingList(Of ServiceType))(Function(a) a.ServiceTypes)
    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property ServiceTypes As CsBindingList(Of ServiceType)
        Get
            Return m_ServiceTypes
        End Get
    End Property
    ''' <summary>
    ''' This is a plain List, so it raises no list-change events. It reaches the load options only
    ''' when IsActivityFilteredByQuestions is True, and then its items are copied with AddRange.
    ''' Restore assigns a new list to this field.
    ''' </summary>
    Private m_ServiceQuestionsFilters As New List(Of ServiceQuestionFilter)
    Public Shared ReadOnly ServiceQuestionFiltersDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ActivitySearchFilterState, List(Of ServiceQuestionFilter))(Function(a) a.ServiceQuestionFilters)
    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property ServiceQuestionFilters As List(Of ServiceQuestionFilter)
        Get
            Return m_ServiceQuestionsFilters
        End Get
    End Property

    Private m_JobRegions As New CsBindingList(Of Region)
    Public Shared ReadOnly JobRegionsDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ActivitySearchFilterState, CsBindingList(Of Region))(Function(a) a.JobRegions)
    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property JobRegions As CsBindingList(Of Region)
        Get
            Return m_JobRegions
        End Get
    End Property

    ''' <summary>
    ''' Gates the Salespeople criterion on both the client options and the person options, because
    ''' both go through PopulateContactLoadOptions.
    ''' </summary>
    <BusinessEntityPropertyDescriptor()>
    Public Property IsContactSalespeopleActive As Boolean
    Public Shared ReadOnly IsContactSalespeopleActiveDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ActivitySearchFilterState, Boolean)(Function(a) a.IsContactSalespeopleActive)
    ''' <summary>
    ''' Restore matches saved keys against User.AllUsers, not against SelectableActivityUsers, so
    ''' any known user can come back here.
    ''' </summary>
    Private m_ContactSalespeople As New CsBindingList(Of User)
    Public Shared ReadOnly ContactSalespeopleDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ActivitySearchFilterState, CsBindingList(Of User))(Function(a) a.ContactSalespeople)
    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property ContactSalespeople As CsBindingList(Of User)
        Get
            Return m_ContactSalespeople
        End Get
    End Property
    ''' <summary>
    ''' Gates only the statuses appended to the job's nested activity options. It does not affect
    ''' the job's own WorkflowStatuses.
    ''' </summary>
    <BusinessEntityPropertyDescriptor()>
    Public Property IsJobActivityWorkflowStatusesActive As Boolean
    Public Shared ReadOnly IsJobActivityWorkflowStatusesActiveDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ActivitySearchFilterState, Boolean)(Function(a) a.IsJobActivityWorkflowStatusesActive)
    ''' <summary>
    ''' Restore resolves these against SelectableJobWorkflowStatuses, so the catch-all entries at
    ''' its start can be saved and restored here too.
    ''' </summary>
    Private m_JobActivityWorkflowStatuses As New CsBindingList(Of WorkflowStatus)
    Public Shared ReadOnly JobActivityWorkflowStatusesDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ActivitySearchFilterState, CsBindingList(Of WorkflowStatus))(Function(a) a.JobActivityWorkflowStatuses)
    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property JobActivityWorkflowStatuses As CsBindingList(Of WorkflowStatus)
        Get
            Return m_JobActivityWorkflowStatuses
        End Get
    End Property
    ''' <summary>
    ''' Gates the job's own WorkflowStatuses. When True, the job options get a ToList copy of
    ''' JobWorkflowStatuses, replacing whatever they held.
    ''' </summary>
    <BusinessEntityPropertyDescriptor()>
    Public Property IsJobWorkflowStatusActive As Boolean
    Public Shared ReadOnly IsJobWorkflowStatusActiveDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ActivitySearchFilterState, Boolean)(Function(a) a.IsJobWorkflowStatusActive)
    ''' <summary>
    ''' Job-level statuses. They are distinct from JobActivityWorkflowStatuses, which go on the
    ''' job's activity options instead.
    ''' </summary>
    Private m_JobWorkflowStatuses As New CsBindingList(Of WorkflowStatus)
    Public Shared ReadOnly JobWorkflowStatusesDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ActivitySearchFilterState, CsBindingList(Of WorkflowStatus))(Function(a) a.JobWorkflowStatuses)
    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property JobWorkflowStatuses As CsBindingList(Of WorkflowStatus)
        Get
            Return m_JobWorkflowStatuses
        End Get
    End Property
    ''' <summary>
    ''' Gates whether RelationshipsToMasterJob is appended to
    ''' JobLoadOptions.RelationshipToMasterJob.
    ''' </summary>
    <BusinessEntityPropertyDescriptor()>
    Public Property IsRelationshipToMasterJobActive As Boolean
    Public Shared ReadOnly IsRelationshipToMasterJobActiveDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ActivitySearchFilterState, Boolean)(Function(a) a.IsRelationshipToMasterJobActive)
    ''' <summary>
    ''' Restore resolves these against m_SelectableSubJobRelationships, which Initialize fills from
    ''' LoadSelectableFilterSubJobRelationships.
    ''' </summary>
    Private m_RelationshipToMasterJob As New CsBindingList(Of SubJobRelationship)
    Public Shared ReadOnly RelationshipToMasterJobDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ActivitySearchFilterState, CsBindingList(Of SubJobRelationship))(Function(a) a.RelationshipsToMasterJob)
    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property RelationshipsToMasterJob As CsBindingList(Of SubJobRelationship)
        Get
            Return m_RelationshipToMasterJob
        End Get
    End Property

    ''' <summary>
    ''' Gates the activity-level statuses on every contact workflow options object, both the
    ''' top-level one and those nested in the client and person options.
    ''' </summary>
    <BusinessEntityPropertyDescriptor()>
    Public Property IsContactActivityWorkflowStatusActive As Boolean
    Public Shared ReadOnly IsContactActivityWorkflowStatusActiveDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ActivitySearchFilterState, Boolean)(Function(a) a.IsContactActivityWorkflowStatusActive)
    ''' <summary>
    ''' Restore resolves these against SelectableContactWorkflowStatuses, whose getter loads the
    ''' list on first read.
    ''' </summary>
    Private m_ContactActivityWorkflowStatuses As New CsBindingList(Of WorkflowStatus)
    Public Shared ReadOnly ContactActivityWorkflowStatusesDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ActivitySearchFilterState, CsBindingList(Of WorkflowStatus))(Function(a) a.ContactActivityWorkflowStatuses)
    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property ContactActivityWorkflowStatuses As CsBindingList(Of WorkflowStatus)
        Get
            Return m_ContactActivityWorkflowStatuses
        End Get
    End Property

    ''' <summary>
    ''' Gates the contact workflow's own statuses, as opposed to the statuses of its activities.
    ''' </summary>
    <BusinessEntityPropertyDescriptor()>
    Public Property IsContactWorkflowStatusesActive As Boolean
    Public Shared ReadOnly IsContactWorkflowStatusesActiveDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ActivitySearchFilterState, Boolean)(Function(a) a.IsContactWorkflowStatusesActive)
    Private m_ContactWorkflowStatuses As New CsBindingList(Of WorkflowStatus)
    Public Shared ReadOnly ContactWorkflowStatusesDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ActivitySearchFilterState, CsBindingList(Of WorkflowStatus))(Function(a) a.ContactWorkflowStatuses)
    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property ContactWorkflowStatuses As CsBindingList(Of WorkflowStatus)
        Get
            Return m_ContactWorkflowStatuses
        End Get
    End Property

    ''' <summary>
    ''' Gates the categories appended to the job's client options. It has no bearing on the
    ''' top-level client or person options.
    ''' </summary>
    <BusinessEntityPropertyDescriptor()>
    Public Property IsJobClientCategoryActive As Boolean
    Public Shared ReadOnly IsJobClientCategoryActiveDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ActivitySearchFilterState, Boolean)(Function(a) a.IsJobClientCategoryActive)
    ''' <summary>
    ''' Shares SelectableContactCategories with ContactClientCategories as the candidate list when
    ''' restoring.
    ''' </summary>
    Private m_JobClientCategories As New CsBindingList(Of ContactCategory)
    Public Shared ReadOnly JobClientCategoriesDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ActivitySearchFilterState, CsBindingList(Of ContactCategory))(Function(a) a.JobClientCategories)
    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property JobClientCategories As CsBindingList(Of ContactCategory)
        Get
            Return m_JobClientCategories
        End Get
    End Property

    ''' <summary>
    ''' Gates the categories appended to the top-level client and person options through
    ''' PopulateContactLoadOptions.
    ''' </summary>
    <BusinessEntityPropertyDescriptor()>
    Public Property IsContactClientCategoryActive As Boolean
    Public Shared ReadOnly IsContactClientCategoryActiveDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ActivitySearchFilterState, Boolean)(Function(a) a.IsContactClientCategoryActive)
    Private m_ContactClientCategories As New CsBindingList(Of ContactCategory)
    Public Shared ReadOnly ContactClientCategoriesDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ActivitySearchFilterState, CsBindingList(Of ContactCategory))(Function(a) a.ContactClientCategories)
    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property ContactClientCategories As CsBindingList(Of ContactCategory)
        Get
            Return m_ContactClientCategories
        End Get
    End Property
    ''' <summary>
    ''' Declared above its property, like the other descriptors. Its Name is the saved key for the
    ''' contract number.
    ''' </summary>
    Public Shared ReadOnly JobContractNumberDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ActivitySearchFilterState, String)(Function(a) a.JobContractNumber)
    <BusinessEntityPropertyDescriptor()>
    Public Property JobContractNumber As String
        Get
            Return m_JobContracNumber
        End Get
        Set(value As String)
            ' Nothing and "" are stored as given; any other value is trimmed, so whitespace-only
            ' input becomes "". For example, " 12A " is stored as "12A", and setting "12A" again
            ' raises no change. Nothing and "" compare as different, so switching between them
            ' raises a change.
            If Not String.IsNullOrEmpty(value) Then
                value = value.Trim()
            End If
            If Not String.Equals(m_JobContracNumber, value) Then
                m_JobContracNumber = value
                OnPropertyChanged(JobContractNumberDescriptor)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Starts as Nothing. After any set it holds Nothing, an empty string, or a trimmed string.
    ''' </summary>
    Private m_JobContracNumber As String
    ''' <summary>
    ''' Its setter trims like JobContractNumber's. The value becomes JobLoadOptions.Address whenever
    ''' job options are built, even when it is Nothing.
    ''' </summary>
    Public Shared ReadOnly JobSiteAddressDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ActivitySearchFilterState, String)(Function(a) a.JobSiteAddress)
    <BusinessEntityPropertyDescriptor()>
    Public Property JobSiteAddress As String
        Get
            Return m_JobSiteAddress
        End Get
        Set(value As String)
            ' Same normalisation as JobContractNumber. For example, "  Main St " is stored as
            ' "Main St", and a run of spaces is stored as "".
            If Not String.IsNullOrEmpty(value) Then
                value = value.Trim()
            End If
            If Not String.Equals(m_JobSiteAddress, value) Then
                m_JobSiteAddress = value
                OnPropertyChanged(JobSiteAddressDescriptor)
            End If
        End Set
    End Property
    Private m_JobSiteAddress As String
    ''' <summary>
    ''' Becomes EitherName on the job's own client options, not on the top-level ClientLoadOptions.
    ''' </summary>
    Public Shared ReadOnly JobClientNameDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ActivitySearchFilterState, String)(Function(a) a.JobClientName)
    <BusinessEntityPropertyDescriptor()>
    Public Property JobClientName As String
        Get
            Return m_JobClientName
        End Get
        Set(value As String)
            ' Trims non-empty input before comparing, so re-entering the same name with extra
            ' spaces raises no change.
            If Not String.IsNullOrEmpty(value) Then
                value = value.Trim()
            End If
            If Not String.Equals(m_JobClientName, value) Then
                m_JobClientName = value
                OnPropertyChanged(JobClientNameDescriptor)
            End If
        End Set
    End Property
    Private m_JobClientName As String
    ''' <summary>
    ''' One name criterion for both kinds of contact. It becomes EitherName for clients and
    ''' PersonName for persons.
    ''' </summary>
    Public Shared ReadOnly ContactNameDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ActivitySearchFilterState, String)(Function(a) a.ContactName)
    <BusinessEntityPropertyDescriptor()>
    Public Property ContactName As String
        Get
            Return m_ContactName
        End Get
        Set(value As String)
            ' Trims non-empty input, so a trailing space does not make the stored name differ from
            ' the one typed before.
            If Not String.IsNullOrEmpty(value) Then
                value = value.Trim()
            End If
            If Not String.Equals(m_ContactName, value) Then
                m_ContactName = value
                OnPropertyChanged(ContactNameDescriptor)
            End If
        End Set
    End Property
    Private m_ContactName As String
    ''' <summary>
    ''' Becomes Name on every contact workflow options object that
    ''' PopulateContactWorkflowLoadOptions fills.
    ''' </summary>
    Public Shared ReadOnly ContactWorkflowNameDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ActivitySearchFilterState, String)(Function(a) a.ContactWorkflowName)
    <BusinessEntityPropertyDescriptor()>
    Public Property ContactWorkflowName As String
        Get
            Return m_ContactWorkflowName
        End Get
        Set(value As String)
            ' Same trim and compare as the other string criteria, so the change is raised only
            ' when the trimmed text really differs.
            If Not String.IsNullOrEmpty(value) Then
                value = value.Trim()
            End If
            If Not String.Equals(m_ContactWorkflowName, value) Then
                m_ContactWorkflowName = value
                OnPropertyChanged(ContactWorkflowNameDescriptor)
            End If
        End Set
    End Property
    Private m_ContactWorkflowName As String

    ''' <summary>
    ''' Each date range starts as a fresh DateRangePickerState. It has no Active flag and is passed
    ''' to every activity options object as is, so whether it filters depends on the state it
    ''' carries.
    ''' </summary>
    <BusinessEntityPropertyDescriptor()>
    Public Property ActivityForecastedStartDate As New DateRangePickerState
    Public Shared ReadOnly ActivityForecastedStartDateDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ActivitySearchFilterState, DateRangePickerState)(Function(a) a.ActivityForecastedStartDate)
    <BusinessEntityPropertyDescriptor()>
    Public Property ActivityBookedStartDate As New DateRangePickerState
    Public Shared ReadOnly ActivityBookedStartDateDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ActivitySearchFilterState, DateRangePickerState)(Function(a) a.ActivityBookedStartDate)
    <BusinessEntityPropertyDescriptor()>
    Public Property ActivityPreferredStartDate As New DateRangePickerState
    Public Shared ReadOnly ActivityPreferredStartDateDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ActivitySearchFilterState, DateRangePickerState)(Function(a) a.ActivityPreferredStartDate)
    <BusinessEntityPropertyDescriptor()>
    Public Property ActivityStartDate As New DateRangePickerState
    Public Shared ReadOnly ActivityStartDateDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ActivitySearchFilterState, DateRangePickerState)(Function(a) a.ActivityStartDate)

    ''' <summary>
    ''' The completion ranges follow the same rules as the start ranges above. Restore replaces each
    ''' one with a freshly deserialised object.
    ''' </summary>
    <BusinessEntityPropertyDescriptor()>
    Public Property ActivityForecastedCompletionDate As New DateRangePickerState
    Public Shared ReadOnly ActivityForecastedCompletionDateDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ActivitySearchFilterState, DateRangePickerState)(Function(a) a.ActivityForecastedCompletionDate)
    <BusinessEntityPropertyDescriptor()>
    Public Property ActivityBookedCompletionDate As New DateRangePickerState
    Public Shared ReadOnly ActivityBookedCompletionDateDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ActivitySearchFilterState, DateRangePickerState)(Function(a) a.ActivityBookedCompletionDate)
    <BusinessEntityPropertyDescriptor()>
    Public Property ActivityCompletionDate As New DateRangePickerState
    Public Shared ReadOnly ActivityCompletionDateDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ActivitySearchFilterState, DateRangePickerState)(Function(a) a.ActivityCompletionDate)
    <BusinessEntityPropertyDescriptor()>
    Public Property ActivityPreferredCompletionDate As New DateRangePickerState
    Public Shared ReadOnly ActivityPreferredCompletionDateDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ActivitySearchFilterState, DateRangePickerState)(Function(a) a.ActivityPreferredCompletionDate)

    ''' <summary>
    ''' Only True has an effect. When False, PopulateActivityLoadOptions leaves IsMilestoneActivity
    ''' at whatever the options start with.
    ''' </summary>
    <BusinessEntityPropertyDescriptor()>
    Public Property IsActivityMilestone As Boolean
    Public Shared ReadOnly IsActivityMilestoneDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ActivitySearchFilterState, Boolean)(Function(a) a.IsActivityMilestone)
    ''' <summary>
    ''' Has no Active flag and is always copied into each activity options object, so False is
    ''' passed on as False.
    ''' </summary>
    <BusinessEntityPropertyDescriptor()>
    Public Property IsAllActivityPredecessorsComplete As Boolean
    Public Shared ReadOnly IsAllActivityPredecessorsCompleteDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ActivitySearchFilterState, Boolean)(Function(a) a.IsAllActivityPredecessorsComplete)
    ''' <summary>
    ''' When False, ActivityServiceProviderCompliance in the output stays Nothing, whatever
    ''' ActivityServiceProviderComplianceState holds.
    ''' </summary>
    <BusinessEntityPropertyDescriptor()>
    Public Property IsActivityServiceProviderComplianceActive As Boolean
    Public Shared ReadOnly IsActivityServiceProviderComplianceActiveDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ActivitySearchFilterState, Boolean)(Function(a) a.IsActivityServiceProviderComplianceActive)
    ''' <summary>
    ''' Defaults to the enum member with value 0. It is saved and restored even while its Active
    ''' flag is off.
    ''' </summary>
    <BusinessEntityPropertyDescriptor()>
    Public Property ActivityServiceProviderComplianceState As ServiceProvider.ComplianceStateEnum
    Public Shared ReadOnly ActivityServiceProviderComplianceStateDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ActivitySearchFilterState, ServiceProvider.ComplianceStateEnum)(Function(a) a.ActivityServiceProviderComplianceState)
    ''' <summary>
    ''' When True, the output's ActivityServiceProviderHasProblem becomes
    ''' IsActivityServiceProviderProblematic. That means True finds problem providers and False
    ''' finds the others.
    ''' </summary>
    <BusinessEntityPropertyDescriptor()>
    Public Property IsActivityServiceProviderProblematicActive As Boolean
    Public Shared ReadOnly IsActivityServiceProviderProblematicActiveDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ActivitySearchFilterState, Boolean)(Function(a) a.IsActivityServiceProviderProblematicActive)
    <BusinessEntityPropertyDescriptor()>
    Public Property IsActivityServiceProviderProblematic As Boolean
    Public Shared ReadOnly IsActivityServiceProviderProblematicDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ActivitySearchFilterState, Boolean)(Function(a) a.IsActivityServiceProviderProblematic)
    ''' <summary>
    ''' Three-way switch together with IsActivityNotApplicable: off means no criterion, and on
    ''' applies either True or False.
    ''' </summary>
    <BusinessEntityPropertyDescriptor()>
    Public Property IsActivityNotApplicableActive As Boolean
    Public Shared ReadOnly IsActivityNotApplicableActiveDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ActivitySearchFilterState, Boolean)(Function(a) a.IsActivityNotApplicableActive)
    <BusinessEntityPropertyDescriptor()>
    Public Property IsActivityNotApplicable As Boolean
    Public Shared ReadOnly IsActivityNotApplicableDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ActivitySearchFilterState, Boolean)(Function(a) a.IsActivityNotApplicable)
    ''' <summary>
    ''' Decides whether ServiceQuestionFilters are copied into the output. The filters themselves
    ''' are saved and restored regardless of this flag.
    ''' </summary>
    <BusinessEntityPropertyDescriptor()>
    Public Property IsActivityFilteredByQuestions As Boolean
    Public Shared ReadOnly IsActivityFilteredByQuestionsDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ActivitySearchFilterState, Boolean)(Function(a) a.IsActivityFilteredByQuestions)

    ''' <summary>
    ''' Copied with ToList into the top-level ClientLoadOptions.CustomFieldValues when client
    ''' options are built. Restore resolves entries against AllClientCustomFields.
    ''' </summary>
    Private m_ClientCustomFields As New CsBindingList(Of CustomControlValueDatabaseFilter)
    Public Shared ReadOnly ClientCustomFieldsDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ActivitySearchFilterState, CsBindingList(Of CustomControlValueDatabaseFilter))(Function(a) a.ClientCustomFields)
    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property ClientCustomFields As CsBindingList(Of CustomControlValueDatabaseFilter)
        Get
            Return m_ClientCustomFields
        End Get
    End Property
    ''' <summary>
    ''' Copied with ToList into PersonLoadOptions.CustomFieldValues when person options are built.
    ''' Restore resolves entries against AllPersonCustomFields.
    ''' </summary>
    Private m_PersonCustomFields As New CsBindingList(Of CustomControlValueDatabaseFilter)
    Public Shared ReadOnly PersonCustomFieldsDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ActivitySearchFilterState, CsBindingList(Of CustomControlValueDatabaseFilter))(Function(a) a.PersonCustomFields)
    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property PersonCustomFields As CsBindingList(Of CustomControlValueDatabaseFilter)
        Get
            Return m_PersonCustomFields
        End Get
    End Property

    ''' <summary>
    ''' Wraps a filter on a job or job client custom field so a single list can hold both.
    ''' PopulateJobLoadOptions later splits them by region.
    ''' </summary>
    Public Class DynamicJobCustomControlValueDatabaseFilter
        Inherits DynamicEntity(Of CustomControlValueDatabaseFilter)

        ''' <summary>
        ''' MyBase.New runs before Entity1 is set. The wrapped filter built here is the object that
        ''' PopulateJobLoadOptions later passes to the job or client options.
        ''' </summary>
        Public Sub New(customControl As CustomControl, databaseValue As String)
            MyBase.New()
            Entity1 = New CustomControlValueDatabaseFilter(customControl, databaseValue)
        End Sub

        ''' <summary>
        ''' Pairs the Entity1 alias with CustomisableControl.LabelDescriptor, so the wrapped field's
        ''' label can be bound through this wrapper.
        ''' </summary>
        Public Shared ReadOnly CustomControlValueDatabaseFilter_LabelDescriptor As BusinessEntityPropertyDescriptor = GetDynamicBusinessEntityPropertyDescriptor(GetEntity1Alias(), CustomisableControl.LabelDescriptor)

        ''' <summary>
        ''' The text is formed from the enum member name of JobCustomFieldType. Reading this
        ''' property is the first point at which an unknown region throws.
        ''' </summary>
        Public ReadOnly Property CustomFieldType As String
            Get
                ' A Static local in an instance property is kept per instance. The type is
                ' therefore worked out on first read and not again, which assumes the field never
                ' moves to another region. This throws if the field sits under neither the job nor
                ' the client region.
                Static sCustomControlType As String = JobCustomFieldType.ToString().ToSpaceSeperatedPascalCaseString()
                Return sCustomControlType
            End Get
        End Property
        ''' <summary>
        ''' Passes straight through to the wrapped filter. This value is what
        ''' GetStoredSearchFilterStateRestore saves for each job custom field entry.
        ''' </summary>
        Public Property DatabaseValue As String
            Get
                Return Entity1.DatabaseValue
            End Get
            Set(value As String)
                Entity1.DatabaseValue = value
            End Set
        End Property
        ''' <summary>
        ''' Like CustomFieldType, the Static lambda is created once for each instance. Its result is
        ''' not cached, though; each read walks the chain again.
        ''' </summary>
        Private ReadOnly Property CustomFieldRegion As CustomControl
            Get
                ' Recurses up ParentControl until a control has no parent and returns that top
                ' control. The recursion works because the lambda captures the Static variable and
                ' reads it at call time. A ParentControl chain that loops back on itself would
                ' never end.
                Static GetRegion As Func(Of CustomControl, CustomControl) = Function(cc As CustomControl) If(cc.ParentControl Is Nothing, cc, GetRegion(cc.ParentControl))
                Return GetRegion(Entity1.CustomField)
            End Get
        End Property
        ''' <summary>
        ''' Reads CustomFieldRegion up to twice, and each read walks the parent chain again.
        ''' </summary>
        Private ReadOnly Property JobCustomFieldType As JobCustomFieldTypeEnum
            Get
                ' Compares by reference with Is. The region found by walking the parent chain must
                ' be the very instance returned here, not an equal copy. Any other top region
                ' throws.
                If CustomFieldRegion Is CustomControl.GetJobCustomControlRegion() Then
                    Return JobCustomFieldTypeEnum.Job
                ElseIf CustomFieldRegion Is CustomControl.GetClientCustomControlRegion() Then
                    Return JobCustomFieldTypeEnum.JobClient
                Else
                    Throw New Exception("Unknown Job Custom Field Type.")
                End If
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Holds both job and client fields. Restore replaces this field with a new list, keeping only
    ''' entries whose CustomControlID is still in AllJobCustomFields.
    ''' </summary>
    Private m_JobCustomFields As New CsBindingList(Of DynamicJobCustomControlValueDatabaseFilter)
    Public Shared ReadOnly JobCustomFieldsDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ActivitySearchFilterState, CsBindingList(Of DynamicJobCustomControlValueDatabaseFilter))(Function(a) a.JobCustomFields)
    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property JobCustomFields As CsBindingList(Of DynamicJobCustomControlValueDatabaseFilter)
        Get
            Return m_JobCustomFields
        End Get
    End Property

    ''' <summary>
    ''' This list and the other Selectable/All lists without a getter check stay Nothing until
    ''' Initialize runs. Only the two workflow status lists load themselves on first read.
    ''' </summary>
    Private m_SelectableContactCategories As List(Of ContactCategory)
    ''' <summary>
    ''' The candidate list for restoring both JobClientCategories and ContactClientCategories.
    ''' </summary>
    Public ReadOnly Property SelectableContactCategories As List(Of ContactCategory)
        Get
            Return m_SelectableContactCategories
        End Get
    End Property
    ''' <summary>
    ''' After loading, the three catch-all statuses sit at indexes 0 to 2 and the loaded job
    ''' statuses follow them.
    ''' </summary>
    Private m_SelectableJobWorkflowStatuses As List(Of WorkflowStatus)
    Public Shared ReadOnly SelectableJobWorkflowStatusesDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ActivitySearchFilterState, List(Of WorkflowStatus))(Function(a) a.SelectableJobWorkflowStatuses)
    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property SelectableJobWorkflowStatuses As List(Of WorkflowStatus)
        Get
            ' Loads on first read if Initialize has not already done so. This matters because
            ' stored-search restore resolves workflow statuses against this list.
            If m_SelectableJobWorkflowStatuses Is Nothing Then
                EnsureSelectableJobWorkflowStatusesIsLateLoaded()
            End If
            Return m_SelectableJobWorkflowStatuses
        End Get
    End Property
    ''' <summary>
    ''' Loaded from ContactWorkflowStatus. It gets the same three catch-all entries at its start as
    ''' the job list.
    ''' </summary>
    Private m_SelectableContactWorkflowStatuses As List(Of WorkflowStatus)
    Public Shared ReadOnly SelectableContactWorkflowStatusesDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ActivitySearchFilterState, List(Of WorkflowStatus))(Function(a) a.SelectableContactWorkflowStatuses)
    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property SelectableContactWorkflowStatuses As List(Of WorkflowStatus)
        Get
            If m_SelectableContactWorkflowStatuses Is Nothing Then
                EnsureSelectableContactWorkflowStatusesIsLateLoaded()
            End If
            Return m_SelectableContactWorkflowStatuses
        End Get
    End Property
    Private m_SelectableSubJobRelationships As List(Of SubJobRelationship)
    Public ReadOnly Property SelectableSubJobRelationships As List(Of SubJobRelationship)
        Get
            Return m_SelectableSubJobRelationships
        End Get
    End Property
    ''' <summary>
    ''' After Initialize it ends with EmptyServiceProvider, which is appended after the loaded
    ''' providers.
    ''' </summary>
    Private m_SelectableServiceProviders As List(Of ServiceProvider)
    Public ReadOnly Property SelectableServiceProviders As List(Of ServiceProvider)
        Get
            Return m_SelectableServiceProviders
        End Get
    End Property
    ''' <summary>
    ''' The full service list loaded by Initialize. GetSelectableServices narrows it, and the
    ''' question filter restore searches it for a question's key.
    ''' </summary>
    Private m_SelectableServices As List(Of Service)
    Public ReadOnly Property SelectableServices As List(Of Service)
        Get
            Return m_SelectableServices
        End Get
    End Property
    ''' <summary>
    ''' Needs Initialize to have run. The set of service types is fixed at call time, but the Where
    ''' runs when the result is enumerated. A selection that is empty or holds only
    ''' EmptyServiceProvider, with no service types, leaves every service selectable.
    ''' </summary>
    Public Function GetSelectableServices() As IEnumerable(Of Service)
        ' Starts from every loaded service. AsEnumerable keeps the list as the source, so no copy
        ' is made here.
        Dim sFilteredServices As IEnumerable(Of Service) = SelectableServices.AsEnumerable()
        ' Or evaluates both sides. The test is a reference check against EmptyServiceProvider, so
        ' a selection of only that provider with no types takes the unfiltered path.
        If ServiceProviders.Any(Function(x) Not x Is ServiceProvider.EmptyServiceProvider) Or ServiceTypes.Any() Then
            ' The allowed types are the selected service types plus every type offered by a
            ' selected provider, de-duplicated by data key rather than by reference. For example,
            ' provider A offering T1 and T2 with T3 also selected allows services of T1, T2 and
            ' T3.
            Dim sSelectedServiceTypes As New HashSet(Of ServiceType)(ServiceTypes.Union(ServiceProviders.SelectMany(Function(sp) sp.ServiceTypes)).Distinct(IDataKeySupport.GetComparerByDataKey), IDataKeySupport.GetComparerByDataKey)
            ' The lambda captures sSelectedServiceTypes. Each service's Type is matched by data
            ' key, so a different instance with the same key still counts.
            sFilteredServices = sFilteredServices.Where(Function(s) sSelectedServiceTypes.Contains(s.Type))
        End If
        Return sFilteredServices
    End Function
    ''' <summary>
    ''' Filled by Initialize from ServiceType.Load. It is the candidate list for restoring
    ''' ServiceTypes.
    ''' </summary>
    Private m_SelectableServiceTypes As List(Of ServiceType)
    Public ReadOnly Property SelectableServiceTypes As List(Of ServiceType)
        Get
            Return m_SelectableServiceTypes
        End Get
    End Property
    ''' <summary>
    ''' Holds UsersWithController plus EmptyUser at the end. It is the candidate list for restoring
    ''' ActivityUsers.
    ''' </summary>
    Private m_SelectableActivityUsers As List(Of User)
    Public ReadOnly Property SelectableActivityUsers As List(Of User)
        Get
            Return m_SelectableActivityUsers
        End Get
    End Property
    ''' <summary>
    ''' Filled by Initialize from Region.Load. It is the candidate list for restoring JobRegions.
    ''' </summary>
    Private m_SelectableRegions As List(Of Region)
    Public ReadOnly Property SelectableRegions As List(Of Region)
        Get
            Return m_SelectableRegions
        End Get
    End Property

    ''' <summary>
    ''' Job region fields other than FunctionCall ones. Restore of JobCustomFields looks up saved
    ''' IDs only here.
    ''' </summary>
    Private m_AllJobCustomFields As List(Of CustomControl)
    Public ReadOnly Property AllJobCustomFields As List(Of CustomControl)
        Get
            Return m_AllJobCustomFields
        End Get
    End Property
    ''' <summary>
    ''' Client region fields other than FunctionCall ones. It is the only lookup for restoring
    ''' ClientCustomFields.
    ''' </summary>
    Private m_AllClientCustomFields As List(Of CustomControl)
    Public ReadOnly Property AllClientCustomFields As List(Of CustomControl)
        Get
            Return m_AllClientCustomFields
        End Get
    End Property
    ''' <summary>
    ''' Person region fields other than FunctionCall ones. It is the only lookup for restoring
    ''' PersonCustomFields.
    ''' </summary>
    Private m_AllPersonCustomFields As List(Of CustomControl)
    Public ReadOnly Property AllPersonCustomFields As List(Of CustomControl)
        Get
            Return m_AllPersonCustomFields
        End Get
    End Property

    ''' <summary>
    ''' Builds a fresh set of getter/setter bindings over this instance and writes the current
    ''' values into the stored search.
    ''' </summary>
    Public Sub UpdateValues(filterToUpdate As StoredSearchFilter)
        ' The bindings' getters read this instance at the time UpdateStoredValues runs, so the
        ' values saved are the current ones.
        filterToUpdate.UpdateStoredValues(GetStoredSearchFilterStateRestore())
    End Sub

    ''' <summary>
    ''' Restoring resolves saved keys against the selectable and custom field lists, so Initialize
    ''' must have run first. Otherwise those lookups see Nothing.
    ''' </summary>
    Public Sub RestoreValues(storedSearchToRestore As StoredSearchFilter)
        ' Builds the same bindings as UpdateValues, then lets the stored search push its saved
        ' values through their setters into this instance.
        GetStoredSearchFilterStateRestore.RestoreValues(storedSearchToRestore)
    End Sub

    ''' <summary>
    ''' Output of GetActivitySearchFilterLoadOptions. Job, client and person options stay Nothing
    ''' when the activity type selection excludes them.
    ''' </summary>
    Public Class ActivitySearchFilterLoadOptions

#Region "Activity"
        ''' <summary>
        ''' The default type of ActivitySearchFilterLoadOptions.ActivityLoadOptions, and the nested
        ''' activity type that ContactWorkflowSearchLoadOptions creates.
        ''' </summary>
        Public Class ActivitySearchLoadOptions
            Inherits ActivityLoadOptions
            Public Overrides Function GetActivityTableName() As String
                Throw New NotImplementedException()
            End Function

            Protected Overrides Function GetPredecessorTableName() As String
                Throw New NotImplementedException()
            End Function

            Protected Overrides Function GetServiceWorkflowStatusDescriptor() As BusinessEntityPropertyDescriptor
                Throw New NotImplementedException()
            End Function

            Protected Overrides Function GetServiceWorkflowStatusTableName() As String
                Throw New NotImplementedException()
            End Function
            Public Overrides Function GetActivityWorkflowDescriptor() As BusinessEntityPropertyDescriptor
                Throw New NotImplementedException()
            End Function
        End Class
#End Region
#Region "Contact"
        ''' <summary>
        ''' Private, so code outside sees only the ContactWorkflowLoadOptions base type. It is the
        ''' default for the top-level contact workflow options.
        ''' </summary>
        Private Class ContactWorkflowSearchLoadOptions
            Inherits ContactLoadOptions.ContactWorkflowLoadOptions
            Public Overrides Function GetActivityWorkflowDescriptor() As BusinessEntityPropertyDescriptor
                Throw New NotImplementedException()
            End Function

            ''' <summary>
            ''' Makes the contact workflow's nested activity options the search-specific subclass,
            ''' matching the top-level ActivityLoadOptions default.
            ''' </summary>
            Protected Overrides Function GetNewActivityLoadOptions() As ActivityLoadOptions
                Return New ActivitySearchLoadOptions
            End Function

            Protected Overrides Function GetWorkflowTableName() As String
                Throw New NotImplementedException()
            End Function
            Protected Overrides Function GetAddressDescriptor() As BusinessEntityPropertyDescriptor
                Throw New NotImplementedException()
            End Function

            Protected Overrides Function OwningContactDescriptor() As BusinessEntityPropertyDescriptor
                Throw New NotImplementedException()
            End Function
        End Class

#End Region

#Region "User Filters"
        ''' <summary>
        ''' All of these default to False. GetActivitySearchFilterLoadOptions sets only labour
        ''' allocation, work release and search report to True.
        ''' </summary>
        Public Property AllowUserFilter As Boolean
        Public Property AllowLabourAllocation As Boolean
        Public Property AllowGenerateSearchReport As Boolean
        Public Property AllowGenerateToDoReport As Boolean
        Public Property AllowGenerateLinkedWorkRelease As Boolean
        Public Property AllowGenerateWorkRelease As Boolean
#End Region

#Region "Filters"
        ''' <summary>
        ''' Nothing means no compliance filter. A value is only set when
        ''' IsActivityServiceProviderComplianceActive is True.
        ''' </summary>
        Public Property ActivityServiceProviderCompliance As ServiceProvider.ComplianceStateEnum?
        ''' <summary>
        ''' Nothing means no problem filter. A value is only set when
        ''' IsActivityServiceProviderProblematicActive is True.
        ''' </summary>
        Public Property ActivityServiceProviderHasProblem As Boolean?
#End Region

        ''' <summary>
        ''' Stays Nothing unless the type selection includes Client or All, in which case
        ''' PopulateClientLoadOptions creates it.
        ''' </summary>
        Public Property ClientLoadOptions As ClientLoadOptions
        ''' <summary>
        ''' Stays Nothing unless Job, Defect, Variation or All is selected.
        ''' </summary>
        Public Property JobLoadOptions As JobLoadOptions
        ''' <summary>
        ''' Stays Nothing unless Person or All is selected.
        ''' </summary>
        Public Property PersonLoadOptions As PersonLoadOptions
        ''' <summary>
        ''' Every new ActivitySearchFilterLoadOptions gets its own instance, which
        ''' GetActivitySearchFilterLoadOptions fills through PopulateContactWorkflowLoadOptions.
        ''' </summary>
        Public Property ContactWorkflowLoadOptions As ContactLoadOptions.ContactWorkflowLoadOptions = New ContactWorkflowSearchLoadOptions
        Public Property ActivityLoadOptions As ActivityLoadOptions = New ActivitySearchLoadOptions
        ''' <summary>
        ''' A read-only auto-property with New, so the list is created once for each options object.
        ''' Callers can add to it but cannot replace it.
        ''' </summary>
        Public ReadOnly Property ServiceQuestionFilters As New List(Of ServiceQuestionFilter)
    End Class
    ''' <summary>
    ''' Only labour allocation, work release and search report are switched on here. The other Allow
    ''' flags keep their default of False.
    ''' </summary>
    Public Function GetActivitySearchFilterLoadOptions() As ActivitySearchFilterLoadOptions
        ' A new options object for each call, so nothing built for an earlier search carries over.
        Dim sLoadOptions As New ActivitySearchFilterLoadOptions With {
            .AllowLabourAllocation = True,
            .AllowGenerateWorkRelease = True,
            .AllowGenerateSearchReport = True
        }
        ' Copies the state only when the flag is on; otherwise the nullable stays Nothing and no
        ' compliance filter reaches the load.
        If IsActivityServiceProviderComplianceActive Then
            sLoadOptions.ActivityServiceProviderCompliance = ActivityServiceProviderComplianceState
        End If
        ' Copies the problem state only when the flag is on, which turns the nullable into a
        ' definite True or False criterion.
        If IsActivityServiceProviderProblematicActive Then
            sLoadOptions.ActivityServiceProviderHasProblem = IsActivityServiceProviderProblematic
        End If
        ' The job, client and person options are each built as new objects here, so their order
        ' does not change the result.
        PopulateJobLoadOptions(sLoadOptions)
        PopulateClientLoadOptions(sLoadOptions)
        PopulatePersonLoadOptions(sLoadOptions)
        sLoadOptions.ServiceQuestionFilters.Clear()
        ' The question filters stay on the state when the flag is off, so turning it back on
        ' restores them without re-entry.
        If IsActivityFilteredByQuestions Then
            sLoadOptions.ServiceQuestionFilters.AddRange(ServiceQuestionFilters)
        End If
        ' Fills the top-level activity options. The job and contact workflow options receive their
        ' own calls to the same method.
        PopulateActivityLoadOptions(sLoadOptions.ActivityLoadOptions)
        ' Populates the top-level contact workflow options. The client and person options get
        ' their own workflow options through PopulateContactLoadOptions.
        PopulateContactWorkflowLoadOptions(sLoadOptions.ContactWorkflowLoadOptions)
        Return sLoadOptions
    End Function

    ''' <summary>
    ''' Each list assigned here is replaced by a fresh load, so calling Initialize again discards
    ''' earlier lists and anything derived from them.
    ''' </summary>
    Public Sub Initialize(sqlconn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing)
        ' Copies UsersWithController into a new list, so adding EmptyUser does not change the
        ' source collection.
        Dim sSure = New List(Of User)(User.UsersWithController)
        ' EmptyUser is added as a choice so it can be selected and resolved when a stored search
        ' is restored.
        sSure.Add(User.EmptyUser)
        m_SelectableActivityUsers = sSure
        ' ToList gives this state its own list, separate from what ServiceType.Load returned.
        m_SelectableServiceTypes = ServiceType.Load(sqlconn, sqlTrans).ToList()
        m_SelectableRegions = Region.Load(sqlconn, sqlTrans)
        ' The variable is written sqlConn here and sqlconn elsewhere. Visual Basic ignores case,
        ' so both are the same parameter.
        m_SelectableServiceProviders = ServiceProvider.Load(sqlConn, sqlTrans).ToList()
        ' EmptyServiceProvider is selectable, but GetSelectableServices ignores it when deciding
        ' whether to narrow the services.
        m_SelectableServiceProviders.Add(ServiceProvider.EmptyServiceProvider)
        ' Loaded after the providers but independent of them. Filtering by provider happens later
        ' in GetSelectableServices.
        m_SelectableServices = Service.Load(sqlConn, sqlTrans).ToList()

        ' FunctionCall fields are left out of all three lists. A stored search that names such a
        ' field restores without it, because the restore lookup runs against these lists.
        m_AllJobCustomFields = CustomControl.GetJobCustomControlRegion(sqlConn, sqlTrans).GetAllChildCustomFields().Where(Function(x) x.ValueType <> CustomControl.CustomControlValueTypeEnum.FunctionCall).ToList()
        m_AllClientCustomFields = CustomControl.GetClientCustomControlRegion(sqlConn, sqlTrans).GetAllChildCustomFields().Where(Function(x) x.ValueType <> CustomControl.CustomControlValueTypeEnum.FunctionCall).ToList()
        m_AllPersonCustomFields = CustomControl.GetPersonCustomControlRegion(sqlConn, sqlTrans).GetAllChildCustomFields().Where(Function(x) x.ValueType <> CustomControl.CustomControlValueTypeEnum.FunctionCall).ToList()

        ' Candidate list for restoring RelationshipsToMasterJob; until this runs that restore has
        ' no list to match against.
        m_SelectableSubJobRelationships = SubJobRelationship.LoadSelectableFilterSubJobRelationships(sqlconn, sqlTrans).ToList()

        ' Shared by both category restores, so it must be loaded before RestoreValues.
        m_SelectableContactCategories = ContactCategory.Load(sqlconn, sqlTrans)

        ' Loads with the given connection and transaction now, instead of leaving the first
        ' property read to load them.
        EnsureSelectableJobWorkflowStatusesIsLateLoaded(sqlconn, sqlTrans)
        ' Same early load for the contact statuses, using the caller's connection and transaction.
        EnsureSelectableContactWorkflowStatusesIsLateLoaded(sqlconn, sqlTrans)
    End Sub
#Region "Selection Restore"
    ''' <summary>
    ''' Every call registers a fresh set of named expressions that read and write this instance. The
    ''' descriptor names are the keys under which values are saved, so renaming a property changes
    ''' what older stored searches match.
    ''' </summary>
    Public Function GetStoredSearchFilterStateRestore() As StoredSearchFilterState
        ' A new container for each call. Nothing in it is kept by this instance after the function
        ' returns.
        Dim sStoredSearchFilterState As StoredSearchFilterState = New StoredSearchFilterState
        ' Single expressions pair a getter and a setter over one value. Restore goes through the
        ' public setter, so the value is handled the same way as a normal property set.
        sStoredSearchFilterState.AddSingleExpression(IsActivityTypesActiveDescriptor.Name).Initialize(Of Boolean)(Function() IsActivityTypesActive,
                                                                                                                        Sub(i As Boolean) IsActivityTypesActive = i)
        ' Restore assigns a new list to m_ActivityTypes. Any code still holding the old
        ' ActivityTypes list will not see the restored values.
        sStoredSearchFilterState.AddCollectionExpression(ActivityTypesDescriptor.Name).SetRestoreFunctionality(Of ActivityTypeEnum)(Function() ActivityTypes, Sub(i As IEnumerable(Of ActivityTypeEnum)) m_ActivityTypes = I.ToCsBindingList)

        ' Booleans carry no lookup list; the saved value is written back directly.
        sStoredSearchFilterState.AddSingleExpression(IsContactSalespeopleActiveDescriptor.Name).Initialize(Of Boolean)(Function() IsContactSalespeopleActive,
                                                         Sub(i As Boolean) IsContactSalespeopleActive = i)
        ' The second function gives the candidates that saved keys are matched against. It is
        ' evaluated at restore time, so lists read from m_ fields must already be loaded.
        sStoredSearchFilterState.AddCollectionExpression(ContactSalespeopleDescriptor.Name).InitializeForIPrimaryKey(Of User)(Function() ContactSalespeople, Function() User.AllUsers)

        ' Saved separately from its list, so restoring can bring back selected statuses with the
        ' flag off.
        sStoredSearchFilterState.AddSingleExpression(IsJobActivityWorkflowStatusesActiveDescriptor.Name).Initialize(Of Boolean)(Function() IsJobActivityWorkflowStatusesActive,
                                                      Sub(i As Boolean) IsJobActivityWorkflowStatusesActive = i)

        ' Job activity statuses and job statuses are both resolved against the job status list,
        ' which includes the three catch-all entries.
        sStoredSearchFilterState.AddCollectionExpression(JobActivityWorkflowStatusesDescriptor.Name).InitializeForIPrimaryKey(Of WorkflowStatus)(Function() JobActivityWorkflowStatuses, Function() SelectableJobWorkflowStatuses)


        sStoredSearchFilterState.AddSingleExpression(IsJobWorkflowStatusActiveDescriptor.Name).Initialize(Of Boolean)(Function() IsJobWorkflowStatusActive,
                                                      Sub(i As Boolean) IsJobWorkflowStatusActive = i)
        ' Uses the same candidate list as the activity statuses above, so both resolve against the
        ' job status list with its catch-all entries.
        sStoredSearchFilterState.AddCollectionExpression(JobWorkflowStatusesDescriptor.Name).InitializeForIPrimaryKey(Of WorkflowStatus)(Function() JobWorkflowStatuses, Function() SelectableJobWorkflowStatuses)

        sStoredSearchFilterState.AddSingleExpression(IsRelationshipToMasterJobActiveDescriptor.Name).Initialize(Of Boolean)(Function() IsRelationshipToMasterJobActive,
                                                      Sub(i As Boolean) IsRelationshipToMasterJobActive = i)
        ' Reads the field rather than a property. It is evaluated at restore time, so Initialize
        ' must have filled it by then.
        sStoredSearchFilterState.AddCollectionExpression(RelationshipToMasterJobDescriptor.Name).InitializeForIPrimaryKey(Of SubJobRelationship)(Function() RelationshipsToMasterJob, Function() m_SelectableSubJobRelationships)

        sStoredSearchFilterState.AddSingleExpression(IsContactActivityWorkflowStatusActiveDescriptor.Name).Initialize(Of Boolean)(Function() IsContactActivityWorkflowStatusActive,
                                                      Sub(i As Boolean) IsContactActivityWorkflowStatusActive = i)
        ' Reading SelectableContactWorkflowStatuses here loads it on demand, so this restore does
        ' not strictly need Initialize.
        sStoredSearchFilterState.AddCollectionExpression(ContactActivityWorkflowStatusesDescriptor.Name).InitializeForIPrimaryKey(Of WorkflowStatus)(Function() ContactActivityWorkflowStatuses, Function() SelectableContactWorkflowStatuses)

        sStoredSearchFilterState.AddSingleExpression(IsContactWorkflowStatusesActiveDescriptor.Name).Initialize(Of Boolean)(Function() IsContactWorkflowStatusesActive,
                                                      Sub(i As Boolean) IsContactWorkflowStatusesActive = i)
        sStoredSearchFilterState.AddCollectionExpression(ContactWorkflowStatusesDescriptor.Name).InitializeForIPrimaryKey(Of WorkflowStatus)(Function() ContactWorkflowStatuses, Function() SelectableContactWorkflowStatuses)


        sStoredSearchFilterState.AddSingleExpression(IsJobClientCategoryActiveDescriptor.Name).Initialize(Of Boolean)(Function() IsJobClientCategoryActive,
                                                      Sub(i As Boolean) IsJobClientCategoryActive = i)
        ' Both category lists use the same candidates, so a category key restores into either
        ' list.
        sStoredSearchFilterState.AddCollectionExpression(JobClientCategoriesDescriptor.Name).InitializeForIPrimaryKey(Of ContactCategory)(Function() JobClientCategories, Function() SelectableContactCategories)

        sStoredSearchFilterState.AddSingleExpression(IsContactClientCategoryActiveDescriptor.Name).Initialize(Of Boolean)(Function() IsContactClientCategoryActive,
                                                      Sub(i As Boolean) IsContactClientCategoryActive = i)
        sStoredSearchFilterState.AddCollectionExpression(ContactClientCategoriesDescriptor.Name).InitializeForIPrimaryKey(Of ContactCategory)(Function() ContactClientCategories, Function() SelectableContactCategories)

        ' Only the flag is saved. Its meaning, True or no filter, is applied later in
        ' PopulateActivityLoadOptions.
        sStoredSearchFilterState.AddSingleExpression(IsActivityMilestoneDescriptor.Name).Initialize(Of Boolean)(Function() IsActivityMilestone,
                                                      Sub(i As Boolean) IsActivityMilestone = i)

        sStoredSearchFilterState.AddSingleExpression(IsAllActivityPredecessorsCompleteDescriptor.Name).Initialize(Of Boolean)(Function() IsAllActivityPredecessorsComplete,
                                                      Sub(i As Boolean) IsAllActivityPredecessorsComplete = i)

        ' The Active flag and its value are saved as separate keys.
        sStoredSearchFilterState.AddSingleExpression(IsActivityServiceProviderProblematicActiveDescriptor.Name).Initialize(Of Boolean)(Function() IsActivityServiceProviderProblematicActive,
                                                     Sub(i As Boolean) IsActivityServiceProviderProblematicActive = i)

        sStoredSearchFilterState.AddSingleExpression(IsActivityServiceProviderProblematicDescriptor.Name).Initialize(Of Boolean)(Function() IsActivityServiceProviderProblematic,
                                                     Sub(i As Boolean) IsActivityServiceProviderProblematic = i)

        ' Saved separately from IsActivityNotApplicable, like the other flag and value pairs.
        sStoredSearchFilterState.AddSingleExpression(IsActivityNotApplicableActiveDescriptor.Name).Initialize(Of Boolean)(Function() IsActivityNotApplicableActive,
                                                     Sub(i As Boolean) IsActivityNotApplicableActive = i)

        sStoredSearchFilterState.AddSingleExpression(IsActivityNotApplicableDescriptor.Name).Initialize(Of Boolean)(Function() IsActivityNotApplicable,
                                                     Sub(i As Boolean) IsActivityNotApplicable = i)

        sStoredSearchFilterState.AddSingleExpression(IsActivityFilteredByQuestionsDescriptor.Name).Initialize(Of Boolean)(Function() IsActivityFilteredByQuestions,
                                                     Sub(i As Boolean) IsActivityFilteredByQuestions = i)

        sStoredSearchFilterState.AddSingleExpression(IsActivityServiceProviderComplianceActiveDescriptor.Name).Initialize(Of Boolean)(Function() IsActivityServiceProviderComplianceActive,
                                                     Sub(i As Boolean) IsActivityServiceProviderComplianceActive = i)
        ' The enum is saved with its Active flag, which is registered just above.
        sStoredSearchFilterState.AddSingleExpression(ActivityServiceProviderComplianceStateDescriptor.Name).Initialize(Of ServiceProvider.ComplianceStateEnum)(Function() ActivityServiceProviderComplianceState, Sub(i As ServiceProvider.ComplianceStateEnum) ActivityServiceProviderComplianceState = i)


        ' Matched against the selectable users. EmptyUser is among them, so a selection of it
        ' survives a save and restore.
        sStoredSearchFilterState.AddCollectionExpression(ActivityUsersDescriptor.Name).InitializeForIPrimaryKey(Of User)(Function() ActivityUsers, Function() m_SelectableActivityUsers)

        ' Matched against the selectable providers, which include EmptyServiceProvider.
        sStoredSearchFilterState.AddCollectionExpression(ServiceProvidersDescriptor.Name).InitializeForIPrimaryKey(Of ServiceProvider)(Function() ServiceProviders, Function() m_SelectableServiceProviders)

        ' Matched against all loaded services, not the narrowed GetSelectableServices result.
        sStoredSearchFilterState.AddCollectionExpression(ServicesDescriptor.Name).InitializeForIPrimaryKey(Of Service)(Function() Services, Function() m_SelectableServices)

        sStoredSearchFilterState.AddCollectionExpression(ServiceTypesDescriptor.Name).InitializeForIPrimaryKey(Of ServiceType)(Function() ServiceTypes, Function() m_SelectableServiceTypes)

        ' Restore writes into the existing JobRegions list through InitializeForIPrimaryKey rather
        ' than replacing the field.
        sStoredSearchFilterState.AddCollectionExpression(JobRegionsDescriptor.Name).InitializeForIPrimaryKey(Of Region)(Function() JobRegions, Function() m_SelectableRegions)

        ' Restore goes through the trimming setter, so a saved " 12A " comes back as "12A".
        sStoredSearchFilterState.AddSingleExpression(JobContractNumberDescriptor.Name).Initialize(Of String)(Function() JobContractNumber, Sub(i As String) JobContractNumber = i)
        sStoredSearchFilterState.AddSingleExpression(JobSiteAddressDescriptor.Name).Initialize(Of String)(Function() JobSiteAddress, Sub(i As String) JobSiteAddress = i)
        sStoredSearchFilterState.AddSingleExpression(JobContractNumberDescriptor.Name).Initialize(Of String)(Function() JobContractNumber, Sub(i As String) JobContractNumber = i)
        sStoredSearchFilterState.AddSingleExpression(JobClientNameDescriptor.Name).Initialize(Of String)(Function() JobClientName, Sub(i As String) JobClientName = i)
        ' The contact workflow name is kept separate from ContactName and restored through its own
        ' trimming setter.
        sStoredSearchFilterState.AddSingleExpression(ContactWorkflowNameDescriptor.Name).Initialize(Of String)(Function() ContactWorkflowName, Sub(i As String) ContactWorkflowName = i)
        sStoredSearchFilterState.AddSingleExpression(ContactNameDescriptor.Name).Initialize(Of String)(Function() ContactName, Sub(i As String) ContactName = i)


        ' Date ranges are saved as strings through Serialise and Deserialise. Restoring replaces
        ' the DateRangePickerState object rather than updating it in place.
        sStoredSearchFilterState.AddSingleExpression(ActivityForecastedStartDateDescriptor.Name).Initialize(Of String)(Function() DateRangePickerState.Serialise(ActivityForecastedStartDate),
                                                                                      Sub(i As String)
                                                                                          ' Replacing the object means any options built
                                                                                          ' earlier still hold the previous
                                                                                          ' DateRangePickerState.
                                                                                          ActivityForecastedStartDate = DateRangePickerState.Deserialise(i)
                                                                                      End Sub)
        sStoredSearchFilterState.AddSingleExpression(ActivityBookedStartDateDescriptor.Name).Initialize(Of String)(Function() DateRangePickerState.Serialise(ActivityBookedStartDate),
                                                                                      Sub(i As String)
                                                                                          ActivityBookedStartDate = DateRangePickerState.Deserialise(i)
                                                                                      End Sub)
        sStoredSearchFilterState.AddSingleExpression(ActivityStartDateDescriptor.Name).Initialize(Of String)(Function() DateRangePickerState.Serialise(ActivityStartDate),
                                                                                      Sub(i As String)
                                                                                          ActivityStartDate = DateRangePickerState.Deserialise(i)
                                                                                      End Sub)
        sStoredSearchFilterState.AddSingleExpression(ActivityPreferredStartDateDescriptor.Name).Initialize(Of String)(Function() DateRangePickerState.Serialise(ActivityPreferredStartDate),
                                                                                     Sub(i As String)
                                                                                         ActivityPreferredStartDate = DateRangePickerState.Deserialise(i)
                                                                                     End Sub)

        sStoredSearchFilterState.AddSingleExpression(ActivityForecastedCompletionDateDescriptor.Name).Initialize(Of String)(Function() DateRangePickerState.Serialise(ActivityForecastedCompletionDate),
                                                                                               Sub(i As String)
                                                                                                   ActivityForecastedCompletionDate = DateRangePickerState.Deserialise(i)
                                                                                               End Sub)
        sStoredSearchFilterState.AddSingleExpression(ActivityBookedCompletionDateDescriptor.Name).Initialize(Of String)(Function() DateRangePickerState.Serialise(ActivityBookedCompletionDate),
                                                                                               Sub(i As String)
                                                                                                   ActivityBookedCompletionDate = DateRangePickerState.Deserialise(i)
                                                                                               End Sub)
        sStoredSearchFilterState.AddSingleExpression(ActivityCompletionDateDescriptor.Name).Initialize(Of String)(Function() DateRangePickerState.Serialise(ActivityCompletionDate),
                                                                                          Sub(i As String)
                                                                                              ActivityCompletionDate = DateRangePickerState.Deserialise(i)
                                                                                          End Sub)
        sStoredSearchFilterState.AddSingleExpression(ActivityPreferredCompletionDateDescriptor.Name).Initialize(Of String)(Function() DateRangePickerState.Serialise(ActivityPreferredCompletionDate),
                                                                                              Sub(i As String)
                                                                                                  ActivityPreferredCompletionDate = DateRangePickerState.Deserialise(i)
                                                                                              End Sub)

        ' Each question filter is keyed by its question's primary key and saved as a serialised
        ' string. Restoring replaces m_ServiceQuestionsFilters with a new list.
        sStoredSearchFilterState.AddCollectionExpression(ServiceQuestionFiltersDescriptor.Name).SetRestoreFunctionality(Of ServiceQuestionFilter, String)(
            Function() ServiceQuestionFilters,
            Function(x) ServiceQuestionFilter.Serialise(x),
            Sub(x) m_ServiceQuestionsFilters = x.Where(Function(z) z IsNot Nothing).ToList(),
            Function(x) x.Entity1.PrimaryKey,
            Function(x As Guid, y As String) As ServiceQuestionFilter
                ' Looks the question up across all selectable services. If no service has the key,
                ' the setter's Where drops the Nothing that is returned.
                Dim sService As Service = m_SelectableServices.Where(Function(s) s.Questions.Any(Function(q) q.PrimaryKey = x)).FirstOrDefault()
                ' The ?. operator yields Nothing when no service was found, which the next line
                ' turns into a dropped entry.
                Dim sQuestion As ServiceQuestion = sService?.Questions.Where(Function(s) s.PrimaryKey = x).FirstOrDefault()
                If sQuestion Is Nothing Then Return Nothing
                ' The question found above only confirms the key still exists. The returned filter
                ' comes from the saved string alone.
                Return ServiceQuestionFilter.Deserialise(y)
            End Function
        )

        ' Each entry is keyed by CustomControlID and saved as its DatabaseValue. An ID that is no
        ' longer in AllJobCustomFields restores as Nothing and is filtered out.
        sStoredSearchFilterState.AddCollectionExpression(JobCustomFieldsDescriptor.Name).SetRestoreFunctionality(Of DynamicJobCustomControlValueDatabaseFilter, String)(
            Function() JobCustomFields,
            Function(x) x.Entity1.DatabaseValue,
            Sub(x) m_JobCustomFields = x.Where(Function(z) z IsNot Nothing).ToCsBindingList,
            Function(x) x.Entity1.CustomField.CustomControlID,
            Function(x, y) As DynamicJobCustomControlValueDatabaseFilter
                ' Shared Equals compares the IDs by value.
                Dim sField = AllJobCustomFields.FirstOrDefault(Function(cc) Equals(cc.CustomControlID, x))

                ' An ID that is not found restores as nothing. This covers FunctionCall fields
                ' too, since they are not in the list.
                If sField Is Nothing Then Return Nothing
                ' A new wrapper for each restored entry. Its region is worked out only when
                ' CustomFieldType is first read.
                Return New DynamicJobCustomControlValueDatabaseFilter(sField, y)
            End Function
        )
        ' Same scheme as the job custom fields, matched against AllClientCustomFields.
        sStoredSearchFilterState.AddCollectionExpression(ClientCustomFieldsDescriptor.Name).SetRestoreFunctionality(Of CustomControlValueDatabaseFilter, String)(
           Function() ClientCustomFields,
           Function(x) x.DatabaseValue,
           Sub(x) m_ClientCustomFields = x.Where(Function(z) z IsNot Nothing).ToCsBindingList,
           Function(x) x.CustomField.CustomControlID,
           Function(x, y) As CustomControlValueDatabaseFilter
               ' Lookup by ID in the client list. A job region field's ID will not match here.
               Dim sField = AllClientCustomFields.FirstOrDefault(Function(cc) Equals(cc.CustomControlID, x))
               If sField Is Nothing Then Return Nothing
               Return New CustomControlValueDatabaseFilter(sField, y)
           End Function
       )
        ' Same scheme as the job custom fields, matched against AllPersonCustomFields.
        sStoredSearchFilterState.AddCollectionExpression(PersonCustomFieldsDescriptor.Name).SetRestoreFunctionality(Of CustomControlValueDatabaseFilter, String)(
       Function() PersonCustomFields,
       Function(x) x.DatabaseValue,
       Sub(x) m_PersonCustomFields = x.Where(Function(z) z IsNot Nothing).ToCsBindingList,
       Function(x) x.CustomField.CustomControlID,
       Function(x, y) As CustomControlValueDatabaseFilter
           ' Lookup by ID in the person list. The rest of the entry comes from the saved
           ' DatabaseValue.
           Dim sField = AllPersonCustomFields.FirstOrDefault(Function(cc) Equals(cc.CustomControlID, x))
           If sField Is Nothing Then Return Nothing
           Return New CustomControlValueDatabaseFilter(sField, y)
       End Function
   )
        ' The caller decides whether to save or restore with the bindings in this container.
        Return sStoredSearchFilterState
    End Function
#End Region


#Region "Load Options"

    ''' <summary>
    ''' The date range states are always applied. The remaining criteria are appended with AddRange,
    ''' so each options object should pass through here once. Called for the top-level, job and
    ''' contact workflow activity options.
    ''' </summary>
    Private Sub PopulateActivityLoadOptions(loadOptions As ActivityLoadOptions)
        ' The date range states are assigned, not appended, so calling this method again on the
        ' same object is harmless for these lines.
        loadOptions.BookedStartDateState = ActivityBookedStartDate
        loadOptions.ForecastedStartDateState = ActivityForecastedStartDate
        loadOptions.StartDateState = ActivityStartDate
        loadOptions.ForecastedCompletionDateState = ActivityForecastedCompletionDate
        loadOptions.BookedCompletionDateState = ActivityBookedCompletionDate
        loadOptions.CompletionDateState = ActivityCompletionDate
        loadOptions.PreferredStartDate = ActivityPreferredStartDate
        loadOptions.PreferredCompletionDate = ActivityPreferredCompletionDate

        ' Not-applicable is three-way. When the Active flag is off, the load option keeps its
        ' default and this criterion is not applied.
        If IsActivityNotApplicableActive Then
            ' The Active flag decides presence, and IsActivityNotApplicable decides direction. For
            ' example, Active with False asks only for applicable activities.
            loadOptions.IsNotApplicableActivity = IsActivityNotApplicable
        End If

        ' Only a True value is applied. A False value leaves the option untouched, which means no
        ' milestone filter rather than "non-milestones only".
        If IsActivityMilestone Then
            loadOptions.IsMilestoneActivity = True
        End If

        ' Unlike the criteria above, this is always assigned, including False.
        loadOptions.AllPredecessorActivitiesAreComplete = IsAllActivityPredecessorsComplete


        ' These four lists have no Active flags. Each call appends, so filling one options object
        ' twice would double the entries.
        loadOptions.ServiceProviders.AddRange(ServiceProviders)
        loadOptions.Services.AddRange(Services)
        loadOptions.ServiceTypes.AddRange(ServiceTypes)
        ' Users() is called as a method that returns the list to append to.
        loadOptions.Users().AddRange(ActivityUsers)
    End Sub

    Private Sub PopulateWorkflowLoadOptions(loadOptions As WorkflowLoadOptions)
        ' These go on the nested activity options, the same object that
        ' PopulateActivityLoadOptions fills at the end of this method.
        If IsContactActivityWorkflowStatusActive Then
            loadOptions.ActivityLoadOptions.WorkflowStatuses.AddRange(ContactActivityWorkflowStatuses)
        End If
        ' WorkflowStatuses() here are the contact workflow's own statuses. The activity-level
        ' statuses go on the nested ActivityLoadOptions above.
        If IsContactWorkflowStatusesActive Then
            loadOptions.WorkflowStatuses().AddRange(ContactWorkflowStatuses)
        End If
        ' PopulateActivityLoadOptions does not touch WorkflowStatuses, so the statuses appended
        ' above are kept.
        PopulateActivityLoadOptions(loadOptions.ActivityLoadOptions)
    End Sub

    Private Sub PopulateContactWorkflowLoadOptions(loadOptions As ContactLoadOptions.ContactWorkflowLoadOptions)
        ' Assigned even when Nothing, so an empty name still overwrites any default Name.
        loadOptions.Name = ContactWorkflowName
        PopulateWorkflowLoadOptions(loadOptions)
    End Sub

    Private Sub PopulateContactLoadOptions(loadOptions As ContactLoadOptions)
        ' Replaces Salespeople with a copy, so later edits to ContactSalespeople do not reach
        ' these options.
        If IsContactSalespeopleActive Then
            loadOptions.Salespeople = ContactSalespeople.ToList
        End If
        If IsContactClientCategoryActive Then
            ' Appends rather than replaces. A fresh ContactLoadOptions is passed each time, so no
            ' earlier entries are present.
            loadOptions.ContactCategories.AddRange(ContactClientCategories)
        End If
        ' Workflows are switched on so that the workflow options filled in next are used.
        loadOptions.LoadWorkflows = True
        ' Fills the workflow options nested in this contact's options. It is a separate object
        ' from the top-level ContactWorkflowLoadOptions.
        PopulateContactWorkflowLoadOptions(loadOptions.WorkflowLoadOptions)
    End Sub
    Private Sub PopulateClientLoadOptions(searchOptions As ActivitySearchFilterLoadOptions)
        ' When the type filter is active but nothing is selected, no type matches.
        ' ClientLoadOptions then stays Nothing and clients are left out of the search.
        Dim sActivityTypes As List(Of ActivityTypeEnum) = If(IsActivityTypesActive, ActivityTypes.ToList, New List(Of ActivityTypeEnum) From {ActivityTypeEnum.All})
        ' Or evaluates both Contains calls. Either match builds client options, so {All} and
        ' {Client} give the same client criteria.
        If (sActivityTypes.Contains(ActivityTypeEnum.All) Or sActivityTypes.Contains(ActivityTypeEnum.Client)) Then
            ' A fresh object for each call, which is why the AddRange calls in
            ' PopulateContactLoadOptions start from an empty state.
            searchOptions.ClientLoadOptions = New ClientLoadOptions
            With searchOptions.ClientLoadOptions
                ' ContactName feeds both the client's EitherName and the person's PersonName.
                .EitherName = ContactName
                ' A ToList copy, so later edits to ClientCustomFields do not change options that
                ' were already built.
                .CustomFieldValues = ClientCustomFields.ToList()
                ' The client options are passed as ContactLoadOptions, so salespeople, categories
                ' and workflow criteria are applied the same way as for persons.
                PopulateContactLoadOptions(searchOptions.ClientLoadOptions)
            End With
        End If
    End Sub
    Private Sub PopulatePersonLoadOptions(searchOptions As ActivitySearchFilterLoadOptions)
        ' Same type resolution as for clients. For example, an active filter of {Job} leaves
        ' PersonLoadOptions Nothing.
        Dim sActivityTypes As List(Of ActivityTypeEnum) = If(IsActivityTypesActive, ActivityTypes.ToList, New List(Of ActivityTypeEnum) From {ActivityTypeEnum.All})
        If (sActivityTypes.Contains(ActivityTypeEnum.All) Or sActivityTypes.Contains(ActivityTypeEnum.Person)) Then
            searchOptions.PersonLoadOptions = New PersonLoadOptions
            With searchOptions.PersonLoadOptions
                ' The same ContactName as the client side's EitherName, so one name search covers
                ' both kinds of contact.
                .PersonName = ContactName
                ' A ToList copy of the person custom field filters.
                .CustomFieldValues = PersonCustomFields.ToList()
                PopulateContactLoadOptions(searchOptions.PersonLoadOptions)
            End With
        End If
    End Sub

    Private Sub PopulateJobLoadOptions(searchOptions As ActivitySearchFilterLoadOptions)
        ' Example: an active {Defect, Variation} gives False for jobs and True for defects and
        ' variations. Job options are built with only the defect and variation flags set.
        Dim sActivityTypes As List(Of ActivityTypeEnum) = If(IsActivityTypesActive, ActivityTypes.ToList, New List(Of ActivityTypeEnum) From {ActivityTypeEnum.All})

        Dim sShouldLoadJobs As Boolean = sActivityTypes.Contains(ActivityTypeEnum.All) Or sActivityTypes.Contains(ActivityTypeEnum.Job)
        Dim sShouldLoadDefects As Boolean = sActivityTypes.Contains(ActivityTypeEnum.All) Or sActivityTypes.Contains(ActivityTypeEnum.Defect)
        Dim sShouldLoadVariations As Boolean = sActivityTypes.Contains(ActivityTypeEnum.All) Or sActivityTypes.Contains(ActivityTypeEnum.Variation)

        ' When no job kind is requested, JobLoadOptions stays Nothing and jobs are left out of the
        ' search.
        If (Not sShouldLoadJobs And Not sShouldLoadDefects And Not sShouldLoadVariations) Then Exit Sub

        ' Built fresh, so the criteria appended below start from the empty lists of a new
        ' JobLoadOptions.
        searchOptions.JobLoadOptions = New JobLoadOptions
        With searchOptions.JobLoadOptions
            ' Requires that a new JobLoadOptions carries an AllJobActivitiesLoadOptions; any other
            ' type makes DirectCast throw.
            With DirectCast(.ActivityLoadOptions, JobLoadOptions.AllJobActivitiesLoadOptions)
                ' Fills the job's activity options with the shared activity criteria before the
                ' job-specific flags and statuses are added.
                PopulateActivityLoadOptions(.GetSelf)
                ' The Has... flags are only ever set to True here, never cleared.
                If sShouldLoadJobs Then .HasJobActivities = True
                If sShouldLoadDefects Then .HasDefectActivities = True
                If sShouldLoadVariations Then .HasVariationActivities = True
            End With
            ' Assigned unconditionally, including Nothing, once job options are being built.
            .Address = JobSiteAddress
            ' Uses the ClientLoadOptions that a new JobLoadOptions carries. This is separate from
            ' searchOptions.ClientLoadOptions, which PopulateClientLoadOptions builds.
            .ClientLoadOptions.EitherName = JobClientName
            ' The contract number is passed as the job's Name criterion.
            .Name = JobContractNumber
            If IsJobClientCategoryActive Then
                ' Job client categories go on the job's own client options, not on the top-level
                ' client search.
                .ClientLoadOptions.ContactCategories.AddRange(JobClientCategories)
            End If
            If IsRelationshipToMasterJobActive Then
                ' Appends the selected relationships only when the flag is on. The selection is
                ' kept on the state either way.
                .RelationshipToMasterJob.AddRange(RelationshipsToMasterJob)
            End If
            If IsJobActivityWorkflowStatusesActive Then
                ' Appends to the same activity options that PopulateActivityLoadOptions filled
                ' just above.
                .ActivityLoadOptions.WorkflowStatuses.AddRange(JobActivityWorkflowStatuses)
            End If
            If IsJobWorkflowStatusActive Then
                ' Replaces the job's statuses with a copy rather than appending.
                .WorkflowStatuses = JobWorkflowStatuses.ToList()
            End If
            ' JobCustomFields mixes job and client fields. Each one goes to the job options or to
            ' the job's client options according to its region, and one that belongs to neither
            ' region is dropped. This set is not filtered by ValueType.
            Dim sJobCustomFields As New HashSet(Of Guid)(CustomControl.GetJobCustomControlRegion.GetAllChildCustomFields.Select(Function(cc) cc.CustomControlID))
            ' Keeps the wrapped filters whose field ID is a job region field, and appends them to
            ' the job's own CustomFieldValues.
            .CustomFieldValues.AddRange(JobCustomFields.Select(Function(x) x.Entity1).Where(Function(ccvdf) sJobCustomFields.Contains(ccvdf.CustomField.CustomControlID)))
            ' Client region IDs are collected the same way, so each JobCustomFields entry lands in
            ' at most one of the two targets.
            Dim sClientCustomFields As New HashSet(Of Guid)(CustomControl.GetClientCustomControlRegion.GetAllChildCustomFields.Select(Function(cc) cc.CustomControlID))
            .ClientLoadOptions.CustomFieldValues.AddRange(JobCustomFields.Select(Function(x) x.Entity1).Where(Function(ccvdf) sClientCustomFields.Contains(ccvdf.CustomField.CustomControlID)))

            ' Assigns the state's own list object rather than a copy.
            .Regions = JobRegions
        End With

    End Sub

    ''' <summary>
    ''' Both parameters are optional. The getter calls this with none and Initialize passes its own
    ''' connection and transaction.
    ''' </summary>
    Private Sub EnsureSelectableJobWorkflowStatusesIsLateLoaded(Optional sqlConn As SqlClient.SqlConnection = Nothing, Optional sqlTrans As SqlClient.SqlTransaction = Nothing)
        ' The three catch-all statuses are placed at indexes 0 to 2, ahead of the loaded statuses.
        ' This happens only when the helper returns True, so they are added once per load.
        If LateLoadHelper.EnsureListIsLateLoaded(Of WorkflowStatus, List(Of WorkflowStatus))(Me, Function(sqlcon, sqltran, token) JobWorkflowStatus.Load(sqlcon, sqltran).OfType(Of WorkflowStatus), m_SelectableJobWorkflowStatuses, SelectableJobWorkflowStatusesDescriptor, OnSiteBusinessEntityBase.Connectivity.GetConnection(), sqlConn, sqlTrans) Then
            ' Inserting at 0, 1 and 2 in turn keeps the catch-all statuses in this order ahead of
            ' every loaded status.
            m_SelectableJobWorkflowStatuses.Insert(0, WorkflowStatus.AnyWorkflowStatus)
            m_SelectableJobWorkflowStatuses.Insert(1, WorkflowStatus.AllActiveJobWorkflowStatus)
            m_SelectableJobWorkflowStatuses.Insert(2, WorkflowStatus.AllInactiveJobWorkflowStatus)
        End If
    End Sub

    Private Sub EnsureSelectableContactWorkflowStatusesIsLateLoaded(Optional sqlConn As SqlClient.SqlConnection = Nothing, Optional sqlTrans As SqlClient.SqlTransaction = Nothing)
        ' Same late-load pattern as the job statuses, loading contact statuses into
        ' m_SelectableContactWorkflowStatuses.
        If LateLoadHelper.EnsureListIsLateLoaded(Of WorkflowStatus, List(Of WorkflowStatus))(Me, Function(sqlcon, sqltran, token) ContactWorkflowStatus.Load(sqlcon, sqltran).OfType(Of WorkflowStatus), m_SelectableContactWorkflowStatuses, SelectableContactWorkflowStatusesDescriptor, OnSiteBusinessEntityBase.Connectivity.GetConnection(), sqlConn, sqlTrans) Then
            ' The same three catch-all statuses go at the start of the contact list, in the same
            ' order as for jobs.
            m_SelectableContactWorkflowStatuses.Insert(0, WorkflowStatus.AnyWorkflowStatus)
            m_SelectableContactWorkflowStatuses.Insert(1, WorkflowStatus.AllActiveJobWorkflowStatus)
            m_SelectableContactWorkflowStatuses.Insert(2, WorkflowStatus.AllInactiveJobWorkflowStatus)
        End If
    End Sub
#End Region
End Class
