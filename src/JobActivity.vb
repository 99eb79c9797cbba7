' Models an activity that belongs to a Job. It adds a stoppage classification, two-way links to
' defect activities, views of the job's orders and databuild orders filtered by the activity's
' service type, and permission rules, all on top of the inherited Activity behaviour. Many
' calculated properties read through the Job property, which casts the inherited Workflow, so they
' need the activity to be attached to a job. Persistence runs through GetSaveBuilder,
' GetLoadBuilder, SaveDependencies and SaveDeleted against the JobActivity table, with post-save
' steps that write offline sync and gateway queue rows inside the save's transaction.
' PropagateMasterSubPropertyChange copies date changes to matching activities on other master or
' sub jobs, and the nested JobActivityOptions class exposes configuration codes as typed values.
Imports System.ComponentModel
Imports FenvoRix.Foundation

''' <summary>
''' The four permission tokens listed here are the codes IsPermissionRelevant tests directly, in its
''' stoppage and question checks.
''' </summary>
<ClassPermissionToken(PermissionCodeEnum.ActivityBooking_ViewReadAny_ApplicationFunction)>
<ClassPermissionToken(PermissionCodeEnum.ActivityStoppageClaimableUsingContract_ManageAny_ApplicationFunction)>
<ClassPermissionToken(PermissionCodeEnum.ActivityStoppageNonreportable_ManageAny_ApplicationFunction)>
<ClassPermissionToken(PermissionCodeEnum.ActivityQuestions_ManageAny_ApplicationFunction)>
Public Class JobActivity
  Inherits Activity
  Implements OfflineSyncLog.IOfflineSynchronisable

#Region "Constants"

  ''' <summary>
  ''' Table name used by the load builder, by the offline sync table name, by the gateway queue
  ''' entries and by the UPDATE in SaveDeleted, so all four stay aligned through this one constant.
  ''' </summary>
  Public Const JOB_ACTIVITY_DATABASE_TABLE As String = "JobActivity"
  Public Const JOB_ACTIVITY_PREDECESSOR_DATABASE_TABLE As String = "JobActivityPredecessor"
  Public Const JOB_ACTIVITY_QUESTION_ANSWER_DATABASE_TABLE As String = "JobActivityQuestionAnswer"

#End Region

#Region "Descriptors"

  ''' <summary>
  ''' Descriptors built from lambdas bind to the named properties, and OnPropertyChanged uses them
  ''' to raise change notifications for those properties.
  ''' </summary>
  Public Shared ReadOnly StoppageDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobActivity, StoppageTypeEnum)(Function(x) x.Stoppage)

  Public Shared ReadOnly JobDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobActivity, Job)(Function(x) x.Job)
  Public Shared ReadOnly StoppageReasonDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobActivity, String)(Function(ja) ja.StoppageReason)
  Public Shared ReadOnly AffectedByNotAcceptedVariationDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobActivity, Boolean)(Function(x) x.AffectedByNotAcceptedVariation)
  Public Shared ReadOnly AffectedByVariationDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobActivity, Boolean)(Function(x) x.AffectedByVariation)
  Public Shared ReadOnly AffectedByAcceptedVariationDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobActivity, Boolean)(Function(x) x.AffectedByAcceptedVariation)
  Public Shared ReadOnly JobContractNoDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobActivity, String)(Function(x) x.JobContractNo)
  Public Shared ReadOnly JobClientNameDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobActivity, String)(Function(x) x.JobClientName)
  Public Shared ReadOnly PreferredProgressStatusFlagDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobActivity, Job.TimelineProgressStatusEnum?)(Function(ja) ja.JobPreferredProgressStatusFlag)
  Public Shared ReadOnly JobPreferredProgressStatusValueDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobActivity, Integer?)(Function(ja) ja.JobPreferredProgressStatusValue)
  Public Shared ReadOnly HasLinkedDefectActivityDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobActivity, Boolean)(Function(x) x.HasLinkedDefectActivity)
  Public Shared ReadOnly DatabuildOrdersDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobActivity, IEnumerable(Of JobDatabuildOrder))(Function(ja) ja.DatabuildOrders)
  Public Shared ReadOnly HasDatabuildOrdersDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobActivity, Boolean)(Function(ja) ja.HasDatabuildOrders)
  Public Shared ReadOnly OrdersDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobActivity, IEnumerable(Of JobOrder))(Function(ja) ja.Orders)
  Public Shared ReadOnly HasOrdersDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobActivity, Boolean)(Function(ja) ja.HasOrders)
  Public Shared ReadOnly HasOrdersWithDocumentsDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobActivity, Boolean)(Function(ja) ja.HasOrdersWithDocuments)

  ''' <summary>
  ''' Has no matching property; GetSaveBuilder fills it only on insert, from GetJobActivityType, so
  ''' subclasses record their kind in the same table.
  ''' </summary>
  Public Shared ReadOnly JobActivityTypeDescriptor As New BusinessEntityPropertyDescriptor("JobActivityType", SqlDbType.Int)
  ''' <summary>
  ''' Maps the predecessor's workflow reference to the JobID column;
  ''' GetPredecessorWorkflowColumnDescriptor hands it to the inherited predecessor handling.
  ''' </summary>
  Public Shared ReadOnly Predecessor_WorkflowIDDescriptor As New BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier) With {.DatabaseColumnName = "JobID"}
#End Region

#Region "Class Declarations"


  ''' <summary>
  ''' Result of GetDatabuildOrderState: no relevant orders, all relevant orders from equivalent
  ''' providers, or providers that differ.
  ''' </summary>
  Public Enum DatabuildOrderStateEnum
    None
    FromSingleServiceProvider
    FromManyServiceServiceProviders
  End Enum

  ''' <summary>
  ''' Stored as an integer column; with implicit numbering NotStoppage is 0, NonReportableStoppage
  ''' 1, ClaimableStoppageIncEot 2 and ClaimableStoppageNotIncEot 3, and IsStoppage relies on
  ''' NotStoppage being 0.
  ''' </summary>
  Public Enum StoppageTypeEnum
    NotStoppage

    <Description("Non-Reportable")>
    NonReportableStoppage

    <Description("Claimable using Contract Incl. EOT Days")>
    ClaimableStoppageIncEot

    <Description("Claimable not using Contract Incl. EOT Days")>
    ClaimableStoppageNotIncEot
  End Enum

  ''' <summary>
  ''' Written to the JobActivityType column on insert; the gateway queue steps in GetSaveBuilder
  ''' fire only for the JobActivity value, not for defect or variation kinds.
  ''' </summary>
  Public Enum JobActivityTypeEnum
    DefectActivity = 1
    JobActivity = 2
    JobVariationActivity = 3
  End Enum

  Public Enum WorkReleaseNotificationOptionEnum
    <Description("Email Work Release")>
    EmailWorkRelease

    <Description("Email Linked Work Release")>
    EmailLinkedWorkRelease

    <Description("SMS Work Release")>
    SMSWorkRelease

    <Description("SMS Linked Work Release")>
    SMSLinkedWorkRelease

    <Description("SMS & Email Work Release")>
    SMSAndEmailWorkRelease

    <Description("SMS & Email Linked Work Release")>
    SMSAndEmailLinkedWorkRelease
  End Enum

#End Region

#Region "Member Variables"

  ''' <summary>
  ''' Backing field for Stoppage; starts as NotStoppage, because that is the enum's zero value.
  ''' </summary>
  Private m_Stoppage As StoppageTypeEnum
  ''' <summary>
  ''' Defect activities that point at this activity; AddDefectActivityLink and
  ''' RemoveDefectActivityLink keep it in step with each defect's LinkedJobActivity.
  ''' </summary>
  Private m_LinkedDefectActivities As New List(Of DefectActivity)

#End Region

#Region "Properties"

  <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
  Public Property Stoppage As StoppageTypeEnum
    <DebuggerStepThrough>
    Get
      Return m_Stoppage
    End Get
    Set(ByVal value As StoppageTypeEnum)
      ' Assigning the current value is a no-op, so it never throws, even on a loaded activity.
      If value <> Me.m_Stoppage Then
        ' Any real change is refused once the activity is no longer in the Created state, so the
        ' classification can only be chosen before the first save.
        If Me.PersistenceState <> IPersistenceState.PersistenceStateEnum.Created Then Throw New InvalidOperationException("Can only set a JobActivity's Stoppage flag when the PersistanceState = Created.")
        OnPropertyChanging()
        m_Stoppage = value
        OnPropertyChanged(StoppageDescriptor)
      End If
    End Set
  End Property

  ''' <summary>
  ''' Returns the live list, not a copy; callers that add or remove directly bypass the back-link
  ''' update done by AddDefectActivityLink and RemoveDefectActivityLink.
  ''' </summary>
  Public ReadOnly Property LinkedDefectActivities As List(Of DefectActivity)
    Get
      Return m_LinkedDefectActivities
    End Get
  End Property

#End Region

#Region "Relationship Properties"

  ''' <summary>
  ''' The Workflow containing this Activity.
  ''' </summary>
  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="JobId")>
  Public Overridable Property Job As Job
    <DebuggerStepThrough>
    Get
      ' DirectCast throws InvalidCastException if the inherited Workflow holds something other
      ' than a Job, and gives Nothing when there is no workflow.
      Return DirectCast(Me.Workflow, Job)
    End Get
    Set(ByVal value As Job)
      If value IsNot Me.Job Then
        ' Reassigning the job is allowed only before the first save, or while the entity is
        ' reloading, so a reload can reattach a loaded activity to its job.
        If Me.PersistenceState <> IPersistenceState.PersistenceStateEnum.Created And Not Me.IsReloading Then Throw New InvalidOperationException("Can only set the " & JobDescriptor.Name & " property when the PersistanceState = Created or IsReloading = True.")
        OnPropertyChanging()
        Me.Workflow = value
        ' The two follow-up notifications tell listeners that JobContractNo and JobClientName,
        ' which are read through Job, have changed as well.
        OnPropertyChanged(JobDescriptor, PropertyChangeBehaviourEnum.Multiple)
        OnPropertyChanged(JobContractNoDescriptor)
        OnPropertyChanged(JobClientNameDescriptor)
      End If
    End Set
  End Property

#End Region

#Region "Calculated Properties"

#Region "Message"

  ''' <summary>
  ''' Delegates to the job, so a NullReferenceException follows if the activity has no job.
  ''' </summary>
  Public Overrides ReadOnly Property MessageContainerShortDescription As String
    Get
      Return Job.MessageContainerShortDescription
    End Get
  End Property

  Public Overrides ReadOnly Property MessageReferenceTable As String
    Get
      Return "JobActivityMessage"
    End Get
  End Property

  Public Overrides ReadOnly Property IsMessageContainerActive As Boolean
    Get
      ' Active only when both the inherited flag and the job's flag are true; the job must be set.
      Return MyBase.IsMessageContainerActive And Job.IsMessageContainerActive
    End Get
  End Property

#End Region

#Region "Document"

  Public Overrides Function GetDocumentDirectory() As String
    Return Job.GetDocumentDirectory
  End Function

#End Region

  ''' <summary>
  ''' Returns the same table constant as DatabaseTableName, so offline sync log entries name the
  ''' table the row is saved in.
  ''' </summary>
  Public ReadOnly Property OfflineSyncTableName As String Implements OfflineSyncLog.IOfflineSynchronisable.OfflineSyncTableName
    Get
      Return JOB_ACTIVITY_DATABASE_TABLE
    End Get
  End Property

  ''' <summary>
  ''' Both claimable kinds get the "[Claimed] " prefix and the non-reportable kind gets
  ''' "[Non-Reportable] "; NotStoppage shows the inherited description unchanged.
  ''' </summary>
  Public Overrides ReadOnly Property Description As String
    Get
      If Stoppage = StoppageTypeEnum.ClaimableStoppageIncEot Or Stoppage = StoppageTypeEnum.ClaimableStoppageNotIncEot Then
        Return "[Claimed] " & MyBase.Description
      ElseIf Stoppage = StoppageTypeEnum.NonReportableStoppage Then
        Return "[Non-Reportable] " & MyBase.Description
      Else
        Return MyBase.Description
      End If

    End Get
  End Property

  <BusinessEntityPropertyDescriptor>
  Public ReadOnly Property StoppageReason As String
    Get
      ' The stoppage reason is the service's description; it throws if Service is Nothing.
      Return Service.Description
    End Get
  End Property

  <BusinessEntityPropertyDescriptor>
  Public ReadOnly Property AffectedByNotAcceptedVariation As Boolean
    Get
      ' A variation counts only if its workflow is active, it lists this activity, and its
      ' approval state's Integer2 is 0; a missing Integer2 also reads as 0, so unset approvals
      ' count as not accepted.
      Return Job.Variations.Any(Function(v) v.ActiveWorkflow And v.AffectedActivities.Contains(Me) And v.ApprovalState.Integer2.GetValueOrDefault = 0)
    End Get
  End Property

  <BusinessEntityPropertyDescriptor>
  Public ReadOnly Property AffectedByVariation As Boolean
    Get
      ' Same test without the approval condition, so it is true whenever either the accepted or
      ' the not-accepted variant would be true, or when Integer2 holds some other value.
      Return Job.Variations.Any(Function(v) v.ActiveWorkflow And v.AffectedActivities.Contains(Me))
    End Get
  End Property

  <BusinessEntityPropertyDescriptor>
  Public ReadOnly Property AffectedByAcceptedVariation As Boolean
    Get
      ' Accepted means Integer2 equals 1; any other non-zero value satisfies neither this nor the
      ' not-accepted check.
      Return Job.Variations.Any(Function(v) v.ActiveWorkflow And v.AffectedActivities.Contains(Me) And v.ApprovalState.Integer2.GetValueOrDefault = 1)
    End Get
  End Property

  <BusinessEntityPropertyDescriptor>
  Public ReadOnly Property JobContractNo As String
    <DebuggerStepThrough>
    Get
      ' Falls back to an empty string when there is no job, so grid columns bound to this never
      ' see Nothing.
      If Me.Job IsNot Nothing Then Return Me.Job.ContractNo
      Return String.Empty
    End Get
  End Property

  Public ReadOnly Property JobAddressGoogleMapsUrl As String
    <DebuggerStepThrough>
    Get
      If Me.Job IsNot Nothing Then Return Me.Job.AddressGoogleMapsUrl
      Return String.Empty
    End Get
  End Property

  Public ReadOnly Property JobSingleLineAddress As String
    <DebuggerStepThrough>
    Get
      If Me.Job IsNot Nothing Then Return Me.Job.SingleLineAddress
      ' Unlike the neighbouring job fields, this one returns Nothing rather than an empty string
      ' when there is no job.
      Return Nothing
    End Get
  End Property


  <BusinessEntityPropertyDescriptor>
  Public ReadOnly Property JobClientName As String
    <DebuggerStepThrough>
    Get
      If Me.Job IsNot Nothing Then Return Me.Job.ClientName
      Return String.Empty
    End Get
  End Property

  <BusinessEntityPropertyDescriptor>
  Public ReadOnly Property JobPreferredProgressStatusFlag As Job.TimelineProgressStatusEnum?
    Get
      ' Without a job the result is NotApplicable rather than Nothing, so the nullable value is
      ' null only if the job's own flag is null.
      Return If(Job Is Nothing, Job.TimelineProgressStatusEnum.NotApplicable, Job.PreferredProgressStatusFlag)
    End Get
  End Property

  <BusinessEntityPropertyDescriptor>
  Public ReadOnly Property JobPreferredProgressStatusValue As Integer?
    Get
      ' Nothing when there is no job; otherwise the job's ProgressStatusValue.
      If Job IsNot Nothing Then Return Job.ProgressStatusValue
      Return Nothing
    End Get
  End Property

  ''' <summary>
  ''' Indicates if this Activity is has one or more <see cref="DefectActivity">DefectActivities</see> linking to it.
  ''' </summary>
  <BusinessEntityPropertyDescriptor>
  Public ReadOnly Property HasLinkedDefectActivity As Boolean
    Get
      ' True as soon as one defect is in LinkedDefectActivities; GetHasLinkedActivityTooltip
      ' relies on this to avoid aggregating an empty sequence.
      Return Me.LinkedDefectActivities.Any
    End Get
  End Property


  ''' <summary>
  ''' Returns the Job's Databuild Orders that are relevant to this Activity's
  ''' Service Type.
  ''' </summary>
  <BusinessEntityPropertyDescriptor>
  Public Overridable ReadOnly Property DatabuildOrders As IEnumerable(Of JobDatabuildOrder)
    Get
      ' Throws rather than returning an empty sequence, so every caller (HasDatabuildOrders,
      ' GetDatabuildOrderState, the tooltip and OnPropertyChanged) needs a job or its own guard.
      If Me.Job Is Nothing Then Throw New InvalidOperationException("Cannot access an Activity's Databuild Orders while the Activity has no containing Job.")
      ' When Service or its Type is Nothing the predicate is false for every order, so the result
      ' is empty instead of an exception; otherwise orders are matched by the service type's
      ' primary key.
      Return Job.DatabuildOrders.Where(Function(dbo) Me.Service IsNot Nothing AndAlso Me.Service.Type IsNot Nothing AndAlso dbo.ServiceType.PrimaryKey = Me.Service.Type.PrimaryKey)
    End Get
  End Property

  ''' <summary>
  ''' Indicates if this Activity has any fully working <see cref="JobDatabuildOrder">JobDatabuildOrders</see>, and whether they're all from the same <see cref="ServiceProvider">Service Provider</see>.
  ''' </summary>
  Public Function GetDatabuildOrderState() As DatabuildOrderStateEnum
    ' Materialised once so the emptiness check, First and All all work on the same snapshot of the
    ' filtered query.
    Dim lDatabuildOrders = Me.DatabuildOrders.ToList
    If lDatabuildOrders.IsNullOrEmpty Then Return DatabuildOrderStateEnum.None
    ' Each order is compared with the first one's provider by Equivalent; for example, providers
    ' A, A, B give FromManyServiceServiceProviders, while A, A, A give FromSingleServiceProvider.
    If lDatabuildOrders.All(Function(x) lDatabuildOrders.First.ServiceProvider.Equivalent(x.ServiceProvider)) Then
      Return DatabuildOrderStateEnum.FromSingleServiceProvider
    Else
      Return DatabuildOrderStateEnum.FromManyServiceServiceProviders
    End If
  End Function

  ''' <summary>
  ''' Indicates if this <see cref="Activity"/> has one or more <see cref="JobDatabuildOrder">DatabuildOrders</see>.
  ''' </summary>
  <BusinessEntityPropertyDescriptor>
  Public ReadOnly Property HasDatabuildOrders As Boolean
    Get
      Return Me.DatabuildOrders.Any
    End Get
  End Property

  ''' <summary>
  ''' Returns the Job's Orders that are relevant to this Activity's Service Type.
  ''' </summary>
  <BusinessEntityPropertyDescriptor>
  Public Overridable ReadOnly Property Orders As IEnumerable(Of JobOrder)
    Get
      If Me.Job Is Nothing Then Throw New InvalidOperationException("Cannot access an Activity's Orders while the Activity has no containing Job.")
      ' Same filtering as DatabuildOrders, but compares the order's ServiceTypeID with the service
      ' type's primary key; a missing Service or Type yields no orders.
      Return Job.Orders.Where(Function(o) Me.Service IsNot Nothing AndAlso Me.Service.Type IsNot Nothing AndAlso o.ServiceTypeID = Me.Service.Type.PrimaryKey)
    End Get
  End Property

  ''' <summary>
  ''' Indicated if this <see cref="Activity"/> has any <see cref="JobOrder">Orders</see>.
  ''' </summary>
  <BusinessEntityPropertyDescriptor>
  Public ReadOnly Property HasOrders As Boolean
    Get
      Return Me.Orders.Any
    End Get
  End Property


  ''' <summary>
  ''' Indicated if this <see cref="Activity"/> has any <see cref="JobOrder">Orders</see> with associated <see cref="Document">Documents</see>.
  ''' </summary>
  <BusinessEntityPropertyDescriptor>
  Public ReadOnly Property HasOrdersWithDocuments As Boolean
    Get
      ' Stops at the first order with documents, so later orders are not inspected.
      For Each lOrder In Orders
        If lOrder.HasDocuments Then Return True
      Next
      Return False
    End Get
  End Property

  Public Function GetAffectedByVariationTooltip() As String
    ' The guard is needed because Aggregate without a seed throws on an empty sequence; the filter
    ' below uses the same predicate as AffectedByVariation, so past this point it has at least one
    ' item.
    If Not AffectedByVariation Then Return String.Empty
    ' Each variation becomes a new line, a tab and "[number: reference]", and the pieces are
    ' concatenated after the "Affected By:" heading.
    Return "Affected By:" & Job.Variations.Where(Function(v) v.ActiveWorkflow And v.AffectedActivities.Contains(Me)).Select(Function(v) vbCrLf & vbTab & "[" & v.VariationNumber & ": " & v.Reference & "]").Aggregate(Function(agg, inc) agg & inc)
  End Function
  Public Function GetHasLinkedActivityTooltip() As String
    ' Same guard as the variation tooltip, so the Aggregate below always receives at least one
    ' defect.
    If Not HasLinkedDefectActivity Then Return String.Empty
    ' Lists each linked defect as "[Defect sequence: description]", with the description passed
    ' through LeftWithElispis(50).
    Return "Affected By:" & Me.LinkedDefectActivities.Select(Function(d) vbCrLf & vbTab & $"[Defect {d.Sequence}: {d.DefectDescription.LeftWithElispis(50)}]").Aggregate(Function(agg, inc) agg & inc)
  End Function

  Public Function GetDatabuildOrdersToolTip() As String
    ' Returns Nothing, not an empty string, when there are no relevant orders; DatabuildOrders
    ' still throws if the activity has no job.
    If Not Me.DatabuildOrders.Any Then Return Nothing
    ' Providers are de-duplicated by data key; for example, three orders from two providers give
    ' "This Activity has 3 Databuild Orders(s) from 2 Service Providers.", and each part re-runs
    ' the DatabuildOrders query.
    Return $"This Activity has {Me.DatabuildOrders.Count:N0} Databuild Orders(s) from {Me.DatabuildOrders.Select(Function(x) x.ServiceProvider).Distinct(IDataKeySupport.GetComparerByDataKey()).Count:N0} Service Providers."
  End Function
#End Region

#Region "Validation Methods"

  Public Overrides Function SupportsEmailingServiceProvider() As Boolean
    Return True
  End Function

#End Region

#Region "Methods"

  Public Function IsStoppage() As Boolean
    ' Relies on the implicit conversion from the enum to Boolean: NotStoppage (0) gives False and
    ' every other stoppage kind gives True.
    Return Me.Stoppage
  End Function

  Public Overrides Sub RemoveAllActivityLinks()
    MyBase.RemoveAllActivityLinks()
    ' The list is copied first because RemoveDefectActivityLink removes from
    ' LinkedDefectActivities, and changing a List while enumerating it throws.
    Me.LinkedDefectActivities.ToList.ForEach(Sub(d) Me.RemoveDefectActivityLink(d))
  End Sub


  Public Sub AddDefectActivityLink(ByVal defectActivity As DefectActivity)
    ' List.Add does no duplicate check, so linking the same defect twice lists it twice.
    LinkedDefectActivities.Add(defectActivity)
    ' LinkJobActivity is called only when the defect does not already point here, so the link is
    ' set from both sides without repeating a call the defect side has already made.
    If Not defectActivity.LinkedJobActivity Is Me Then defectActivity.LinkJobActivity(Me)
  End Sub
  Public Sub RemoveDefectActivityLink(ByVal defectActivity As DefectActivity)
    ' Remove takes out only the first occurrence and does nothing if the defect is absent.
    LinkedDefectActivities.Remove(defectActivity)
    ' The defect's link is cleared only if it still points at this activity, so a defect already
    ' relinked elsewhere keeps its new link.
    If defectActivity.LinkedJobActivity Is Me Then defectActivity.LinkJobActivity(Nothing)
  End Sub

  Public Overrides Function GetCalculatableWorkflowStatus() As WorkflowStatus
    ' Null-conditional access returns Nothing when the activity has no service.
    Return Service?.WorkflowStatus
  End Function

  Public Overrides Sub PopulateBaselineActivity(ByVal baselineActivity As BaselineActivity)
    ' The base population runs before the type check, so an argument of the wrong type is partly
    ' filled before the exception is thrown.
    MyBase.PopulateBaselineActivity(baselineActivity)
    ' Only JobActivityBaselineActivity has a Stoppage to receive; GetNewBaselineActivityInstance
    ' returns that type, so baselines created through it pass this check.
    If Not TypeOf baselineActivity Is JobActivityBaselineActivity Then
      Throw New ArgumentException("Parameter must be, or inherit, from type ""JobActivityBaselineActivity""", NameOf(baselineActivity))
    End If
    DirectCast(baselineActivity, JobActivityBaselineActivity).Stoppage = Stoppage
  End Sub

  Public Sub InitializeLinkedDefectActivities()
    ' Matches defects on the job whose LinkedJobActivityIDOnLoad equals this key; Object.Equals
    ' treats two Nothing values as equal and needs no null check, but Job must be set.
    Dim lLinkedDefects = Me.Job.DefectActivities.Where(Function(x) Object.Equals(x.LinkedJobActivityIDOnLoad, Me.PrimaryKey)).ToList
    ' Each match goes through AddDefectActivityLink, so calling this twice adds every defect a
    ' second time.
    lLinkedDefects.ForEach(Sub(d) Me.AddDefectActivityLink(d))

  End Sub

#End Region

#Region "Shared Methods"

  Public Shared Sub ResetBaselineOfUncompleteActivities(activities As IEnumerable(Of JobActivity))
    ' Copies the current duration and offset into the baseline for every activity that is not
    ' complete; completed activities keep their baseline.
    activities.Where(Function(a) Not a.IsComplete).ToList.ForEach(Sub(a) a.ResetBaseline())
    ' Afterwards each distinct JobActivity successor of the given activities raises a
    ' WorkDaysAheadOfBaseline change once, so grid columns recalculate against the new baselines.
    activities.SelectMany(Function(x) x.GetAllSuccessors).OfType(Of JobActivity).Distinct.ToList.ForEach(Sub(a) a.UpdateAheadBehindForGui())
  End Sub

#End Region

#Region "Overridable Methods"

  Public Overrides Function GetRelevantQuestions() As List(Of QuestionAnswer)
    ' Keeps the inherited answers whose question applies to the job's region; this needs a job.
    Return MyBase.QuestionAnswers.Where(Function(qa) qa.Question.IsQuestionRelevantToRegion(Me.Job.Region)).ToList
  End Function

  ''' <summary>
  ''' Copies the changed date on sourceActivity to matching activities on the other jobs in jobs,
  ''' and returns the activities it changed so the caller can save them.
  ''' </summary>
  Public Shared Function PropagateMasterSubPropertyChange(ByVal sourceActivity As JobActivity, ByVal jobs As IEnumerable(Of Job), ByVal propertyname As String) As IEnumerable(Of JobActivity)

    ' Candidate selection and filtering happen in GetMasterSubPropagatableJobActivities; ToList
    ' fixes the set before any target is changed, because the filters test the same dates being
    ' written.
    Dim lJobActivitiesToBeChanged As List(Of JobActivity) = JobActivity.GetMasterSubPropagatableJobActivities(sourceActivity, jobs, propertyname).ToList
    ' Also covers property names other than the four dates, because the helper returns an empty
    ' sequence for them.
    If Not lJobActivitiesToBeChanged.Any Then Return Enumerable.Empty(Of JobActivity)()

    Select Case propertyname
      Case Activity.BookedStartDateDescriptor.Name
        lJobActivitiesToBeChanged.ForEach(Sub(_Act)
                                            ' A booked source copies its booked start date, and an
                                            ' unbooked source clears it on each target.
                                            If sourceActivity.IsBooked Then
                                              _Act.BookedStartDate = sourceActivity.BookedStartDate
                                            Else
                                              _Act.ClearBookedStartDate()
                                            End If
                                          End Sub)
      Case Activity.StartDateDescriptor.Name
        lJobActivitiesToBeChanged.ForEach(Sub(_Act)
                                            ' Start date follows the same pattern: the source's
                                            ' date is copied if it has started and cleared
                                            ' otherwise.
                                            If sourceActivity.HasStarted Then
                                              _Act.StartDate = sourceActivity.StartDate
                                            Else
                                              _Act.ClearStartDate()
                                            End If
                                          End Sub)
      Case Activity.BookedCompletionDateDescriptor.Name
        lJobActivitiesToBeChanged.ForEach(Sub(_Act)
                                            ' Booked completion is tested by HasValue-style
                                            ' Nothing comparison, because it is nullable, not by a
                                            ' flag.
                                            If sourceActivity.BookedCompletionDate IsNot Nothing Then
                                              _Act.BookedCompletionDate = sourceActivity.BookedCompletionDate
                                            Else
                                              _Act.ClearBookedCompletionDate()
                                            End If
                                          End Sub)
      Case Activity.CompletionDateDescriptor.Name
        lJobActivitiesToBeChanged.ForEach(Sub(_Act)
                                            ' NotApplicable is copied before the completion date
                                            ' is set or cleared, so the targets take the source's
                                            ' not-applicable flag along with the completion.
                                            _Act.NotApplicable = sourceActivity.NotApplicable
                                            If sourceActivity.IsComplete Then
                                              _Act.CompletionDate = sourceActivity.CompletionDate
                                            Else
                                              _Act.ClearCompletionDate()
                                            End If
                                          End Sub)
    End Select
    ' Returns the same list objects that were changed, and an empty sequence when there was
    ' nothing to change.
    Return lJobActivitiesToBeChanged
  End Function

  ''' <summary>
  ''' Gets Job Activities from other related Jobs that are available for propagation.
  ''' </summary>
  Private Shared Function GetMasterSubPropagatableJobActivities(activity As JobActivity, jobs As IEnumerable(Of Job), propertyname As String) As IEnumerable(Of JobActivity)
    ' Propagation applies only when the source is bulk-changeable and sits on a job that is a
    ' master or a sub job; otherwise the final line returns an empty sequence.
    If activity.MasterSubBulkChangeable And activity.Job IsNot Nothing Then
      If activity.Job.IsSubJob OrElse activity.Job.IsMasterJob Then
        Dim lPropertyDescriptor As BusinessEntityPropertyDescriptor
        Dim lJobActivitiesToBeChanged As IEnumerable(Of JobActivity)
        ' Maps the name to the descriptor object so the filters below can compare by reference;
        ' unknown names return an empty sequence at once.
        Select Case propertyname
          Case Activity.BookedStartDateDescriptor.Name
            lPropertyDescriptor = Activity.BookedStartDateDescriptor
          Case Activity.StartDateDescriptor.Name
            lPropertyDescriptor = Activity.StartDateDescriptor
          Case Activity.BookedCompletionDateDescriptor.Name
            lPropertyDescriptor = Activity.BookedCompletionDateDescriptor
          Case Activity.CompletionDateDescriptor.Name
            lPropertyDescriptor = Activity.CompletionDateDescriptor
          Case Else
            Return Enumerable.Empty(Of JobActivity)()
        End Select

        ' Collects bulk-changeable activities with an equivalent service from every other job,
        ' then keeps a job's match only when that job has exactly one; a job with two matching
        ' activities is skipped, because the target would be ambiguous.
        lJobActivitiesToBeChanged = jobs.Except({activity.Job}).SelectMany(Function(j) j.Activities).
                                         Where(Function(a) a.Service.Equivalent(activity.Service) And a.MasterSubBulkChangeable).
                                         GroupBy(Function(j) j.Job).
                                         Where(Function(j) j.Count = 1).
                                         SelectMany(Function(j) j)


        ' Booked start never changes completed targets; when the source is unbooked, only booked
        ' targets remain, since those are the ones needing a clear.
        If lPropertyDescriptor Is Activity.BookedStartDateDescriptor Then
          lJobActivitiesToBeChanged = lJobActivitiesToBeChanged.Where(Function(a) Not a.IsComplete)
          If Not activity.IsBooked Then lJobActivitiesToBeChanged = lJobActivitiesToBeChanged.Where(Function(a) a.IsBooked)
        ElseIf lPropertyDescriptor Is Activity.StartDateDescriptor Then
          ' Only incomplete targets whose started state differs from the source's are taken, so a
          ' target that has started on another date is left alone.
          lJobActivitiesToBeChanged = lJobActivitiesToBeChanged.Where(Function(a) Not a.IsComplete And a.HasStarted <> activity.HasStarted)
        ElseIf lPropertyDescriptor Is Activity.BookedCompletionDateDescriptor Then
          lJobActivitiesToBeChanged = lJobActivitiesToBeChanged.Where(Function(a) Not a.IsComplete)
          ' Clearing a booked completion only touches targets that have one, and completed targets
          ' are never changed.
          If Not activity.BookedCompletionDate.HasValue Then lJobActivitiesToBeChanged = lJobActivitiesToBeChanged.Where(Function(a) a.BookedCompletionDate.HasValue)
        ElseIf lPropertyDescriptor Is Activity.CompletionDateDescriptor Then
          ' Completion propagates only to targets whose completion state differs; for example, a
          ' completed source reaches incomplete targets, and completed targets keep their own
          ' dates.
          lJobActivitiesToBeChanged = lJobActivitiesToBeChanged.Where(Function(a) a.IsComplete <> activity.IsComplete)
        End If
        ' The query is still deferred here; the caller's ToList runs it.
        Return lJobActivitiesToBeChanged
      End If
    End If
    Return Enumerable.Empty(Of JobActivity)()
  End Function

  Public Function HasCrossJobLinks() As Boolean
    ' True if any predecessor or successor link goes across workflows; because it uses Or, both
    ' sides are always evaluated.
    Return Me.Predecessors.Any(Function(p) p.DoesLinkGoAcrossWorkflows) Or Me.Successors.Any(Function(s) s.DoesLinkGoAcrossWorkflows)
  End Function

  Public Overrides Function GetNewQuestionAnswer(ByVal questionToAnswer As ServiceQuestion) As QuestionAnswer
    ' Each new answer is a JobActivityQuestionAnswer tied to this activity, so answers go to the
    ' JobActivity question answer table.
    Return New JobActivityQuestionAnswer(Me, questionToAnswer, True)
  End Function

  Public Overrides Function GetNewBaselineActivityInstance() As BaselineActivity
    Return New JobActivityBaselineActivity
  End Function

#End Region

#Region "Virtual Methods"

  ''' <summary>
  ''' Subclasses override this to store a different JobActivityTypeEnum value on insert and to
  ''' switch off the gateway queue steps in GetSaveBuilder.
  ''' </summary>
  Protected Overridable Function GetJobActivityType() As JobActivityTypeEnum
    Return JobActivityTypeEnum.JobActivity
  End Function

#End Region

#Region "Overridden Methods"

  Protected Overrides Sub OnPropertyChanged(propertyDescriptor As BusinessEntityPropertyDescriptor, Optional behaviour As PropertyChangeBehaviourEnum = PropertyChangeBehaviourEnum.None)
    MyBase.OnPropertyChanged(propertyDescriptor, behaviour)
    ' Auto-approval of payment runs only on completion date changes, and only after the base class
    ' has handled the notification.
    If propertyDescriptor Is CompletionDateDescriptor Then
      ' When the option is on and the activity is now complete with a job, every relevant
      ' databuild order not yet marked OkToPay is marked; ToList fixes that set before the flags
      ' change, and un-completing does not reset them.
      If JobDatabuildOrder.Options.ShouldAutoOkToPayOnActivityCompletion And Me.IsComplete And Me.Job IsNot Nothing Then Me.DatabuildOrders.Where(Function(dbo) Not dbo.OkToPay).ToList.ForEach(Sub(dbo) dbo.OkToPay = True)
    End If
  End Sub

  Private Sub ResetBaseline()
    ' Used only by ResetBaselineOfUncompleteActivities; the GetSaveBuilder post-save step copies
    ' the same pair.
    Me.BaselineDuration = Me.Duration
    Me.BaselineOffset = Me.Offset
  End Sub

  Private Sub UpdateAheadBehindForGui()
    ' Raises a change for WorkDaysAheadOfBaseline so bound views re-read it; no value is stored
    ' here.
    OnPropertyChanged(WorkDaysAheadOfBaselineDescriptor)
  End Sub

  Protected Overrides Sub CopyCarbonCopyProperties(ByVal destActivity As Activity)

    MyBase.CopyCarbonCopyProperties(destActivity)

    ' DirectCast throws InvalidCastException if the destination is not a JobActivity.
    Dim lJobActivity As JobActivity = DirectCast(destActivity, JobActivity)

  End Sub

  Protected Overrides Function GetNewCarbonCopyActivity() As Activity

    ' Returns a plain JobActivity, so a subclass that does not override this gets a JobActivity as
    ' its carbon copy.
    Return New JobActivity

  End Function

  Protected Overrides Function IsCarbonCopyable() As Boolean

    Return True

  End Function

  Protected Overrides ReadOnly Property DatabaseTableName As String
    Get
      Return JOB_ACTIVITY_DATABASE_TABLE
    End Get
  End Property

  Public Overrides Function GetPredecessorDatabaseTableName() As String
    Return JOB_ACTIVITY_PREDECESSOR_DATABASE_TABLE
  End Function

  Public Overrides Function GetQuestionAnswerDatabaseTableName() As String
    Return JOB_ACTIVITY_QUESTION_ANSWER_DATABASE_TABLE
  End Function

  Public Overrides Function GetPredecessorWorkflowColumnDescriptor() As BusinessEntityPropertyDescriptor
    Return JobActivity.Predecessor_WorkflowIDDescriptor
  End Function

  Protected Overrides Function GetSaveBuilder() As SqlBuilder
    ' Builds on the inherited save builder and adds columns that depend on the persistence state.
    Dim lBuilder As SqlBuilder = MyBase.GetSaveBuilder()

    If Me.PersistenceState = IPersistenceState.PersistenceStateEnum.Created Then

      ' Job, stoppage and activity type are written only on insert; Job must be set here, or
      ' reading JobID throws.
      lBuilder.AddColumn(JobDescriptor, Job.JobID)
      lBuilder.AddColumn(StoppageDescriptor, Me.Stoppage)
      lBuilder.AddColumn(JobActivityTypeDescriptor, Me.GetJobActivityType)

      ' The post-save function receives the save's connection and transaction, so the sync log and
      ' queue rows below are written in that transaction.
      lBuilder.AddPostSaveFunction(Function(sqlConnection As SqlClient.SqlConnection, sqlTransaction As SqlClient.SqlTransaction) As Integer

                                     Dim lAffectedRows As Integer = 0

                                     ' After the first save, the baseline is set to the current
                                     ' offset and duration, so a new activity starts with no
                                     ' deviation from its baseline.
                                     Me.BaselineOffset = Me.Offset
                                     Me.BaselineDuration = Me.Duration

                                     lAffectedRows += OfflineSyncLog.Insert(Me, OfflineSyncLog.ActionEnum.Insert, sqlTransaction.Connection, sqlTransaction)

                                     ' Only an activity that is already complete when first saved,
                                     ' and only the plain JobActivity kind, is queued for the
                                     ' gateway as an insert.
                                     If Me.IsComplete AndAlso Me.GetJobActivityType = JobActivityTypeEnum.JobActivity Then
                                       GatewayQueue.InsertIntoQueue(Me.PrimaryKey, JOB_ACTIVITY_DATABASE_TABLE, GatewayQueue.QueryActionEnum.Insert, sqlTransaction)
                                     End If

                                     Return lAffectedRows


                                   End Function)


    End If
    If Me.PersistenceState = IPersistenceState.PersistenceStateEnum.Loaded Then
      ' For loaded activities the completion date column is always added; the gateway update is
      ' attached to that column rather than to the whole builder.
      Dim lColBuilder As SqlBuilder.SqlSaveBuilderColumn = lBuilder.AddColumn(CompletionDateDescriptor, Me.CompletionDate)
      ' Unlike the insert path, the update is queued only when the gateway synchronisation option
      ' is on, and again only for complete activities of the plain JobActivity kind.
      If OnSiteBusinessEntityBase.Options().SynchronisedWithBusinessCraftGateway AndAlso Me.IsComplete AndAlso Me.GetJobActivityType = JobActivityTypeEnum.JobActivity Then

        lColBuilder.AddPostSaveFunction(Function(sqlConn As SqlClient.SqlConnection, sqlTrans As SqlClient.SqlTransaction) As Integer
                                          GatewayQueue.InsertIntoQueue(Me.PrimaryKey, JOB_ACTIVITY_DATABASE_TABLE, GatewayQueue.QueryActionEnum.Update, sqlTrans)
                                          Return 0
                                        End Function)

      End If
    End If
    ' GetSelf returns the builder configured above to the caller.
    Return lBuilder.GetSelf

  End Function

  Protected Shared Function GetLoadBuilder(Of TActivity As JobActivity)(serviceDict As IDictionary(Of Guid, Service), serviceProviderDict As IDictionary(Of Guid, ServiceProvider), userDict As IDictionary(Of Guid, User)) As SqlLoadBuilderWithContext(Of TActivity)

    ' The base builder maps the common activity columns using the supplied service, provider and
    ' user lookups; this one then points it at the JobActivity table.
    Dim lBuilder As SqlLoadBuilderWithContext(Of TActivity) = Activity.GetLoadBuilder(Of TActivity)(serviceDict, serviceProviderDict, userDict)
    lBuilder.DatabaseTable = JOB_ACTIVITY_DATABASE_TABLE
    ' The stored integer is cast to StoppageTypeEnum and applied through the Stoppage setter,
    ' which throws for a non-zero value unless the entity is still in the Created state.
    lBuilder.AddColumn(Of Integer)(StoppageDescriptor, Sub(a As TActivity, valueFromDatabase As Integer) DirectCast(a, JobActivity).Stoppage = DirectCast(valueFromDatabase, StoppageTypeEnum))

    Return lBuilder
  End Function

  Protected Overrides Function SaveDependencies(sqlConn As SqlClient.SqlConnection, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
    Dim lAffectedRows As Integer = MyBase.SaveDependencies(sqlConn, sqlTrans)
    ' Each linked defect is saved with the same connection and transaction, and its affected row
    ' count is added to the total.
    If Me.LinkedDefectActivities.Any Then lAffectedRows += Me.LinkedDefectActivities.Sum(Function(x) x.SaveEntity(sqlConn, sqlTrans))
    Return lAffectedRows
  End Function

  Protected Overrides Function SaveDeleted(sqlConn As SqlClient.SqlConnection, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
    Dim lAffectedRows As Integer = 0

    ' Links are cleared in memory first, so defects held by the caller no longer point at the
    ' deleted activity.
    Me.LinkedDefectActivities.ForEach(Sub(x) x.LinkJobActivity(Nothing))

    Dim lSqlBuilder As New System.Text.StringBuilder(56)
    ' Placeholders are swapped for the table constant and the defect link column name, and the ID
    ' stays a SQL parameter; every row in the table that still references this activity has its
    ' link set to NULL.
    lSqlBuilder.Append("UPDATE dbo.<JobActivityTable> SET <LinkedActivityID> = NULL WHERE <LinkedActivityID> = @ID")
    lSqlBuilder.Replace("<JobActivityTable>", JOB_ACTIVITY_DATABASE_TABLE)
    lSqlBuilder.Replace("<LinkedActivityID>", DefectActivity.LinkedJobActivityDescriptor.DatabaseColumnName)
    ' The command joins the caller's transaction, so the link clearing commits or rolls back
    ' together with the delete.
    Using lSqlCommand As New SqlClient.SqlCommand(lSqlBuilder.ToString, sqlConn, sqlTrans)

      lSqlCommand.Parameters.AddWithValue("@ID", Me.PrimaryKey)
      lAffectedRows += lSqlCommand.ExecuteNonQuery

    End Using

    ' The base delete runs last, after no row references this activity any more.
    lAffectedRows += MyBase.SaveDeleted(sqlConn, sqlTrans)

    Return lAffectedRows
  End Function

#End Region

#Region "Shared Methods"

  ''' <summary>
  ''' Shadows rather than overrides, so which version runs depends on the type the call is made
  ''' through; the date, baseline, message and appointment descriptors are always reported as used.
  ''' </summary>
  Protected Shared Shadows Function IsPropertyUsedInClass(ByVal propertyDescriptor As BusinessEntityPropertyDescriptor, ByVal intent As BusinessEntityBase.IsPropertyUsedIntentEnum) As Boolean
    If propertyDescriptor Is Activity.BookedStartDateDescriptor Then
      Return True
    ElseIf propertyDescriptor Is Activity.StartDateDescriptor Then
      Return True
    ElseIf propertyDescriptor Is Activity.CompletionDateDescriptor Then
      Return True
    ElseIf propertyDescriptor Is Activity.BaselineDurationDescriptor Then
      Return True
    ElseIf propertyDescriptor Is Activity.BaselineOffsetDescriptor Then
      Return True
    ElseIf propertyDescriptor Is Activity.MessagesDescriptor Then
      Return True
    ElseIf propertyDescriptor Is Activity.BookedCompletionDateDescriptor Then
      Return True
    ElseIf propertyDescriptor Is Activity.LinkedAppointmentItemReferenceDescriptor Then
      Return True
    Else
      ' The extra descriptors count as used only when the grid column selector asks; any other
      ' intent skips to the Activity check.
      If intent = BusinessEntityBase.IsPropertyUsedIntentEnum.GridColumnSelector Then
        If propertyDescriptor Is Activity.ForecastedStartDateDescriptor OrElse
          propertyDescriptor Is Activity.ForecastedCompletionDateDescriptor OrElse
          propertyDescriptor Is Activity.LateCompletionDescriptor OrElse
          propertyDescriptor Is Activity.NotApplicableDescriptor OrElse
          propertyDescriptor Is Activity.ReforecastBaselinesDescriptor OrElse
          propertyDescriptor Is Activity.MasterSubBulkChangeableDescriptor OrElse
          propertyDescriptor Is Activity.IsContractTriggerDescriptor OrElse
          propertyDescriptor Is Activity.IsContractComparisonDescriptor OrElse
          propertyDescriptor Is Activity.ClientPortalProgressActivityDescriptor OrElse
          propertyDescriptor Is Activity.ClientPortalContractWeightDescriptor OrElse
          propertyDescriptor Is OnSiteBusinessEntityBaseWithSavePattern.CreatedByDescriptor OrElse
          propertyDescriptor Is OnSiteBusinessEntityBaseWithSavePattern.CreatedOnDescriptor Then Return True
      End If
    End If

    ' Anything not listed here is decided by the Activity version.
    Return Activity.IsPropertyUsedInClass(propertyDescriptor, intent)
  End Function

  Public Shared Shadows Function Options() As JobActivityOptions
    ' A Static local in a Shared function, so one JobActivityOptions instance is created on first
    ' call and returned from then on; its constructor is Protected Friend, so this is its normal
    ' source.
    Static lOptions As New JobActivityOptions
    Return lOptions
  End Function

#End Region

#Region "Permission Methods"

  ''' <summary>
  ''' Each request flag (Reading, Writing, Validation) is checked in turn, and the first rule that
  ''' fails returns False; the subtype checks follow at the end.
  ''' </summary>
  Protected Overrides Function IsPermissionRelevant(ByVal permissionAssister As PermissionAssister) As Boolean
    If Not MyBase.IsPermissionRelevant(permissionAssister) Then Return False

    If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Reading) Then
      ' For reading, each stoppage kind needs its own stoppage permission; for example, a
      ' non-reportable activity passes for the non-reportable code and fails for the claimable
      ' one.
      Select Case Me.Stoppage
        Case StoppageTypeEnum.ClaimableStoppageIncEot, StoppageTypeEnum.ClaimableStoppageNotIncEot
          If Not permissionAssister.PermissionIs(PermissionCodeEnum.ActivityStoppageClaimableUsingContract_ManageAny_ApplicationFunction) Then Return False
        Case StoppageTypeEnum.NonReportableStoppage
          If Not permissionAssister.PermissionIs(PermissionCodeEnum.ActivityStoppageNonreportable_ManageAny_ApplicationFunction) Then Return False
        Case StoppageTypeEnum.NotStoppage
          ' A non-stoppage activity is never relevant to either stoppage permission.
          If permissionAssister.PermissionIs(PermissionCodeEnum.ActivityStoppageClaimableUsingContract_ManageAny_ApplicationFunction) Or permissionAssister.PermissionIs(PermissionCodeEnum.ActivityStoppageNonreportable_ManageAny_ApplicationFunction) Then
            Return False
          Else
            'If any stoppage permission is given, then stoppage Job Activities should always be visible.
            ' (We do this to support the dynamic reclassification of Activities based on changes to 
            '  the underlying Activity Types.)
            If Me.GetType Is GetType(JobActivity) Then
              ' The plain JobActivity type needs the activity booking view permission to be read.
              If Not permissionAssister.PermissionIs(PermissionCodeEnum.ActivityBooking_ViewReadAny_ApplicationFunction) Then Return False
            Else
              ' Subclasses are the reverse: the booking view permission does not apply to them.
              If permissionAssister.PermissionIs(PermissionCodeEnum.ActivityBooking_ViewReadAny_ApplicationFunction) Then Return False
            End If
          End If

      End Select

    End If

    If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Writing) Then
      ' Writing the plain JobActivity type needs the activity questions permission; subclasses
      ' skip this check.
      If Not permissionAssister.PermissionIs(PermissionCodeEnum.ActivityQuestions_ManageAny_ApplicationFunction) And Me.GetType Is GetType(JobActivity) Then Return False
    End If

    If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Validation) Then
      ' The client portal progress flag can only be validated with the progress activity add
      ' permission.
      If permissionAssister.Name = ClientPortalProgressActivityDescriptor.Name AndAlso Not permissionAssister.PermissionIs(PermissionCodeEnum.WorkgroupClientPortal_ProgressActivityAdd_ApplicationFunction) Then Return False
      If permissionAssister.Name = CompletionDateDescriptor.Name Then
        Dim lPropertyPermissionAssister = DirectCast(permissionAssister, PropertyPermissionAssister)
        ' Completion date checks need the proposed value, so a request without one throws instead
        ' of returning a result.
        If Not lPropertyPermissionAssister.IsValueSet Then Throw New ArgumentNullException(NameOf(permissionAssister.Value), "When checking if you can set the Completion Date of an Activity the Value must be set to a date.")


        ' Completing a client portal progress activity today needs the same-day permission; the
        ' And and AndAlso chain is evaluated left to right.
        If Me.ClientPortalProgressActivity.HasValue And CDate(lPropertyPermissionAssister.Value).Date = Date.Today.Date AndAlso Not permissionAssister.PermissionIs(PermissionCodeEnum.WorkgroupClientPortal_ProgressActivityAddSameDay_ApplicationFunction) Then Return False
        ' When the same-day permission itself is asked, it applies only to client portal progress
        ' activities whose User is not the logged-in user.
        If permissionAssister.PermissionIs(PermissionCodeEnum.WorkgroupClientPortal_ProgressActivityAddSameDay_ApplicationFunction) Then
          If Not Me.ClientPortalProgressActivity.HasValue Then Return False
          If Me.User Is User.CurrentlyLoggedInUser Then Return False
        End If
      End If
      ' When the activity's User is the logged-in user (compared by reference), provider, booking,
      ' start and not-applicable properties fail validation.
      If Me.User Is User.CurrentlyLoggedInUser Then
        If permissionAssister.Name = ServiceProviderDescriptor.Name Then Return False
        If permissionAssister.Name = ServiceProviderNameDescriptor.Name Then Return False
        If permissionAssister.Name = BookedCompletionDateDescriptor.Name Then Return False
        If permissionAssister.Name = BookedStartDateDescriptor.Name Then Return False
        If permissionAssister.Name = StartDateDescriptor.Name Then Return False
        If permissionAssister.Name = NotApplicableDescriptor.Name Then Return False
      End If
    End If

    ' Non-defect activities go through the variation rules and defect activities through the
    ' defect rules, so each instance is checked by exactly one helper.
    If Not TypeOf Me Is DefectActivity Then
      If Not IsPermissionRelevant_JobVariationActivities(permissionAssister) Then Return False
    End If

    If TypeOf Me Is DefectActivity Then
      If Not IsPermissionRelevant_DefectActivities(permissionAssister) Then Return False
    End If

    Return True
  End Function

  ''' <summary>
  ''' Validation requests must carry a permission derived from one of the two variation codes; the
  ''' completion date rules then narrow each completion permission to the values it may set.
  ''' </summary>
  Private Function IsPermissionRelevant_JobVariationActivities(ByVal permissionAssister As PermissionAssister) As Boolean
    If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Validation) Then

      If Not permissionAssister.DoesPermissionInheritFrom(PermissionCodeEnum.JobVariationActivity_Manage_PascalCaseWithoutSpacesOrFill) And Not permissionAssister.DoesPermissionInheritFrom(PermissionCodeEnum.ApplicationFunction_CreateJobVariationActivity_PascalCaseWithoutSpacesOrFill) Then Return False
      If String.Equals(permissionAssister.Name, CompletionDateDescriptor.Name) Then
        Dim lPropertyPermissionAssister = DirectCast(permissionAssister, PropertyPermissionAssister)
        ' Read before the IsValueSet check; a missing date gives a Date? with no value, which
        ' Object.Equals treats as equal to Nothing.
        Dim lValue As Date? = lPropertyPermissionAssister.Value
        If Not lPropertyPermissionAssister.IsValueSet Then Throw New ArgumentNullException(NameOf(permissionAssister.Value), "When checking if you can set the Completion Date of an Activity the Value must be set to a date.")

        ' Clearing completion is only valid when the proposed value is empty and the activity is
        ' currently complete.
        If permissionAssister.PermissionIs(PermissionCodeEnum.ApplicationFunction_JobVariationActivityClearCompletion_PascalCaseWithoutSpacesOrFill) Then
          If lPropertyPermissionAssister.IsValueSet And Not (Object.Equals(lValue, Nothing)) Then Return False
          If Not Me.IsComplete Then Return False
        End If

        ' Setting completion to today is refused for the activity's own user, for activities
        ' already complete, and for any proposed date other than today.
        If permissionAssister.PermissionIs(PermissionCodeEnum.ApplicationFunction_JobVariationActivitySetCompletionToday_PascalCaseWithoutSpacesOrFill) Then
          If Me.User Is User.CurrentlyLoggedInUser Then Return False
          If Me.IsComplete Then Return False
          If lPropertyPermissionAssister.IsValueSet And Not (Object.Equals(lValue, Date.Today.Date)) Then Return False
        End If

        ' Uncompleting is refused when the proposed value is today's date and needs the activity
        ' to be complete.
        If permissionAssister.PermissionIs(PermissionCodeEnum.ApplicationFunction_JobVariationActivityUncomplete_PascalCaseWithoutSpacesOrFill) Then
          If lPropertyPermissionAssister.IsValueSet And Object.Equals(lValue, Date.Today.Date) Then Return False
          If Not Me.IsComplete Then Return False
        End If

      End If

    End If

    ' Only need to check this once.
    If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Appending) AndAlso permissionAssister.PermissionIs(PermissionCodeEnum.JobVariationNewActivity_Manage_PascalCaseWithoutSpacesOrFill) AndAlso OnSiteBusinessEntityBase.CanCreateInstance(Of JobActivity)(Me) Then
      Return False
    End If

    Return True

  End Function

  Private Function IsPermissionRelevant_DefectActivities(ByVal permissionAssister As PermissionAssister) As Boolean

    If Not TypeOf Me Is DefectActivity Then

      If permissionAssister.DoesPermissionInheritFrom(PermissionCodeEnum.Defect_Manage_PascalCaseWithoutSpacesOrFill) Then Return False
      If permissionAssister.PermissionIs(PermissionCodeEnum.ApplicationFunction_CreateDefectActivity_PascalCaseWithoutSpacesOrFill) Then Return False
      If permissionAssister.PermissionIs(PermissionCodeEnum.DefectActivitiesFrame_ViewFrame_ApplicationVisualComponent) Then Return False

    End If


    ' A defect request must derive from the defect manage code or be the create defect activity
    ' permission.
    If Not permissionAssister.DoesPermissionInheritFrom(PermissionCodeEnum.Defect_Manage_PascalCaseWithoutSpacesOrFill) And Not permissionAssister.PermissionIs(PermissionCodeEnum.ApplicationFunction_CreateDefectActivity_PascalCaseWithoutSpacesOrFill) Then Return False
    ' Permissions derived from defect manage do not apply to a defect that has not been saved yet.
    If permissionAssister.DoesPermissionInheritFrom(PermissionCodeEnum.Defect_Manage_PascalCaseWithoutSpacesOrFill) And Me.PersistenceState = IPersistenceState.PersistenceStateEnum.Created Then Return False

    If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Validation) Then

      ' The activity's own user cannot validate the booked start or booked completion dates; the
      ' repeated Validation check here always holds inside this block.
      If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Validation) And Me.User Is User.CurrentlyLoggedInUser Then
        If permissionAssister.Name = BookedCompletionDateDescriptor.Name Then Return False
        If permissionAssister.Name = BookedStartDateDescriptor.Name Then Return False
      End If

      If permissionAssister.Name = CompletionDateDescriptor.Name Then
        Dim lPropertyPermissionAssister = DirectCast(permissionAssister, PropertyPermissionAssister)
        Dim lValue As Date? = lPropertyPermissionAssister.Value
        If Not lPropertyPermissionAssister.IsValueSet Then Throw New ArgumentNullException(NameOf(permissionAssister.Value), "When checking if you can set the Completion Date of an Activity the Value must be set to a date.")

        ' The three defect completion permissions follow the same value and state rules as the
        ' variation ones, using defect codes.
        If permissionAssister.PermissionIs(PermissionCodeEnum.DefectClearCompletion_ManageProperty_PascalCaseWithoutSpacesOrFill) Then
          If lPropertyPermissionAssister.IsValueSet And Not (Object.Equals(lValue, Nothing)) Then Return False
          If Not Me.IsComplete Then Return False
        End If

        If permissionAssister.PermissionIs(PermissionCodeEnum.DefectSetCompletionToday_ManageProperty_PascalCaseWithoutSpacesOrFill) Then
          If Me.User Is User.CurrentlyLoggedInUser Then Return False
          If Me.IsComplete Then Return False
          If lPropertyPermissionAssister.IsValueSet And Not (Object.Equals(lValue, Date.Today.Date)) Then Return False
        End If

        If permissionAssister.PermissionIs(PermissionCodeEnum.DefectUncomplete_ManageProperty_PascalCaseWithoutSpacesOrFill) Then
          If lPropertyPermissionAssister.IsValueSet And Object.Equals(lValue, Date.Today.Date) Then Return False
          If Not Me.IsComplete Then Return False
        End If

      End If

    End If

    Return True

  End Function

  ''' <summary>
  ''' Runs after the base rules and only adds the service type rule; it returns True for everything
  ''' else.
  ''' </summary>
  Protected Overrides Function IsBusinessRuleCompliant(ByVal permissionAssister As PermissionAssister) As Boolean

    If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then Return False

    ' Exact equality, not HasFlag, so a request that combines Validation with another flag skips
    ' this rule.
    If permissionAssister.PermissionRequest = PermissionRequestEnum.Validation Then

      ' Assumes every pure Validation request carries a PropertyPermissionAssister; any other
      ' assister type throws here.
      Dim lPropertyPermissionAssister = DirectCast(permissionAssister, PropertyPermissionAssister)

      ' Picking a non-job service for the plain JobActivity type fails; the chain is evaluated
      ' left to right, so the DirectCast to Service runs only after the TypeOf test has passed.
      If String.Equals(permissionAssister.Name, ServiceDescriptor.Name) And lPropertyPermissionAssister.IsValueSet And TypeOf lPropertyPermissionAssister.Value Is Service And
        Me.GetType Is GetType(JobActivity) AndAlso Not DirectCast(lPropertyPermissionAssister.Value, Service).IsJobService Then Return False

    End If

    Return True
  End Function

#End Region

#Region "JobActivityCreationOptions Class"

  ''' <summary>
  ''' Options come from configuration codes; each property reads its code again on every access, and
  ''' missing boolean values read as False through GetValueOrDefault.
  ''' </summary>
  Public Class JobActivityOptions
    Inherits ActivityOptions

    ''' <summary>
    ''' Protected Friend limits construction to this assembly and to subclasses; JobActivity.Options
    ''' hands out the shared instance.
    ''' </summary>
    Protected Friend Sub New()
      MyBase.New()
    End Sub

    Public ReadOnly Property BookingBookMasterSubJobActivities As Boolean
      Get
        ' Each boolean option reads Boolean1 from its code, so an unset code gives False.
        Return Me.BookingBookMasterSubJobActivitiesCode.Boolean1.GetValueOrDefault
      End Get
    End Property
    Public ReadOnly Property BookingDuplicateMessage As Boolean
      Get
        Return Me.BookingDuplicateMessageCode.Boolean1.GetValueOrDefault
      End Get
    End Property

    Public ReadOnly Property BookingGenerateAndSend As Boolean
      Get
        ' Exposed under a shorter name, but it reads the BookingGenerateAndSend work release code
        ' through BookingGenerateAndSendWithoutEditingCode.
        Return Me.BookingGenerateAndSendWithoutEditingCode.Boolean1.GetValueOrDefault
      End Get
    End Property

    ''' <summary>
    ''' Both stoppage row colours come from one code: Colour1 for normal rows and Colour2 for
    ''' alternate rows.
    ''' </summary>
    Public ReadOnly Property StoppageRowColour As System.Drawing.Color
      Get
        Return Me.StoppageRowColourCode.Colour1
      End Get
    End Property
    Public ReadOnly Property StoppageAlternateRowColour As System.Drawing.Color
      Get
        Return Me.StoppageRowColourCode.Colour2
      End Get
    End Property

    Public ReadOnly Property ActivityBooked As Boolean
      Get
        Return Me.ActivityBookedCode.Boolean1.GetValueOrDefault
      End Get
    End Property
    Public ReadOnly Property ActivityForecastedStart As Boolean
      Get
        Return Me.ActivityForecastedStartCode.Boolean1.GetValueOrDefault
      End Get
    End Property
    Public ReadOnly Property ActivityForecastedCompletion As Boolean
      Get
        Return Me.ActivityForecastedCompletionCode.Boolean1.GetValueOrDefault
      End Get
    End Property
    Public ReadOnly Property ActivityStart As Boolean
      Get
        Return Me.ActivityStartCode.Boolean1.GetValueOrDefault
      End Get
    End Property
    Public ReadOnly Property ActivityBookedCompletion As Boolean
      Get
        Return Me.ActivityBookedCompletionCode.Boolean1.GetValueOrDefault
      End Get
    End Property
    Public ReadOnly Property ActivityCompletion As Boolean
      Get
        Return Me.ActivityCompletionCode.Boolean1.GetValueOrDefault
      End Get
    End Property

    Public ReadOnly Property ActivityContactNameAndContactInfo As Boolean
      Get
        Return Me.ActivityContactNameAndContactInfoCode.Boolean1.GetValueOrDefault
      End Get
    End Property
    Public ReadOnly Property ActivityDefectDetail As Boolean
      Get
        Return Me.ActivityDefectDetailCode.Boolean1.GetValueOrDefault
      End Get
    End Property
    Public ReadOnly Property ActivityDefectLocation As Boolean
      Get
        Return Me.ActivityDefectLocationCode.Boolean1.GetValueOrDefault
      End Get
    End Property
    Public ReadOnly Property ActivityDefectAction As Boolean
      Get
        Return Me.ActivityDefectActionCode.Boolean1.GetValueOrDefault
      End Get
    End Property

    Public ReadOnly Property DefectBooked As Boolean
      Get
        Return Me.DefectBookedCode.Boolean1.GetValueOrDefault
      End Get
    End Property
    Public ReadOnly Property DefectForecastedCompletion As Boolean
      Get
        Return Me.DefectForecastedCompletionCode.Boolean1.GetValueOrDefault
      End Get
    End Property
    Public ReadOnly Property DefectForecastedStart As Boolean
      Get
        Return Me.DefectForecastedStartCode.Boolean1.GetValueOrDefault
      End Get
    End Property
    Public ReadOnly Property DefectStart As Boolean
      Get
        Return Me.DefectStartCode.Boolean1.GetValueOrDefault
      End Get
    End Property
    Public ReadOnly Property DefectBookedCompletion As Boolean
      Get
        Return Me.DefectBookedCompletionCode.Boolean1.GetValueOrDefault
      End Get
    End Property
    Public ReadOnly Property DefectCompletion As Boolean
      Get
        Return Me.DefectCompletionCode.Boolean1.GetValueOrDefault
      End Get
    End Property
    Public ReadOnly Property AutomaticallySelectOrdersOnActivityBookingScreen As Boolean
      Get
        Return Me.AutomaticallySelectOrdersOnActivityBookingScreenCode.Boolean1.GetValueOrDefault
      End Get
    End Property

    Public ReadOnly Property AllowNonCompliantServiceProvidersOnActivityBookingScreen As Boolean
      Get
        ' Reads its code inline, without a private code property, from the work release domain.
        Return OnSiteBusinessEntityBase.OnSiteBusinessEntityBaseOptions.GetCode(DomainEnum.WorkRelease, WorkReleaseDomainCodesEnum.AllowNonCompliantServiceProviders).Boolean1.GetValueOrDefault
      End Get
    End Property

#Region "Code Properties"


    ''' <summary>
    ''' Each private code property looks up one work release code, or the row format code for
    ''' stoppage, so the public options only unwrap the value.
    ''' </summary>
    Private ReadOnly Property BookingGenerateAndSendWithoutEditingCode As Code
      Get
        Return OnSiteBusinessEntityBase.OnSiteBusinessEntityBaseOptions.GetCode(DomainEnum.WorkRelease, WorkReleaseDomainCodesEnum.BookingGenerateAndSend)
      End Get
    End Property

    Private ReadOnly Property BookingBookMasterSubJobActivitiesCode As Code
      Get
        Return OnSiteBusinessEntityBase.OnSiteBusinessEntityBaseOptions.GetCode(DomainEnum.WorkRelease, WorkReleaseDomainCodesEnum.BookingBookMasterSubJobActivities)
      End Get
    End Property
    Private ReadOnly Property BookingDuplicateMessageCode As Code
      Get
        Return OnSiteBusinessEntityBase.OnSiteBusinessEntityBaseOptions.GetCode(DomainEnum.WorkRelease, WorkReleaseDomainCodesEnum.BookingDuplicateMessage)
      End Get
    End Property
    Private ReadOnly Property StoppageRowColourCode As Code
      Get
        Return OnSiteBusinessEntityBase.OnSiteBusinessEntityBaseOptions.GetCode(DomainEnum.JobActivityDataGridViewRowFormat, JobActivityDataGridViewRowFormatDomainCodesEnum.Stoppage)
      End Get
    End Property

    Private ReadOnly Property ActivityBookedCode As Code
      Get
        Return OnSiteBusinessEntityBase.OnSiteBusinessEntityBaseOptions.GetCode(DomainEnum.WorkRelease, WorkReleaseDomainCodesEnum.ActivityBooked)
      End Get
    End Property
    Private ReadOnly Property ActivityForecastedStartCode As Code
      Get
        Return OnSiteBusinessEntityBase.OnSiteBusinessEntityBaseOptions.GetCode(DomainEnum.WorkRelease, WorkReleaseDomainCodesEnum.ActivityForecastedStart)
      End Get
    End Property
    Private ReadOnly Property ActivityStartCode As Code
      Get
        Return OnSiteBusinessEntityBase.OnSiteBusinessEntityBaseOptions.GetCode(DomainEnum.WorkRelease, WorkReleaseDomainCodesEnum.ActivityStart)
      End Get
    End Property
    Private ReadOnly Property ActivityForecastedCompletionCode As Code
      Get
        Return OnSiteBusinessEntityBase.OnSiteBusinessEntityBaseOptions.GetCode(DomainEnum.WorkRelease, WorkReleaseDomainCodesEnum.ActivityForecastedCompletion)
      End Get
    End Property
    Private ReadOnly Property ActivityBookedCompletionCode As Code
      Get
        Return OnSiteBusinessEntityBase.OnSiteBusinessEntityBaseOptions.GetCode(DomainEnum.WorkRelease, WorkReleaseDomainCodesEnum.ActivityBookedCompletion)
      End Get
    End Property
    Private ReadOnly Property ActivityCompletionCode As Code
      Get
        Return OnSiteBusinessEntityBase.OnSiteBusinessEntityBaseOptions.GetCode(DomainEnum.WorkRelease, WorkReleaseDomainCodesEnum.ActivityCompletion)
      End Get
    End Property
    Private ReadOnly Property ActivityContactNameAndContactInfoCode As Code
      Get
        Return OnSiteBusinessEntityBase.OnSiteBusinessEntityBaseOptions.GetCode(DomainEnum.WorkRelease, WorkReleaseDomainCodesEnum.ActivityContactNameAndContactInfo)
      End Get
    End Property
    Private ReadOnly Property ActivityDefectDetailCode As Code
      Get
        Return OnSiteBusinessEntityBase.OnSiteBusinessEntityBaseOptions.GetCode(DomainEnum.WorkRelease, WorkReleaseDomainCodesEnum.ActivityDefectDetail)
      End Get
    End Property
    Private ReadOnly Property ActivityDefectLocationCode As Code
      Get
        Return OnSiteBusinessEntityBase.OnSiteBusinessEntityBaseOptions.GetCode(DomainEnum.WorkRelease, WorkReleaseDomainCodesEnum.ActivityDefectLocation)
      End Get
    End Property
    Private ReadOnly Property ActivityDefectActionCode As Code
      Get
        Return OnSiteBusinessEntityBase.OnSiteBusinessEntityBaseOptions.GetCode(DomainEnum.WorkRelease, WorkReleaseDomainCodesEnum.ActivityDefectAction)
      End Get
    End Property

    Private ReadOnly Property DefectBookedCode As Code
      Get
        Return OnSiteBusinessEntityBase.OnSiteBusinessEntityBaseOptions.GetCode(DomainEnum.WorkRelease, WorkReleaseDomainCodesEnum.DefectBooked)
      End Get
    End Property
    Private ReadOnly Property DefectForecastedStartCode As Code
      Get
        Return OnSiteBusinessEntityBase.OnSiteBusinessEntityBaseOptions.GetCode(DomainEnum.WorkRelease, WorkReleaseDomainCodesEnum.DefectForecastedStart)
      End Get
    End Property
    Private ReadOnly Property DefectStartCode As Code
      Get
        Return OnSiteBusinessEntityBase.OnSiteBusinessEntityBaseOptions.GetCode(DomainEnum.WorkRelease, WorkReleaseDomainCodesEnum.DefectStart)
      End Get
    End Property
    Private ReadOnly Property DefectBookedCompletionCode As Code
      Get
        Return OnSiteBusinessEntityBase.OnSiteBusinessEntityBaseOptions.GetCode(DomainEnum.WorkRelease, WorkReleaseDomainCodesEnum.DefectBookedCompletion)
      End Get
    End Property
    Private ReadOnly Property DefectForecastedCompletionCode As Code
      Get
        Return OnSiteBusinessEntityBase.OnSiteBusinessEntityBaseOptions.GetCode(DomainEnum.WorkRelease, WorkReleaseDomainCodesEnum.DefectForecastedCompletion)
      End Get
    End Property
    Private ReadOnly Property DefectCompletionCode As Code
      Get
        Return OnSiteBusinessEntityBase.OnSiteBusinessEntityBaseOptions.GetCode(DomainEnum.WorkRelease, WorkReleaseDomainCodesEnum.DefectCompletion)
      End Get
    End Property
    Private ReadOnly Property AutomaticallySelectOrdersOnActivityBookingScreenCode As Code
      Get
        Return OnSiteBusinessEntityBase.OnSiteBusinessEntityBaseOptions.GetCode(DomainEnum.WorkRelease, WorkReleaseDomainCodesEnum.AutomaticallySelectOrders)
      End Get
    End Property

#End Region

  End Class

#End Region

End Class
