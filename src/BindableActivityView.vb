Imports FenvoRix.Foundation
Imports System.ComponentModel

''' <summary>
''' View class of  CsBindingList that filters activities from a sourceCollection. 
''' </summary>
''' <typeparam name="TActivity">The type of the activity.</typeparam>
Public Class BindableActivityView(Of TActivity As Activity)
    Inherits BindableViewPersistedSequenceList(Of TActivity, SequencedActivityList(Of TActivity))

    ''' <summary>
    ''' Initializes a new instance of the <see cref="M:FenvoRix.OnSiteBusinessEntities.BindableActivityView`1"/> class.
    ''' </summary>
    ''' <param name="sourceCollection">The source collection.</param>
    Public Sub New(sourceCollection As SequencedActivityList(Of TActivity))
        ' The view starts from the given sequenced list; removals and child creation below go
        ' through that same list.
        MyBase.New(sourceCollection)
    End Sub

    ''' <summary>
    ''' Determines whether the list is sorted by sequence ascending.
    ''' </summary>
    ''' <returns>
    '''   <c>true</c> if this instance is sorted by sequence ascending; otherwise, <c>false</c>.
    ''' </returns>
    Public Overrides Function IsSortedBySequenceAscending() As Boolean

        ' Sort direction and sort property must match first. An empty or single-item list then
        ' counts as sorted without asking the base check.
        Return (IsSortedCore AndAlso SortDirectionCore = ListSortDirection.Ascending AndAlso
                SortPropertyCore.Name = Activity.SequenceDescriptor.Name) AndAlso
               (If(Count > 1, MyBase.IsSortedBySequenceAscending(), True))
    End Function


    ''' <summary>
    ''' Remove the activity and its children from the Workflow. An activity may have a different successor depending on the value of successorDeletionAction.
    ''' </summary>
    ''' <param name="activitiesToRemove">The activity to remove from this workflow.</param>
    ''' <param name="successorDeletionAction">The action to perform on the activity's successor.</param>
    Public Sub RemoveActivities(activitiesToRemove As IEnumerable(Of TActivity), Optional successorDeletionAction As Activity.ActivityDeletionSucessorAction = Activity.ActivityDeletionSucessorAction.DoNothing)
        ' The nested Using blocks release the resequence suppressor before the reforecast
        ' suppressor, and both are released even if the removal throws.
        Using SourceCollection.GetReforecastSuppressor()
            Using SourceCollection.GetResequenceSuppressor()
                ' Handlers are detached before removal, so this view stops handling events
                ' from the removed activities.
                Call activitiesToRemove.ToList.ForEach(Sub(x) RemoveEventHandlers(x))
                SourceCollection.RemoveActivities(activitiesToRemove, successorDeletionAction)
                Refresh()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Remove the complete set of Activities in the workflow by ServiceType early exit if ServiceType has no Activities.
    ''' </summary>
    ''' <param name="serviceType">Type of the service.</param>
    Public Sub RemoveActivitiesByType(serviceType As ServiceType)
        Using SourceCollection.GetReforecastSuppressor()
            Using SourceCollection.GetResequenceSuppressor()
                ' Handlers are detached from every item in the source collection, not only
                ' those of the given service type. Refresh attaches them again to the items the
                ' view still shows.
                Call SourceCollection.ToList.ForEach(Sub(x) RemoveEventHandlers(x))
                SourceCollection.RemoveActivitiesByType(serviceType)
                Refresh()
            End Using
        End Using
    End Sub


    ''' <summary>
    ''' Adds event handlers for the activity.
    ''' </summary>
    ''' <param name="forItem">The item to add handlers for.</param>
    Protected Overrides Sub AddEventHandlers(forItem As TActivity)
        MyBase.AddEventHandlers(forItem)
        ' The handler is attached by the same AddressOf target that RemoveEventHandlers
        ' detaches, so the add and remove calls stay paired.
        AddHandler forItem.ActivityChildCreated, AddressOf ActivityChildCreatedEvent

    End Sub


    ''' <summary>
    ''' Removes event handlers for the activity.
    ''' </summary>
    ''' <param name="forItem">The item to remove handlers for.</param>
    Protected Overrides Sub RemoveEventHandlers(forItem As TActivity)
        MyBase.RemoveEventHandlers(forItem)

        RemoveHandler forItem.ActivityChildCreated, AddressOf ActivityChildCreatedEvent
    End Sub

    ''' <summary>
    ''' Handles the ActivityChildCreated event.
    ''' </summary>
    ''' <param name="sender">The sender.</param>
    ''' <param name="e">The <see cref="ActivityChildCreatedEventArgs"/> instance containing the event data.</param>
    Private Sub ActivityChildCreatedEvent(sender As Object, e As ActivityChildCreatedEventArgs)

        Select Case e.ChildCreationType
            Case ActivityChildCreatedEventArgs.ChildCreationTypeEnum.CarbonCopy
                ' A carbon copy is shown only when it is a TActivity and passes the view
                ' filter. Otherwise it is reported as added but not displayed.
                If TypeOf e.CreatedActivity Is TActivity AndAlso ItemFilterFunction(TryCast(e.CreatedActivity, TActivity)) Then
                    AddEventHandlers(TryCast(e.CreatedActivity, TActivity))
                    Refresh()
                Else
                    ' TryCast yields Nothing when the created activity is not a TActivity, so
                    ' Nothing can be passed here.
                    OnAddedItemNotDisplayed(TryCast(e.CreatedActivity, TActivity))
                End If

            Case ActivityChildCreatedEventArgs.ChildCreationTypeEnum.DefectActivity
                ' Defect activities are never shown in this view.
                OnAddedItemNotDisplayed(TryCast(e.CreatedActivity, TActivity))

            Case Else
                ' Any creation type without a case here fails loudly.
                Throw New NotImplementedException("Child Creation Type " & ControlChars.Quote & e.ChildCreationType.ToString & ControlChars.Quote & " not implemented.")
        End Select
    End Sub


End Class
