' Defines the abstract base for scheduled work items: an entity keyed by a Guid that carries a
' Service, question answers, schedule dates, predecessor and successor links, work-chain
' neighbours and a linked appointment reference. Each stored value pairs a backing field with a
' shared property descriptor, and setters raise change notices through those descriptors,
' including notices for properties derived from the changed one. Setters compare first and return
' early, so assigning an equal value raises nothing. The Service can only be swapped while the
' entity is in the Created state. Reading QuestionAnswers reconciles the collection against the
' Service's questions for the activity's region, creating the collection on first use. Concrete
' subclasses supply the workflow status calculation and whether emailing a service provider is
' supported.
Imports System.ComponentModel
Imports FenvoRix.Foundation
Imports System.Collections.Generic
Imports System.Linq
Imports System.Threading
Imports System.ServiceModel

<DebuggerDisplay("Alias = {GetAlias}, Seq = {Sequence}, BookedStartDate = {BookedStartDate}, ForecastedStartDate = {ForecastedStartDate}, StartDate = {StartDate}, ForecastedCompletionDate = {ForecastedCompletionDate}, CompletionDate = {CompletionDate}, N/A = {NotApplicable}, ReforecastBaselines = {ReforecastBaselines}")>
Partial Public MustInherit Class Activity
  Inherits OnSiteBusinessEntityBaseWithSavePattern
  Implements IMessageContainer
  Implements ISequencedItem
  Implements IPrimaryKey(Of Guid)
  Implements IDocumentContainer

#Region " Events "
  Public Event ReforecastNeeded As EventHandler
  ''' <summary>
  ''' Raised when the Reforecast method has been invoked for this Activity.
  ''' </summary>
  Public Event ReforecastTriggered As EventHandler(Of PropertyChangedEventArgs)
  Public Event ActivityReforecasted As EventHandler(Of ActivityReforecastedEventArgs)
  Public Event ActivityChildCreated As EventHandler(Of ActivityChildCreatedEventArgs)
  Public Event PredecessorListAddedOrRemoved As EventHandler(Of ActivityStartLinksChangedEventArgs)
#End Region

#Region " Subclass Implementation "

  ''' <summary>
  ''' Each concrete subclass answers this for its own kind of activity.
  ''' </summary>
  Public MustOverride Function SupportsEmailingServiceProvider() As Boolean

  ''' <summary>
  ''' Abstract method which calculates which is the activity's current workflow status
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks>
  ''' This is used to calculate the most accurate status to use.  This may be different 
  ''' to which is the current WorkflowStatus on this activity.  Usually the current status 
  ''' will be the correct one, but in cases where the status may be erroneously set, this 
  ''' must be over-ridden to replace the currently set status with the calculated one.
  ''' 
  ''' For example, a Job in Quote status, with a provider and booked completion date is 
  ''' incorrectly set, the status should be Scheduled.
  ''' </remarks>
  Public MustOverride Function GetCalculatableWorkflowStatus() As WorkflowStatus


#End Region

#Region " Constructors "

  ''' <summary>
  ''' Protected, and the class is MustInherit, so only a subclass can create an activity.
  ''' </summary>
  Protected Sub New()
    MyBase.New()
  End Sub

#End Region

#Region " Descriptors "

  ''' <summary>
  ''' Tags the single Guid element of the data key that GetNewDataKey builds.
  ''' </summary>
  Public Shared ReadOnly ActivityIDDescriptor As BusinessEntityPropertyDescriptor

#End Region

#Region " Fields "
  ''' <summary>
  ''' Nullable so the PrimaryKey getter can tell "not assigned yet" from a real value and fill it in
  ''' once; the field is public, so outside code can also write it directly.
  ''' </summary>
  Public m_ActivityID As Guid?
  Private m_LinkedAppointmentItemReferenceDeleteBucket As List(Of AppointmentItemReference)          ' TFS 13983

  ''' <summary>
  ''' Backing store for PrimaryActivityCollection; only code in the same assembly can set it,
  ''' through the Friend setter.
  ''' </summary>
  Private m_PrimaryActivityCollection As IActivityCollection(Of Activity)  'CMA-394
#End Region

#Region " Methods "
  ''' <summary>
  ''' Builds a one-element Guid key from PrimaryKey, so the data key and PrimaryKey agree; if no key
  ''' has been assigned yet, reading PrimaryKey here creates one first.
  ''' </summary>
  Protected Overrides Function GetNewDataKey() As DataKey
    Dim _dataKey As New DataKey(Of Guid)

    _dataKey.Element1 = _dataKey.GetNewElement(Of Guid)(ActivityIDDescriptor, PrimaryKey)

    Return _dataKey
  End Function
#End Region

#Region " PrimaryKey "
  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
  Public ReadOnly Property PrimaryKey As Guid Implements IPrimaryKey(Of Guid).PrimaryKey
    <DebuggerStepThrough()>
    Get
      ' First read reuses element 1 of an existing data key, or else makes a new Guid; after that
      ' the cached value is returned, even if the data key changes later.
      If Not m_ActivityID.HasValue Then m_ActivityID = If(Me.IsDataKeyInitialised, Me.GetDataKey(Of Guid).Element1.Value, Guid.NewGuid)
      Return m_ActivityID.Value
    End Get
  End Property

#End Region

  ' CMA-394
  Public Property PrimaryActivityCollection As IActivityCollection(Of Activity)
    Get
      Return m_PrimaryActivityCollection
    End Get
    Friend Set(value As IActivityCollection(Of Activity))
      ' A plain assignment: no change notice is raised, so bound views aren't told the owning
      ' collection changed.
      m_PrimaryActivityCollection = value
    End Set
  End Property


#Region " Description "
  ''' <summary>
  ''' Notified by the Service and ServiceDescriptionFreeTextOverride setters, because Description is
  ''' derived from both.
  ''' </summary>
  Public Shared ReadOnly DescriptionDescriptor As BusinessEntityPropertyDescriptor

  ''' <summary>
  ''' A description for the Activity.
  ''' </summary>
  ''' <value></value>
  ''' <remarks>
  ''' Derived from the Service. 
  ''' Should the Service have FreeTextOverride=True, this can be replaced with the ServiceDescriptionFreeTextOverride.
  ''' </remarks>
  <BusinessEntityPropertyDescriptor>
  Public Overridable ReadOnly Property Description As String
    <DebuggerStepThrough()>
    Get
      ' Example: with FreeTextOverride on and an override of "Roof repair", "Roof repair" is
      ' returned; with the override Nothing or "", the Service's own Description is used; with no
      ' Service at all, the result is an empty string.
      If Me.Service Is Nothing Then
        Return String.Empty
      ElseIf Me.Service.FreeTextOverride AndAlso Not String.IsNullOrEmpty(Me.ServiceDescriptionFreeTextOverride) Then
        Return Me.ServiceDescriptionFreeTextOverride
      Else
        Return Me.Service.Description
      End If
    End Get
  End Property
#End Region

#Region " Service "
  Public Shared ReadOnly ServiceDescriptor As BusinessEntityPropertyDescriptor

  ''' <summary>
  ''' Protected, so subclasses can assign it directly, which skips the Created-state check and the
  ''' change notices in the setter.
  ''' </summary>
  Protected m_Service As Service
  ''' <summary>
  '''   The Service that this Activity is associated with.
  ''' </summary>
  ''' <value>A cached copy</value>
  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="ServiceID")>
  Public Property Service() As Service
    <DebuggerStepThrough()>
    Get
      Return m_Service
    End Get
    Set(value As Service)
      ' An equal value is ignored before the state check, so re-assigning the current Service
      ' never throws, even on a saved activity.
      If Not Equals(value, m_Service) Then
        ' A loaded or saved activity can't change its Service; only one still in the Created state
        ' can.
        If Me.PersistenceState <> IPersistenceState.PersistenceStateEnum.Created Then
          Throw New InvalidOperationException("Can only set an Activity's Service when the PersistanceState = Created.")
        End If
        m_Service = value

        ' While loading, the field is filled silently and no change notices are raised.
        If Not Me.IsLoading Then

          ' After the Service itself, every descriptor derived from the Service is notified, so
          ' views bound to cost code, type, status name, description, portal name or document flag
          ' refresh too.
          OnPropertyChanged(ServiceDescriptor)

          'If expanded, tigger an update of the prop
          OnPropertyChanged(ServiceCostCodeDescriptor)
          OnPropertyChanged(ServiceTypeDescriptionDescriptor)
          OnPropertyChanged(ServiceWorkflowStatusNameDescriptor)
          OnPropertyChanged(DescriptionDescriptor)
          OnPropertyChanged(ClientPortalFriendlyNameDescriptor)
          OnPropertyChanged(HasDocumentsDescriptor)

        End If
      End If
    End Set
  End Property
#End Region

  ' CMA-797 
#Region " ServiceDescriptionFreeTextOverride "
  Public Shared ReadOnly ServiceDescriptionFreeTextOverrideDescriptor As BusinessEntityPropertyDescriptor

  ''' <summary>
  ''' Holds the trimmed text; Description only uses it when the Service allows a free-text override.
  ''' </summary>
  Private m_ServiceDescriptionFreeTextOverride As String
  ''' <summary>
  '''   Stores-off the ServiceDescriptionFreeTextOverride from the original Service.
  ''' </summary>
  ''' <remarks>Only valid if Service.FreeTextOverride=True.</remarks>
  <BusinessEntityPropertyDescriptor(SqlDbType.VarChar, IsNullable:=True, MaxLength:=250, DatabaseColumnName:="FreeTextOverride")>
  <PropertyPermissionToken(PermissionCodeEnum.eContractBuild)>
  <PropertyPermissionToken(PermissionCodeEnum.eContractBuildOTAllowed)>
  Public Property ServiceDescriptionFreeTextOverride() As String
    <DebuggerStepThrough()>
    Get
      Return m_ServiceDescriptionFreeTextOverride
    End Get
    Set(value As String)
      ' Non-empty input is trimmed, so "  Roof  " is stored as "Roof"; a whitespace-only value
      ' trims to "", and Nothing passes through unchanged.
      If Not String.IsNullOrEmpty(value) Then value = value.Trim
      ' Ordinal comparison in which "" and Nothing count as different, so replacing Nothing with
      ' "" still raises a change, while Description goes on falling back to the Service text.
      If Not String.Equals(value, m_ServiceDescriptionFreeTextOverride) Then
        OnPropertyChanging()
        m_ServiceDescriptionFreeTextOverride = value
        ' Validation runs after the new value is stored and before the notices, so it sees the new
        ' value.
        ValidateServiceDescriptionFreeTextOverride()
        OnPropertyChanged(ServiceDescriptionFreeTextOverrideDescriptor)
        ' Description is notified as well, because it may now return this text or fall back to the
        ' Service's.
        OnPropertyChanged(DescriptionDescriptor)
      End If
    End Set
  End Property

#End Region

#Region " QuestionAnswers "
  Public Shared ReadOnly QuestionAnswersDescriptor As BusinessEntityPropertyDescriptor

  ''' <summary>
  ''' Created lazily on the first read of QuestionAnswers, not in the constructor.
  ''' </summary>
  Private m_QuestionAnswers As BusinessEntityCollection(Of QuestionAnswer)

  ''' <summary>
  ''' A collection of QuestionAnswers which are relevant to this Job.
  ''' </summary>
  ''' <value></value>
  ''' <remarks>
  ''' Note the collection may be filtered by the Job's Region.
  ''' </remarks>
  <BusinessEntityPropertyDescriptor()>
  Public ReadOnly Property QuestionAnswers() As BusinessEntityCollection(Of QuestionAnswer)
    Get

      'IF the collection has not been initialised, do so here, and set the required behaviour.
      If m_QuestionAnswers Is Nothing Then
        ' CompareExchange installs the new collection only if the field is still Nothing; only the
        ' thread whose exchange returned Nothing attaches the ListChanged handler, so the handler
        ' is attached once even when two threads race, and the losing thread's collection is
        ' discarded.
        If Interlocked.CompareExchange(Of BusinessEntityCollection(Of QuestionAnswer))(m_QuestionAnswers, New BusinessEntityCollection(Of QuestionAnswer), Nothing) Is Nothing Then
          AddHandler m_QuestionAnswers.ListChanged, AddressOf m_QuestionAnswers_ListChanged
        End If

      End If

      ' Locking on the collection itself makes concurrent readers reconcile one at a time.
      SyncLock m_QuestionAnswers
      ' Reconciles only when not loading, saving or complete and a Service exists; otherwise the
      ' collection is returned as it is. The region is the Job's region for a JobActivity, else
      ' AnyRegion. A rebuild happens when the Service has a regional question with no in-region
      ' answer, or when any answer belongs to a different Service. Answers from other Services are
      ' then removed, while this Service's answers for other regions are kept.
      If Not (IsLoading Or Me.IsSaving Or IsComplete) And Me.Service IsNot Nothing Then
        'Ensure only the applicable QuestionAnswers are visible, filtered by Region.

        Dim _Region As Region = If(TryCast(Me, JobActivity)?.Job.Region, Region.AnyRegion)

        'Keep track of the existing questions
        Dim _Guids As List(Of Guid) = (From qa In m_QuestionAnswers
                                       Where qa.BelongsToRegion(_Region)
                                       Select qa.Question.PrimaryKey).ToList

        'Add in any new ones
        If (From sq In Service.GetQuestionsByRegion(_Region) Where Not _Guids.Contains(sq.PrimaryKey)).Any _
        Or (From qa In m_QuestionAnswers Where Not Object.Equals(qa.Question.Service.PrimaryKey, Me.Service.PrimaryKey)).Any Then

          'AS the QuestionAnswers have changed, delete the surplus ones
          'We should never see our Mediator removing our parent element.
          '16287 - New activities copied from original and zero duration activities should not include service questions from the original service
          m_QuestionAnswers.Where(Function(qa) Not Object.Equals(qa.Question.Service.PrimaryKey, Me.Service.PrimaryKey)).ToList.ForEach(Sub(a0) RemoveQuestionAnswer(a0))

          'Add in any new ones
          For Each _ServiceQuestionToAdd In Service.GetQuestionsByRegion(_Region).Where(Function(_ServiceQuestion) Not m_QuestionAnswers.Any(Function(qa) qa.Question.PrimaryKey = _ServiceQuestion.PrimaryKey))
            ' Example: the Service asks Q1, Q2 and Q3 for the region, and the collection holds Q1
            ' plus Q9 from an earlier Service; Q9 is removed and new answers for Q2 and Q3 are
            ' added.
            m_QuestionAnswers.Add(GetNewQuestionAnswer(_ServiceQuestionToAdd))
          Next
          ' Sorting happens only after a rebuild; if nothing changed, the existing order is left
          ' untouched.
          m_QuestionAnswers.ApplySort(QuestionAnswer.QuestionSequenceDescriptor.Name, ListSortDirection.Ascending)

        End If

      End If

      End SyncLock

      ' Returned outside the lock, so callers enumerate the collection without holding it.
      Return m_QuestionAnswers
    End Get
  End Property

#End Region

#Region "AutoCarbonCopyUponCompletion"
  Public Shared ReadOnly AutoCarbonCopyUponCompletionDescriptor As BusinessEntityPropertyDescriptor

  Private m_AutoCarbonCopyUponCompletion As Boolean

  <BusinessEntityPropertyDescriptor(SqlDbType.Bit, IsNullable:=True, DatabaseColumnName:="AutoCarbonCopyUponCompletion")>
  <PropertyPermissionToken(PermissionCodeEnum.eContractBuild)>
  <PropertyPermissionToken(PermissionCodeEnum.eContractBuildOTAllowed)>
  Public Property AutoCarbonCopyUponCompletion() As Boolean
    <DebuggerStepThrough()>
    Get
      Return m_AutoCarbonCopyUponCompletion
    End Get
    Set(value As Boolean)
      ' An equal value returns early, with no changing or changed notice.
      If Not Equals(value, m_AutoCarbonCopyUponCompletion) Then
        OnPropertyChanging()
        m_AutoCarbonCopyUponCompletion = value
        OnPropertyChanged(AutoCarbonCopyUponCompletionDescriptor)
      End If
    End Set
  End Property
#End Region

#Region "LinkedAppointmentItemReference"
  Public Shared ReadOnly LinkedAppointmentItemReferenceDescriptor As BusinessEntityPropertyDescriptor

  Private m_LinkedAppointmentItemReference As AppointmentItemReference

#Region "LinkedAppointmentItemReference"
  <BusinessEntityPropertyDescriptor(DatabaseColumnName:="LinkedAppointmentID", SqlDbType:=SqlDbType.UniqueIdentifier, IsNullable:=True)>
  <System.CLSCompliant(False)>
  Public Property LinkedAppointmentItemReference As AppointmentItemReference
    Get
      ' With the option off, the getter returns Nothing even if a reference is stored, and no
      ' loading is attempted; the setter below does not check the option.
      If Not Options.ShouldUpdateAppointmentItemReferences Then Return Nothing
      ' This call runs before the field is read, every time the option is on.
      EnsureLinkedAppointmentItemReferenceIsLateLoaded()
      Return m_LinkedAppointmentItemReference
    End Get
    Set(value As AppointmentItemReference)
      ' Reference comparison: assigning the same instance does nothing, including raising notices.
      If value Is m_LinkedAppointmentItemReference Then Exit Property
      ' The start-date handler moves to the new appointment item, and the stored ID follows it.
      If m_LinkedAppointmentItemReference IsNot Nothing Then RemoveHandler m_LinkedAppointmentItemReference.PropertyChanged, AddressOf m_LinkedAppointmentItemReference_PropertyChanged
      OnPropertyChanging()
      m_LinkedAppointmentItemReference = value
      ' Keeps the stored ID in step, clearing it to Nothing when the reference is cleared.
      LinkedAppointmentItemReferenceID = value?.PrimaryKey
      If value IsNot Nothing Then AddHandler value.PropertyChanged, AddressOf m_LinkedAppointmentItemReference_PropertyChanged
      OnPropertyChanged(LinkedAppointmentItemReferenceDescriptor)
    End Set
  End Property
#End Region

  ''' <summary>
  ''' Backing for the ID alone; writing the ID property raises no notice and does not change the
  ''' reference object.
  ''' </summary>
  Private _LinkedAppointmentItemReferenceID As Guid?
  Public Property LinkedAppointmentItemReferenceID() As Guid?
    Get
      Return _LinkedAppointmentItemReferenceID
    End Get
    Set(ByVal value As Guid?)
      _LinkedAppointmentItemReferenceID = value
    End Set
  End Property
#End Region
#Region "ClientPortalProgressActivity"
  Public Shared ReadOnly ClientPortalProgressActivityDescriptor As BusinessEntityPropertyDescriptor

  Private m_ClientPortalProgressActivity As Boolean?
#End Region
#Region "ClientPortalContractWeight"
  Public Shared ReadOnly ClientPortalContractWeightDescriptor As BusinessEntityPropertyDescriptor

  Private m_ClientPortalContractWeight As Int32?
#End Region

#Region " Offset "
  Public Shared ReadOnly OffsetDescriptor As BusinessEntityPropertyDescriptor

  Private m_Offset As Integer
#End Region

#Region " Duration "
  Public Shared ReadOnly DurationDescriptor As BusinessEntityPropertyDescriptor

  Private m_Duration As Integer = DurationDescriptor.MinInteger ' NOTE! Cannot remove this as some of the decendents of Activity's rely on it being initialised as DurationDescriptor.MinInteger!!
#End Region

#Region " BaselineOffset "

  Public Shared ReadOnly BaselineOffsetDescriptor As BusinessEntityPropertyDescriptor

  Private m_BaselineOffset As Integer?

#End Region

#Region " BaselineDuration "

  Public Shared ReadOnly BaselineDurationDescriptor As BusinessEntityPropertyDescriptor

  Private m_BaselineDuration As Integer?

#End Region

#Region " ForecastedStartDate "

  Public Shared ReadOnly ForecastedStartDateDescriptor As BusinessEntityPropertyDescriptor

  'TFS 14390 - no longer stamped at save
  Private m_ForecastedStartDate As Date

#End Region

#Region " ForecastedCompletionDate "


  Public Shared ReadOnly ForecastedCompletionDateDescriptor As BusinessEntityPropertyDescriptor

  'TFS 14390 - no longer stamped at save
  Private m_ForecastedCompletionDate As Date

#End Region

#Region " StartDate "

  Public Shared ReadOnly StartDateDescriptor As BusinessEntityPropertyDescriptor

  Private m_StartDate As Date?

#End Region

#Region " BookedCompletionDate "

  Public Shared ReadOnly BookedCompletionDateDescriptor As BusinessEntityPropertyDescriptor

  Private m_BookedCompletionDate As Date?

#End Region

#Region " CompletionDate "
  Public Shared ReadOnly CompletionDateDescriptor As BusinessEntityPropertyDescriptor

  Private m_CompletionDate As Date?
#End Region

#Region " PreferredStartDate "

  Public Shared ReadOnly PreferredStartDateDescriptor As BusinessEntityPropertyDescriptor

#End Region

#Region " PreferredCompletionDate "
  Public Shared ReadOnly PreferredCompletionDateDescriptor As BusinessEntityPropertyDescriptor
#End Region

#Region " IsComplete "
  Public Shared ReadOnly IsCompleteDescriptor As BusinessEntityPropertyDescriptor
#End Region

#Region " HasStarted "
  Public Shared ReadOnly HasStartedDescriptor As BusinessEntityPropertyDescriptor
#End Region

#Region " Milestone "

  Public Shared ReadOnly MilestoneDescriptor As BusinessEntityPropertyDescriptor

  Private m_Milestone As Boolean

#End Region

#Region " LateCompletion "

  Public Shared ReadOnly LateCompletionDescriptor As BusinessEntityPropertyDescriptor

  Private m_LateCompletion As String = String.Empty

#End Region

#Region " ServiceProvider (JobActivity)"
  Public Shared ReadOnly ServiceProviderDescriptor As BusinessEntityPropertyDescriptor

  Private m_ServiceProvider As ServiceProvider
#End Region

#Region " User (JobActivity)"
  Public Shared ReadOnly UserDescriptor As BusinessEntityPropertyDescriptor
  Private m_User As User
#End Region

#Region "Predecessors"

  Public Shared ReadOnly PredecessorsDescriptor As BusinessEntityPropertyDescriptor

  Private m_Predecessors As PredecessorActivityCollection


  'HACK: Global Semaphore to tell the GC to let go of activities...
  Private Shared g_GlobalPredecessorCollectionCreationSemaphore As Integer

#End Region

#Region "Successors"

  Public Shared ReadOnly SuccessorsDescriptor As BusinessEntityPropertyDescriptor

  Private m_Successors As SuccessorActivityCollection

#End Region

#Region " PredecessorView "
  Public Shared ReadOnly PredecessorViewDescriptor As BusinessEntityPropertyDescriptor
#End Region

#Region " SuccessorView "
  Public Shared ReadOnly SuccessorViewDescriptor As BusinessEntityPropertyDescriptor
#End Region

#Region " ReforecastBaselines "
  Public Shared ReadOnly ReforecastBaselinesDescriptor As BusinessEntityPropertyDescriptor

  Private m_ReforecastBaseline As Boolean

#End Region

#Region " NotApplicable "

  Public Shared ReadOnly NotApplicableDescriptor As BusinessEntityPropertyDescriptor

  Private m_NotApplicable As Boolean

#End Region

#Region " BasePropertyDescriptor "

  'These should usually be grouped in this region, unless a specific case (formattedtext etc) dictates otherwise.

#Region " BaseBooleanPropertyDescriptor "

#Region " MasterSubBulkChangeable "
  Public Shared ReadOnly MasterSubBulkChangeableDescriptor As BusinessEntityPropertyDescriptor

  Private m_MasterSubBulkChangeable As Boolean
#End Region

#Region " IsContractTrigger "
  Public Shared ReadOnly IsContractTriggerDescriptor As BusinessEntityPropertyDescriptor

  Private m_IsContractTrigger As Boolean
#End Region

#Region " IsContractComparison "
  Public Shared ReadOnly IsContractComparisonDescriptor As BusinessEntityPropertyDescriptor

  Private m_IsContractComparison As Boolean
#End Region

#End Region

#End Region

#Region " Workflow "

  Private m_Workflow As Workflow

#End Region

#Region " BookedStartDate "
  Public Shared ReadOnly BookedStartDateDescriptor As BusinessEntityPropertyDescriptor

  Private m_BookedStartDate As Date?
#End Region
#Region " WorkChainNextActivity "

  Public Shared ReadOnly WorkChainNextActivityDescriptor As BusinessEntityPropertyDescriptor

  ''' <summary>
  ''' WithEvents means any Handles clauses on this field follow whatever activity is assigned:
  ''' handlers detach from the old one and attach to the new one automatically.
  ''' </summary>
  Friend WithEvents m_WorkChainNextActivity As Activity

#End Region
#Region " WorkChainPreviousActivity "

  Public Shared ReadOnly WorkChainPreviousActivityDescriptor As BusinessEntityPropertyDescriptor

  ''' <summary>
  ''' WithEvents here too, so handlers move with each reassignment of the previous activity in the
  ''' chain.
  ''' </summary>
  Friend WithEvents m_WorkChainPreviousActivity As Activity

#End Region
#Region " ShouldWorkChainPropagateBookedStartDate "
  Public Shared ReadOnly ShouldWorkChainPropagateBookedStartDateDescriptor As BusinessEntityPropertyDescriptor

  ''' <summary>
  ''' Defaults to True, so a new activity propagates its booked start date along the work chain
  ''' unless this is turned off.
  ''' </summary>
  Private m_ShouldWorkChainPropagateBookedStartDate As Boolean = True

#End Region

#Region " ShouldWorkChainPropagateCompletionNA "

  Public Shared ReadOnly ShouldWorkChainPropagateCompletionNADescriptor As BusinessEntityPropertyDescriptor

  ''' <summary>
  ''' Defaults to True, so completion and N/A propagate along the work chain unless this is turned
  ''' off.
  ''' </summary>
  Private m_ShouldWorkChainPropagateCompletionNA As Boolean = True

#End Region

#Region "AnsweredQuestionsIndicator"
  Public Shared ReadOnly AnsweredQuestionsIndicatorDescriptor As BusinessEntityPropertyDescriptor

#End Region
#Region "DaysUntilPreferredCompletion"
  Public Shared ReadOnly DaysUntilPreferredCompletionDescriptor As BusinessEntityPropertyDescriptor
#End Region
#Region "EstimatedTime"
  Public Shared ReadOnly EstimatedTimeDescriptor As BusinessEntityPropertyDescriptor

#End Region

#Region "User Full Name (JobActivity)"
  Public Shared ReadOnly UserFullNameDescriptor As BusinessEntityPropertyDescriptor
#End Region

#Region "WorkChain"
  Public Shared ReadOnly WorkChainDescriptor As BusinessEntityPropertyDescriptor

#End Region

#Region "ClientPortalDetailedDescription"
  Public Shared ReadOnly ClientPortalDetailedDescriptionDescriptor As BusinessEntityPropertyDescriptor

#End Region

#Region "ClientPortalFriendlyName"
  Public Shared ReadOnly ClientPortalFriendlyNameDescriptor As BusinessEntityPropertyDescriptor


#End Region
#Region "ClientPortalProgressActivityDisplay"
  Public Shared ReadOnly ClientPortalProgressActivityDisplayDescriptor As BusinessEntityPropertyDescriptor
#End Region
#Region " ServiceCostCode "

  Public Shared ReadOnly ServiceCostCodeDescriptor As BusinessEntityPropertyDescriptor

#End Region

#Region "ServiceProviderCompliance (JobActivity)"
  Public Shared ReadOnly ServiceProviderComplianceDescriptor As BusinessEntityPropertyDescriptor
#End Region

#Region " ServiceProviderName (JobActivity)"
  Public Shared ReadOnly ServiceProviderNameDescriptor As BusinessEntityPropertyDescriptor
#End Region

#Region " ServiceTypeDescription "

  Public Shared ReadOnly ServiceTypeDescriptionDescriptor As BusinessEntityPropertyDescriptor


#End Region

#Region " ServiceWorkflowStatusName "

  Public Shared ReadOnly ServiceWorkflowStatusNameDescriptor As BusinessEntityPropertyDescriptor

#End Region

#Region "WorkDaysAheadOfBaseline"
  Public Shared ReadOnly WorkDaysAheadOfBaselineDescriptor As BusinessEntityPropertyDescriptor

  Private m_BaselineActivity As BaselineActivity

#End Region

#Region " Methods "
  ''' <summary>
  ''' Built with NameOf, so renaming the method keeps the descriptor's name in step; both
  ''' descriptors are private.
  ''' </summary>
  Private Shared ReadOnly CompleteRangeDescriptor As New BusinessEntityMethodDescriptor(NameOf(CompleteRange))
  Private Shared ReadOnly CarbonCopyDescriptor As New BusinessEntityMethodDescriptor(NameOf(CarbonCopy))
#End Region
#Region " Sequence "
  Public Shared ReadOnly SequenceDescriptor As BusinessEntityPropertyDescriptor

  Private m_Sequence As Integer
#End Region
#Region " HasDocuments "
  Public Shared ReadOnly HasDocumentsDescriptor As BusinessEntityPropertyDescriptor

#End Region

#Region " Message Collection "
  Public Shared ReadOnly MessageIndicatorDescriptor As BusinessEntityPropertyDescriptor
  ''' <summary>
  ''' Nullable, so no indicator can be told apart from any enum value; Protected Friend gives
  ''' subclasses and the assembly direct access.
  ''' </summary>
  Protected Friend m_MessageIndicator As MessageIndicatorEnum?

  Public Shared ReadOnly MessagesDescriptor As BusinessEntityPropertyDescriptor

  Private m_Messages As MessageCollection(Of Message)

#Region " AreMessagesInitialised "
  ''' <summary>
  '''   Indicates whether the Messages collection has been created.
  ''' </summary>
  ''' <value>
  '''   True indicates that the Messages collection has been initialised
  '''   False indicates that the Messages collection has not yet been initialised
  ''' </value>
  ''' <remarks>
  '''   If what was actually wanted was whether relevant Messages exist, then use:
  '''     me.Messages.Count > 0
  '''   Otherwise this will load the Messages
  ''' </remarks>
  Public ReadOnly Property AreMessagesInitialised As Boolean
    Get
      Return m_Messages IsNot Nothing
    End Get
  End Property
#End Region

#End Region

  'Mapper Entry
#Region " Successor Predecessor Link "
  ''' <summary>
  ''' Mapper entries for the link rows: the ActivityID column holds the successor and PredecessorID
  ''' holds the predecessor. Unlike the other descriptors, these are created inline.
  ''' </summary>
  Public Shared ReadOnly Predecessor_SuccessorIDDescriptor As New BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier) With {.DatabaseColumnName = "ActivityID"}
  Public Shared ReadOnly Predecessor_PredecessorIDDescriptor As New BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier) With {.DatabaseColumnName = "PredecessorID"}
#End Region

#Region " IsLate "
  ''' <summary>
  ''' Indicates that the Activity is not complete and its preferred completion date has passed.
  ''' </summary>
  Public ReadOnly Property IsLate As Boolean
    Get
      ' A complete activity is never late. Otherwise the comparison is strict: a preferred
      ' completion of yesterday is late, but one of today is not.
      If IsComplete Then
        Return False
      Else
        Return PreferredCompletionDate < Date.Today
      End If
    End Get
  End Property
#End Region

End Class
