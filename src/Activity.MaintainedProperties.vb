' Holds the stored, permission-tagged scheduling properties of an activity: offsets and durations
' counted in work days, their baseline copies, forecast, booked and actual dates, completion state
' and links to other activities. Most setters follow one pattern: normalise the value, leave if it
' is unchanged, call OnPropertyChanging, store it, then raise OnPropertyChanged for the property
' and for each property derived from it. The forecast date setters never write their own fields;
' they turn the new date into an Offset or Duration change through the workflow calendar. Baseline
' getters return the live Offset or Duration until the entity is persisted and a baseline has been
' stored.
Imports FenvoRix.Foundation

Partial Public MustInherit Class Activity

    Inherits OnSiteBusinessEntityBaseWithSavePattern

    Implements IPrimaryKey(Of Guid)
    Implements ISequencedItem
    Implements IMessageContainer
    Implements IDocumentContainer

#Region "Categories"

    Public ReadOnly Property Category As ActivityCategoryEnum
        Get
            ' The category comes only from the owning Service's BookingActivity flag, so Service
            ' must be set before this is read.
            Return If(Me.Service.BookingActivity, ActivityCategoryEnum.BookingActivity, ActivityCategoryEnum.WorkingActivity)
        End Get
    End Property

#End Region

#Region "Maintained Validated Properties"

#Region "ClientPortalProgressActivity / ..ContractWeight"

    <BusinessEntityPropertyDescriptor(SqlDbType.Bit, IsNullable:=True)>
    <PropertyPermissionToken(PermissionCodeEnum.Perm_OnSite_Service_Booking_SetStage)>
    <PropertyPermissionToken(PermissionCodeEnum.PropertyPermission_ServiceComponentStage_ClientPortalProgressActivity_Edit)>
    Public Property ClientPortalProgressActivity As Boolean?
        <DebuggerStepThrough()>
        Get
            Return m_ClientPortalProgressActivity
        End Get
        Set(ByVal value As Boolean?)
            ' Nullable.Equals treats two Nothing values as equal, so setting Nothing again raises
            ' no events.
            If Nullable.Equals(value, m_ClientPortalProgressActivity) Then Exit Property
            m_ClientPortalProgressActivity = value
            OnPropertyChanged(ClientPortalProgressActivityDescriptor)
            OnPropertyChanged(ClientPortalProgressActivityDisplayDescriptor)
            ' ClientPortalContractWeight's getter depends on this flag, so its listeners are told
            ' as well.
            OnPropertyChanged(ClientPortalContractWeightDescriptor)
            OnEntityChanged()
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.Int, MinInteger:=0, IsNullable:=True)>
    Public Property ClientPortalContractWeight As Integer?
        <DebuggerStepThrough()>
        Get
            ' The weight exists only while the flag is True. Then it is the stored value, or 100
            ' when none is stored. For example, flag Nothing gives GetValueOrDefault False and so
            ' Nothing, even if 40 is stored. Flag True with nothing stored gives 100.
            Return If(Me.ClientPortalProgressActivity.GetValueOrDefault, If(m_ClientPortalContractWeight, 100), New Integer?)
        End Get
        Set(ByVal value As Integer?)
            ' The comparison is against the stored field, not the getter. Setting 100 while
            ' nothing is stored therefore still stores 100 explicitly.
            If Object.Equals(value, m_ClientPortalContractWeight) Then Exit Property
            m_ClientPortalContractWeight = value
            OnPropertyChanged(ClientPortalContractWeightDescriptor)
        End Set
    End Property

#End Region

#Region "Offset"

    <BusinessEntityPropertyDescriptor(SqlDbType.Int, EditableOffline:=True)>
    <PropertyPermissionToken(PermissionCodeEnum.PropertyPermission_EX_ServiceComponentStage_Edit)>
    <PropertyPermissionToken(PermissionCodeEnum.PropertyPermission_NAP2_ServiceComponentStage_Edit)>
    Public Overridable Property Offset As Integer
        <DebuggerStepThrough>
        Get
            Return m_Offset
        End Get
        Set(value As Integer)
            If Object.Equals(value, m_Offset) Then Exit Property
            OnPropertyChanging()

            m_Offset = value
            OnPropertyChanged(OffsetDescriptor)
            ' ForecastedStartDate is derived from Offset, so it is refreshed without marking the
            ' entity as modified.
            OnPropertyChanged(ForecastedStartDateDescriptor, PropertyChangeBehaviourEnum.DoNotMarkEntityAsModified)

            ' While BaselineOffset still mirrors Offset (entity not persisted, or no baseline
            ' stored), its listeners must also hear of the change. Or evaluates both sides;
            ' neither side has side effects.
            If Me.PersistenceState = IPersistenceState.PersistenceStateEnum.NotPersisted Or Not m_BaselineOffset.HasValue Then
                OnPropertyChanged(BaselineOffsetDescriptor)
            End If

        End Set
    End Property

#End Region

#Region "BaselineOffset"

    ''' <summary>Should be by default the same as Offset</summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
    <PropertyPermissionToken(PermissionCodeEnum.Perm_OnSite_Service_Booking_Baseline)>
    Public Overridable Property BaselineOffset As Integer
        Get
            ' Example: a new activity with Offset 5 reads a baseline of 5. Once persisted with a
            ' stored baseline of 3, it reads 3 whatever Offset becomes.
            If Me.PersistenceState = IPersistenceState.PersistenceStateEnum.NotPersisted Or Not m_BaselineOffset.HasValue Then Return Me.Offset
            Return m_BaselineOffset.Value
        End Get
        Set(value As Integer)
            ' Boxing an empty Integer? gives Nothing, so the first assignment always stores. It
            ' stores even when the value equals the current fallback, and from then on the
            ' baseline stops following Offset.
            If Object.Equals(value, m_BaselineOffset) Then Exit Property
            OnPropertyChanging()
            m_BaselineOffset = value
            OnPropertyChanged(BaselineOffsetDescriptor)
            ' Only an activity attached to a workflow can make the workflow drop its cached
            ' baseline.
            If Me.Workflow IsNot Nothing Then
                Me.Workflow.InvalidateBaseline()
            End If
            ' WorkDaysAheadOfBaseline is not refreshed during loading, when the other fields it
            ' may read can still be incomplete.
            If Not Me.IsLoading Then
                OnPropertyChanged(WorkDaysAheadOfBaselineDescriptor)
            End If
        End Set
    End Property

#End Region

#Region "Duration"

    <BusinessEntityPropertyDescriptor(SqlDbType.Int, MinInteger:=1, EditableOffline:=True)>
    <PropertyPermissionToken(PermissionCodeEnum.PropertyPermission_EX_ServiceComponentStage_Duration_Edit)>
    <PropertyPermissionToken(PermissionCodeEnum.Perm_OnSite_ProjectForecast_Duration_Edit)>
    <PropertyPermissionToken(PermissionCodeEnum.PropertyPermission_NAP2_ServiceComponentStage_Duration_Edit)>
    Public Overridable Property Duration As Integer
        <DebuggerStepThrough>
        Get
            ' The getter clamps to the descriptor minimum (1 here), so a stored 0 reads as 1.
            Return Math.Max(m_Duration, DurationDescriptor.MinInteger)
        End Get
        Set(value As Integer)
            ' Clamping happens before the comparison. Setting 0 when 1 is stored is therefore no
            ' change and raises nothing.
            value = Math.Max(value, DurationDescriptor.MinInteger)
            If Object.Equals(value, m_Duration) Then Exit Property
            OnPropertyChanging()
            m_Duration = value
            ' Validation runs on the already stored value, so the value is kept even when it fails
            ' validation.
            ValidateIntegerProperty(DurationDescriptor, m_Duration)
            OnPropertyChanged(DurationDescriptor)
            ' ForecastedCompletionDate depends on Duration, so it is refreshed without marking the
            ' entity as modified.
            OnPropertyChanged(ForecastedCompletionDateDescriptor, PropertyChangeBehaviourEnum.DoNotMarkEntityAsModified)
            ' Same mirroring rule as Offset: BaselineDuration follows Duration until a baseline is
            ' stored on a persisted entity.
            If Me.PersistenceState = IPersistenceState.PersistenceStateEnum.NotPersisted Or Not m_BaselineDuration.HasValue Then
                OnPropertyChanged(BaselineDurationDescriptor)
            End If
        End Set
    End Property

#End Region

#Region "BaselineDuration"

    <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
    <PropertyPermissionToken(PermissionCodeEnum.Perm_OnSite_Service_Booking_Baseline)>
    Public Overridable Property BaselineDuration As Integer
        Get
            If Me.PersistenceState = IPersistenceState.PersistenceStateEnum.NotPersisted Or Not m_BaselineDuration.HasValue Then Return Me.Duration
            Return m_BaselineDuration.Value
        End Get
        Set(value As Integer)
            If Object.Equals(value, m_BaselineDuration) Then Exit Property
            OnPropertyChanging()
            m_BaselineDuration = value
            OnPropertyChanged(BaselineDurationDescriptor)
            If Me.Workflow IsNot Nothing Then
                Me.Workflow.InvalidateBaseline()
            End If
            If Not Me.IsLoading Then
                OnPropertyChanged(WorkDaysAheadOfBaselineDescriptor)
            End If
        End Set
    End Property

#End Region

#Region "ForecastedStartDate"

    <BusinessEntityPropertyDescriptor(SqlDbType.DateTime, EditableOffline:=True)>
    <PropertyPermissionToken(PermissionCodeEnum.PropertyPermission_EX_ServiceComponentStage_ForecastedStartDate_Edit)>
    <PropertyPermissionToken(PermissionCodeEnum.Perm_OnSite_ProjectForecast_ForecastedStartDate_Edit)>
    <PropertyPermissionToken(PermissionCodeEnum.PropertyPermission_NAP2_ServiceComponentStage_ForecastedStartDate_Edit)>
    Public Overridable Property ForecastedStartDate As Date
        <DebuggerStepThrough>
        Get
            Return m_ForecastedStartDate
        End Get
        Set(value As Date)
            ' Only the date part counts, so a time of day never makes two dates differ.
            value = value.Date
            ' The new date is not stored here. Offset is shifted by the work-day difference the
            ' workflow calendar reports between the current and the new date, and the Offset
            ' setter then raises the ForecastedStartDate change. Workflow must not be Nothing.
            If Date.Equals(value, m_ForecastedStartDate) Then Exit Property
            'Setting offset preserves the date difference, a direct setting of ForecastedStartDate would set the first activity to zero and break the day by day consistency
            Me.Offset += Me.Workflow.WorkflowCalendar.DifferenceInWorkDays(Me.ForecastedStartDate, value)
        End Set
    End Property

#End Region

#Region "ForecastedCompletionDate"
    <BusinessEntityPropertyDescriptor(SqlDbType.DateTime, EditableOffline:=True)>
    <PropertyPermissionToken(PermissionCodeEnum.PropertyPermission_EX_ServiceComponentStage_ForecastedCompletionDate_Edit)>
    <PropertyPermissionToken(PermissionCodeEnum.Perm_OnSite_ProjectForecast_ForecastedCompletionDate_Edit)>
    <PropertyPermissionToken(PermissionCodeEnum.PropertyPermission_NAP2_ServiceComponentStage_ForecastedCompletionDate_Edit)>
    Public Overridable Property ForecastedCompletionDate As Date
        <DebuggerStepThrough()>
        Get
            Return m_ForecastedCompletionDate
        End Get
        Set(value As Date)
            ' The time of day is dropped before the comparison, as for the start date.
            value = value.Date
            ' The calendar difference is measured from PreferredStartDate, which may be the actual
            ' or booked start rather than the forecast. Adding 1 makes the duration inclusive, so
            ' a difference of 0 gives Duration 1. A date before the start also ends at 1, because
            ' the Duration setter clamps.
            If Date.Equals(value, m_ForecastedCompletionDate) Then Exit Property
            'Setting duration preserves the date difference, a direct setting of ForecastedCompletionDate could break the day by day consistency
            Me.Duration = Me.Workflow.WorkflowCalendar.DifferenceInWorkDays(Me.PreferredStartDate, value) + 1
        End Set
    End Property

#End Region

#Region "StartDate"

    <BusinessEntityPropertyDescriptor(SqlDbType.DateTime, IsNullable:=True, EditableOffline:=True)>
    <PropertyPermissionToken(PermissionCodeEnum.PropertyPermission_EX_ServiceComponentStage_ActualStartDate_Edit)>
    <PropertyPermissionToken(PermissionCodeEnum.Perm_OnSite_ProjectForecast_StartDate_Edit)>
    <PropertyPermissionToken(PermissionCodeEnum.PropertyPermission_NAP2_ServiceComponentStage_ActualStartDate_Edit)>
    Public Property StartDate As Date?
        <DebuggerStepThrough>
        Get
            Return m_StartDate
        End Get
        Set(value As Date?)
            ' Only the date part is kept; Nothing stays Nothing and clears the actual start.
            If value.HasValue Then value = value.Value.Date
            If Object.Equals(value, m_StartDate) Then Exit Property
            OnPropertyChanging()
            m_StartDate = value
            OnPropertyChanged(StartDateDescriptor)
            ' HasStarted and PreferredStartDate both read m_StartDate, so both change with it.
            OnPropertyChanged(HasStartedDescriptor)
            OnPropertyChanged(PreferredStartDateDescriptor)
        End Set
    End Property

#End Region

#Region "BookedCompletionDate"
    <BusinessEntityPropertyDescriptor(SqlDbType.DateTime, DatabaseColumnName:="BookedCompletionDate", EditableOffline:=True, IsNullable:=True)>
    <PropertyPermissionToken(PermissionCodeEnum.PropertyPermission_EX_ServiceComponentStage_BookedCompletionDate_Edit)>
    <PropertyPermissionToken(PermissionCodeEnum.Perm_OnSite_Service_Booking_Edit)>
    <PropertyPermissionToken(PermissionCodeEnum.PropertyPermission_NAP2_ServiceComponentStage_BookedCompletionDate_Edit)>
    Public Property BookedCompletionDate As Date?
        Get
            Return m_BookedCompletionDate
        End Get
        Set(value As Date?)
            ' The date part only is kept. Return here leaves the setter just as Exit Property does
            ' elsewhere.
            If value.HasValue Then value = value.Value.Date
            If Object.Equals(value, m_BookedCompletionDate) Then Return
            OnPropertyChanging()
            m_BookedCompletionDate = value
            OnPropertyChanged(BookedCompletionDateDescriptor)
            ' PreferredCompletionDate falls back to the booked date when the activity is not
            ' complete.
            OnPropertyChanged(PreferredCompletionDateDescriptor)
        End Set
    End Property
#End Region

#Region "CompletionDate"

    <BusinessEntityPropertyDescriptor(SqlDbType.DateTime, IsNullable:=True, EditableOffline:=True)>
    <PropertyPermissionToken(PermissionCodeEnum.PropertyPermission_EX_ServiceComponentStage_ActualCompletionDate_Edit)>
    <PropertyPermissionToken(PermissionCodeEnum.Perm_OnSite_Activity_ChangeCompletionDate_Elevate)>
    <PropertyPermissionToken(PermissionCodeEnum.PropertyPermission_EX_ServiceComponentStage_ActualCompletionDate_Elevate)>
    <PropertyPermissionToken(PermissionCodeEnum.Perm_OnSite_ProjectForecast_CompletionDate_Edit)>
    <PropertyPermissionToken(PermissionCodeEnum.Perm_OnSite_ProjectForecast_ChangeCompletionDate_Elevate)>
    <PropertyPermissionToken(PermissionCodeEnum.Perm_OnSite_ProjectForecast_CompletionDate_Elevate)>
    <PropertyPermissionToken(PermissionCodeEnum.Perm_OnSite_Jobs_Elevate_ActivityCompletionDate_Edit)>
    <PropertyPermissionToken(PermissionCodeEnum.PropertyPermission_NAP2_ServiceComponentStage_ActualCompletionDate_Edit)>
    <PropertyPermissionToken(PermissionCodeEnum.PropertyPermission_NAP2_ServiceComponentStage_ChangeCompletionDate_Elevate)>
    <PropertyPermissionToken(PermissionCodeEnum.PropertyPermission_NAP2_ServiceComponentStage_ActualCompletionDate_Elevate)>
    Public Property CompletionDate As Date?
        <DebuggerStepThrough>
        Get
            Return m_CompletionDate
        End Get
        Set(value As Date?)
            ' Only the date part is kept, so the completion date compares equal to any time on the
            ' same day.
            If value.HasValue Then value = value.Value.Date
            If Object.Equals(value, m_CompletionDate) Then Exit Property
            OnPropertyChanging()
            m_CompletionDate = value
            ' During loading only the field is set: no user stamp and no notifications.
            If Not Me.IsLoading Then
                ' IsComplete reads the field just assigned, so a date being set stamps the
                ' logged-in user as the one who completed it. Clearing the date leaves User
                ' unchanged.
                If Me.IsComplete AndAlso User.CurrentlyLoggedInUser IsNot Nothing Then Me.User = User.CurrentlyLoggedInUser
                'Setting CompletionDate will affect the primary activity chain
                Using Me.GetPrimaryActivityCollectionReforecastSuppressor()
                    ' These notifications are raised while the suppressor object from
                    ' GetPrimaryActivityCollectionReforecastSuppressor is held. It is disposed
                    ' once all four have fired.
                    OnPropertyChanged(CompletionDateDescriptor)
                    OnPropertyChanged(PreferredStartDateDescriptor)
                    OnPropertyChanged(PreferredCompletionDateDescriptor)
                    OnPropertyChanged(WorkDaysAheadOfBaselineDescriptor)
                End Using
            End If
        End Set
    End Property

#End Region

#Region "PreferedStartDate"

    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property PreferredStartDate As Date
        Get
            ' Precedence: actual start first, then booked start (only if booked and the job option
            ' allows it), then the forecast. And evaluates both operands.
            If Me.HasStarted Then Return Me.StartDate.Value
            If Me.IsBooked And Job.Options.BookedStartDateInfluencesPreferredStartDate Then Return Me.BookedStartDate.Value
            Return Me.ForecastedStartDate
        End Get
    End Property

#End Region

#Region "PreferredCompletionDate"

    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property PreferredCompletionDate As Date
        Get
            ' Precedence: actual completion once complete, then booked completion, then the
            ' forecast. IsComplete already implies the date has a value.
            If Me.IsComplete And Me.CompletionDate.HasValue Then Return Me.CompletionDate.Value
            If Me.BookedCompletionDate.HasValue Then Return Me.BookedCompletionDate.Value
            Return Me.ForecastedCompletionDate
        End Get
    End Property

#End Region

#Region "IsComplete"

    <BusinessEntityPropertyDescriptor()>
    Public Overridable ReadOnly Property IsComplete As Boolean
        Get
            ' Completion is defined only by a completion date being present. Marking NotApplicable
            ' sets that date, so those activities count as complete too.
            Return m_CompletionDate.HasValue
        End Get
    End Property

#End Region

#Region "HasStarted"

    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property HasStarted As Boolean
        Get
            ' Started means only that an actual start date is present.
            Return m_StartDate.HasValue
        End Get
    End Property

#End Region

#Region "Milestone"

    <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
    <PropertyPermissionToken(PermissionCodeEnum.Perm_OnSite_Service_Durations_Set)>
    <PropertyPermissionToken(PermissionCodeEnum.PropertyPermission_ServiceComponentStage_IsSourceMilestone_Edit)>
    Public Property Milestone As Boolean
        <DebuggerStepThrough>
        Get
            Return m_Milestone
        End Get
        Set(value As Boolean)
            If Object.Equals(value, m_Milestone) Then Exit Property
            OnPropertyChanging()
            m_Milestone = value
            ' OnEntityChanged is raised in addition to the property notification, as
            ' ClientPortalProgressActivity also does.
            OnPropertyChanged(MilestoneDescriptor)
            OnEntityChanged()
        End Set
    End Property

#End Region

#Region "LateCompletion"

    <BusinessEntityPropertyDescriptor(SqlDbType.VarChar, IsNullable:=True, MaxLength:=200, EditableOffline:=True)>
    Public Property LateCompletion As String
        <DebuggerStepThrough()>
        Get
            Return m_LateCompletion
        End Get
        Set(value As String)
            ' Non-empty text is trimmed; Nothing and "" pass through unchanged.
            ' String.Equals(Nothing, "") is False, so switching between them counts as a change.
            If Not String.IsNullOrEmpty(value) Then value = value.Trim
            If String.Equals(value, m_LateCompletion) Then Exit Property
            OnPropertyChanging()
            m_LateCompletion = value
            ' The length rule (MaxLength 200) is checked after storing, so oversized text is kept
            ' and flagged rather than rejected.
            ValidateStringProperty(LateCompletionDescriptor, m_LateCompletion)
            OnPropertyChanged(LateCompletionDescriptor)
        End Set
    End Property

#End Region

#Region "ServiceProvider"

    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="ServiceProviderID", EditableOffline:=True, IsNullable:=True)>
    <PropertyPermissionToken(PermissionCodeEnum.PropertyPermission_EX_ServiceComponentStage_ServiceProvider_Edit)>
    <PropertyPermissionToken(PermissionCodeEnum.Perm_OnSite_ProjectForecast_ServiceProvider_Edit)>
    <PropertyPermissionToken(PermissionCodeEnum.PropertyPermission_NAP2_ServiceComponentStage_ServiceProvider_Edit)>
    Public Property ServiceProvider As ServiceProvider
        <DebuggerStepThrough>
        Get
            Return m_ServiceProvider
        End Get
        Set(value As ServiceProvider)
            ' Equality uses ServiceProvider's Equals. The name and compliance properties are
            ' derived from the provider, so they are refreshed too.
            If Object.Equals(value, m_ServiceProvider) Then Exit Property
            OnPropertyChanging()
            m_ServiceProvider = value
            OnPropertyChanged(ServiceProviderDescriptor)
            OnPropertyChanged(ServiceProviderNameDescriptor)
            OnPropertyChanged(ServiceProviderComplianceDescriptor)
        End Set
    End Property

#End Region

#Region "User"

    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="UserID", EditableOffline:=True, IsNullable:=True)>
    <PropertyPermissionToken(PermissionCodeEnum.PropertyPermission_EX_ServiceComponentStage_User_Edit)>
    <PropertyPermissionToken(PermissionCodeEnum.Perm_OnSite_ProjectForecast_User_Edit)>
    <PropertyPermissionToken(PermissionCodeEnum.PropertyPermission_NAP2_ServiceComponentStage_User_Edit)>
    Public Property User As User
        <DebuggerStepThrough>
        Get
            Return m_User
        End Get
        Set(value As User)
            ' UserFullName is derived from the assigned user, so it is refreshed with it.
            If Object.Equals(value, m_User) Then Exit Property
            OnPropertyChanging()
            m_User = value
            OnPropertyChanged(UserDescriptor)
            OnPropertyChanged(UserFullNameDescriptor)
        End Set
    End Property

#End Region

#Region "Predecessors"

    <BusinessEntityPropertyDescriptor()>
    <PropertyPermissionToken(PermissionCodeEnum.Perm_OnSite_Workflow_Configuration)>
    <PropertyPermissionToken(PermissionCodeEnum.Perm_OnSite_Activity_Link_AcrossJobs_Edit)>
    Public ReadOnly Property Predecessors As PredecessorActivityCollection
        Get
            ' The collection is created lazily. CompareExchange keeps only the first collection
            ' stored if two threads race. GetNewPredecessorCollection may then run more than once,
            ' and the extra result is discarded.
            If m_Predecessors Is Nothing Then Threading.Interlocked.CompareExchange(m_Predecessors, GetNewPredecessorCollection, Nothing)
            Return m_Predecessors
        End Get
    End Property

#End Region

#Region "Successors"

    <BusinessEntityPropertyDescriptor()>
    <PropertyPermissionToken(PermissionCodeEnum.Perm_OnSite_Workflow_Configuration)>
    <PropertyPermissionToken(PermissionCodeEnum.Perm_OnSite_Activity_Link_AcrossJobs_Edit)>
    Public ReadOnly Property Successors As SuccessorActivityCollection
        Get
            ' A new collection is built on each call. CompareExchange stores it only while the
            ' field is still Nothing, so later calls return the first stored collection.
            Threading.Interlocked.CompareExchange(m_Successors, New SuccessorActivityCollection, Nothing)
            Return m_Successors
        End Get
    End Property

#End Region

#Region "StartLinkView"

    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property PredecessorView As String
        Get
            ' Returns Nothing when there are no predecessors, not an empty string.
            If Me.PredecessorsIsNullOrEmpty Then Return Nothing

            ' The second OrderBy becomes the primary key. LINQ ordering is stable, so links within
            ' the same workflow (False) come before cross-workflow ones (True), each group by
            ' destination sequence. Example: sequences 3 (cross), 1 (local), 2 (local) list as 1,
            ' 2, 3.
            Return Me.Predecessors.OrderBy(Function(a) a.DestinationActivity.Sequence).OrderBy(Function(a) a.DoesLinkGoAcrossWorkflows).ToCommaSeperatedString(Function(a) a.PredecessorShortDescription)

        End Get
    End Property

    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property SuccessorView As String
        Get
            If Me.SuccessorsIsNullOrEmpty Then Return Nothing
            ' Same ordering as PredecessorView, but by the source activity's sequence and using
            ' each link's successor description.
            Return Me.Successors.OrderBy(Function(a) a.SourceActivity.Sequence).OrderBy(Function(a) a.DoesLinkGoAcrossWorkflows).ToCommaSeperatedString(Function(a) a.SuccessorShortDescription)
        End Get
    End Property

#End Region

#End Region

#Region "Live Maintained Properties"

#Region "ReforecastBaselines"

    ''' <summary>
    ''' The property maps to the singular column ReforecastBaseline through DatabaseColumnName.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.Bit, DatabaseColumnName:="ReforecastBaseline")>
    <PropertyPermissionToken(PermissionCodeEnum.PropertyPermission_ServiceComponentStage_ReforecastOnProgress_Edit)>
    <PropertyPermissionToken(PermissionCodeEnum.PropertyPermission_NAP2_ServiceComponentStage_ReforecastOnProgress_Edit)>
    Public Property ReforecastBaselines As Boolean
        <DebuggerStepThrough>
        Get
            Return m_ReforecastBaseline
        End Get
        Set(value As Boolean)
            ' A plain flag: storing it only notifies its own descriptor, with no dependent
            ' properties.
            If Object.Equals(value, m_ReforecastBaseline) Then Exit Property
            OnPropertyChanging()
            m_ReforecastBaseline = value
            OnPropertyChanged(ReforecastBaselinesDescriptor)
        End Set
    End Property

#End Region

#Region "NotApplicable"

    <BusinessEntityPropertyDescriptor(SqlDbType.Bit, EditableOffline:=True)>
    <PropertyPermissionToken(PermissionCodeEnum.PropertyPermission_EX_ServiceComponentStage_N_A_Edit)>
    <PropertyPermissionToken(PermissionCodeEnum.Perm_OnSite_Activity_MarkAsNotApplicable_Edit)>
    <PropertyPermissionToken(PermissionCodeEnum.PropertyPermission_NAP2_ServiceComponentStage_N_A_Edit)>
    Public Overridable Property NotApplicable As Boolean
        <DebuggerStepThrough>
        Get
            Return m_NotApplicable
        End Get
        Set(value As Boolean)
            If Object.Equals(value, m_NotApplicable) Then Exit Property
            OnPropertyChanging()
            m_NotApplicable = value

            OnPropertyChanged(NotApplicableDescriptor)

            ' During load or reload only the flag itself changes, so persisted completion data is
            ' not overwritten.
            If IsLoading Or IsReloading Then Exit Property

            If value Then
                ' Marking not applicable completes the activity today. The CompletionDate setter
                ' then raises its own notifications and stamps the user when the activity is
                ' complete.
                Me.CompletionDate = Date.Today
                ' The current user is stamped again here whenever someone is logged in.
                If User.CurrentlyLoggedInUser IsNot Nothing Then Me.User = User.CurrentlyLoggedInUser
            Else
                ' Unmarking removes the completion date, which turns IsComplete back to False.
                Me.ClearCompletionDate()
            End If

            'clearing the completion date is affecting these properties live
            OnPropertyChanged(DescriptionDescriptor, PropertyChangeBehaviourEnum.DoNotMarkEntityAsModified)
            ' These displayed dates depend on completion state, so they are refreshed without
            ' marking the entity as modified.
            OnPropertyChanged(BookedStartDateDescriptor, PropertyChangeBehaviourEnum.DoNotMarkEntityAsModified)
            OnPropertyChanged(ForecastedStartDateDescriptor, PropertyChangeBehaviourEnum.DoNotMarkEntityAsModified)
            OnPropertyChanged(StartDateDescriptor, PropertyChangeBehaviourEnum.DoNotMarkEntityAsModified)
            OnPropertyChanged(ForecastedCompletionDateDescriptor, PropertyChangeBehaviourEnum.DoNotMarkEntityAsModified)
            OnPropertyChanged(BookedCompletionDateDescriptor, PropertyChangeBehaviourEnum.DoNotMarkEntityAsModified)

        End Set
    End Property

#End Region

#Region "MasterSubBulkChangeable"
    <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
    <PropertyPermissionToken(PermissionCodeEnum.PropertyPermission_ServiceComponentStage_MasterSubChangeable_Edit)>
    <PropertyPermissionToken(PermissionCodeEnum.PropertyPermission_NAP2_ServiceComponentStage_MasterSubChangeable_Edit)>
    Public Overridable Property MasterSubBulkChangeable As Boolean
        <DebuggerStepThrough>
        Get
            Return m_MasterSubBulkChangeable
        End Get
        Set(value As Boolean)
            ' Another plain flag: unchanged values return early, otherwise only its own descriptor
            ' is notified.
            If Object.Equals(value, m_MasterSubBulkChangeable) Then Exit Property
            OnPropertyChanging()
            m_MasterSubBulkChangeable = value
            OnPropertyChanged(MasterSubBulkChangeableDescriptor)
        End Set
    End Property
#End Region

#End Region

    End Class
