' Computes a critical path through a workflow's activity graph, from a start activity to an end
' activity, and derives day counts and progress ratios from it. A shared factory creates the
' instance and calls Calculate. Calculate runs a memoized depth-first search that gives each
' reachable activity the set of distinct working days on its heaviest route to the target. It then
' walks forward from the start, picking the successor with the largest set, to fill the ordered
' path list. The metric methods read that list, and stoppage activities can be appended afterwards
' but are left out of most metrics.
Option Strict On

Imports System.Linq
Imports FenvoRix.Foundation

Public Class CriticalPath

    ''' <summary>
    ''' Lazily built caches for WorkingDays and StoppageDays; Nothing means not yet computed, and
    ''' Calculate or TryAddStoppageActivities reset them to Nothing.
    ''' </summary>
    Private m_WorkdaySet As HashSet(Of Date)
    Private m_WorkflowToCalculate As Workflow
    Private m_StoppageDays As HashSet(Of Date)

    ''' <summary>
    ''' Ordered path from the start activity to the target, possibly followed by appended stoppage
    ''' activities; empty until a successful Calculate.
    ''' </summary>
    Private m_CriticalPath As New List(Of Activity)
    Private m_StartActivity As Activity
    Private m_EndActivity As Activity

    ''' <summary>
    ''' Private so instances come only from the CalculateCriticalPath factories.
    ''' </summary>
    Private Sub New(workflowToCalculate As Workflow)
        m_WorkflowToCalculate = workflowToCalculate
    End Sub

    Private ReadOnly Property WorkflowCalendar As NonWorkDayWorkflowCalendar
        Get
            Return m_WorkflowToCalculate.WorkflowCalendar
        End Get
    End Property

    ''' <summary>
    ''' Wraps the live path list, so later changes to the path show through an instance already
    ''' handed out.
    ''' </summary>
    Public ReadOnly Property AsReadonlyCollection As Collections.ObjectModel.ReadOnlyCollection(Of Activity)
        Get
            Return New Collections.ObjectModel.ReadOnlyCollection(Of Activity)(m_CriticalPath)
        End Get
    End Property


    Public ReadOnly Property AsCsBindingList As CsBindingList(Of Activity)
        Get
            Return New CsBindingList(Of Activity)(m_CriticalPath)
        End Get
    End Property

    ''' <summary>
    ''' Counts the inclusive calendar span from the earliest start to the latest completion, so gaps
    ''' between activities still count. For example, a difference of 9 work days gives 10.
    ''' </summary>
    Public Function WorkDays() As Integer
        Dim criticalPathActivities = CalculatableActivities()
        If Not criticalPathActivities.Any Then Return 0

        Return Me.WorkflowCalendar.DifferenceInWorkDays(criticalPathActivities.Min(Function(a) a.PreferredStartDate), criticalPathActivities.Max(Function(a) a.PreferredCompletionDate)) + 1

    End Function

    ''' <summary>
    ''' Unlike WorkDays, this counts only the distinct working days actually covered by activities,
    ''' so overlaps are counted once and gaps are skipped.
    ''' </summary>
    Public Function WorkingDays() As Integer
        If m_WorkdaySet Is Nothing Then
            m_WorkdaySet = New HashSet(Of Date)
            For Each cpActivity In CalculatableActivities()
                ' the critical path dictionary contains offsets both before and after the end day
                AddActivityWorkDaysToHashSet(m_WorkdaySet, cpActivity, WorkflowCalendar, False)
            Next
        End If
        Return m_WorkdaySet.Count
    End Function

    Public Function BaselineDays() As Integer
        ' DefaultIfEmpty adds a Nothing element to an empty sequence, which OfType then filters
        ' out; the result is empty either way.
        Dim criticalPathJobActivities = CalculatableActivities().DefaultIfEmpty.OfType(Of JobActivity)().Where(Function(a) a.Service.ExcludeFromBaseline = False)
        If Not criticalPathJobActivities.Any Then Return 0
        Dim baselineLastDay = criticalPathJobActivities.Max(Function(a) a.BaselineActivity.PreferredCompletionDate)
        Dim baselineStartDay = criticalPathJobActivities.Min(Function(a) a.BaselineActivity.PreferredStartDate)
        ' A baseline that starts and ends on the same instant yields 0 rather than the single day
        ' the +1 formula would give.
        If Date.Equals(baselineLastDay, baselineStartDay) Then
            Return 0
        Else
            Return Me.WorkflowCalendar.DifferenceInWorkDays(baselineStartDay, baselineLastDay) + 1
        End If
    End Function

    ''' <summary>
    ''' Reads the raw path, not CalculatableActivities, because stoppages are exactly what it
    ''' counts.
    ''' </summary>
    Public Function StoppageDays() As Integer
        If m_StoppageDays Is Nothing Then
            m_StoppageDays = New HashSet(Of Date)
            For Each jobActivity In m_CriticalPath.OfType(Of JobActivity).Where(Function(a) a.IsStoppage)
                ' the critical path dictionary contains offsets both before and after the end day
                AddActivityWorkDaysToHashSet(m_StoppageDays, jobActivity, WorkflowCalendar, False)
            Next
        End If
        Return m_StoppageDays.Count
    End Function

    ''' <summary>
    ''' Ratio of the work days from the path start to the latest completed activity, over the whole
    ''' start-to-end span, both inclusive. For example, 4 of 10 work days gives 0.4. A non-empty
    ''' path implies Calculate succeeded, so the start and end activities are set.
    ''' </summary>
    Public Function GetCompletionPercentage() As Double
        If m_CriticalPath.IsNullOrEmpty Then Return 0.0
        Dim latestCompletedActivity = GetLatestCompletedActivity()
        If latestCompletedActivity Is Nothing Then Return 0.0

        Dim allWorkDays = m_WorkflowToCalculate.WorkflowCalendar.DifferenceInWorkDays(m_StartActivity.PreferredStartDate, m_EndActivity.PreferredCompletionDate) + 1
        Dim completedWorkDays = m_WorkflowToCalculate.WorkflowCalendar.DifferenceInWorkDays(m_StartActivity.PreferredStartDate, latestCompletedActivity.PreferredCompletionDate) + 1
        Return completedWorkDays / allWorkDays
    End Function

    ''' <summary>
    ''' Baseline duration over actual duration, up to the latest completed activity. For example, 8
    ''' baseline days against 10 actual days gives 0.8; a value above 1 means work ran ahead of
    ''' baseline.
    ''' </summary>
    Public Function GetEfficiencyPercentage() As Double
        If m_CriticalPath.IsNullOrEmpty Then Return 0.0
        Dim latestCompletedActivity = GetLatestCompletedActivity()
        If latestCompletedActivity Is Nothing Then Return 0.0

        ' baseline
        Dim baselineDays = m_WorkflowToCalculate.WorkflowCalendar.DifferenceInWorkDays(m_StartActivity.BaselineActivity.PreferredStartDate, latestCompletedActivity.BaselineActivity.PreferredCompletionDate) + 1
        ' Guards the division result; a zero baseline is reported as infinite efficiency.
        If baselineDays = 0 Then Return Double.PositiveInfinity

        ' Uses the actual CompletionDate rather than the preferred one, so this requires a
        ' completed activity to carry a value.
        Dim completedWorkDays = m_WorkflowToCalculate.WorkflowCalendar.DifferenceInWorkDays(m_StartActivity.PreferredStartDate, latestCompletedActivity.CompletionDate.Value) + 1
        Return baselineDays / completedWorkDays
    End Function

    ''' <summary>
    ''' Picks among applicable completed path activities; ties on the completion day, compared by
    ''' date only, go to the highest Sequence.
    ''' </summary>
    Public Function GetLatestCompletedActivity() As Activity
        Dim completedCpActivities = m_CriticalPath.Where(Function(cp) cp.IsComplete And cp.NotApplicable = False).ToList
        If completedCpActivities.IsNullOrEmpty Then Return Nothing

        Dim lastDate = completedCpActivities.Max(Function(x) x.PreferredCompletionDate.Date)
        Return completedCpActivities.Where(Function(x) x.PreferredCompletionDate.Date = lastDate).OrderByDescending(Function(x) x.Sequence).FirstOrDefault
    End Function

    ''' <summary>
    ''' Returns an instance even when the options supply no start or end; Exists then reports False.
    ''' </summary>
    Public Shared Function CalculateCriticalPath(calculationOptions As CriticalPathCalculationOptionsService, forWorkflow As Workflow) As CriticalPath
        Dim result As New CriticalPath(forWorkflow)
        Dim startEndActivities = calculationOptions.GetStartEndActivities(forWorkflow)
        If startEndActivities.Item1 IsNot Nothing AndAlso startEndActivities.Item2 IsNot Nothing Then
            result.Calculate(startEndActivities.Item1, startEndActivities.Item2)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Same as the other factory, but the options object carries the workflow and both endpoints
    ''' directly.
    ''' </summary>
    Public Shared Function CalculateCriticalPath(calculationOptions As CriticalPathCalculationOptionsActivity) As CriticalPath
        Dim result As New CriticalPath(calculationOptions.SourceWorkflow)
        If calculationOptions.StartActivity IsNot Nothing AndAlso calculationOptions.EndActivity IsNot Nothing Then
            result.Calculate(calculationOptions.StartActivity, calculationOptions.EndActivity)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Adds each working day from the activity's earlier preferred date through its completion
    ''' date. With the offset applied, an Offset of 3 moves the start back 2 days, while an Offset
    ''' of 1 or less leaves it unchanged.
    ''' </summary>
    Private Shared Sub AddActivityWorkDaysToHashSet(hashSetToAdd As HashSet(Of Date), activity As Activity, workflowCalendar As NonWorkDayCalendar, withOffset As Boolean)
        Dim effectiveDateStart As Date = EarliestPreferredDate(activity).Date
        Dim effectiveDateEnd As Date = activity.PreferredCompletionDate.Date

        If withOffset Then
            effectiveDateStart = effectiveDateStart.AddDays(If(activity.Offset > 0, -(activity.Offset - 1), 0))
        End If

        AddWorkDays(hashSetToAdd, effectiveDateStart, effectiveDateEnd, workflowCalendar)
    End Sub

    ''' <summary>
    ''' Returns True only when the search reaches the target. A start equal to the target yields a
    ''' one-activity path.
    ''' </summary>
    Public Function Calculate(initialActivity As Activity, targetActivity As Activity) As Boolean
        If initialActivity Is Nothing Or targetActivity Is Nothing Then Return False
        ' Clears the previous result and both caches so repeated calls don't mix paths.
        m_CriticalPath.Clear()
        m_WorkdaySet = Nothing
        m_StoppageDays = Nothing
        m_StartActivity = Nothing
        m_EndActivity = Nothing
        Dim cpDict = New Dictionary(Of Activity, HashSet(Of Date))
        FindCriticalPathInternal(initialActivity, targetActivity, cpDict)
        If cpDict.ContainsKey(targetActivity) Then
            m_StartActivity = initialActivity
            m_EndActivity = targetActivity
            GetHighestValuePathFromDictionary(initialActivity, targetActivity, cpDict)
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Appends the workflow's stoppage job activities that are not already on the path. Except also
    ''' removes duplicates.
    ''' </summary>
    Public Sub TryAddStoppageActivities()
        If Me.Exists Then
            Dim predicate As Func(Of Activity, Boolean) = Function(a)
                                                              Dim activity = TryCast(a, JobActivity)
                                                              Return activity IsNot Nothing AndAlso activity.IsStoppage
                                                          End Function
            For Each item In m_WorkflowToCalculate.Activities.Where(predicate).Except(m_CriticalPath.Where(predicate))
                m_CriticalPath.Add(item)
            Next
            ' The working-day cache is kept, because WorkingDays excludes stoppages.
            m_StoppageDays = Nothing
        End If
    End Sub

    Public Function Exists() As Boolean
        Return m_CriticalPath.Any
    End Function

    ''' <summary>
    ''' Returns the earlier of the two preferred dates; when they are equal, the completion date is
    ''' returned.
    ''' </summary>
    Private Shared Function EarliestPreferredDate(activity As Activity) As Date
        If activity.PreferredStartDate >= activity.PreferredCompletionDate Then Return activity.PreferredCompletionDate
        Return activity.PreferredStartDate
    End Function

    ''' <summary>
    ''' Walks day by day, inclusive of both ends; an end before the start adds nothing.
    ''' </summary>
    Private Shared Sub AddWorkDays(hashSet As HashSet(Of Date), dateStart As Date, dateEnd As Date, workflowCalendar As NonWorkDayCalendar)
        Dim actDay As Date = dateStart
        While actDay <= dateEnd
            If hashSet.Contains(actDay) = False And workflowCalendar.IsNonWorkDay(actDay) = False Then
                hashSet.Add(actDay)
            End If
            actDay = actDay.AddDays(1)
        End While
    End Sub

    ''' <summary>
    ''' Returns the working-day set of the heaviest route from this activity to the target, or
    ''' Nothing if the target is unreachable. The recursion follows each successor link's
    ''' SourceActivity.
    ''' </summary>
    Private Function FindCriticalPathInternal(activityToTest As Activity, targeActivity As Activity, criticalPathDict As Dictionary(Of Activity, HashSet(Of Date))) As HashSet(Of Date)
        ' Memo hit, including stored Nothing results, so each activity is evaluated once.
        If criticalPathDict.ContainsKey(activityToTest) Then Return criticalPathDict.Item(activityToTest)
        ' Base case: the route is just the target's own days, with its offset included.
        If targeActivity Is activityToTest Then
            Dim criticalPathDayList As New HashSet(Of Date)
            AddActivityWorkDaysToHashSet(criticalPathDayList, activityToTest, Me.WorkflowCalendar, True)
            criticalPathDict.Add(activityToTest, criticalPathDayList)
            Return criticalPathDayList
        End If

        Dim highestWeightList As HashSet(Of Date) = Nothing
        For Each Successor As ActivityStartLink In activityToTest.Successors
            Dim workDayList As HashSet(Of Date) = FindCriticalPathInternal(Successor.SourceActivity, targeActivity, criticalPathDict)
            If ShouldHighestWeightingBeReplaced(highestWeightList, workDayList) Then
                highestWeightList = workDayList
            End If
        Next

        Dim outputList As HashSet(Of Date) = Nothing
        If highestWeightList IsNot Nothing Then
            ' Copies the winning set so the memoized set of the successor is never mutated by
            ' adding this activity's days.
            outputList = New HashSet(Of Date)(highestWeightList)
            If activityToTest.NotApplicable = False Then
                AddActivityWorkDaysToHashSet(outputList, activityToTest, WorkflowCalendar, True)
            End If
        End If

        ' note: dictionary may return null if no critical path
        ' in this case don't keep re-evaluating the path from this node
        criticalPathDict.Add(activityToTest, outputList)

        Return outputList

    End Function

    ''' <summary>
    ''' A strictly larger count wins, so with a tie of 5 against 5 the first successor seen is kept;
    ''' Nothing never replaces a result.
    ''' </summary>
    Private Function ShouldHighestWeightingBeReplaced(highest As HashSet(Of Date), contender As HashSet(Of Date)) As Boolean
        Return contender IsNot Nothing AndAlso (highest Is Nothing OrElse highest.Count < contender.Count)
    End Function

    ''' <summary>
    ''' Rebuilds the ordered path from the memo, choosing at each step the successor whose stored
    ''' set is largest.
    ''' </summary>
    Private Sub GetHighestValuePathFromDictionary(initialActivity As Activity, targetActivity As Activity, dictionaryToTraverse As Dictionary(Of Activity, HashSet(Of Date)))
        If dictionaryToTraverse.ContainsKey(initialActivity) Then
            Dim itr As Activity = initialActivity
            m_CriticalPath.Add(itr)
            While itr IsNot Nothing And itr IsNot targetActivity
                ' Successors with no set or a Nothing set rank last via Integer.MinValue.
                ' OrderByDescending is stable, so ties keep the successor order.
                itr = itr.Successors.GetActivities.OfType(Of Activity)().OrderByDescending(Function(x)
                                                                                                 Dim criticalPathDays As HashSet(Of Date) = Nothing
                                                                                                 dictionaryToTraverse.TryGetValue(x, criticalPathDays)
                                                                                                 If criticalPathDays IsNot Nothing Then
                                                                                                     Return criticalPathDays.Count
                                                                                                 End If
                                                                                                 Return Integer.MinValue
                                                                                             End Function).First
                m_CriticalPath.Add(itr)
            End While
        End If
    End Sub

    ''' <summary>
    ''' Excludes stoppages and not-applicable activities; WorkDays, WorkingDays and BaselineDays
    ''' read this.
    ''' </summary>
    Private Function CalculatableActivities() As IEnumerable(Of Activity)
        Return m_CriticalPath.Where(Function(a)
                                        Dim jobActivity As JobActivity = TryCast(a, JobActivity)
                                        If jobActivity IsNot Nothing AndAlso jobActivity.IsStoppage Then
                                            ' Stoppages are contained within the other critical path activities and need to be removed before doing some calculations
                                            Return False
                                        End If
                                        Return a.NotApplicable = False
                                    End Function)
    End Function

End Class
