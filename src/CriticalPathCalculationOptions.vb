' Holds the rules for choosing the start and end activities of a critical path within one
' workflow. The abstract base stores the calculation mode and a workflow-status filter. The
' activity subclass resolves start and end either automatically, from the lowest and highest
' sequence or from date groups that link to each other, or from a manual selection. A mode change
' raises a property change, which the subclass intercepts to clear both activities and recalculate
' them. Restoring from a saved set forces manual mode first, so the guarded public setters accept
' the restored activities.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.ComponentModel
Imports FenvoRix.Foundation

Public MustInherit Class CriticalPathCalculationOptions
  Inherits DynamicEntity

  Public Enum ActivityCalculationOptionEnum
    <Description("Sequence (Auto)")>
    Sequence
    <Description("Preferred Dates (Auto)")>
    PreferredDates
    <Description("Between 2 Activities")>
    Between2Activities
  End Enum

#Region "Constructors"

  Protected Sub New()
  End Sub

#End Region

#Region "Public Virtual/Overridable"

  Public MustOverride ReadOnly Property StartActivityDescription As String
  Public MustOverride ReadOnly Property EndActivityDescription As String

  Public MustOverride ReadOnly Property CriticalPathSummary As String

#End Region

#Region "Public Descriptors"

  Public Shared ReadOnly ActivityCalculationOptionDescriptor As New BusinessEntityPropertyDescriptor("ActivityCalculationOption")

  Public Shared ReadOnly StartActivityDescriptionDescriptor As New BusinessEntityPropertyDescriptor("StartActivityDescription")
  Public Shared ReadOnly EndActivityDescriptionDescriptor As New BusinessEntityPropertyDescriptor("EndActivityDescription")
  Public Shared ReadOnly CriticalPathSummaryDescriptor As New BusinessEntityPropertyDescriptor("CriticalPathSummary")

#End Region

#Region "Public Properties"

  Private m_ActivityCalculationOption As ActivityCalculationOptionEnum = ActivityCalculationOptionEnum.Sequence
  Public Property ActivityCalculationOption As ActivityCalculationOptionEnum
    Get
      Return m_ActivityCalculationOption
    End Get
    Set(value As ActivityCalculationOptionEnum)
      ' Setting the current value again raises nothing, so the subclass's clear-and-recalculate
      ' step runs only on a real mode change.
      If Not Equals(value, ActivityCalculationOption) Then
        m_ActivityCalculationOption = value
        OnPropertyChanged(ActivityCalculationOptionDescriptor.Name)
      End If
    End Set
  End Property

  ''' <summary>
  ''' Starts with only AnyWorkflowStatus, which means no filtering. Membership is compared by data
  ''' key rather than by reference.
  ''' </summary>
  Public ReadOnly Property SelectedAutoWorkflowStatuses As New HashSet(Of WorkflowStatus)({WorkflowStatus.AnyWorkflowStatus}, IDataKeySupport.GetComparerByDataKey())

#End Region

#Region "Public Functions"

  ''' <summary>
  ''' The switch goes through the property, so the subclass clears the endpoints first. Manual mode
  ''' is also what lets the restore routine assign StartActivity and EndActivity through their
  ''' guarded setters.
  ''' </summary>
  Public Sub RestoreFromSet(ByVal criticalPathSet As CriticalPathSet)
    ActivityCalculationOption = ActivityCalculationOptionEnum.Between2Activities
    RestoreFromSet_Internal(criticalPathSet)
  End Sub

  ''' <summary>
  ''' True for Sequence and PreferredDates, where the endpoints are derived and the public setters
  ''' ignore writes.
  ''' </summary>
  Public Function AreStartEndEndActivitiesCalculated() As Boolean
    Return Not (ActivityCalculationOption = ActivityCalculationOptionEnum.Between2Activities)
  End Function

#End Region

#Region "Public Virtual/Overridable Functions"

  ''' <summary>
  ''' Writes the mode field directly, so no change notification fires and nothing is cleared or
  ''' recalculated. Statuses are added to the existing set rather than replacing it, which is why
  ''' the copy constructor clears the set first.
  ''' </summary>
  Public Overridable Sub Copy(source As CriticalPathCalculationOptions)
    m_ActivityCalculationOption = source.ActivityCalculationOption

    source.SelectedAutoWorkflowStatuses _
      .ToList _
      .ForEach(Sub(ws As WorkflowStatus) SelectedAutoWorkflowStatuses.Add(ws))
  End Sub

#End Region

#Region "Protected Virtual/Overridable Functions"

  Protected MustOverride Sub RestoreFromSet_Internal(ByVal criticalPathSet As CriticalPathSet)

#End Region

End Class

Public Class CriticalPathCalculationOptionsActivity
  Inherits CriticalPathCalculationOptions

#Region "Constructors"

  ''' <summary>
  ''' The workflow is stored before recalculating because the automatic modes read its activities.
  ''' Under the default Sequence mode, the endpoints come out as the lowest and highest sequence.
  ''' </summary>
  Public Sub New(ByVal sourceWorkflow As Workflow)
    _SourceWorkflow = sourceWorkflow

    RecalculateStartEndActivities()
  End Sub

  ''' <summary>
  ''' Assigns the fields directly, so these endpoints are kept without recalculation or
  ''' notification.
  ''' </summary>
  Public Sub New(ByVal sourceWorkflow As Workflow, ByVal startActivity As Activity, ByVal endActivity As Activity)
    _SourceWorkflow = sourceWorkflow

    m_StartActivity = startActivity
    m_EndActivity = endActivity
  End Sub

  ''' <summary>
  ''' Copy dispatches to this class's override, which copies the mode, the status filter, and
  ''' start and end.
  ''' </summary>
  Public Sub New(criticalPathOptionsToCopy As CriticalPathCalculationOptionsActivity)
    Me.New(criticalPathOptionsToCopy.SourceWorkflow)

    SelectedAutoWorkflowStatuses.Clear()
    Copy(criticalPathOptionsToCopy)
  End Sub

#End Region

#Region "Public Properties"

  Public Property EndActivity As Activity
    Get
      Return EndActivityInternal
    End Get
    Set(value As Activity)
      ' Ignored in the automatic modes, so a derived endpoint cannot be overwritten from outside.
      ' Recalculation and copying use the internal property instead.
      If Not AreStartEndEndActivitiesCalculated() Then
        EndActivityInternal = value
        OnPropertyChanged(EndActivityDescriptionDescriptor.Name)
        OnPropertyChanged(CriticalPathSummaryDescriptor.Name)
      End If
    End Set
  End Property

  Public Property StartActivity As Activity
    Get
      Return StartActivityInternal
    End Get
    Set(value As Activity)
      If Not AreStartEndEndActivitiesCalculated() Then
        StartActivityInternal = value
        OnPropertyChanged(StartActivityDescriptionDescriptor.Name)
        OnPropertyChanged(CriticalPathSummaryDescriptor.Name)
      End If
    End Set
  End Property

  Public ReadOnly Property SourceWorkflow As Workflow

#End Region

#Region "Private Properties"

  ''' <summary>
  ''' An empty filter, or one containing AnyWorkflowStatus, yields every activity. Otherwise only
  ''' activities whose service's WorkflowStatus is in the set are kept, matched with the set's
  ''' data-key comparer.
  ''' </summary>
  Private ReadOnly Property ValidAutoActivities As IEnumerable(Of Activity)
    Get
      If SelectedAutoWorkflowStatuses.IsNullOrEmpty OrElse SelectedAutoWorkflowStatuses.Contains(WorkflowStatus.AnyWorkflowStatus) Then
        Return SourceWorkflow.Activities
      Else
        Return SourceWorkflow.
          Activities.
          Where(Function(a As Activity) SelectedAutoWorkflowStatuses.Contains(a.Service.WorkflowStatus))
      End If
    End Get
  End Property

#End Region

#Region "Private Backing Variables"

  ' -- End Activity

  Private Property EndActivityInternal As Activity
    Get
      Return m_EndActivity
    End Get
    Set(value As Activity)
      If Not Equals(value, EndActivityInternal) Then
        m_EndActivity = value
      End If
    End Set
  End Property
  Private m_EndActivity As Activity

  ' -- Start Activity

  Private Property StartActivityInternal As Activity
    Get
      Return m_StartActivity
    End Get
    Set(value As Activity)
      If Not Equals(value, StartActivity) Then
        m_StartActivity = value
      End If
    End Set
  End Property
  Private m_StartActivity As Activity

#End Region

#Region "Public Overrides"

  ' -- Start Activity Description

  Public Overrides ReadOnly Property StartActivityDescription As String
    Get
      If StartActivity Is Nothing Then Return Nothing

      Return String.Format("{0}. {1}", StartActivity.Sequence.ToString, StartActivity.Service.Description)
    End Get
  End Property

  ' -- End Activity Description

  Public Overrides ReadOnly Property EndActivityDescription As String
    Get
      If EndActivity Is Nothing Then Return Nothing

      Return String.Format("{0}. {1}", EndActivity.Sequence.ToString, EndActivity.Service.Description)
    End Get
  End Property

  Public Overrides ReadOnly Property CriticalPathSummary As String
    Get
      ' When either endpoint is missing, the text says "valid" in the automatic modes and
      ' "selected" in manual mode. Otherwise both descriptions are joined into one sentence.
      Return If(StartActivity Is Nothing Or EndActivity Is Nothing,
                "No Critical Path Start/End Activities are " + If(AreStartEndEndActivitiesCalculated(), "valid", "selected"),
                "Critical Path starts at " + StartActivityDescription + ", and ends at " + EndActivityDescription)
    End Get
  End Property

#End Region

#Region "Public Functions"

  ''' <summary>
  ''' Lists start candidates for the current mode. Manual mode gives the chosen StartActivity, and
  ''' Sequence mode gives the single lowest-sequence valid activity. PreferredDates mode gives every
  ''' valid activity sharing the earliest preferred start day, ordered by sequence.
  ''' </summary>
  Public Function GetPossibleCalculatedStartActivities() As IEnumerable(Of Activity)
    Dim possibleActivities As IEnumerable(Of Activity)

    Select Case ActivityCalculationOption
      Case ActivityCalculationOptionEnum.Between2Activities
        possibleActivities = {StartActivity}

      Case ActivityCalculationOptionEnum.PreferredDates
        ' Grouping by the Date part ignores the time of day. For example, sequences 2 and 4
        ' starting on day 3 and sequence 1 starting on day 5 give the day-3 group, returned as [2,
        ' 4].
        Dim earliestGroup As IGrouping(Of Date, Activity) = ValidAutoActivities _
          .GroupBy(Function(a As Activity) a.PreferredStartDate.Date) _
          .OrderBy(Function(ag As IGrouping(Of Date, Activity)) ag.Key) _
          .FirstOrDefault()

        If earliestGroup Is Nothing Then
          possibleActivities = New List(Of Activity)
        Else
          possibleActivities = earliestGroup _
            .OrderBy(Function(a As Activity) a.Sequence) _
            .ToList
        End If

      Case ActivityCalculationOptionEnum.Sequence
        possibleActivities = {ValidAutoActivities.OrderBy(Function(a As Activity) a.Sequence).FirstOrDefault}

      Case Else
        Throw New NotImplementedException($"Activity Calculation Option ""{ActivityCalculationOption.ToString()}"" has not been implemented.")
    End Select

    ' Drops a Nothing StartActivity, or the Nothing that FirstOrDefault returns for an empty list,
    ' so callers get an empty sequence instead.
    Return possibleActivities.Where(Function(a As Activity) a IsNot Nothing)
  End Function

  ''' <summary>
  ''' Mirrors the start search: the highest sequence in Sequence mode, and the latest preferred
  ''' completion day in PreferredDates mode. Activities inside that group are still ordered by
  ''' ascending sequence.
  ''' </summary>
  Public Function GetPossibleCalculatedEndActivities() As IEnumerable(Of Activity)
    Dim possibleActivities As IEnumerable(Of Activity)

    Select Case ActivityCalculationOption
      Case ActivityCalculationOptionEnum.Between2Activities
        possibleActivities = {EndActivity}

      Case ActivityCalculationOptionEnum.PreferredDates
        Dim latestGroup As IGrouping(Of Date, Activity) = ValidAutoActivities _
          .GroupBy(Function(a As Activity) a.PreferredCompletionDate.Date) _
          .OrderByDescending(Function(ag As IGrouping(Of Date, Activity)) ag.Key) _
          .FirstOrDefault()

        If latestGroup Is Nothing Then
          possibleActivities = New List(Of Activity)
        Else
          possibleActivities = latestGroup _
            .OrderBy(Function(a As Activity) a.Sequence) _
            .ToList
        End If

      Case ActivityCalculationOptionEnum.Sequence
        possibleActivities = {ValidAutoActivities.OrderByDescending(Function(a As Activity) a.Sequence).FirstOrDefault}

      Case Else
        Throw New NotImplementedException($"Activity Calculation Option ""{ActivityCalculationOption.ToString()}"" has not been implemented.")
    End Select

    Return possibleActivities.Where(Function(a As Activity) a IsNot Nothing)
  End Function

#End Region

#Region "Public Functions"

  Public Sub RecalculateStartEndActivities()
    Select Case ActivityCalculationOption
      Case ActivityCalculationOptionEnum.Sequence
        StartActivityInternal = GetPossibleCalculatedStartActivities.FirstOrDefault
        EndActivityInternal = GetPossibleCalculatedEndActivities.FirstOrDefault

      Case ActivityCalculationOptionEnum.PreferredDates
        Dim startActivities As IEnumerable(Of Activity) = GetPossibleCalculatedStartActivities()
        Dim endActivities As IEnumerable(Of Activity) = GetPossibleCalculatedEndActivities()

        ' Returning here skips the summary notification at the end and leaves both endpoints as
        ' they were, which after a mode change means Nothing.
        If startActivities.IsNullOrEmpty Or endActivities.IsNullOrEmpty Then
          Return
        End If

        ' Pairs are built start-first in sequence order, so the first linked pair favours the
        ' lowest-sequence start, then the lowest-sequence end. For example, starts [2, 4] and ends
        ' [7, 9] are tried as (2,7), (2,9), (4,7), (4,9).
        Dim possibleActivityCombinations As IEnumerable(Of Tuple(Of Activity, Activity)) =
          startActivities.SelectMany(Function(sa As Activity) endActivities.Select(Function(ea As Activity) Tuple.Create(sa, ea)))

        ' Find the first possible combination of preferred dates that links to each other.
        Dim activityCombination As Tuple(Of Activity, Activity) = possibleActivityCombinations _
          .FirstOrDefault(Function(ea As Tuple(Of Activity, Activity)) DoActivitiesLinkToEachOther(ea.Item1, ea.Item2))

        ' If no pair links, the previous endpoints are kept.
        If activityCombination IsNot Nothing Then
          m_StartActivity = activityCombination.Item1
          m_EndActivity = activityCombination.Item2
        End If

      ' Manual mode keeps whatever was selected, and only the summary notification below is
      ' raised.
      Case ActivityCalculationOptionEnum.Between2Activities

      Case Else
        Throw New NotImplementedException($"Activity Calculation Option ""{ActivityCalculationOption.ToString()}"" has not been implemented.")
    End Select

    OnPropertyChanged(CriticalPathSummaryDescriptor.Name)
  End Sub

#End Region

#Region "Public Overrides Functions"

  Public Overrides Sub Copy(source As CriticalPathCalculationOptions)
    ' A source of any other options type fails this cast with an exception before anything is
    ' copied.
    Dim castSource As CriticalPathCalculationOptionsActivity = CType(source, CriticalPathCalculationOptionsActivity)

    MyBase.Copy(source)

    ' The internal setters copy the endpoints even when this instance is in an automatic mode, and
    ' they raise no change notifications.
    StartActivityInternal = castSource.StartActivity
    EndActivityInternal = castSource.EndActivity
  End Sub

#End Region

#Region "Private Functions"

  Private Function DoActivitiesLinkToEachOther(activity1 As Activity, activity2 As Activity) As Boolean
    ' The pair counts as linked when the second activity is among the first's successors or its
    ' predecessors, so direction does not matter.
    Return activity1.GetAllSuccessors().Contains(activity2) OrElse
           activity1.GetAllPredecessors().Contains(activity2)
  End Function

#End Region

#Region "Protected Overrides Functions"

  Protected Overrides Sub RestoreFromSet_Internal(ByVal criticalPathSet As CriticalPathSet)
    ' Sorted by sequence, so we can stop at the first activity that has the service.
    Dim activities As List(Of Activity) = SourceWorkflow.
      Activities _
      .OrderBy(Activity.GetSortBySequence()) _
      .ToList

    StartActivity = activities.
      FirstOrDefault(Function(a As Activity) IDataKeySupport.Equivalent(a.Service, criticalPathSet.StartService))

    ' When the set's start and end services are the same, the last matching activity by sequence
    ' becomes the end. The path then spans from that service's first occurrence to its last,
    ' instead of collapsing to one activity.
    EndActivity = If(IDataKeySupport.Equivalent(criticalPathSet.StartService, criticalPathSet.EndService),
               activities.
                 LastOrDefault(Function(a As Activity) IDataKeySupport.Equivalent(a.Service, criticalPathSet.EndService)),
               activities.
                 FirstOrDefault(Function(a As Activity) IDataKeySupport.Equivalent(a.Service, criticalPathSet.EndService)))
  End Sub

#End Region

#Region "Protected Overrides Sub"

  ''' <summary>
  ''' The base notification goes out first, and a mode change then clears both fields and
  ''' recalculates. Recalculation raises only the CriticalPathSummary name, which does not match the
  ''' mode name, so this does not recurse.
  ''' </summary>
  Protected Overrides Sub OnPropertyChanged(propertyName As String)
    MyBase.OnPropertyChanged(propertyName)

    If String.Equals(propertyName, ActivityCalculationOptionDescriptor.Name) Then
      m_StartActivity = Nothing
      m_EndActivity = Nothing

      RecalculateStartEndActivities()
    End If
  End Sub

#End Region
End Class
