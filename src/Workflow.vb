Imports FenvoRix.Foundation

Imports System.Data.SqlClient
Imports System.Text


	''' <summary>
	''' Workflow (an Job, Job Variation, Service Provider Workflow ' Work Order, or Contact instance).  Intended to contain 
	''' multiple activities / items.
	''' </summary>
Public MustInherit Class Workflow
	Inherits OnSiteBusinessEntityBaseWithSavePattern
	Implements IPrimaryKey(Of Guid)


#Region "Workflow Events"

	''' <summary>
	''' Raised by OnGlobalCalendarChanged, which runs after the owned workflow calendar reports that
	''' its parent calendar changed.
	''' </summary>
	Public Event GlobalCalendarChanged As EventHandler
	''' <summary>
	''' Relayed from the owned calendar's Invalidated event through OnWorkflowCalendarInvalidated,
	''' so subclasses can intercept it before listeners see it.
	''' </summary>
	Public Event WorkflowCalendarInvalidated As EventHandler

	''' <summary>Do not interact with this directly.  It is recursive, has sub-interactions that are not tracked.</summary>
	Public Event ReforecastActivitiesComplete As EventHandler(Of EventArgs)

	''' <summary>Do not interact with this directly.  It is recursive, has sub-interactions that are not tracked.</summary>
	Public Event ReforecastActivitiesStarting As System.ComponentModel.CancelEventHandler

	''' <summary>
	''' Raised at the end of ProcessActivityInserted and ProcessActivityRemoved, after status,
	''' validation and trigger bookkeeping have already been updated.
	''' </summary>
	Public Event ActivityItemAddedOrRemoved As EventHandler(Of ActivityCollectionContentsChangedEventArgs)

#End Region


#Region "Constructors and Factories"

	''' <summary>
	''' Only subclasses can construct a workflow, and they must supply the label, the activity
	''' collection, the calendar factory, the comparison activity, the workflow type and the
	''' baseline switch.
	''' </summary>
	Protected Sub New()
		MyBase.New
	End Sub

#End Region


#Region " Properties & Methods "

#Region " Identity Behaviour "

	''' <summary>
	''' Holds the resolved key after the first PrimaryKey read. It stays Nothing until then.
	''' </summary>
	Protected m_WorkflowID As Guid?

#Region "Primary Key Support"

	''' <summary>
	''' Primary key for the Workflow instance.
	''' </summary>
	Public Overridable Shadows ReadOnly Property PrimaryKey As Guid Implements IPrimaryKey(Of Guid).PrimaryKey
		<DebuggerStepThrough()>
		Get
			' Resolves the key once and then keeps it. An initialised data key supplies its first
			' element; otherwise a new Guid is generated. Because the result is stored, a key read
			' before the data key is initialised stays the generated Guid even after the data key
			' is set later.
			If Not m_WorkflowID.HasValue Then
				m_WorkflowID = If(IsDataKeyInitialised,
								  GetDataKey(Of Guid).Element1.Value,
								  Guid.NewGuid)
			End If
			Return m_WorkflowID.Value
		End Get
	End Property

#End Region

#End Region


#Region "Label"

	<BusinessEntityPropertyDescriptor()>
	Public MustOverride ReadOnly Property Label As String

#End Region


#Region "Activities"

    ''' <summary>
    ''' Calls GetActivities on every read and caches nothing here, so each access returns whatever
    ''' collection the subclass currently provides.
    ''' </summary>
    Public ReadOnly Property Activities As IActivityCollection(Of Activity)
        <DebuggerStepThrough()>
        Get
            Return GetActivities()
        End Get
    End Property
    Protected MustOverride Function GetActivities() As IActivityCollection(Of Activity)

#End Region


#Region "Workflow Type"

	''' <summary>
	''' Denotes how much of this instance should be loaded, if at all.
	''' </summary>
	Public Enum LoadTypeEnum As Integer
		''' <summary>
		''' A Shallow load makes CalculateContractStartDates, CalculateContractEndDates,
		''' CalculateContractDurations and CanRecalculateWorkflowStatus return early, so derived
		''' contract values and the automatic status are left as loaded.
		''' </summary>
		Shallow
		Deep
	End Enum

	''' <summary>
	''' The shared descriptor instances are compared by reference in IsPropertyUsedInClass, so each
	''' property must keep its single descriptor object.
	''' </summary>
	Public Shared ReadOnly LoadTypeDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Workflow, LoadTypeEnum)(Function(w) w.LoadType)
	''' <summary>
	''' New instances default to Deep, so contract and status calculations run unless a subclass
	''' sets LoadType to Shallow.
	''' </summary>
	Private m_LoadType As LoadTypeEnum = LoadTypeEnum.Deep

	<BusinessEntityPropertyDescriptor()>
	Public Property LoadType As LoadTypeEnum
		<DebuggerStepThrough()>
		Get
			Return m_LoadType
		End Get
		Protected Set(value As LoadTypeEnum)
			If Not Equals(value, m_LoadType) Then
				OnPropertyChanging()
				m_LoadType = value
				OnPropertyChanged(LoadTypeDescriptor)
			End If
		End Set
	End Property

#End Region


#Region "Workflow Calendar"

	''' <summary>
	''' Gets or sets the Global Calendar used, if any, by this Workflow instance.
	''' </summary>
	''' <value>Null to use a parent project calendar.</value>
    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="GlobalCalendarID", IsNullable:=True, EditableOffline:=True)>
	Public Property GlobalCalendar As NonWorkDayCalendar
		<DebuggerStepThrough()>
		Get
			' There is no backing field here. The global calendar is stored as the ParentCalendar
			' of WorkflowCalendar, so even reading this property can create the workflow calendar
			' through its lazy getter.
			Return WorkflowCalendar.ParentCalendar
		End Get
		Set(ByVal value As NonWorkDayCalendar)
			' Writes straight through to the calendar. Change notification comes from the
			' ParentCalendarChanged handler below rather than from this setter.
			WorkflowCalendar.ParentCalendar = value
		End Set
	End Property

	Public Shared ReadOnly GlobalCalendarDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Workflow, NonWorkDayCalendar)(Function(w) w.GlobalCalendar)

	''' <summary>
	''' When the global calendar is changed, notify any property dependant on it.
	''' </summary>
	Private Sub m_WorkflowCalendar_ParentCalendarChanged(sender As Object, e As EventArgs) Handles m_WorkflowCalendar.ParentCalendarChanged
		GlobalCalendar = WorkflowCalendar.ParentCalendar
		' Sends a normal change notification when the descriptor is used for saving. Otherwise it
		' sends only the minimum parameters, so listeners still learn of the change without it
		' being handled as a saved value.
		OnPropertyChanged(GlobalCalendarDescriptor, If(IsPropertyUsed(GlobalCalendarDescriptor, IsPropertyUsedIntentEnum.Save),
							  BusinessEntityBase.PropertyChangeBehaviourEnum.Normal,
							  BusinessEntityBase.PropertyChangeBehaviourEnum.SendMinimumParameters))
		OnGlobalCalendarChanged()
	End Sub

	''' <summary>
	''' Protected overload to the <see cref="GlobalCalendarChanged"/> event.
	''' </summary>
	Protected Overridable Sub OnGlobalCalendarChanged()
		RaiseEvent GlobalCalendarChanged(Me, EventArgs.Empty)
	End Sub

	Public Shared ReadOnly StartDateDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Workflow, Date)(Function(w) w.StartDate)

    ''' <summary>
    ''' Gets or sets the starting date of the Workflow.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.DateTime, EditableOffline:=True)>
    <PropertyPermissionToken(PermissionCodeEnum.EditJobActivityData)>
    <PropertyPermissionToken(PermissionCodeEnum.EditJobVariationActivityData)>
    <PropertyPermissionToken(PermissionCodeEnum.EditServiceProviderWorkflowActivityDates)>
    Public Property StartDate As Date
		<DebuggerStepThrough()>
		Get
			Return m_StartDate
		End Get
		Set
			' The time of day is removed before comparing, so a value of 2 pm and one of 9 am on
			' the current stored day count as equal and raise no change.
			value = value.Date
			If Not Equals(value, m_StartDate) Then
				OnPropertyChanging()
				m_StartDate = value
				OnPropertyChanged(StartDateDescriptor)
			End If
		End Set
	End Property
	''' <summary>
	''' Starts as the day the instance is created. On load the value is overwritten directly in the
	''' field by GetLoadBuilder, so no change event fires.
	''' </summary>
	Private m_StartDate As Date = Date.Today

	''' <summary>
	''' A flag stored with change notifications. This class never reads it back.
	''' </summary>
	Private m_SuppressMilestoneValidation As Boolean
	<BusinessEntityPropertyDescriptor()>
	Public Property SuppressMilestoneValidation As Boolean
		<DebuggerStepThrough>
		Get
			Return m_SuppressMilestoneValidation
		End Get
		Set(value As Boolean)
			If Not Equals(value, m_SuppressMilestoneValidation) Then
				OnPropertyChanging()
				m_SuppressMilestoneValidation = value
				OnPropertyChanged(SuppressMilestoneValidationDescriptor)
			End If
		End Set
	End Property
	Public Shared ReadOnly SuppressMilestoneValidationDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Workflow, Boolean)(Function(w) w.SuppressMilestoneValidation)

	<PropertyPermissionToken(PermissionCodeEnum.EditJobCompletionFields)>
	Public ReadOnly Property WorkflowCalendar As NonWorkDayWorkflowCalendar
		<DebuggerStepThrough()>
        Get
            ' Created on first use by the subclass factory. The back-reference to this workflow is
            ' set before the calendar is returned, so the calendar can reach its owner from its
            ' first use onward. Assigning to the WithEvents field also connects the
            ' ParentCalendarChanged and Invalidated handlers.
            If m_WorkflowCalendar Is Nothing Then
                m_WorkflowCalendar = GetNewNonWorkDayCalendar()
                m_WorkflowCalendar.Workflow = Me
            End If
            Return m_WorkflowCalendar
        End Get
	End Property
    ''' <summary>
    ''' Declared WithEvents so the two handlers in this region attach automatically whenever the
    ''' field is assigned.
    ''' </summary>
    Private WithEvents m_WorkflowCalendar As NonWorkDayWorkflowCalendar

	Protected MustOverride Function GetNewNonWorkDayCalendar() As NonWorkDayWorkflowCalendar

    Private Sub m_WorkflowCalendar_Invalidated(sender As Object, e As EventArgs) Handles m_WorkflowCalendar.Invalidated
		OnWorkflowCalendarInvalidated()
	End Sub

    ''' <summary>
    ''' Protected overload to the WorkflowCalendarInvalidated event.
    ''' </summary>
	Protected Overridable Sub OnWorkflowCalendarInvalidated()
		RaiseEvent WorkflowCalendarInvalidated(Me, EventArgs.Empty)
	End Sub

#End Region


#Region "Workflow Status"

	''' <summary>
	''' Protected so that subclasses can set the field directly and skip the setter's audit stamping
	''' and its null check.
	''' </summary>
	Protected m_WorkflowStatus As WorkflowStatus
	<BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="WorkflowStatusID", EditableOffline:=True)>
	<PropertyPermissionToken(PermissionCodeEnum.EditAdministrativeDetails)>
	<PropertyPermissionToken(PermissionCodeEnum.EditJobStatusDetails)>
	<PropertyPermissionToken(PermissionCodeEnum.EditServiceProviderWorkflowStatusDetails)>
    Public Property WorkflowStatus As WorkflowStatus
        <DebuggerStepThrough()>
        Get
            Return m_WorkflowStatus
        End Get
        Set
            ' Once a status has been assigned it can never be cleared. Assigning Nothing while the
            ' field is already Nothing is allowed and changes nothing. The non-short-circuit And
            ' evaluates both tests, which here have no side effects.
            If (m_WorkflowStatus IsNot Nothing) And (value Is Nothing) Then
                Throw New ArgumentNullException("Cannot set a Workflow's WorkflowStatus to Nothing.")
            End If

            ' A real change notifies the status, its name and ActiveWorkflow, then records who
            ' made the change and when. The audit fields are read-only properties, so this setter
            ' and the loader are the only places that write them.
            If Not Equals(value, m_WorkflowStatus) Then
                OnPropertyChanging()
                m_WorkflowStatus = value
                OnPropertyChanged(WorkflowStatusDescriptor)
                OnPropertyChanged(WorkflowStatusNameDescriptor)
                OnPropertyChanged(ActiveWorkflowDescriptor)
                ' Uses the current user's full name, or fixed text when no user is logged in, cut
                ' to the descriptor's MaxLength of 50. For example, a 60-character name is stored
                ' as its first 50 characters.
                m_WorkflowStatusLastUpdatedBy = Left(If(User.CurrentlyLoggedInUser?.FullName, "No User Specified"), WorkflowStatusLastUpdatedByDescriptor.MaxLength)
                OnPropertyChanged(WorkflowStatusLastUpdatedByDescriptor)
                ' Stored in local time. GetSaveBuilder converts it to UTC for the database, and
                ' the loader converts it back to local time.
                m_WorkflowStatusLastUpdatedOn = DateTime.Now
                OnPropertyChanged(WorkflowStatusLastUpdatedOnDescriptor)
            End If
        End Set
    End Property
    Public Shared ReadOnly WorkflowStatusDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Workflow, WorkflowStatus)(Function(w) w.WorkflowStatus)

    Protected m_WorkflowStatusLastUpdatedBy As String
    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=50, DatabaseColumnName:="WorkflowStatusLastUpdatedBy", EditableOffline:=True, IsNullable:=True)>
    Public ReadOnly Property WorkflowStatusLastUpdatedBy As String
        Get
            Return m_WorkflowStatusLastUpdatedBy
        End Get
    End Property
    Public Shared ReadOnly WorkflowStatusLastUpdatedByDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Workflow, String)(Function(w) w.WorkflowStatusLastUpdatedBy)

    Protected m_WorkflowStatusLastUpdatedOn As Date?
    <BusinessEntityPropertyDescriptor(SqlDbType.DateTime, DatabaseColumnName:="WorkflowStatusLastUpdatedOnUTC", EditableOffline:=True, IsNullable:=True)>
    Public ReadOnly Property WorkflowStatusLastUpdatedOn As Date?
        Get
            Return m_WorkflowStatusLastUpdatedOn
        End Get
    End Property
    Public Shared ReadOnly WorkflowStatusLastUpdatedOnDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Workflow, Date?)(Function(w) w.WorkflowStatusLastUpdatedOn)

    <BusinessEntityPropertyDescriptor()>
	Public Overridable ReadOnly Property ActiveWorkflow As Boolean
		Get
            ' Returns False while no status has been assigned.
            Return WorkflowStatus IsNot Nothing AndAlso WorkflowStatus.IsActiveWorkflow
		End Get
	End Property
	Public Shared ReadOnly ActiveWorkflowDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Workflow, Boolean)(Function(w) w.ActiveWorkflow)

	''' <summary>
	''' Checked first by CanRecalculateWorkflowStatus. Setting it to False stops
	''' ReCalculateStatusOfWorkflow from changing the status automatically.
	''' </summary>
	Public Property AllowWorkflowStatusRecalculation As Boolean = True

#End Region


#Region "Contract"

	<BusinessEntityPropertyDescriptor(SqlDbType.Int)>
	Public Property ContractCalculation As ContractCalculationEnum
		Get
			Return m_ContractCalculation
		End Get
		Set(ByVal value As ContractCalculationEnum)
			' The order matters. The value is stored first, the denormalised fields are then
			' recomputed, and only after that does validation run, because
			' ValidateContractFixedDateFields reads the freshly computed ContractDuration. The
			' dependent descriptors are notified silently because their meaning and relevance
			' depend on the calculation type.
			If Not Equals(value, m_ContractCalculation) Then
				OnPropertyChanging()
				m_ContractCalculation = value
				RecalculateCachedContractFields()
				ValidateContractFixedDateFields()
				OnPropertyChanged(ContractCalculationDescriptor)
				OnPropertyChanged(ContractStartUsesTriggerActivitiesDescriptor, PropertyChangeBehaviourEnum.ValueChangeSilent)
				OnPropertyChanged(ContractStartIsOffsetDescriptor, PropertyChangeBehaviourEnum.ValueChangeSilent)
				OnPropertyChanged(ContractStartOffsetDescriptor, PropertyChangeBehaviourEnum.ValueChangeSilent)
				OnPropertyChanged(ContractStartDateFixedDescriptor, PropertyChangeBehaviourEnum.ValueChangeSilent)
				OnPropertyChanged(ContractEndDateFixedDescriptor, PropertyChangeBehaviourEnum.ValueChangeSilent)
				OnPropertyChanged(ContractDurationFixedDescriptor, PropertyChangeBehaviourEnum.ValueChangeSilent)
				' Sends the minimum parameters for ContractDurationAdjustment, whose value depends
				' on CanContractDurationBeAdjusted and therefore on the calculation type.
				OnPropertyChanged(ContractDurationAdjustmentDescriptor, PropertyChangeBehaviourEnum.SendMinimumParameters)
				OnPropertyChanged(ContractActiveSectionsDescriptor, PropertyChangeBehaviourEnum.ValueChangeSilent)
			End If
		End Set
	End Property
	''' <summary>
	''' The default is NoContract, so on a new instance every calculator produces null start and end
	''' dates.
	''' </summary>
	Protected m_ContractCalculation As ContractCalculationEnum = ContractCalculationEnum.NoContract
	Public Shared ReadOnly ContractCalculationDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Workflow, ContractCalculationEnum)(Function(w) w.ContractCalculation)

	<BusinessEntityPropertyDescriptor(SqlDbType.Int, MinInteger:=0, DatabaseColumnName:="ContractExtensionOfTimeAllowanceDays")>
	Public Property ContractEotAllowanceDays As Integer
		Get
			Return m_ContractEotAllowanceDays
		End Get
		Set
			' The value is stored before ValidateIntegerProperty checks it against the
			' descriptor's limits, so an out-of-range value is not refused here. Any rejection is
			' left to that validation call.
			If value <> m_ContractEotAllowanceDays Then
				OnPropertyChanging()
				m_ContractEotAllowanceDays = value
				ValidateIntegerProperty(ContractEotAllowanceDaysDescriptor, ContractEotAllowanceDays)
				RecalculateCachedContractFields()
				OnPropertyChanged(ContractEotAllowanceDaysDescriptor)
			End If
		End Set
	End Property
	Private m_ContractEotAllowanceDays As Integer
    Public Shared ReadOnly ContractEotAllowanceDaysDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Job, Integer)(Function(j) j.ContractEotAllowanceDays)

	<BusinessEntityPropertyDescriptor(SqlDbType.Bit, IsNullable:=True)>
	Public Property ContractStartUsesTriggerActivities As Boolean
		Get
			' A stored Nothing reads as True, so a workflow with no saved choice takes its
			' contract start from trigger activities.
			Return If(m_ContractStartUsesTriggerActivities, True)
		End Get
		Set(value As Boolean)
			' Equals compares a boxed Boolean with the nullable field. While the field is Nothing,
			' setting True still counts as a change, so it is stored and notified even though the
			' getter already returned True.
			If Not Equals(value, m_ContractStartUsesTriggerActivities) Then
				OnPropertyChanging()
				m_ContractStartUsesTriggerActivities = value
				RecalculateCachedContractFields()
				ValidateContractFixedDateFields()
				OnPropertyChanged(ContractStartUsesTriggerActivitiesDescriptor)
				OnPropertyChanged(ContractStartDateFixedDescriptor, PropertyChangeBehaviourEnum.ValueChangeSilent)
			End If
		End Set
	End Property
	Protected m_ContractStartUsesTriggerActivities As Boolean?
	Public Shared ReadOnly ContractStartUsesTriggerActivitiesDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Workflow, Boolean)(Function(w) w.ContractStartUsesTriggerActivities)

	Public ReadOnly Property ContractStartTriggerActivities As BusinessEntityReferenceCollection(Of Activity)
		Get
			' Created on first use. Assigning the WithEvents field connects ListChanged, so later
			' additions and removals feed RecalculateCachedContractFields.
			If m_ContractStartTriggerActivities Is Nothing Then
				m_ContractStartTriggerActivities = New BusinessEntityReferenceCollection(Of Activity)
			End If
			Return m_ContractStartTriggerActivities
		End Get
	End Property
	Protected WithEvents m_ContractStartTriggerActivities As BusinessEntityReferenceCollection(Of Activity)

	Private Sub m_ContractStartTriggerActivities_ListChanged(sender As Object, e As System.ComponentModel.ListChangedEventArgs) Handles m_ContractStartTriggerActivities.ListChanged
		' Adding or deleting a trigger changes which completion dates determine the contract
		' start, so the fields are recomputed and the display string refreshed. For an ItemChanged
		' notice, only a change to CompletionDate matters. All other list changes are ignored.
		If e.ListChangedType = System.ComponentModel.ListChangedType.ItemAdded Or e.ListChangedType = System.ComponentModel.ListChangedType.ItemDeleted Then
			RecalculateCachedContractFields()
			OnPropertyChanged(ContractStartTriggerActivitiesDisplayDescriptor)
		ElseIf e.ListChangedType = System.ComponentModel.ListChangedType.ItemChanged AndAlso e.PropertyDescriptor IsNot Nothing AndAlso e.PropertyDescriptor.Name = Activity.CompletionDateDescriptor.Name Then
			RecalculateCachedContractFields()
		End If
	End Sub

	<BusinessEntityPropertyDescriptor(SqlDbType.Bit, IsNullable:=True)>
	Public Property ContractStartIsOffset As Boolean
		Get
			' A stored Nothing reads as False, so no offset is applied unless it was explicitly
			' enabled.
			Return m_ContractStartIsOffset.GetValueOrDefault
		End Get
		Set(value As Boolean)
			If Not Equals(value, m_ContractStartIsOffset) Then
				OnPropertyChanging()
				m_ContractStartIsOffset = value
				RecalculateCachedContractFields()
				OnPropertyChanged(ContractStartIsOffsetDescriptor)
				OnPropertyChanged(ContractStartOffsetDescriptor, PropertyChangeBehaviourEnum.ValueChangeSilent)
			End If
		End Set
	End Property
	Protected m_ContractStartIsOffset As Boolean?
	Public Shared ReadOnly ContractStartIsOffsetDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Workflow, Boolean)(Function(w) w.ContractStartIsOffset)

	<BusinessEntityPropertyDescriptor(SqlDbType.Int, IsNullable:=True, MinInteger:=0, MaxInteger:=10000)>
	Public Property ContractStartOffset As Integer
		Get
			' A stored Nothing reads as 0. The descriptor limits valid values to the range 0 to
			' 10000.
			Return m_ContractStartOffset.GetValueOrDefault
		End Get
		Set(value As Integer)
			If Not Equals(value, m_ContractStartOffset) Then
				OnPropertyChanging()
				m_ContractStartOffset = value
				' Like the EOT days setter, it stores first and validates afterwards. Validate
				' also rechecks this value.
				ValidateIntegerProperty(ContractStartOffsetDescriptor, ContractStartOffset)
				RecalculateCachedContractFields()
				OnPropertyChanged(ContractStartOffsetDescriptor)
			End If
		End Set
	End Property
	Protected m_ContractStartOffset As Integer?
	Public Shared ReadOnly ContractStartOffsetDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Workflow, Integer)(Function(w) w.ContractStartOffset)

	<BusinessEntityPropertyDescriptor(SqlDbType.Bit, IsNullable:=True)>
	Public Property ContractCompareToActivity As Boolean
		Get
			Return m_ContractCompareToActivity.GetValueOrDefault
		End Get
		Set(value As Boolean)
			' Only stored and notified, with no recalculation. GetSaveBuilder writes it only for
			' the three pick-based calculation types.
			If Not Equals(value, m_ContractCompareToActivity) Then
				OnPropertyChanging()
				m_ContractCompareToActivity = value
				OnPropertyChanged(ContractCompareToActivityDescriptor)
			End If
		End Set
	End Property
	Protected m_ContractCompareToActivity As Boolean?
	Public Shared ReadOnly ContractCompareToActivityDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Workflow, Boolean)(Function(w) w.ContractCompareToActivity)

	''' <summary>
	''' Gets or sets the Contract Start Date explicitly set.
	''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.DateTime, IsNullable:=True)>
    Public Property ContractStartDateFixed As Date
		Get
			' With no stored value it reads as the current day, so a calculation that uses an
			' unset fixed start moves forward each day.
			Return If(m_ContractStartDateFixed, Date.Today)
		End Get
		Set
			If Not Equals(value, m_ContractStartDateFixed) Then
				OnPropertyChanging()
				' The widening CType stores a real value, so a fixed start set once stays non-null
				' from then on.
				m_ContractStartDateFixed = CType(value, Date?)
				RecalculateCachedContractFields()
				ValidateContractFixedDateFields()
				OnPropertyChanged(ContractStartDateFixedDescriptor)
			End If
		End Set
	End Property
	Protected m_ContractStartDateFixed As Date?
	Public Shared ReadOnly ContractStartDateFixedDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Workflow, Date)(Function(w) w.ContractStartDateFixed)

	''' <summary>
	''' Gets or sets the Contract End Date explicitly set.
	''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.DateTime, IsNullable:=True)>
    Public Property ContractEndDateFixed As Date
		Get
			' Same fallback as the fixed start: an unset fixed end reads as the current day.
			Return If(m_ContractEndDateFixed, Date.Today)
		End Get
		Set
			If Not Equals(value, m_ContractEndDateFixed) Then
				OnPropertyChanging()
				m_ContractEndDateFixed = CType(value, Date?)
				RecalculateCachedContractFields()
				ValidateContractFixedDateFields()
				OnPropertyChanged(ContractEndDateFixedDescriptor)
			End If
		End Set
	End Property
	Protected m_ContractEndDateFixed As Date?
	Public Shared ReadOnly ContractEndDateFixedDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Workflow, Date)(Function(w) w.ContractEndDateFixed)

	''' <summary>
	''' Contract Duration Days set as a fixed value.  Must be >= 0.
	''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.Int, IsNullable:=True)>
    Public Property ContractDurationFixed As Integer
		<DebuggerStepThrough()> Get
			' A stored Nothing reads as a one-day duration.
			Return If(m_ContractDurationFixed, 1)
		End Get
		Set(ByVal value As Integer)
			' Negative values are refused at once with an exception, unlike the EOT days and start
			' offset, which are validated after being stored. Zero is accepted.
			If value < 0 Then
				Throw New ArgumentException("Cannot set the Contract Duration below 0.")
			End If
			If Not Equals(value, m_ContractDurationFixed) Then
				OnPropertyChanging()
				m_ContractDurationFixed = CType(value, Integer?)
				RecalculateCachedContractFields()
				OnPropertyChanged(ContractDurationFixedDescriptor)
			End If
		End Set
	End Property
	Protected m_ContractDurationFixed As Integer?
	Public Shared ReadOnly ContractDurationFixedDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Workflow, Integer)(Function(w) w.ContractDurationFixed)

	<BusinessEntityPropertyDescriptor(SqlDbType.DateTime, IsNullable:=True, DatabaseColumnName:="ContractStartDateDenormalised")>
	Public Property ContractStartDate As Date?
		Get
			' Result of CalculateContractStartDates. It is settable only from inside the class
			' hierarchy, and is persisted as the denormalised column.
			Return m_ContractStartDate
		End Get
		Protected Set
			If Not Equals(value, m_ContractStartDate) Then
				OnPropertyChanging()
				m_ContractStartDate = value
				OnPropertyChanged(ContractStartDateDescriptor)
				' The friendly description is built from the start, end and duration, so each of
				' those three setters also notifies it.
				OnPropertyChanged(ContractFriendlyDescriptionDescriptor)
			End If
		End Set
	End Property
	Private m_ContractStartDate As Date?
	Public Shared ReadOnly ContractStartDateDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Workflow, Date?)(Function(w) w.ContractStartDate)

	<BusinessEntityPropertyDescriptor(SqlDbType.DateTime, IsNullable:=True, DatabaseColumnName:="ContractEndDateDenormalised")>
	Public Property ContractEndDate As Date?
		Get
			Return m_ContractEndDate
		End Get
		Protected Set
			If Not Equals(value, m_ContractEndDate) Then
				OnPropertyChanging()
				m_ContractEndDate = value
				OnPropertyChanged(ContractEndDateDescriptor)
				OnPropertyChanged(ContractFriendlyDescriptionDescriptor)
			End If
		End Set
	End Property
	Private m_ContractEndDate As Date?
	Public Shared ReadOnly ContractEndDateDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Workflow, Date?)(Function(w) w.ContractEndDate)

    ''' <summary>
    ''' Denormalised field saved in the database.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.Int, IsNullable:=True, DatabaseColumnName:="ContractDurationDenormalised")>
	Public Property ContractDuration As Integer?
		<DebuggerStepThrough()>
		Get
			' Written by CalculateContractDurations and by the loader.
			' ValidateContractFixedDateFields treats a value below 1 as an end date that falls
			' before the start date.
			Return m_ContractDuration
		End Get
		Protected Set
			If Not Equals(value, m_ContractDuration) Then
				OnPropertyChanging()
				m_ContractDuration = value
				OnPropertyChanged(ContractDurationDescriptor)
				OnPropertyChanged(ContractFriendlyDescriptionDescriptor)
			End If
		End Set
	End Property
	Private m_ContractDuration As Integer?
	Public Shared ReadOnly ContractDurationDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Workflow, Integer?)(Function(w) w.ContractDuration)

	<BusinessEntityPropertyDescriptor(SqlDbType.Int)>
	Public Property ContractActiveSections As ContractActiveSectionsEnum
		Get
			Return m_ContractActiveSections
		End Get
		Set(value As ContractActiveSectionsEnum)
			If Not Equals(value, m_ContractActiveSections) Then
				OnPropertyChanging()
				m_ContractActiveSections = value
				RecalculateCachedContractFields()
				OnPropertyChanged(ContractActiveSectionsDescriptor)
			End If
		End Set
	End Property
	Protected m_ContractActiveSections As ContractActiveSectionsEnum = ContractActiveSectionsEnum.None
	Public Shared ReadOnly ContractActiveSectionsDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Workflow, ContractActiveSectionsEnum)(Function(w) w.ContractActiveSections)
	''' <summary>
	''' A flag set: the values combine bitwise, and All equals 15. For example, StartTime Or EndTime
	''' is 5.
	''' </summary>
	<Flags()>
	Public Enum ContractActiveSectionsEnum As Integer
		None = 0
		StartTime = 1
		Duration = 2
		EndTime = 4
		ComparisonSelection = 8
		All = StartTime Or Duration Or EndTime Or ComparisonSelection
	End Enum

	''' <summary>
	''' The getter tests a single bit. The setter builds a new mask with
	''' SetOrUnsetContractSectionFlag and assigns it only when the mask differs, so a real change
	''' passes through the ContractActiveSections setter and recomputes the contract fields. For
	''' example, with a mask of 3, setting IsContractEndTimeActive to True gives 7.
	''' </summary>
	Public Property IsContractStartTimeActive As Boolean
		Get
			Return ContractActiveSections.HasFlag(ContractActiveSectionsEnum.StartTime)
		End Get
		Set
			Dim sections As ContractActiveSectionsEnum = SetOrUnsetContractSectionFlag(ContractActiveSectionsEnum.StartTime, Value)
			If Not sections.Equals(ContractActiveSections) Then
				ContractActiveSections = sections
			End If
		End Set
	End Property

	''' <summary>
	''' Same pattern as IsContractStartTimeActive, for the Duration bit (2).
	''' </summary>
	Public Property IsContractDurationActive As Boolean
		Get
			Return ContractActiveSections.HasFlag(ContractActiveSectionsEnum.Duration)
		End Get
		Set
			Dim sections As ContractActiveSectionsEnum = SetOrUnsetContractSectionFlag(ContractActiveSectionsEnum.Duration, Value)
			If Not sections.Equals(ContractActiveSections) Then
				ContractActiveSections = sections
			End If
		End Set
	End Property

	''' <summary>
	''' Same pattern, for the EndTime bit (4).
	''' </summary>
	Public Property IsContractEndTimeActive As Boolean
		Get
			Return ContractActiveSections.HasFlag(ContractActiveSectionsEnum.EndTime)
		End Get
		Set
			Dim sections As ContractActiveSectionsEnum = SetOrUnsetContractSectionFlag(ContractActiveSectionsEnum.EndTime, Value)
			If Not sections.Equals(ContractActiveSections) Then
				ContractActiveSections = sections
			End If
		End Set
	End Property

	''' <summary>
	''' Same pattern, for the ComparisonSelection bit (8).
	''' </summary>
	Public Property IsContractComparisonSelectionActive As Boolean
		Get
			Return ContractActiveSections.HasFlag(ContractActiveSectionsEnum.ComparisonSelection)
		End Get
		Set
			Dim sections As ContractActiveSectionsEnum = SetOrUnsetContractSectionFlag(ContractActiveSectionsEnum.ComparisonSelection, Value)
			If Not sections.Equals(ContractActiveSections) Then
				ContractActiveSections = sections
			End If
		End Set
	End Property

	<BusinessEntityPropertyDescriptor()>
	Public Overridable ReadOnly Property ContractDurationAdjustment As Integer
		Get
			' Always 0 under PickEndAndDuration, by the base rule. Otherwise the value comes from
			' GetContractDurationAdjustment, which is 0 unless a subclass overrides it. It shifts
			' the fixed end under PickStartAndEnd and is added to the fixed duration under
			' PickStartAndDuration.
			If Not CanContractDurationBeAdjusted() Then
				Return 0
			End If

			Return GetContractDurationAdjustment()
		End Get
	End Property
	Public Shared ReadOnly ContractDurationAdjustmentDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Workflow, Integer)(Function(w) w.ContractDurationAdjustment)

	''' <summary>
	''' The forecast values are neither loaded nor saved, so after a load they stay Nothing until
	''' the contract fields are next recomputed.
	''' </summary>
	Private Property ContractForecastStartDate As Date?
	Private Property ContractForecastEndDate As Date?
	Private Property ContractForecastDuration As Integer?

	Public ReadOnly Property ContractPreferredStartDate As Date?
		Get
			' Prefers the actual date and falls back to the forecast. For example, while some
			' trigger activities are still incomplete, ContractStartDate is Nothing and the
			' forecast start is returned.
			Return If(ContractStartDate,
					  ContractForecastStartDate)
		End Get
	End Property

	Public ReadOnly Property ContractPreferredEndDate As Date?
		Get
			Return If(ContractEndDate,
					  ContractForecastEndDate)
		End Get
	End Property

	Public ReadOnly Property ContractPreferredDuration As Integer?
		Get
			Return If(ContractDuration,
					  ContractForecastDuration)
		End Get
	End Property

	''' <summary>
	''' Remaining days left in the contract.
	''' </summary>
	Public ReadOnly Property RemainingContractDays As Integer?
		Get
			' Uses the shared option to choose between counting work days and calendar days.
			Return GetRemainingContractDays(Options.UseWorkDaysForContractDates)
		End Get
	End Property

#End Region


#Region "Estimated Total Work Days"

	<BusinessEntityPropertyDescriptor()>
	Public ReadOnly Property EstimatedTotalWorkDays As Integer
		Get
            ' Measures work days from StartDate to the latest forecasted completion. The span is
            ' zero-length when there are no applicable activities, because that maximum then falls
            ' back to StartDate.
            Return WorkflowCalendar.DifferenceInWorkDays(StartDate, MaximumActivityForecastedCompletionDate)
		End Get
	End Property
	Public Shared ReadOnly EstimatedTotalWorkDaysDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Workflow, Integer)(Function(w) w.EstimatedTotalWorkDays)

	''' <summary>
	''' A lazily filled cache. It is cleared only by OnReforecastActivitiesComplete, so changes to
	''' the activities show here only after a reforecast completes.
	''' </summary>
	Private m_MaximumActivityPreferredCompletionDate As Date?
    Public Overridable ReadOnly Property MaximumActivityPreferredCompletionDate As Date
        Get
            If Not m_MaximumActivityPreferredCompletionDate.HasValue Then
				' Excludes activities marked NotApplicable. If none remain, the maximum falls back
				' to StartDate rather than failing on an empty Max.
				Dim validActivities = From a In Me.Activities
									  Where Not a.NotApplicable
				If validActivities.Any Then
					m_MaximumActivityPreferredCompletionDate = (From validActivity In validActivities
																Select validActivity.PreferredCompletionDate).Max
				Else
					m_MaximumActivityPreferredCompletionDate = StartDate
				End If
			End If
			Return m_MaximumActivityPreferredCompletionDate.Value
		End Get
	End Property

    Private m_MaximumActivityCompletionDate As Date?
	<BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property MaximumActivityCompletionDate As Date
        Get
            If Not m_MaximumActivityCompletionDate.HasValue Then
				' Counts only activities that are complete and applicable. The non-short-circuit
				' And evaluates both tests for every activity.
				Dim activitiesCompleteAndApplicable As IEnumerable(Of Activity) = From activity In Me.Activities
																				   Where activity.IsComplete And Not activity.NotApplicable
                If activitiesCompleteAndApplicable.Any Then
					m_MaximumActivityCompletionDate = (From validActivity In activitiesCompleteAndApplicable
													   Select validActivity.CompletionDate).Max
				Else
					m_MaximumActivityCompletionDate = StartDate
				End If
			End If
			Return m_MaximumActivityCompletionDate.Value
		End Get
	End Property
	Public Shared ReadOnly MaximumActivityCompletionDateDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Workflow, Date)(Function(w) w.MaximumActivityCompletionDate)

	Private m_MaximumActivityForecastedCompletionDate As Date?
	<BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property MaximumActivityForecastedCompletionDate As Date
        Get
            ' Uses the same filtering and StartDate fallback as the preferred maximum, but over
            ' ForecastedCompletionDate. It shares the same reset point.
            If Not m_MaximumActivityForecastedCompletionDate.HasValue Then
				Dim validActivities = From a In Activities
									  Where Not a.NotApplicable
				If validActivities.Any Then
                    m_MaximumActivityForecastedCompletionDate = (From validActivity In validActivities
                        Select validActivity.ForecastedCompletionDate).Max
                Else
                    m_MaximumActivityForecastedCompletionDate = StartDate
                End If
			End If
			Return m_MaximumActivityForecastedCompletionDate.Value
		End Get
	End Property
	Public Shared ReadOnly MaximumActivityForecastedCompletionDateDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Workflow, Date)(Function(w) w.MaximumActivityForecastedCompletionDate)

	<BusinessEntityPropertyDescriptor()>
	Public ReadOnly Property PercentComplete As Decimal
		Get
			' Returns a fraction between 0 and 1, not a percentage: for example, 3 of 4 complete
			' gives 0.75. NotApplicable activities are counted in both parts. With no activities,
			' Nothing converts to a Decimal 0.
			If Activities.Any Then
				Dim completeActivitiesCount = Aggregate activity In Activities Where activity.IsComplete Into Count
				Return CDec(completeActivitiesCount / Activities.Count)
			Else
				Return Nothing
			End If
		End Get
	End Property
	Public Shared ReadOnly PercentCompleteDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Workflow, Decimal)(Function(w) w.PercentComplete)

	<BusinessEntityPropertyDescriptor()>
	Public ReadOnly Property RunningTotalActualDays As Long
		Get
			' Counts inclusively: a StartDate of today gives 1 and yesterday gives 2. A future
			' StartDate gives 0 or a negative number.
			Return DateDiff(DateInterval.Day, StartDate, Date.Today) + 1
		End Get
	End Property
	Public Shared ReadOnly RunningTotalActualDaysDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Workflow, Long)(Function(w) w.RunningTotalActualDays)

	<BusinessEntityPropertyDescriptor()>
	Public ReadOnly Property RunningTotalWorkDays As Integer
		Get
			' Returns work days from StartDate to today on this workflow's calendar. The result is
			' not cached, so it changes daily.
			Return WorkflowCalendar.DifferenceInWorkDays(StartDate, Date.Today)
		End Get
	End Property
	Public Shared ReadOnly RunningTotalWorkDaysDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Workflow, Integer)(Function(w) w.RunningTotalWorkDays)

	''' <summary>
	''' When True, the friendly description and the remaining days use the contract workflow's
	''' actual dates. A subclass that returns False makes both use the forecast dates instead.
	''' </summary>
	Protected Overridable ReadOnly Property ContractFriendlyDescriptionUsesActualDates As Boolean
		Get
			Return True
		End Get
	End Property

	''' <summary>
	''' While it is set, ValidateMasterSubBulkChangeableActivities does nothing, so a subclass can
	''' add many activities without validating after each one.
	''' </summary>
	Protected Property BulkAddingWorkflowActivities As Boolean

#End Region


#Region "Display Properties"

	<BusinessEntityPropertyDescriptor()>
	Public ReadOnly Property ContractComparisonActivityDisplay As String
		<DebuggerStepThrough()>
		Get
			Return If(ContractComparisonActivity Is Nothing,
					  " - - - No Contract Comparison Activity - - - ",
					  ContractComparisonActivity.Description)
		End Get
	End Property
	Public Shared ReadOnly ContractComparisonActivityDisplayDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Workflow, String)(Function(w) w.ContractComparisonActivityDisplay)

	<BusinessEntityPropertyDescriptor()>
	Public MustOverride Property ContractComparisonActivity As Activity

	<BusinessEntityPropertyDescriptor()>
	Public ReadOnly Property ContractFriendlyDescription As String
		Get
			' GetContractWorkflow returns this instance unless overridden. An override can return
			' a different workflow whose contract applies, or Nothing, which produces "No Master
			' Job".
			Dim contractWorkflow As Workflow = GetContractWorkflow()
			If contractWorkflow Is Nothing Then
				Return "No Master Job"
			End If

			' A contract workflow that itself defers to a master job has no contract of its own to
			' describe, so it reports the same text as a missing master.
			Select Case contractWorkflow.ContractCalculation
				Case ContractCalculationEnum.NoContract
					Return "No Contract"
				Case ContractCalculationEnum.UseContractOfMasterJob
					Return "No Master Job"
				Case Else
					' The dates are read from the contract workflow, while the choice between
					' actual and forecast dates comes from this instance's override.
					Dim conStartDate As Date? = If(ContractFriendlyDescriptionUsesActualDates,
												   contractWorkflow.ContractStartDate,
												   contractWorkflow.ContractForecastStartDate)
					Dim conEndDate As Date? = If(ContractFriendlyDescriptionUsesActualDates,
												 contractWorkflow.ContractEndDate,
												 contractWorkflow.ContractForecastEndDate)
					Dim conDuration As Integer? = contractWorkflow.ContractDuration
					' A missing start, end or duration produces "Contract has not started". The
					' error check that follows reads this instance's errors, not the contract
					' workflow's.
					If conStartDate Is Nothing Or conEndDate Is Nothing Or conDuration Is Nothing Then
						Return "Contract has not started"
					Else
						If HasError(Workflow.ContractStartDateFixedDescriptor) Or HasError(Workflow.ContractEndDateFixedDescriptor) Then
							Return "Invalid Contract Dates"
						Else
							' Wording follows the shared option. For example, a start on day D and
							' an end on day D+9 with a duration of 10 reads "(10 calendar days)"
							' when work days are off.
							Dim daysDesignator As String = If(Options.UseWorkDaysForContractDates,
															  "work",
															  "calendar")
							Return $"Contract runs from {conStartDate.Value.ToShortDateString} to {conEndDate.Value.ToShortDateString} ({conDuration} {daysDesignator} days)"
						End If
					End If
			End Select
		End Get
	End Property
	Public Shared ReadOnly ContractFriendlyDescriptionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Workflow, String)(Function(w) w.ContractFriendlyDescription)

	<BusinessEntityPropertyDescriptor()>
	Public ReadOnly Property ContractStartTriggerActivitiesDisplay As String
		Get
            ' Sorts the trigger descriptions in ascending order and joins them with commas. An
            ' empty collection gives fixed text instead.
            Return If(Not ContractStartTriggerActivities.Any,
				"No Contract Start Trigger Activities",
				ContractStartTriggerActivities.ToCommaSeperatedStringAscending(Function(a) a.Description))
        End Get
    End Property
    Public Shared ReadOnly ContractStartTriggerActivitiesDisplayDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Workflow, String)(Function(w) w.ContractStartTriggerActivitiesDisplay)

    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property WorkflowStatusName As String
        <DebuggerStepThrough()>
        Get
            Return If(WorkflowStatus Is Nothing,
                String.Empty,
                WorkflowStatus.Name)
        End Get
    End Property
    Public Shared ReadOnly WorkflowStatusNameDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Workflow, String)(Function(w) w.WorkflowStatusName)

	Public Function GetBaselineOnTimeTooltip() As String
		' Builds a three-line tooltip. Reading both maxima can create the baseline on first use
		' and fill the two date caches.
		Dim toolTip As New StringBuilder(128)
		toolTip.Append("Baseline On-Time:").AppendLine
		toolTip.Append("Maximum Activity Preferred Completion Date: ").AppendLine(MaximumActivityPreferredCompletionDate.ToShortDateString)
		toolTip.Append("Maximum Baseline Preferred Completion Date: ").AppendLine(MaximumBaselineActivityPreferredCompletionDate.ToShortDateString)
		Return toolTip.ToString
	End Function

#End Region


#Region "Remaining and Total Work Days"

	Public Enum DaysCalculationTypeEnum
		Actual
		Forecast
		Baseline
	End Enum

	''' <summary>
	''' Keeps only activities whose calculatable status passes WorkflowStatus.IsWithin for the given
	''' set. The set compares statuses by data key, so separate instances with the same key match.
	''' It returns 0 when no activity passes, or when every passing activity is complete, except for
	''' Baseline.
	''' </summary>
	Public Function GetRemainingWorkDays(daysCalculationType As DaysCalculationTypeEnum, Optional validWorkflowStatuses As IEnumerable(Of WorkflowStatus) = Nothing) As Integer
		Dim validWorkflowStatusHashSet As New HashSet(Of WorkflowStatus)((If(validWorkflowStatuses, Enumerable.Empty(Of WorkflowStatus))), IDataKeySupport.GetComparerByDataKey)
		Dim acts As List(Of Activity) = (From a In Me.Activities Where WorkflowStatus.IsWithin(a.GetCalculatableWorkflowStatus, validWorkflowStatusHashSet)).ToList
		Dim activitiesRemaining As List(Of Activity) = (From a In acts Where Not a.IsComplete).ToList

		If acts.IsNullOrEmpty Or (activitiesRemaining.IsNullOrEmpty And daysCalculationType <> DaysCalculationTypeEnum.Baseline) Then
			Return 0
		End If

		Dim firstDay As Date
		Select Case daysCalculationType
			' Forecast and Baseline count from today. Actual counts from the earliest preferred
			' start among the incomplete activities. The end is always the latest date, for that
			' calculation type, across all filtered activities.
			Case DaysCalculationTypeEnum.Baseline, DaysCalculationTypeEnum.Forecast
				firstDay = Date.Today
			Case DaysCalculationTypeEnum.Actual
				firstDay = GetEarliestDayForCalculationType(daysCalculationType, activitiesRemaining)
			Case Else
				' Not reached by any named value of the enum. Only an integer cast to the enum
				' type can get here.
				Throw New NotImplementedException("Days Calculation type """ & daysCalculationType & """ not implemented.")
		End Select

		Return WorkflowCalendar.DifferenceInWorkDays(firstDay,
							 GetLatestDayForCalculationType(daysCalculationType, acts))
	End Function

	''' <summary>
	''' The span starts at the earliest date across all filtered activities. For Actual, the end
	''' comes only from activities that are complete and applicable, so it returns 0 until at least
	''' one of them is complete.
	''' </summary>
	Public Function GetTotalWorkDays(daysCalculationType As DaysCalculationTypeEnum, Optional validWorkflowStatuses As IEnumerable(Of WorkflowStatus) = Nothing) As Integer
		Dim validWorkflowStatusHashSet As New HashSet(Of WorkflowStatus)((If(validWorkflowStatuses, Enumerable.Empty(Of WorkflowStatus))), IDataKeySupport.GetComparerByDataKey)
		Dim acts As List(Of Activity) = (From a In Me.Activities Where WorkflowStatus.IsWithin(a.GetCalculatableWorkflowStatus, validWorkflowStatusHashSet)).ToList
		Dim actsForDateCalclulation As List(Of Activity)
		If Not daysCalculationType = DaysCalculationTypeEnum.Actual Then
			actsForDateCalclulation = acts
		Else
			actsForDateCalclulation = (From a In acts Where a.IsComplete And a.IsApplicable).ToList
		End If

		If acts.IsNullOrEmpty Or actsForDateCalclulation.IsNullOrEmpty Then
			Return 0
		End If
		Return WorkflowCalendar.DifferenceInWorkDays(GetEarliestDayForCalculationType(daysCalculationType, acts),
							 GetLatestDayForCalculationType(daysCalculationType, actsForDateCalclulation))
	End Function

	Private Shared Function GetEarliestDayForCalculationType(daysCalculationType As DaysCalculationTypeEnum,
										  activities As IEnumerable(Of Activity)) As Date
		' Callers must filter out empty input first, because Min on an empty sequence has no
		' value.
		If activities.IsNullOrEmpty Then Throw New ArgumentException("activities cannot be null or empty.")

		Dim activityDateSelector As Func(Of Activity, Date)
		Select Case daysCalculationType
			Case DaysCalculationTypeEnum.Actual
				activityDateSelector = Function(a) a.PreferredStartDate
			Case DaysCalculationTypeEnum.Baseline
				' For an activity with no baseline counterpart, the selector asks that activity's
				' workflow to recalculate its baseline once. If a counterpart is still missing,
				' Nothing yields the default Date (Date.MinValue), which then takes part in the
				' Min like any other date.
				activityDateSelector = Function(a)
										   If a.BaselineActivity Is Nothing Then
											   a.Workflow.ReCalculateBaseline
											   If a.BaselineActivity Is Nothing Then
												   Return Nothing
											   End If
										   End If

										   Return a.BaselineActivity.PreferredStartDate
									   End Function
			Case DaysCalculationTypeEnum.Forecast
				activityDateSelector = Function(a) a.ForecastedStartDate
			Case Else
				Throw New NotImplementedException($"Days Calculation type ""{daysCalculationType.ToString}"" not implemented.")
		End Select
		' Returns the earliest selected date. Each Baseline lookup may trigger a baseline
		' recalculation along the way.
		Return activities.Min(activityDateSelector)
	End Function

	Private Shared Function GetLatestDayForCalculationType(daysCalculationType As DaysCalculationTypeEnum,
										  activities As IEnumerable(Of Activity)) As Date
		If activities.IsNullOrEmpty Then Throw New ArgumentException("activities cannot be null or empty.")

		Dim activityDateSelector As Func(Of Activity, Date)
		Select Case daysCalculationType
			Case DaysCalculationTypeEnum.Actual
				activityDateSelector = Function(a) a.PreferredCompletionDate
			Case DaysCalculationTypeEnum.Baseline
				' Same fallback as the earliest-day selector, applied to baseline preferred
				' completion dates.
				activityDateSelector = Function(a)
										   If a.BaselineActivity Is Nothing Then
											   a.Workflow.ReCalculateBaseline
											   If a.BaselineActivity Is Nothing Then
												   Return Nothing
											   End If
										   End If
										   Return a.BaselineActivity.PreferredCompletionDate
									   End Function
			Case DaysCalculationTypeEnum.Forecast
				activityDateSelector = Function(a) a.ForecastedCompletionDate
			Case Else : Throw New NotImplementedException($"Days Calculation type ""{daysCalculationType.ToString}"" not implemented.")
		End Select
		' Returns the latest selected date, paired with GetEarliestDayForCalculationType by both
		' day-count methods.
		Return activities.Max(activityDateSelector)
	End Function

#End Region


#Region "Contract"

	''' <summary>
	''' Values start at 1 and are persisted to an Int column by GetSaveBuilder, so existing numbers
	''' must keep their meaning.
	''' </summary>
	Public Enum ContractCalculationEnum As Integer
		NoContract = 1
		PickStartAndDuration = 2
		PickEndAndDuration = 3
		PickStartAndEnd = 4
		UseContractOfMasterJob = 5
	End Enum

	''' <summary>
	''' BeginningAndEnding equals Beginning Or Ending (3). The Description attributes carry the
	''' display text for each choice.
	''' </summary>
	<Flags()>
	Public Enum CopyActivityStitchingEnum As Integer
		<System.ComponentModel.Description("No Linking")> None = 0
		<System.ComponentModel.Description("Link Pred's")> Beginning = 1
		<System.ComponentModel.Description("Link Suc's")> Ending = 2
		<System.ComponentModel.Description("Link Pred's and Suc's")> BeginningAndEnding = 3
	End Enum

	''' <summary>
	''' Used in the UI to disable inactive properties.
	''' </summary>
	Protected Shared Function GetRelevantContractSections(calculationType As ContractCalculationEnum) As ContractActiveSectionsEnum
		' GetSaveBuilder ANDs ContractActiveSections with this mask, so flags that do not apply to
		' the current type are saved cleared. For example, PickStartAndEnd gives 1 Or 4 Or 8 = 13,
		' so a stored mask of 15 is saved as 13.
		Dim activeSections As ContractActiveSectionsEnum
		Select Case calculationType
			Case ContractCalculationEnum.UseContractOfMasterJob, ContractCalculationEnum.NoContract
				activeSections = ContractActiveSectionsEnum.None
			Case ContractCalculationEnum.PickStartAndDuration
				activeSections = ContractActiveSectionsEnum.StartTime Or
									ContractActiveSectionsEnum.Duration Or
									ContractActiveSectionsEnum.ComparisonSelection
			Case ContractCalculationEnum.PickStartAndEnd
				activeSections = ContractActiveSectionsEnum.StartTime Or
									ContractActiveSectionsEnum.EndTime Or
									ContractActiveSectionsEnum.ComparisonSelection
			Case ContractCalculationEnum.PickEndAndDuration
				activeSections = ContractActiveSectionsEnum.Duration Or
									ContractActiveSectionsEnum.EndTime Or
									ContractActiveSectionsEnum.ComparisonSelection
			Case Else : Throw New NotImplementedException($"Contact calculation type ""{calculationType.ToString}"" not supported.")
		End Select
		Return activeSections
	End Function

	''' <summary>
	''' Gets whether this Workflow type can reference Activities in other Workflows.
	''' </summary>
	Public Overridable Function SupportsCrossWorkflowActivityLinking() As Boolean
		' Returns False at this level, so cross-workflow linking applies only to subclasses that
		' override this.
		Return False
	End Function

    Public MustOverride Function GetWorkflowType() As WorkflowTypeEnum
    Public Enum WorkflowTypeEnum As Integer
        Contact
        Job
        JobVariation
        ServiceProvider
        WorkflowTemplate
        Baseline
    End Enum

    ''' <summary>
    ''' <see cref="FenvoRix.OnSiteBusinessEntities.Activity.PropertyChanged"/> event handler.
    ''' </summary>
    Public Overridable Sub ProcessActivityPropertyChanged(activity As Activity, propertyName As String)
		' Every notification must come from an activity owned by this instance; any other raises
		' ArgumentException.
		If Not activity.Workflow Is Me Then
			Throw New ArgumentException("Activity's Workflow Property must be set to this object.", "activity")
		End If

		' Only three kinds of property change are handled and the rest are ignored. A trigger flag
		' change adds the activity to, or removes it from, the trigger collection, whose
		' ListChanged handler then recomputes the contract fields. Completion date and service
		' changes recompute the status, because GetAutomaticWorkflowStatus depends on both.
		Select Case propertyName
			Case Activity.MasterSubBulkChangeableDescriptor.Name
				ValidateMasterSubBulkChangeableActivities()
			Case Activity.IsContractTriggerDescriptor.Name
				If activity.IsContractTrigger Then
					If IsLoading Then
						' While loading, the collection's AddFromDataBase is used instead of Add.
						ContractStartTriggerActivities.AddFromDataBase(activity)
					Else
						ContractStartTriggerActivities.Add(activity)
					End If
				Else
					ContractStartTriggerActivities.Remove(activity)
				End If
			Case Activity.CompletionDateDescriptor.Name, Activity.ServiceDescriptor.Name
				ReCalculateStatusOfWorkflow()
		End Select
    End Sub

    ''' <summary>
    ''' Handles an activity being inserted into this workflow.
    ''' </summary>
    Public Overridable Sub ProcessActivityInserted(activity As Activity)
		If Not activity.Workflow Is Me Then
			Throw New ArgumentException("Activity's Workflow Property must be set to this object.", "activity")
		End If

		' Status and validation are updated first, so listeners of the final event see a
		' consistent workflow. The Contains test stops a trigger from being added twice if the
		' property-changed path has already added it.
		ReCalculateStatusOfWorkflow()
		ValidateMasterSubBulkChangeableActivities()
		If activity.IsContractTrigger AndAlso Not ContractStartTriggerActivities.Contains(activity) Then
			If IsLoading Then
				ContractStartTriggerActivities.AddFromDataBase(activity)
			Else
				ContractStartTriggerActivities.Add(activity)
			End If
		End If
		If activity.IsContractComparison Then
			' An inserted comparison activity replaces any comparison activity already set.
			ContractComparisonActivity = activity
		End If
		OnActivityItemAddedOrRemoved(activity, ActivityCollectionContentsChangedEventArgs.ContentChangeTypeEnum.Added)
	End Sub
	''' <summary>
	''' Handles an activity being removed from this workflow.
	''' </summary>
	Public Overridable Sub ProcessActivityRemoved(activity As Activity)
		If Not activity.Workflow Is Me Then
			Throw New ArgumentException("Activity's Workflow Property must be set to this object.", "activity")
		End If

		ReCalculateStatusOfWorkflow()
		ValidateMasterSubBulkChangeableActivities()
		If activity.IsContractTrigger Then
			ContractStartTriggerActivities.Remove(activity)
		End If
		If activity.IsContractComparison Then
			' Removing a flagged comparison activity clears the reference, leaving no comparison
			' activity until another flagged one is inserted.
			ContractComparisonActivity = Nothing
		End If
		OnActivityItemAddedOrRemoved(activity, ActivityCollectionContentsChangedEventArgs.ContentChangeTypeEnum.Removed)
	End Sub

	Public Overridable Function GetExecutiveReportColumnObjects() As IEnumerable(Of Object)
		' Returns three objects: the calendar, this workflow and its activity collection.
		Return New List(Of Object) From {WorkflowCalendar, Me, Activities}
	End Function
	Protected Overridable Sub OnActivityItemAddedOrRemoved(activity As Activity, contentChangeType As ActivityCollectionContentsChangedEventArgs.ContentChangeTypeEnum)
		RaiseEvent ActivityItemAddedOrRemoved(Me, New ActivityCollectionContentsChangedEventArgs(activity, contentChangeType))
	End Sub

	Protected Overridable Sub OnReforecastActivitiesComplete(sender As Object, e As EventArgs)
		' A reforecast moves activity dates, so the baseline is marked invalid and all six cached
		' minimum and maximum dates are cleared. The next read of each then recomputes it. The
		' event is raised last, so listeners read fresh values.
		InvalidateBaseline()
        m_MaximumBaselineActivityForecastedCompletionDate = Nothing
		m_MinimimBaselineActivityPreferredStartDate = Nothing
		m_MaximumBaselineActivityPreferredCompletionDate = Nothing
		m_MaximumActivityPreferredCompletionDate = Nothing
		m_MaximumActivityForecastedCompletionDate = Nothing
		m_MaximumActivityCompletionDate = Nothing
		RaiseEvent ReforecastActivitiesComplete(Me, e)
	End Sub

	Protected Overridable Sub OnReforecastActivitiesStarting(sender As Object, e As System.ComponentModel.CancelEventArgs)
		' Reforecasting is vetoed while loading. Listeners to ReforecastActivitiesStarting are not
		' notified in that case.
		If IsLoading Then
			e.Cancel = True
			Return
		End If

		RaiseEvent ReforecastActivitiesStarting(Me, e)
	End Sub

#End Region


#Region " Contract Date & Duration Calculations "

	''' <summary>
	''' Gets whether to allow the calculated contract duration to be adjustable.
	''' </summary>
	Public Overridable Function CanContractDurationBeAdjusted() As Boolean
		' Only PickEndAndDuration disallows adjustment, which keeps a fixed end and a fixed
		' duration exactly as entered.
		Return Not ContractCalculation = ContractCalculationEnum.PickEndAndDuration
	End Function

	''' <summary>
	''' Gets whether the contract is waiting for some data to be entered.
	''' </summary>
	''' <remarks>
	''' Used to alert the user, in the UI, that they need to enter some field on the page.
	''' </remarks>
	Public Function DoesContractContainErrors() As Boolean
		' The non-short-circuit Or checks all three fixed-field errors, and the result is True if
		' any of them holds an error.
		Return HasError(Workflow.ContractStartDateFixedDescriptor) Or
			HasError(Workflow.ContractDurationFixedDescriptor) Or
			HasError(Workflow.ContractEndDateFixedDescriptor)
	End Function

	''' <summary>
	''' Counts inclusively while the contract is running. In calendar mode, an end of today gives 1
	''' and tomorrow gives 2, while an end of yesterday returns -1 unchanged, so that mode jumps
	''' straight from 1 to -1. Nothing is returned while any contract part is missing.
	''' </summary>
	Public Function GetRemainingContractDays(useWorkDays As Boolean) As Integer?
		Dim contractWorkflow As Workflow = GetContractWorkflow()
		Dim conStartDate As Date? = If(ContractFriendlyDescriptionUsesActualDates,
									   contractWorkflow.ContractStartDate,
									   contractWorkflow.ContractForecastStartDate)
		Dim conEndDate As Date? = If(ContractFriendlyDescriptionUsesActualDates,
									 contractWorkflow.ContractEndDate,
									 contractWorkflow.ContractForecastEndDate)
		Dim conDuration As Integer? = contractWorkflow.ContractDuration
		If conStartDate Is Nothing Or conEndDate Is Nothing Or conDuration Is Nothing Then
			Return Nothing
		Else
			Dim daysRemaining As Integer = If(useWorkDays,
											  WorkflowCalendar.DifferenceInWorkDays(Date.Today, conEndDate.Value),
											  (conEndDate.Value - Date.Today).Days)
			Return If(daysRemaining < 0,
					  daysRemaining,
					  daysRemaining + 1)
		End If
	End Function

	''' <summary>
	''' The default makes the workflow its own contract source. Subclasses can point to another
	''' workflow whose contract governs this one.
	''' </summary>
	Protected Overridable Function GetContractWorkflow() As Workflow
		Return Me
	End Function

	Private Sub CalculateContractStartDates()
		' Returns early when the start date is not accessible or the contract workflow is Shallow,
		' leaving both start values as they were. Each branch starts from the current values and
		' overwrites them.
		If Not IsPropertyAccessible(Workflow.ContractStartDateDescriptor) Then Return
		Dim contractWorkflow As Workflow = GetContractWorkflow()
		If contractWorkflow.LoadType = LoadTypeEnum.Shallow Then
			Return
		End If

		Dim calculationType As ContractCalculationEnum = contractWorkflow.ContractCalculation
		Dim conStartDate As Date? = ContractStartDate
		Dim conForcastStartDate As Date? = ContractForecastStartDate
		' Shifts a date by whole days: work days on the contract workflow's calendar when the
		' option is on, otherwise plain calendar days. For example, an offset of 3 from day D
		' gives D+3 in calendar mode.
		Dim calculateOffsertValue As Func(Of Date, Integer, Date?) = Function(calculationDate As DateTime, offset As Integer) If(Options.UseWorkDaysForContractDates,
																							  contractWorkflow.WorkflowCalendar.AddWorkDaysToDate(calculationDate, offset),
																							  New Date?(calculationDate.AddDays(offset)))
		Select Case calculationType
			Case ContractCalculationEnum.PickStartAndDuration
				If Not (IsContractStartTimeActive) Then
					conStartDate = Nothing
					conForcastStartDate = Nothing
				ElseIf Not contractWorkflow.ContractStartUsesTriggerActivities Then
					conStartDate = contractWorkflow.ContractStartDateFixed
					conForcastStartDate = Nothing
				Else
					' In trigger mode the forecast is the latest forecasted completion among the
					' triggers. The actual start exists only once every trigger is complete, and
					' is then their latest completion date. With no triggers, both values are
					' Nothing.
					If contractWorkflow.ContractStartTriggerActivities.Any Then
						conForcastStartDate = contractWorkflow.ContractStartTriggerActivities.Max(Function(a) a.ForecastedCompletionDate)
                        conStartDate = If(contractWorkflow.ContractStartTriggerActivities.All(Function(a) a.IsComplete),
							contractWorkflow.ContractStartTriggerActivities.Max(Function(a) a.CompletionDate),
							Nothing)
						' The offset moves both values. For example, triggers completed on days 10
						' and 12 with an offset of 2 calendar days give an actual start of day 14.
						If ContractStartIsOffset Then
							conForcastStartDate = calculateOffsertValue(conForcastStartDate.Value, contractWorkflow.ContractStartOffset)
							If conStartDate IsNot Nothing Then
								conStartDate = calculateOffsertValue(conStartDate.Value, contractWorkflow.ContractStartOffset)
							End If
						End If
					Else
						conStartDate = Nothing
						conForcastStartDate = Nothing
					End If
				End If
			Case ContractCalculationEnum.NoContract,
				ContractCalculationEnum.UseContractOfMasterJob
				conStartDate = Nothing
				conForcastStartDate = Nothing
			Case ContractCalculationEnum.PickEndAndDuration
				If Not (IsContractDurationActive And IsContractEndTimeActive) Then
					conStartDate = Nothing
					conForcastStartDate = Nothing
				Else
					' Works the start backwards from the end so that both ends are counted
					' inclusively: an end on day 30 with a duration of 10 gives an offset of -9,
					' so the start is day 21. It reads ContractDuration and ContractEndDate, which
					' RecalculateCachedContractFields computes before this method for this type.
					Dim negatedDays As Integer = -contractWorkflow.ContractDuration.GetValueOrDefault + 1
					conStartDate = calculateOffsertValue(contractWorkflow.ContractEndDate.GetValueOrDefault, negatedDays)
					conForcastStartDate = Nothing
				End If
			Case ContractCalculationEnum.PickStartAndEnd
				' Uses the same fixed or trigger logic as PickStartAndDuration, but is controlled
				' only by the StartTime flag.
				If Not IsContractStartTimeActive Then
					conStartDate = Nothing
					conForcastStartDate = Nothing
				ElseIf Not contractWorkflow.ContractStartUsesTriggerActivities Then
					conStartDate = contractWorkflow.ContractStartDateFixed
					conForcastStartDate = Nothing
				Else
                    If contractWorkflow.ContractStartTriggerActivities.Any Then
                        conForcastStartDate = contractWorkflow.ContractStartTriggerActivities.Max(Function(a) a.ForecastedCompletionDate)

						conStartDate = If(contractWorkflow.ContractStartTriggerActivities.All(Function(a) a.IsComplete),
							contractWorkflow.ContractStartTriggerActivities.Max(Function(a) a.CompletionDate),
							Nothing)
						If ContractStartIsOffset Then
							conForcastStartDate = calculateOffsertValue(conForcastStartDate.Value, contractWorkflow.ContractStartOffset)
							If conStartDate IsNot Nothing Then
								conStartDate = calculateOffsertValue(conStartDate.Value, contractWorkflow.ContractStartOffset)
							End If
						End If
					Else
						conStartDate = Nothing
						conForcastStartDate = Nothing
					End If
				End If
			Case Else
				Throw New NotImplementedException($"Contract Calculation value ""{contractWorkflow.ToString}"" not implemented.")
		End Select

        ' The actual start goes through the protected setter and raises change notifications. The
        ' forecast is a private property and raises none.
        ContractStartDate = conStartDate
        ContractForecastStartDate = conForcastStartDate
	End Sub

	Private Sub CalculateContractEndDates()
		If Not IsPropertyAccessible(Workflow.ContractEndDateDescriptor) Then Return
		Dim contractWorkflow As Workflow = GetContractWorkflow()
		' The same guard as for start dates, written as a comparison against Deep.
		If contractWorkflow.LoadType <> LoadTypeEnum.Deep Then
			Return
		End If

		Dim calculationType As ContractCalculationEnum = contractWorkflow.ContractCalculation
		Dim conEndDate As Date? = ContractEndDate
		Dim conForecastEndDate As Date? = ContractForecastEndDate
		Dim calculateOffsertValue As Func(Of Date, Integer, Date?) = Function(startDate As DateTime, duration As Integer) If(Options.UseWorkDaysForContractDates,
																							  contractWorkflow.WorkflowCalendar.AddWorkDaysToDate(startDate, duration),
																							  New Date?(startDate.AddDays(duration)))
		Select Case calculationType
			Case ContractCalculationEnum.PickStartAndDuration
				If Not (IsContractStartTimeActive And Me.IsContractDurationActive) Then
					conEndDate = Nothing
					conForecastEndDate = Nothing
				Else
					' The end is the start plus the duration minus 1, so day 1 with a duration of
					' 10 ends on day 10. Actual and forecast ends each come from their own start,
					' and a missing start gives a missing end. ContractDuration must already be
					' current, which the default ordering ensures.
					Dim days As Integer = contractWorkflow.ContractDuration.GetValueOrDefault - 1
					conEndDate = If(contractWorkflow.ContractStartDate.HasValue,
									calculateOffsertValue(contractWorkflow.ContractStartDate.Value, days),
									Nothing)
					conForecastEndDate = If(contractWorkflow.ContractForecastStartDate.HasValue,
											calculateOffsertValue(contractWorkflow.ContractForecastStartDate.Value, days),
											Nothing)
				End If
			Case ContractCalculationEnum.PickStartAndEnd
				If Not Me.IsContractEndTimeActive Then
					conEndDate = Nothing
					conForecastEndDate = Nothing
				Else
					' The fixed end is moved by ContractDurationAdjustment, which is 0 unless a
					' subclass overrides GetContractDurationAdjustment.
					conEndDate = calculateOffsertValue(contractWorkflow.ContractEndDateFixed, Me.ContractDurationAdjustment)
					conForecastEndDate = Nothing
				End If
			Case ContractCalculationEnum.PickEndAndDuration
				If Not Me.IsContractEndTimeActive Then
					conEndDate = Nothing
					conForecastEndDate = Nothing
				Else
					' The fixed end is copied as entered, since this type does not allow
					' adjustment.
					conEndDate = contractWorkflow.ContractEndDateFixed
					conForecastEndDate = Nothing
				End If
			Case ContractCalculationEnum.NoContract,
				ContractCalculationEnum.UseContractOfMasterJob
				conEndDate = Nothing
				conForecastEndDate = Nothing
			Case Else
				Throw New NotImplementedException("Contract Calculation """ & contractWorkflow.ContractCalculation & """ not implemented.")
		End Select

		ContractEndDate = conEndDate
		ContractForecastEndDate = conForecastEndDate
	End Sub

	Private Sub CalculateContractDurations()
		' Unlike the start and end calculators, this one tolerates a Nothing contract workflow. It
		' also writes the current values back unchanged when the load is not Deep.
		If Not IsPropertyAccessible(ContractDurationDescriptor) Then Return
		Dim durationCode As Integer? = ContractDuration
		Dim forecastDurationCode As Integer? = ContractForecastDuration

		Dim contractWorkflow As Workflow = GetContractWorkflow()
		If contractWorkflow IsNot Nothing AndAlso contractWorkflow.LoadType = LoadTypeEnum.Deep Then
			Select Case contractWorkflow.ContractCalculation
				' Durations keep their previous values for these two types, whereas the start and
				' end calculators clear theirs.
				Case ContractCalculationEnum.NoContract, ContractCalculationEnum.UseContractOfMasterJob  ' Nothing needed to be done.
				Case ContractCalculationEnum.PickStartAndEnd
					If Not (IsContractStartTimeActive And Me.IsContractEndTimeActive) Then
						durationCode = Nothing
						forecastDurationCode = Nothing
					Else
						' Counts inclusively: the same start and end day gives 1. In work-day
						' mode, 1 is added to DifferenceInWorkDays.
						Dim calculateDurationBetweenRealDates As Func(Of Date, Date, Integer?) = Function(startDate As DateTime, endDate As DateTime) If(Options.UseWorkDaysForContractDates,
																											  contractWorkflow.WorkflowCalendar.DifferenceInWorkDays(startDate, endDate) + 1,
																											  New Integer?((endDate - startDate).Days + 1))
						durationCode = If(contractWorkflow.ContractStartDate.HasValue And contractWorkflow.ContractEndDate.HasValue,
										  calculateDurationBetweenRealDates(contractWorkflow.ContractStartDate.Value, contractWorkflow.ContractEndDate.Value),
										  Nothing)
                        ' The forecast duration runs from the forecast start to the actual end. It
                        ' keeps its previous value when there is no forecast start.
                        If contractWorkflow.ContractForecastStartDate.HasValue Then
                            forecastDurationCode = calculateDurationBetweenRealDates(contractWorkflow.ContractForecastStartDate.Value, contractWorkflow.ContractEndDate.GetValueOrDefault)
                        End If
					End If
				Case ContractCalculationEnum.PickStartAndDuration
					If Not (Me.IsContractDurationActive) Then
						durationCode = Nothing
					Else
						' The fixed duration plus the adjustment, for example 20 + 3 = 23. The
						' forecast duration is left as it was.
						durationCode = contractWorkflow.ContractDurationFixed + ContractDurationAdjustment
					End If
				Case ContractCalculationEnum.PickEndAndDuration
					If Not (Me.IsContractDurationActive) Then
						durationCode = Nothing
					Else
						' No adjustment is added, matching CanContractDurationBeAdjusted returning
						' False for this type.
						durationCode = contractWorkflow.ContractDurationFixed
					End If
				Case Else : Throw New NotImplementedException($"Contract Calculation value ""{contractWorkflow.ToString}"" not implemented.")
			End Select
		End If

		ContractDuration = durationCode
		ContractForecastDuration = forecastDurationCode
	End Sub

	Protected Sub RecalculateCachedContractFields()
		' Does nothing while loading, because EndLoadEntityInternal calls it afterwards. It also
		' does nothing unless all three denormalised properties are used for saving.
		If IsLoading OrElse
				Not (IsPropertyUsed(Workflow.ContractStartDateDescriptor, IsPropertyUsedIntentEnum.Save) And
					 IsPropertyUsed(Workflow.ContractDurationDescriptor, IsPropertyUsedIntentEnum.Save) And
					 IsPropertyUsed(Workflow.ContractEndDateDescriptor, IsPropertyUsedIntentEnum.Save)) Then Return

		' Each calculator reads outputs that were already refreshed. PickStartAndEnd derives the
		' duration from both dates, so durations come last. PickEndAndDuration derives the start
		' from the end and the duration, so starts come last. The other types derive the end from
		' the start plus the duration.
		If ContractCalculation = ContractCalculationEnum.PickStartAndEnd Then
			CalculateContractStartDates()
			CalculateContractEndDates()
			CalculateContractDurations()
		ElseIf ContractCalculation = ContractCalculationEnum.PickEndAndDuration Then
			CalculateContractDurations()
			CalculateContractEndDates()
			CalculateContractStartDates()
		Else
			CalculateContractStartDates()
			CalculateContractDurations()
			CalculateContractEndDates()
		End If
	End Sub

	Protected Overridable Function GetContractDurationAdjustment() As Integer
		Return 0
	End Function

	Private Function SetOrUnsetContractSectionFlag(enumerationToSetOrUnset As ContractActiveSectionsEnum, addValue As Boolean) As ContractActiveSectionsEnum
		If addValue Then
			' Sets the flag with Or and clears it with And Not. For example, clearing Duration (2)
			' from a mask of 7 gives 5.
			Return ContractActiveSections Or enumerationToSetOrUnset
		End If

		Return ContractActiveSections And Not enumerationToSetOrUnset
	End Function

#End Region


#Region " Automatic Workflow Status Calculation "

	Protected Overridable Function CanRecalculateWorkflowStatus() As Boolean
		' Every condition must pass. The status is left alone when automatic recalculation is
		' switched off, the load is Shallow, loading or reloading is in progress, or the current
		' status is not an auto-recalculated one. A status of Nothing can always be filled in
		' automatically.
		If Not AllowWorkflowStatusRecalculation Then
			Return False
		End If

        If LoadType = LoadTypeEnum.Shallow Then
            Return False
        End If

		If IsLoading Or IsReloading Then
			Return False
		End If

        If WorkflowStatus IsNot Nothing AndAlso Not WorkflowStatus.IsAutoRecalculatedStatus Then
            Return False
        End If

        Return True
    End Function

	Protected Overridable Function GetAutomaticWorkflowStatus() As WorkflowStatus
		' Looks only at activities that have a service and are not yet complete. It collects their
		' calculatable statuses, removes duplicates and orders them by Sequence, then returns the
		' first auto-recalculated one. If there is none it returns Nothing, and
		' ReCalculateStatusOfWorkflow passes that to the WorkflowStatus setter, which throws once
		' a status has been set.
		Dim activitiesWithServices As IEnumerable(Of Activity) = From a In Activities Where a.Service IsNot Nothing
		Dim oustandingActivities As IEnumerable(Of Activity) = From a In activitiesWithServices Where Not a.IsComplete
		Dim workflowStatuses As IEnumerable(Of WorkflowStatus) = (From a In oustandingActivities
																  Select ws = a.GetCalculatableWorkflowStatus
																  Where ws IsNot Nothing
																  Distinct).OrderBy(Function(x) x.Sequence)

		Return workflowStatuses.FirstOrDefault(Function(ws) ws.IsAutoRecalculatedStatus)
	End Function

    ''' <summary>
    '''     Gets the status to set the Workflow to based on all of the activities
    '''     currently held..
    ''' </summary>
    Protected Sub ReCalculateStatusOfWorkflow()
		If CanRecalculateWorkflowStatus() Then
			' Assigns through the property, so a change is audit-stamped and notified like a
			' manual edit.
			WorkflowStatus = GetAutomaticWorkflowStatus()
		End If
	End Sub

#End Region


#Region "Save Pattern"

	''' <summary>
	''' Overridden to begin loading activities to it (use <seealso cref="EndLoadEntityInternal"/> for ending).
	''' </summary>
	Protected Overrides Sub BeginLoadEntityInternal()
		' The calendar begins loading before the base. At the end the order is reversed: base,
		' then calendar, followed by status and contract recalculation, which are skipped while
		' loading.
		WorkflowCalendar.BeginLoadEntity()
		MyBase.BeginLoadEntityInternal()
	End Sub

	''' <summary>
	''' Overridden to cancel saving of items.
	''' </summary>
	Protected Overrides Sub CancelSaveEntityInternal()
		' Cancels the base entity first, then the calendar, which is the reverse of the order used
		' in EndSaveEntityInternal.
		MyBase.CancelSaveEntityInternal()
		' Workflow Entities
		WorkflowCalendar.CancelSaveEntity()
	End Sub

	''' <summary>
	''' Overridden to finish loading the Entity (use <seealso cref="BeginLoadEntityInternal"/> for beginning).
	''' </summary>
	Protected Overrides Sub EndLoadEntityInternal()
		MyBase.EndLoadEntityInternal()
		' Workflow Entities
		WorkflowCalendar.EndLoadEntity()
		ReCalculateStatusOfWorkflow()
		' Runs last, after both the base and the calendar have finished their end-load steps, so
		' the calculations see the loaded activities and calendar.
		RecalculateCachedContractFields()
	End Sub

	''' <summary>
	''' Overridden to finish saving of items.
	''' </summary>
	Protected Overrides Sub EndSaveEntityInternal()
		' Finishes the calendar's save before the base entity's.
		WorkflowCalendar.EndSaveEntity()
		MyBase.EndSaveEntityInternal()
	End Sub

	''' <summary>
	''' Gets the load builder for the Workflow class and its Subordinates.
	''' </summary>
	Protected Shared Function GetLoadBuilder(Of TWorkflow As Workflow)() As SqlLoadBuilderWithContext(Of TWorkflow)
		' Most columns are written straight into backing fields, so loading raises no change
		' events and runs no recalculation. The denormalised contract values therefore arrive
		' exactly as saved.
		Dim loadBuilder As SqlLoadBuilderWithContext(Of TWorkflow) = OnSiteBusinessEntityBaseWithSavePattern.GetLoadBuilder3G(Of TWorkflow)()

        loadBuilder.AddColumn(Of ContractCalculationEnum, TWorkflow)(ContractCalculationDescriptor, Sub(w, valueFromDatabase) w.m_ContractCalculation = valueFromDatabase)
        loadBuilder.AddColumn(Of Date?, TWorkflow)(ContractStartDateFixedDescriptor, Sub(w, valueFromDatabase) w.m_ContractStartDateFixed = valueFromDatabase)
        loadBuilder.AddColumn(Of Date?, TWorkflow)(ContractStartDateDescriptor, Sub(w, valueFromDatabase) w.m_ContractStartDate = valueFromDatabase)
		loadBuilder.AddColumn(Of Integer?, TWorkflow)(ContractDurationFixedDescriptor, Sub(w, valueFromDatabase) w.m_ContractDurationFixed = valueFromDatabase)
        loadBuilder.AddColumn(Of Integer?, TWorkflow)(ContractDurationDescriptor, Sub(w, valueFromDatabase) w.m_ContractDuration = valueFromDatabase)
        loadBuilder.AddColumn(Of Date?, TWorkflow)(ContractEndDateFixedDescriptor, Sub(w, valueFromDatabase) w.m_ContractEndDateFixed = valueFromDatabase)
        loadBuilder.AddColumn(Of Date?, TWorkflow)(ContractEndDateDescriptor, Sub(w, valueFromDatabase) w.m_ContractEndDate = valueFromDatabase)
        loadBuilder.AddColumn(Of Boolean?, TWorkflow)(ContractStartUsesTriggerActivitiesDescriptor, Sub(w, valueFromDatabase) w.m_ContractStartUsesTriggerActivities = valueFromDatabase)
		loadBuilder.AddColumn(Of Boolean?, TWorkflow)(ContractStartIsOffsetDescriptor, Sub(w, valueFromDatabase) w.m_ContractStartIsOffset = valueFromDatabase)
		loadBuilder.AddColumn(Of Integer?, TWorkflow)(ContractStartOffsetDescriptor, Sub(w, valueFromDatabase) w.m_ContractStartOffset = valueFromDatabase)
		loadBuilder.AddColumn(Of Boolean?, TWorkflow)(ContractCompareToActivityDescriptor, Sub(w, valueFromDatabase) w.m_ContractCompareToActivity = valueFromDatabase)
		loadBuilder.AddColumn(Of Date, TWorkflow)(StartDateDescriptor, Sub(w, valueFromDatabase) w.m_StartDate = valueFromDatabase)
		loadBuilder.AddColumn(Of String, TWorkflow)(WorkflowStatusLastUpdatedByDescriptor, Sub(w, valueFromDatabase) w.m_WorkflowStatusLastUpdatedBy = valueFromDatabase)
		' The column holds UTC and is converted to local time on load. A NULL column leaves the
		' field as it was.
		loadBuilder.AddColumn(Of Date?, TWorkflow)(WorkflowStatusLastUpdatedOnDescriptor, Sub(w, valueFromDatabase) If valueFromDatabase IsNot Nothing Then w.m_WorkflowStatusLastUpdatedOn = valueFromDatabase.Value.ToLocalTime)
        ' This column is assigned through the public property, so the setter's compare, validate
        ' and recalculate steps run for it.
        loadBuilder.AddColumn(Of Integer, TWorkflow)(ContractEotAllowanceDaysDescriptor, Sub(w, valueFromDatabase) w.ContractEotAllowanceDays = valueFromDatabase)
        loadBuilder.AddColumn(Of ContractActiveSectionsEnum, TWorkflow)(ContractActiveSectionsDescriptor, Sub(w, valueFromDatabase) w.m_ContractActiveSections = valueFromDatabase)

        Return loadBuilder.GetSelf
	End Function

	''' <summary>
	''' Gets the save builder for the Workflow class and its subordinates.
	''' </summary>
	Protected Overrides Function GetSaveBuilder() As SqlBuilder
		' These flags work out which contract inputs apply to the current calculation type, and
		' inputs that do not apply are saved as DBNull. For example, PickEndAndDuration sets
		' showDuration and showFixedEndDate but neither showStartTriggers nor showFixedStartDate.
		Dim showStartTriggers As Boolean = (From state In {ContractCalculationEnum.PickStartAndDuration, ContractCalculationEnum.PickStartAndEnd} Where Me.ContractCalculation = state).Any
		Dim showComparisonSelection As Boolean = (From state In {ContractCalculationEnum.PickStartAndDuration, ContractCalculationEnum.PickEndAndDuration, ContractCalculationEnum.PickStartAndEnd} Where Me.ContractCalculation = state).Any
		Dim showDuration As Boolean = (From state In {ContractCalculationEnum.PickStartAndDuration, ContractCalculationEnum.PickEndAndDuration} Where Me.ContractCalculation = state).Any
		' A fixed start applies only when the start does not come from trigger activities.
		Dim showFixedStartDate As Boolean = Not Me.ContractStartUsesTriggerActivities And (From state In {ContractCalculationEnum.PickStartAndDuration, ContractCalculationEnum.PickStartAndEnd} Where Me.ContractCalculation = state).Any
		Dim showFixedEndDate As Boolean = (From state In {ContractCalculationEnum.PickEndAndDuration, ContractCalculationEnum.PickStartAndEnd} Where Me.ContractCalculation = state).Any

		Dim saveBuilder As SqlBuilder = MyBase.GetSaveBuilder()
		saveBuilder.AddColumn(StartDateDescriptor, StartDate)
		saveBuilder.AddColumn(ContractCalculationDescriptor, ContractCalculation)
		' IIf evaluates both branches, so the getter is read even when DBNull is chosen. These
		' getters only read values.
		saveBuilder.AddColumn(ContractStartDateFixedDescriptor, IIf(showFixedStartDate, ContractStartDateFixed, DBNull.Value))
		saveBuilder.AddColumn(ContractStartDateDescriptor, ContractStartDate)
		saveBuilder.AddColumn(ContractDurationFixedDescriptor, IIf(showDuration, ContractDurationFixed, DBNull.Value))
		saveBuilder.AddColumn(ContractDurationDescriptor, ContractDuration)
		saveBuilder.AddColumn(ContractEndDateFixedDescriptor, IIf(showFixedEndDate, ContractEndDateFixed, DBNull.Value))
		saveBuilder.AddColumn(ContractEndDateDescriptor, ContractEndDate)
		saveBuilder.AddColumn(ContractStartUsesTriggerActivitiesDescriptor, IIf(showStartTriggers, ContractStartUsesTriggerActivities, DBNull.Value))
		saveBuilder.AddColumn(ContractStartIsOffsetDescriptor, IIf(showStartTriggers, ContractStartIsOffset, DBNull.Value))
		' The offset is saved only when trigger-based start applies and the offset is switched on.
		saveBuilder.AddColumn(ContractStartOffsetDescriptor, IIf(showStartTriggers And ContractStartIsOffset, ContractStartOffset, DBNull.Value))
		saveBuilder.AddColumn(ContractCompareToActivityDescriptor, IIf(showComparisonSelection, ContractCompareToActivity, DBNull.Value))
		' For types without a duration the column is left out of the statement entirely rather
		' than saved as NULL.
		If showDuration Then saveBuilder.AddColumn(ContractEotAllowanceDaysDescriptor, ContractEotAllowanceDays)
		saveBuilder.AddColumn(ContractActiveSectionsDescriptor, ContractActiveSections And GetRelevantContractSections(ContractCalculation))

        If WorkflowStatus IsNot Nothing Then
            ' The lambda reads the key only when the builder evaluates it. When there is no
            ' status, the column is omitted.
            saveBuilder.AddColumn(Of Guid)(WorkflowStatusDescriptor, Function() WorkflowStatus.PrimaryKey)
        End If
        saveBuilder.AddColumn(WorkflowStatusLastUpdatedByDescriptor, WorkflowStatusLastUpdatedBy)
        ' A missing timestamp is passed as Date.MinValue, and SaveDateTimeMinValueAsNull turns
        ' that into NULL. Present values are stored as UTC.
        saveBuilder.AddColumn(WorkflowStatusLastUpdatedOnDescriptor, If(WorkflowStatusLastUpdatedOn.HasValue, WorkflowStatusLastUpdatedOn.Value.ToUniversalTime, Date.MinValue)).SaveDateTimeMinValueAsNull = True

        Return saveBuilder.GetSelf
    End Function

	''' <summary>
	''' Delete anything dependant on this instance.
	''' </summary>
	Protected Overrides Function SaveDeleted(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
		Dim changeCount As Integer = 0

		' Tests the field rather than the property, so deleting a workflow never creates a
		' calendar just in order to delete it.
		If m_WorkflowCalendar IsNot Nothing Then
			changeCount += OnSiteBusinessEntityBaseWithSavePattern.SaveDeleted(WorkflowCalendar, sqlConn, sqlTrans)
		End If

		changeCount += MyBase.SaveDeleted(sqlConn, sqlTrans)

		Return changeCount
	End Function

	''' <summary>
	''' Save the sub-items of the classes.
	''' </summary>
	Protected Overrides Function SaveDependencies(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
		' The base dependencies are saved first, then the calendar if one was ever created. The
		' calendar change count is added to the total.
		Dim changeCount As Integer = MyBase.SaveDependencies(sqlConn, sqlTrans)

		If m_WorkflowCalendar IsNot Nothing Then
			changeCount += WorkflowCalendar.SaveEntity(sqlConn, sqlTrans)
		End If

		Return changeCount
	End Function

	Protected Overloads Shared Function IsPropertyUsedInClass(propertyDescriptor As BusinessEntityPropertyDescriptor, intent As IsPropertyUsedIntentEnum) As Boolean
		' For save intent, the contract inputs, StartDate and GlobalCalendar are reported as
		' unused. Apart from GlobalCalendar, each of these is instead added explicitly in
		' GetSaveBuilder.
		If intent = IsPropertyUsedIntentEnum.Save Then
			If propertyDescriptor Is ContractCalculationDescriptor OrElse
					propertyDescriptor Is ContractStartDateFixedDescriptor OrElse
					propertyDescriptor Is ContractStartDateDescriptor OrElse
					propertyDescriptor Is ContractDurationFixedDescriptor OrElse
					propertyDescriptor Is ContractDurationDescriptor OrElse
					propertyDescriptor Is ContractEndDateFixedDescriptor OrElse
					propertyDescriptor Is ContractEndDateDescriptor OrElse
					propertyDescriptor Is ContractStartUsesTriggerActivitiesDescriptor OrElse
					propertyDescriptor Is ContractStartIsOffsetDescriptor OrElse
					propertyDescriptor Is ContractStartOffsetDescriptor OrElse
					propertyDescriptor Is ContractCompareToActivityDescriptor OrElse
					propertyDescriptor Is StartDateDescriptor OrElse
					propertyDescriptor Is GlobalCalendarDescriptor Then
				Return False
			End If
		End If

		' For every intent, these five descriptors are reported as unused and are handled
		' explicitly by the load and save builders. All other descriptors fall through to the base
		' class's rule.
		If propertyDescriptor Is ContractEotAllowanceDaysDescriptor Then
			Return False
		ElseIf propertyDescriptor Is ContractActiveSectionsDescriptor Then
			Return False
		ElseIf propertyDescriptor Is WorkflowStatusDescriptor Then
			Return False
		ElseIf propertyDescriptor Is WorkflowStatusLastUpdatedByDescriptor Then
			Return False
		ElseIf propertyDescriptor Is WorkflowStatusLastUpdatedOnDescriptor Then
			Return False
		Else
			Return OnSiteBusinessEntityBaseWithSavePattern.IsPropertyUsedInClass(propertyDescriptor, intent)
		End If
	End Function

#End Region


#Region " Baseline Properties, Methods and Events "

	Public ReadOnly Property Baseline As BaselineWorkflow
		Get
			' Created on first read and recalculated immediately. The field is assigned before
			' ReCalculateBaseline reads Baseline again, so that second read finds the existing
			' instance instead of recursing.
			If m_Baseline Is Nothing Then
				m_Baseline = New BaselineWorkflow(Me)
				ReCalculateBaseline()
			End If
			Return m_Baseline
		End Get
	End Property
	Private m_Baseline As BaselineWorkflow

	''' <summary>
	''' Gets the difference in work days between the baseline and forecasted completion date of all applicable activities.
	''' </summary>
	<BusinessEntityPropertyDescriptor()>
	Public ReadOnly Property ForecastRelativeToBaselineInWorkDays As Integer
		Get
			' Compares two cached maxima. Reading the baseline maximum can create the baseline on
			' first use.
			Return WorkflowCalendar.DifferenceInWorkDays(MaximumBaselineActivityForecastedCompletionDate, MaximumActivityForecastedCompletionDate)
		End Get
	End Property
	Public Shared ReadOnly ForecastRelativeToBaselineInWorkDaysDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Workflow, Integer)(Function(j) j.ForecastRelativeToBaselineInWorkDays)

	''' <summary>
	''' Gets whether the Workflow is currently on track for its Activities to be completed according to the preferred dates,
	''' and onwards to their baseline counterpart.
	''' </summary>
	<BusinessEntityPropertyDescriptor()>
	Public ReadOnly Property OnTime As Boolean
		Get
			' Equal dates count as on time. The workflow is on time while the baseline's latest
			' preferred completion is not earlier than the activities' latest preferred
			' completion.
			Return MaximumBaselineActivityPreferredCompletionDate >= MaximumActivityPreferredCompletionDate
		End Get
	End Property
	Public Shared ReadOnly OnTimeDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Workflow, Boolean)(Function(j) j.OnTime)

    ''' <summary>
    ''' Gets the difference in work days between the preferred completion date of all applicable activities
    ''' and the preferred completion date of the baseline corresponding to that workflow.
    ''' </summary>
    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property PreferredRelativeToBaselineInWorkDays As Integer
        Get
            Return WorkflowCalendar.DifferenceInWorkDays(MaximumBaselineActivityPreferredCompletionDate, MaximumActivityPreferredCompletionDate)
        End Get
    End Property
    Public Shared ReadOnly PreferredRelativeToBaselineInWorkDaysDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Workflow, Integer)(Function(j) j.PreferredRelativeToBaselineInWorkDays)

	''' <summary>
	''' Gets the difference in work days between the starting date and preferred completion date of 
	''' the baseline corresponding to that workflow.
	''' </summary>
	<BusinessEntityPropertyDescriptor()>
	Public ReadOnly Property TotalBaselineDays As Integer
		Get
			' Reads the baseline preferred maximum, which falls back to StartDate when no baseline
			' activities affect it.
			Return WorkflowCalendar.DifferenceInWorkDays(StartDate, MaximumBaselineActivityPreferredCompletionDate)
		End Get
	End Property
	Public Shared ReadOnly TotalBaselineDaysDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Workflow, Integer)(Function(j) j.TotalBaselineDays)

	Private m_MaximumBaselineActivityForecastedCompletionDate As Date?
	<BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property MaximumBaselineActivityForecastedCompletionDate As Date
        Get
            If Not m_MaximumBaselineActivityForecastedCompletionDate.HasValue Then
				' Reading this creates the baseline if needed. With no affecting baseline
				' activities the value falls back to StartDate. The cache is cleared with the
				' others after a reforecast.
				Dim baselineActivities As IEnumerable(Of BaselineActivity) = Baseline.GetAffectingBaselineActivities
                If baselineActivities.Any Then
                    m_MaximumBaselineActivityForecastedCompletionDate = (From activity In baselineActivities
                        Select activity.ForecastedCompletionDate).Max
                Else
                    m_MaximumBaselineActivityForecastedCompletionDate = StartDate
                End If
            End If
            Return m_MaximumBaselineActivityForecastedCompletionDate.Value
        End Get
    End Property
    Public Shared ReadOnly MaximumBaselineActivityForecastedCompletionDateDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Workflow, Date)(Function(j) j.MaximumBaselineActivityForecastedCompletionDate)

	Private m_MaximumBaselineActivityPreferredCompletionDate As Date?
	<BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property MaximumBaselineActivityPreferredCompletionDate As Date
        Get
            If Not m_MaximumBaselineActivityPreferredCompletionDate.HasValue Then
				Dim baselineActivities As IEnumerable(Of BaselineActivity) = Baseline.GetAffectingBaselineActivities
                If baselineActivities.Any Then
                    m_MaximumBaselineActivityPreferredCompletionDate = (From activity In baselineActivities
                        Select activity.PreferredCompletionDate).Max
                Else
                    m_MaximumBaselineActivityPreferredCompletionDate = StartDate
                End If
            End If
            Return m_MaximumBaselineActivityPreferredCompletionDate.Value
        End Get
    End Property
    Public Shared ReadOnly MaximumBaselineActivityPreferredCompletionDateDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Workflow, Date)(Function(j) j.MaximumBaselineActivityPreferredCompletionDate)

	Private m_MinimimBaselineActivityPreferredStartDate As Date?
	Public ReadOnly Property MinimumBaselineActivityPreferredStartingDate As Date
		Get
			If Not m_MinimimBaselineActivityPreferredStartDate.HasValue Then
				' The minimum counterpart of the two baseline maxima, with the same StartDate
				' fallback and the same reset point.
				Dim baselineActivities As IEnumerable(Of BaselineActivity) = Baseline.GetAffectingBaselineActivities
				If baselineActivities.Any Then
					m_MinimimBaselineActivityPreferredStartDate = (From activity In baselineActivities
																   Select activity.PreferredStartDate).Min
				Else
					m_MinimimBaselineActivityPreferredStartDate = StartDate
				End If
			End If
			Return m_MinimimBaselineActivityPreferredStartDate.Value
		End Get
	End Property

	Public Sub InvalidateBaseline()
		' Only flags a baseline that already exists and never creates one.
		If m_Baseline IsNot Nothing Then m_Baseline.BaselineIsInvalid = True
	End Sub

    Public Sub ReCalculateBaseline()
        ' Subclasses that return False from UseBaseline never have their baseline activities
        ' recalculated, even though the Baseline object itself is still created.
        If UseBaseline() Then
            Me.Baseline.RecalculateBaselineActivities()
        End If
    End Sub
    Protected MustOverride Function UseBaseline() As Boolean

#End Region


#Region "Permissions Support"

	Public Overridable Function CanEditContractDetails() As Boolean
		' Contract details can be edited only while the shared connectivity reports that the
		' client is online.
		Return OnSiteBusinessEntityBase.Connectivity.IsOnline
	End Function

	''' <summary>
	''' Reduces the permission relevancy by also checking the permission is relevant to this entity.
	''' e.g. Job has full access to all permission cases.
	''' </summary>
	''' <returns>True if the permission is relevant, false otherwise.</returns>
	''' <seealso cref="BusinessEntityBase.IsPermissionRelevant"/>
	Protected Overrides Function IsPermissionRelevant(permissionAssister As PermissionAssister) As Boolean
		' Narrows the base result by concrete type. GetType comparisons match exact types only, so
		' a subclass of Job does not count as Job here.
		If Not MyBase.IsPermissionRelevant(permissionAssister) Then Return False

		If permissionAssister.DoesPermissionInheritFrom(PermissionCodeEnum.JobPermissions) Then
            ' Job-family permissions apply only to exact Job or JobVariation instances.
            If Me.GetType IsNot GetType(Job) And Me.GetType IsNot GetType(JobVariation) Then Return False
		ElseIf permissionAssister.DoesPermissionInheritFrom(PermissionCodeEnum.WorkflowPermissions) Then
			' Workflow-family permissions apply to ContactWorkflow instances, or to
			' ViewServiceProviderWorkflow on an exact Job. Any other combination returns False.
			If Not (permissionAssister.PermissionIs(PermissionCodeEnum.ViewServiceProviderWorkflow) And Me.GetType Is GetType(Job)) AndAlso Not TypeOf Me Is ContactWorkflow Then Return False
		End If

        If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.ManageDataInstances) Then
            ' For data-instance management, EditJobCompletionFields applies only to an exact Job.
            If permissionAssister.PermissionIs(PermissionCodeEnum.EditJobCompletionFields) AndAlso Me.GetType IsNot GetType(Job) Then Return False
        End If

        If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.CostingDataInstances) Then
            ' For costing, service-provider activity cost permissions apply only to an exact Job,
            ' and job-variation activity cost permissions only to an exact JobVariation.
            If permissionAssister.DoesPermissionInheritFrom(PermissionCodeEnum.EditServiceProviderWorkflowActivityCosts) AndAlso Me.GetType IsNot GetType(Job) Then Return False
            If permissionAssister.DoesPermissionInheritFrom(PermissionCodeEnum.EditJobVariationActivityCosts) AndAlso Me.GetType IsNot GetType(JobVariation) Then Return False
        End If

        Return True
    End Function

#End Region


#Region "Validation"

	''' <summary>
	''' Gets whether this workflow has errors; when <paramref name="workflowDataOnly"/> is set, only the base entity's errors are read.
	''' </summary>
	Default Public Overloads ReadOnly Property HasErrors(workflowDataOnly As Boolean) As Boolean
		Get
			' Passing False returns the parameterless HasErrors of this instance. Passing True
			' reads only the base entity's flag.
			If Not workflowDataOnly Then
				Return Me.HasErrors
			End If

			Return MyBase.HasErrors
		End Get
	End Property

	''' <summary>
	''' Gets whether this workflow has warnings; when <paramref name="workflowDataOnly"/> is set, only the base entity's warnings are read.
	''' </summary>
	Public Overloads Function HasWarnings(workflowDataOnly As Boolean) As Boolean
		If Not workflowDataOnly Then
			Return Me.HasWarnings()
		End If

		Return MyBase.HasWarnings()
	End Function

	Public Overrides Sub Validate()
		' Runs base validation first, then rechecks the contract fixed dates and the start offset.
		' The EOT allowance is validated only in its setter.
		MyBase.Validate()

		ValidateContractFixedDateFields()
		ValidateIntegerProperty(ContractStartOffsetDescriptor, ContractStartOffset)
	End Sub

	Private Sub ValidateContractFixedDateFields()
		' Flags the fixed end whenever the computed duration is below 1. For example, a start on
		' day 10 and an end on day 8 in calendar mode give (8 - 10) + 1 = -1, an error, while the
		' same day gives 1, which is valid. A Nothing duration raises no error, and a Nothing
		' message clears an earlier one.
		Dim hasContractEndBeforeStartError As Boolean? = ContractDuration IsNot Nothing AndAlso ContractDuration < 1
		SetError(ContractEndDateFixedDescriptor, If(hasContractEndBeforeStartError, "Contract End Date cannot begin before Contract Start Date.", Nothing))

		' Also flags the fixed start, but only under PickStartAndEnd with a fixed start, not
		' triggers, and when both fixed dates are persisted. The non-short-circuit And evaluates
		' every part.
		Dim hasStartAfterEndFixedError As Boolean? = (ContractCalculation = ContractCalculationEnum.PickStartAndEnd And hasContractEndBeforeStartError) And
													 Not ContractStartUsesTriggerActivities And
													 IsPropertyPersisted(ContractStartDateFixedDescriptor) And
													 IsPropertyPersisted(ContractEndDateFixedDescriptor)
		SetError(ContractStartDateFixedDescriptor, If(hasStartAfterEndFixedError, "Contract Start Date cannot begin after Contract End Date.", Nothing))
	End Sub

    ''' <summary>
    ''' Validates whether the <see cref="Activity.MasterSubBulkChangeable"/> rule that setting it True
    ''' for one <see cref="Service"/> cannot happen for more than once per workflow.
    ''' </summary>
    Protected Overridable Sub ValidateMasterSubBulkChangeableActivities()
        ' Skipped while loading or bulk adding. Otherwise the rule is rebuilt from scratch each
        ' time: old errors are cleared first, so an activity that is no longer duplicated loses
        ' its error.
        If Not IsLoading AndAlso Not BulkAddingWorkflowActivities Then
            For Each activity As Activity In Activities
                ' Clears the error only where the activity's indexer for this property returns
                ' non-empty text, and sets it to an empty string.
                If activity.HasErrors AndAlso Not String.IsNullOrEmpty(activity(Activity.MasterSubBulkChangeableDescriptor.Name)) Then
                    activity.SetError(Activity.MasterSubBulkChangeableDescriptor, String.Empty)
                End If
            Next

            ' Groups the flagged activities by their service's key and keeps only the groups with
            ' more than one member.
            Dim duplicatedBulkChangedActivities = From a In Activities
                Where a.MasterSubBulkChangeable
                Group By ServiceID = a.Service.PrimaryKey
                    Into Group
                Where Group.Count > 1
                Select ServiceID, ServiceCount = Group.Count, Activities = Group

            For Each duplicate In duplicatedBulkChangedActivities
                For Each activity In duplicate.Activities
                    ' Every member of a duplicate group gets the error. For example, three
                    ' activities flagged for one service all get it, while two flagged for
                    ' different services get none.
                    activity.SetError(Activity.MasterSubBulkChangeableDescriptor, "A Service can only be flagged as a Bulk Changeable once.")
                Next
            Next
        End If
    End Sub

#End Region

#Region " Options "

	Public Shared Function Options() As WorkflowOptions
		' A Static local: one WorkflowOptions instance is created on the first call and returned
		' by every later call.
		Static cachedOptions As New WorkflowOptions
		Return cachedOptions
	End Function
	Public Class WorkflowOptions
		Inherits OnSiteBusinessEntityBaseOptions

		''' <summary>
		''' Restricted to the assembly and to subclasses, so callers obtain the instance through
		''' Workflow.Options.
		''' </summary>
		Protected Friend Sub New()
		End Sub

		Public ReadOnly Property UseWorkDaysForContractDates As Boolean
			Get
				' An unset value reads as False, so contract arithmetic uses calendar days unless
				' the option code is set.
				Return JobHeaderCalculationsCode.Boolean1.GetValueOrDefault
			End Get
		End Property

		Protected ReadOnly Property JobHeaderCalculationsCode As Code
			Get
				' Looks up the code on every read, with no caching in this class.
				Return OnSiteBusinessEntityBaseOptions.GetCode(DomainEnum.JobOptions, JobOptionsDomainCodesEnum.JobHeaderCalculations)
			End Get
		End Property

	End Class

#End Region

#End Region

End Class
