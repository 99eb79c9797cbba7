Public Class ExecutiveWorkflowRevenueServiceCollection
    Inherits Foundation.BusinessEntityCollection(Of ExecutiveWorkflowRevenueService)

    Public Sub New(parentExecutiveWorkflowRevenueService As ExecutiveWorkflowRevenueReport)
        ' Held weakly so this list does not keep its report alive. OnListChanged skips the
        ' report refresh once the report has been collected.
        m_WeakExecutiveWorkflowRevenueReportReference = New WeakReference(parentExecutiveWorkflowRevenueService)
    End Sub

    Private m_WeakExecutiveWorkflowRevenueReportReference As WeakReference

    ''' <summary>
    ''' While suppressed, Resequence only sets a flag. Starting suppression clears the flag, and
    ''' ending it renumbers once if any call was deferred. This avoids renumbering on every
    ''' insert or remove in a batch.
    ''' </summary>
    Private ReadOnly m_ResequenceSuppressor As New Foundation.SuppressorGenerator(
        Sub()
            m_ResequenceNeeded = False
        End Sub,
        Sub()
            If (m_ResequenceNeeded) Then
                Resequence()
            End If
        End Sub)

    Public ReadOnly Property ResequenceSuppressor As Foundation.SuppressorGenerator
        Get
            Return m_ResequenceSuppressor
        End Get
    End Property

    Public Function CopyAsRevenueServiceSet(ByVal revenueServiceSetDescription As String) As RevenueReportServiceSet
        Dim revenueServiceSet As New RevenueReportServiceSet() With {
            .Description = revenueServiceSetDescription}

        Dim revenueServiceSetItems = Me.Select(Function(x) New RevenueReportServiceSetItem(revenueServiceSet, x))
        revenueServiceSet.RevenueServices.AddRange(revenueServiceSetItems)

        Return revenueServiceSet

    End Function
    Public Overrides Function MoveUp(entityMovingUp As ExecutiveWorkflowRevenueService) As ExecutiveWorkflowRevenueService
        ' Moves swap list positions and Sequence values together. So they are refused,
        ' returning Nothing, unless the list is sorted ascending by Sequence after re-sorting.
        Me.ReSort(True)
        If Not IsSortedBySequenceAscending Then
            Return Nothing
        End If

        ' A moving item still at Integer.MinValue gets the next number above the current
        ' maximum before the swap, so the swap uses real numbers.
        If entityMovingUp.Sequence = Integer.MinValue Then
            entityMovingUp.Sequence = GetNextSequenceNumber()
        End If

        Dim swapItem As ExecutiveWorkflowRevenueService = Nothing

        swapItem = MyBase.MoveUp(entityMovingUp)

        If swapItem IsNot Nothing Then
            Dim temp = entityMovingUp.Sequence
            entityMovingUp.Sequence = swapItem.Sequence
            swapItem.Sequence = temp
        End If

        Return swapItem

    End Function

    Public Overrides Function MoveDown(entityMovingDown As ExecutiveWorkflowRevenueService) As ExecutiveWorkflowRevenueService
        Me.ReSort(True)
        If Not IsSortedBySequenceAscending Then
            Return Nothing
        End If

        Dim swapItem As ExecutiveWorkflowRevenueService = MyBase.MoveDown(entityMovingDown)

        If swapItem IsNot Nothing Then
            ' A neighbour still at Integer.MaxValue is given the next number above the current
            ' maximum before the values are swapped.
            If swapItem.Sequence = Integer.MaxValue Then
                swapItem.Sequence = GetNextSequenceNumber()
            End If

            Dim temp = entityMovingDown.Sequence
            entityMovingDown.Sequence = swapItem.Sequence
            swapItem.Sequence = temp
        End If

        Return swapItem

    End Function

    Public Function GetTotalRevenuePercentage() As Decimal

        ' An empty list totals 0.
        Return Me.Sum(Function(x) x.RevenuePercentage)

    End Function

    Public Function GetRevenueActivities(ByVal jobToExamine As Job) As ObjectModel.ReadOnlyCollection(Of ExecutiveWorkflowRevenueActivity)
        'Add All from Me
        '     - and a {ReportingService / corresponding applicable JobActivity}

        'Order By JobActivity.Sequence, then Dedupe by JobActivityService prior to creating the output dictionary
        Dim activityByService As Dictionary(Of Foundation.IDataKey, JobActivity) =
                jobToExamine.Activities.OrderBy(Function(a) a.Sequence).GroupBy(Function(a) a.Service).Select(
                Function(a) a.First).ToDictionary(Of Foundation.IDataKey)(Function(a) a.Service, Foundation.IDataKeySupport.GetComparerByDataKey())

        '     - and a {ReportingService / corresponding applicable JobActivity}
        Return Me.Select(Function(x) x.GetRevenueActivity(activityByService)).Where(Function(x) x IsNot Nothing).ToList().AsReadOnly()

    End Function

    Public Sub Resequence()
        If ResequenceSuppressor.IsSuppressed Then
            m_ResequenceNeeded = True
            Exit Sub
        End If

        ' This changes only the Sequence values, not the list positions. Gaps and ties are
        ' closed up: sequences 5, 2, 9 become 2, 1, 3.
        Dim sequencedServices = Me.OrderBy(ExecutiveWorkflowRevenueService.GetSequenceSortingSupporter).ToList()
        Foundation.IEnumerableExtensions.ForEachWithIndex(sequencedServices, Sub(s, i) s.Sequence = i + 1)

    End Sub
    Private m_ResequenceNeeded As Boolean

    Public Function IsSortedBySequenceAscending() As Boolean
        ' An empty list counts as sorted, so moves on it get past this check.
        If Not Me.Any Then
            Return True 'Any & all descriptions apply to Empty Sets
        End If

        'First Test the SortStates & properties.. (Bit And, no shortcircuit, before the name check).
        If Not (Me.IsSortedCore And
                Me.SortDirectionCore = System.ComponentModel.ListSortDirection.Ascending AndAlso
                String.Equals(Me.SortPropertyCore.Name, ExecutiveWorkflowRevenueService.SequenceDescriptor.Name)) Then
            Return False
        End If


        'Then Go through the collection & look for any index with a lower Sequence than the index before it.
        'Everything to the right has to be greater than or equal to each preceding number without exception.
        Return Me.Select(Function(s, i) i).All(Function(index) index = 0 OrElse Not Me.Item(index).Sequence < Me.Item(index - 1).Sequence)

    End Function

    Private Function GetNextSequenceNumber() As Integer
        ' Items still at Integer.MaxValue are left out of the maximum; with none left this returns 1.
        Return Me.Select(Function(s) s.Sequence).Where(Function(q) q < Integer.MaxValue).DefaultIfEmpty(0).Max() + 1

    End Function

    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As ExecutiveWorkflowRevenueService)

        ' The index starts at 0 while Resequence numbers from 1. This value only places the
        ' new item until the renumbering below. Items being loaded keep their stored Sequence
        ' and are not renumbered.
        If Not item.IsLoading And Not ResequenceSuppressor.IsSuppressed Then
            'Give it the same index/sequence & fix up the others
            item.Sequence = index
        End If

        MyBase.InsertItem(index, item)

        If Not item.IsLoading Then
            Resequence()
        End If

    End Sub

    Protected Overrides Sub OnItemRemoved(item As ExecutiveWorkflowRevenueService)
        Call MyBase.OnItemRemoved(item)
        'Don't re-set the removed item's Sequence; just renumber the remaining items.
        Resequence()

    End Sub

    'Keep the parent report's revenue weighting cache & description current when the list changes
    Protected Overrides Sub OnListChanged(e As System.ComponentModel.ListChangedEventArgs)
        Call MyBase.OnListChanged(e)
        Dim reportValue = DirectCast(m_WeakExecutiveWorkflowRevenueReportReference.Target, ExecutiveWorkflowRevenueReport)

        If reportValue Is Nothing Then
            Exit Sub

        End If
        'Invalidate the cached revenue weighting rollup when items are deleted or the list is reset
        If e.ListChangedType = ComponentModel.ListChangedType.ItemDeleted Or e.ListChangedType = ComponentModel.ListChangedType.Reset Then
            reportValue.InvalidateTotalRevenueWeightingCache()
        End If

        ' The description is refreshed on every list change, not only on deletes or resets.
        reportValue.RefreshRevenueReportDescription()

    End Sub

End Class
