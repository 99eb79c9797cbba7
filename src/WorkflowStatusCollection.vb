Imports System.Collections.ObjectModel
Imports FenvoRix.Foundation
''' <summary>
''' This derived collection class is used to contain objects of type <see cref="WorkflowStatus"/>.  The workflow status in the class guaruntees
''' at sequence of "1" through "n" is always maintained with 1 being the start state.
''' </summary>
''' <typeparam name="TWorkflowStatus">A type derived from <see cref="WorkflowStatus"/></typeparam>
Public Class WorkflowStatusCollection(Of TWorkflowStatus As WorkflowStatus)
    Inherits BusinessEntityCollection(Of TWorkflowStatus)

    public overrides Function MoveDown(workflowStatus As TWorkflowStatus) as TWorkflowStatus
        ' we don't want the last workflowstatus to be movable since it should always remain as "done" state.
        if workflowStatus Is me.OrderBy(function (ws) ws.Sequence).Last() then
            ' Nothing is the same result the caller gets when the base move does nothing.
            Return Nothing 
        else
            dim movedItem = MyBase.MoveDown(workflowStatus)
    
            If(movedItem IsNot Nothing) Then
                ' These items have already changed in the collection.
                ' however, we need to adjust the sequence numbers.
                Dim sequence = workflowStatus.Sequence
                ' The base move has already reordered the items, so swapping their Sequence
                ' values keeps Sequence in step with the new order. Each assignment can raise
                ' PropertyChanged and rerun the recalculation.
                workflowStatus.Sequence = movedItem.Sequence
                movedItem.Sequence = sequence
            End If

            ' sort order has changed
            return movedItem
        end if
    End Function

    public overrides Function MoveUp(workflowStatus As TWorkflowStatus) as TWorkflowStatus
        ' we don't want the first workflowstatus to be movable since it should always remain as "NEW" state.
        if workflowStatus Is me.OrderBy(function (ws) ws.Sequence).First() then
            Return Nothing 
        else
            dim movedItem = MyBase.MoveUp(workflowStatus)

            if movedItem isnot nothing then
                ' These items have already changed in the collection.
                ' however, we need to adjust the sequence numbers.
                Dim sequence = workflowStatus.Sequence
                workflowStatus.Sequence = movedItem.Sequence
                movedItem.Sequence = sequence
            end if

            ' sort order has changed
            return movedItem
        end If            
    End Function


    ''' <summary>
    ''' Resorts the workflow sequence (if possible) and reassigns the sequence numbers in an unbroken set starting with 1.
    ''' </summary>
    public Sub ReSequence()
        dim list = Me.OrderBy(function (ws as TWorkflowStatus) ws.Sequence).ToList()
        ' Every Sequence assignment can trigger a full recalculation through the handler, once
        ' per item.
        list.ForEachWithIndex(Sub (ws, index) ws.Sequence = index)
    End Sub

    ''' <summary>
    ''' Discards all the changes and resets the property changed handlers in case the user canceled the update.
    ''' </summary>
    Public Sub Discard()
        For Each ws In Me
            ' The items stay in the collection, but later changes to them no longer trigger
            ' recalculation.
            RemoveHandler ws.PropertyChanged, AddressOf WorkflowStatus_PropertyChanged
        Next
    End Sub

    Protected Overrides Sub OnItemInserted(item As TWorkflowStatus)
        ' this collection needs to respond to changes in the workflowstatus
        AddHandler item.PropertyChanged, AddressOf WorkflowStatus_PropertyChanged
        ' Only an auto-recalculated item changes the numbered set. Other inserts skip the
        ' recalculation.
        If item.IsAutoRecalculatedStatus Then ReCalculateWorkflowSequenceNumbers
        MyBase.OnItemInserted(item)
    End Sub

    Protected Overrides Sub OnItemRemoved(item As TWorkflowStatus)
        ' we dont really need to keep up with this object anymore.
        RemoveHandler item.PropertyChanged, AddressOf WorkflowStatus_PropertyChanged
        ' The handler is detached first, so the removed item no longer drives recalculation.
        ' The remaining items are then renumbered to close the gap.
        ReSequence
        MyBase.OnItemRemoved(item)
    End Sub

    ''' <summary>
    ''' Gets the list of statuses that can possibly be recalculated.  It is up to the concrete repository/class to refine this further if needed.
    ''' </summary>
    ''' <returns></returns>
    Protected Overridable Function GetWorkflowSequencableStatuses() As IEnumerable (Of TWorkflowStatus)
        Return Me.Where (Function(ws) ws.IsAutoRecalculatedStatus And ws.IsActive )
    End Function

    ''' <summary>
    ''' Recalculates the workflow sequence numbers only from those items in the list that can be recalculated.  The exitsing sort order is kept.
    ''' </summary>
    Protected Sub ReCalculateWorkflowSequenceNumbers()

        Dim sequencableStatuses = GetWorkflowSequencableStatuses().OrderBy(Function(jws) jws.Sequence).ToList()
        ' Except uses default equality, so an override that narrows the sequencable set puts
        ' the excluded items here.
        Dim nonSequencableStatuses = Me.Except(sequencableStatuses).OrderBy(function(jws) jws.Sequence).ToList()

        ' The workflow sequence that can be recalculated starts with 1
        sequencableStatuses.ForEachWithIndex(Sub(jws, index)
                                                 jws.WorkflowSequenceNumber = index
                                             End Sub)

        ' The workflow statuses that are exempt have no workflow sequence number.
        nonSequencableStatuses.ForEachWithIndex(Sub(jws, index)
                                                    jws.WorkflowSequenceNumber = Nothing
                                                End Sub)
    End sub

    Protected Overridable Sub WorkflowStatus_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' Changes to any other property are ignored.
        If (e.PropertyName = WorkflowStatus.IsActiveDescriptor.Name) Then
            '' The user has added, deleted or sequenced a new workflow
            ReCalculateWorkflowSequenceNumbers()
        else if (e.PropertyName = WorkflowStatus.IsAutoRecalculatedStatusDescriptor.Name) Then
            '' The user may have changed the sequence order by setting this property.
            ReCalculateWorkflowSequenceNumbers()

        else If (e.PropertyName = WorkflowStatus.SequenceDescriptor.Name) Then
            ReCalculateWorkflowSequenceNumbers()
        End If
    End Sub

End Class
