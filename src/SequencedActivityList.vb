' Holds a persisted, sequenced list of activities that meets the activity-collection contract
' without being attached to a workflow. Reforecast queries report nothing suppressed and a
' reforecast call throws. Bulk removals, additions, copies and clears run inside Using blocks of
' the reforecast and resequence suppressors, so suppression covers the whole batch and ends when
' the blocks are disposed. CopyActivitiesFrom works in three passes: it builds the new activities,
' rebuilds predecessor and work-chain links among them, and then inserts them all at one position.
Imports System.Collections.ObjectModel
Imports FenvoRix.Foundation

Public Class SequencedActivityList(Of TActivity As Activity)
  Inherits PersistedSequencedList(Of TActivity)
  Implements IActivityCollection(Of TActivity)

#Region "Disabling Reforecast Suppression Methods"

  ''' <summary>
  ''' This is the message thrown by Reforecast.
  ''' </summary>
  Private Const REFORECASTING_NOT_IMPLEMENTED As String = "Not implemented in this collection as it is not wired up to a Workflow."

  ''' <summary>
  ''' Wraps Nothing, so the Using blocks in this class still get a disposable suppressor even though
  ''' no workflow is attached.
  ''' </summary>
  Public Overridable Function GetReforecastSuppressor() As Suppressor Implements IActivityCollection(Of TActivity).GetReforecastSuppressor
    Return New ReforecastSuppressor(Nothing)
  End Function

  ''' <summary>
  ''' Returns False even inside a suppressor block, because this collection tracks no suppression
  ''' state of its own.
  ''' </summary>
  Public Overridable Function IsReforecastSuppressed() As Boolean Implements IActivityCollection(Of TActivity).IsReforecastSuppressed
    Return False
  End Function

  Public Overridable Function Reforecast() As IEnumerable(Of Workflow) Implements IActivityCollection(Of TActivity).Reforecast
    Throw New InvalidOperationException(REFORECASTING_NOT_IMPLEMENTED)
  End Function

#End Region

#Region "Resequencing"

  ''' <summary>
  ''' The interface passes the base Activity type. Anything that is not a TActivity gives Nothing
  ''' instead of an exception, and everything else is passed to the base Source to move.
  ''' </summary>
  Public Function MoveUp(activity As Activity) As TActivity Implements IActivityCollection(Of TActivity).MoveUp
    If Not TypeOf activity Is TActivity Then
      Return Nothing
    End If
    Return MyBase.Source.MoveUp(DirectCast(activity, TActivity))
  End Function

  ''' <summary>
  ''' Mirrors MoveUp: a wrong type gives Nothing, and otherwise the base Source moves the activity
  ''' down.
  ''' </summary>
  Public Function MoveDown(activity As Activity) As TActivity Implements IActivityCollection(Of TActivity).MoveDown
    If Not TypeOf activity Is TActivity Then
      Return Nothing
    End If
    Return MyBase.Source.MoveDown(DirectCast(activity, TActivity))
  End Function

#End Region

#Region "Performance"

  Public Function GetMilestones() As List(Of TActivity)
    ' Keeps the list order and returns a new list, so the caller can change the result without
    ' changing the collection.
    Return Me.Where(Function(x As TActivity) x.Milestone).ToList()
  End Function

#End Region

#Region "Removals"

  Public Sub RemoveActivitiesByType(serviceType As ServiceType)

    Using Me.GetReforecastSuppressor()
      Using Me.GetResequenceSuppressor()
        ' Matches by key equivalence rather than by reference. ToList takes a snapshot first,
        ' because removing items while enumerating Me would break the enumeration.
        Dim RemeovedActivities As List(Of TActivity) = Me.Where(Function(a As TActivity) IDataKeySupport.Equivalent(a.Service.Type, serviceType)).ToList()
        RemeovedActivities.ForEach(Sub(a As TActivity)
                                      Me.Remove(a)
                                    End Sub)
      End Using
    End Using

  End Sub

  ''' <summary>
  ''' Each activity's successors are handled by the chosen action before the activity itself is
  ''' removed. With Link, removing B from A→B→C makes C gain A as a predecessor.
  ''' </summary>
  Public Overridable Sub RemoveActivities(activitiesToRemove As IEnumerable(Of TActivity), Optional successorDeletionAction As Activity.ActivityDeletionSucessorAction = Activity.ActivityDeletionSucessorAction.DoNothing)

    Using Me.GetResequenceSuppressor()
      Using Me.GetReforecastSuppressor()

        For Each act As TActivity In activitiesToRemove
          Select Case successorDeletionAction
            Case Activity.ActivityDeletionSucessorAction.Delete
              ' Removes every successor from GetAllSuccessors that is a TActivity; successors of
              ' any other type stay in the list.
              act.GetAllSuccessors().OfType(Of TActivity).ToList.ForEach(Sub(x) Me.Remove(x))
            Case Activity.ActivityDeletionSucessorAction.Link
              ' The predecessors are snapshotted once per removed activity. Each predecessor
              ' link's DestinationActivity is the earlier activity, and each successor link's
              ' SourceActivity is the later one.
              Dim predecessors = DirectCast(act.Predecessors, IEnumerable(Of ActivityStartLink)).ToList()
              For Each successor In act.Successors.ToList()
                predecessors.ForEach(Sub(p As ActivityStartLink)
                                       successor.SourceActivity.AddPredecessor(p.DestinationActivity)
                                     End Sub)
              Next
            Case Activity.ActivityDeletionSucessorAction.DoNothing
              '  Do nothing
            Case Else
              ' This throws in the middle of the loop, so any activities processed earlier have
              ' already been removed.
              Throw New NotImplementedException("Deletion Action """ & successorDeletionAction.ToString() & """ not implemented.")
          End Select
          ' Removal comes after the successor handling so the removed activity's links can still
          ' be read above.
          Me.Remove(act)
        Next

      End Using
    End Using

  End Sub

#End Region

#Region "Additions"

  ''' <summary>
  ''' Only reforecasting is suppressed here; resequencing runs as the base AddRange does it.
  ''' </summary>
  Public Overrides Sub AddRange(items As IEnumerable(Of TActivity))
    Using Me.GetReforecastSuppressor()
      MyBase.AddRange(items)
    End Using
  End Sub

  ''' <summary>
  ''' Returns a map from each source PrimaryKey to its new activity. A duplicate source key makes
  ''' Dictionary.Add throw. sourceActivities is enumerated twice, so it must give the same items
  ''' each time.
  ''' </summary>
  Public Function CopyActivitiesFrom(Of TSourceActivity As Activity)(sourceActivities As IEnumerable(Of TSourceActivity), activityConstructorFunction As Func(Of TSourceActivity, TActivity), Optional insertBeforeActivity As TActivity = Nothing, Optional postCopyAction As Action(Of TActivity) = Nothing, Optional activityContractDetailsToCopy As Workflow.ContractActiveSectionsEnum = Workflow.ContractActiveSectionsEnum.None) As Dictionary(Of Guid, TActivity)

    Dim SourceActivityId_NewActivity_Map As New Dictionary(Of Guid, TActivity)
    Dim newActivities As New List(Of TActivity)

    For Each originalActivitiy In sourceActivities
      Dim newActivity As TActivity = activityConstructorFunction.Invoke(originalActivitiy)
      newActivity.Service = originalActivitiy.Service
      newActivity.Duration = originalActivitiy.Duration
      newActivity.Milestone = originalActivitiy.Milestone
      newActivity.Offset = originalActivitiy.Offset
      newActivity.User = originalActivitiy.User
      newActivity.ServiceProvider = originalActivitiy.ServiceProvider
      newActivity.ReforecastBaselines = originalActivitiy.ReforecastBaselines
      newActivity.ServiceDescriptionFreeTextOverride = originalActivitiy.ServiceDescriptionFreeTextOverride
      newActivity.MasterSubBulkChangeable = originalActivitiy.MasterSubBulkChangeable
      newActivity.ClientPortalProgressActivity = originalActivitiy.ClientPortalProgressActivity
      newActivity.ClientPortalContractWeight = originalActivitiy.ClientPortalContractWeight
      newActivity.AutoCarbonCopyUponCompletion = originalActivitiy.AutoCarbonCopyUponCompletion
      newActivity.ShouldWorkChainPropagateBookedStartDate = originalActivitiy.ShouldWorkChainPropagateBookedStartDate
      newActivity.ShouldWorkChainPropagateCompletionNA = originalActivitiy.ShouldWorkChainPropagateCompletionNA

      'Work Flow Contract Details
      If activityContractDetailsToCopy.HasFlag(Workflow.ContractActiveSectionsEnum.StartTime) Then
        newActivity.IsContractTrigger = originalActivitiy.IsContractTrigger
      End If
      ' With None, neither contract flag is set; StartTime copies IsContractTrigger and
      ' ComparisonSelection copies IsContractComparison, and both flags can be set together.
      If activityContractDetailsToCopy.HasFlag(Workflow.ContractActiveSectionsEnum.ComparisonSelection) Then
        newActivity.IsContractComparison = originalActivitiy.IsContractComparison
      End If

      ' Runs on each new activity before any links are rebuilt and before anything is inserted.
      If postCopyAction IsNot Nothing Then
        postCopyAction.Invoke(newActivity)
      End If
      newActivities.Add(newActivity)
      SourceActivityId_NewActivity_Map.Add(originalActivitiy.PrimaryKey, newActivity)
    Next

    '  Predecessor mapping
    For Each sourceActivity As TSourceActivity In sourceActivities

      Dim destinationActivity As TActivity = Nothing
      If SourceActivityId_NewActivity_Map.TryGetValue(sourceActivity.PrimaryKey, destinationActivity) Then

        For Each sourePred As ActivityStartLink In sourceActivity.Predecessors
          Dim destinationPred As TActivity = Nothing
          ' Links to activities outside the copied set are dropped. Copying B and C from A→B→C
          ' gives a B' with no predecessor and a C' that follows B'.
          If SourceActivityId_NewActivity_Map.TryGetValue(sourePred.DestinationActivity.PrimaryKey, destinationPred) Then
            destinationActivity.AddPredecessor(destinationPred)
          End If
        Next

        'Work chain previous
        If sourceActivity.WorkChainPreviousActivity IsNot Nothing Then
          Dim destinationPredecessor As TActivity = Nothing
          ' The work-chain link is kept only when the previous activity was copied too.
          If SourceActivityId_NewActivity_Map.TryGetValue(sourceActivity.WorkChainPreviousActivity.PrimaryKey, destinationPredecessor) Then
            destinationActivity.WorkChainPreviousActivity = destinationPredecessor
          End If
        End If

      End If

    Next

    'Insert location
    Dim insertLocation As Integer = Me.Count
    ' Defaults to appending at the end. An insertBeforeActivity that is missing throws before
    ' anything is inserted, leaving the list unchanged.
    If insertBeforeActivity IsNot Nothing Then
      insertLocation = Me.IndexOf(insertBeforeActivity)
      If insertLocation = -1 Then Throw New ArgumentOutOfRangeException("insertBeforeActivity", "Cannot find insertBeforeActivity in this collection.")
    End If

    'Add order matters, so do this last
    Using Me.GetReforecastSuppressor()
      Using Me.GetResequenceSuppressor()
        ' Inserting the reversed list at a fixed index keeps the source order: X, Y, Z inserted as
        ' Z, Y, X at index 2 end up as X, Y, Z ahead of the item that was at 2.
        newActivities.AsEnumerable().Reverse().ToList().ForEachWithIndex(Sub(x As TActivity, i As Integer) Me.Insert(insertLocation, x))
      End Using
    End Using

    Return SourceActivityId_NewActivity_Map

  End Function

#End Region

#Region "Remove Extensions (disable reforecasting)"

  ''' <summary>
  ''' Clearing is routed through the reforecast suppressor, as removals and additions are.
  ''' </summary>
  Protected Overrides Sub ClearItems()
    Using Me.GetReforecastSuppressor()
      MyBase.ClearItems()
    End Using
  End Sub

#End Region

  ''' <summary>
  ''' A label for the list (the owner names it, e.g. "Variation Activities Collection"), for
  ''' debugging and messages only; nothing reads it to decide anything.
  ''' </summary>
  Public Property Name As String

End Class
