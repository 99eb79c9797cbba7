' Presents a read-only, bindable report over a set of workflows. Each workflow is wrapped in a
' data row kept in an internal sortable list. A separate public list holds those data rows
' followed by one statistic row for each statistic type that any displayed column requests. Every
' list, enumeration and typed-list call reads the public list, while sort calls go to the internal
' list. When the internal list reports a finished sort, the public list is rebuilt in the new
' order, bound clients get a Reset, and then SortComplete is raised. Statistics are computed from
' data-row values only and cached per column and type.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports FenvoRix.Foundation


''' <summary>
''' Every member that would change the contents throws NotSupportedException, so the contents change
''' only through the constructors and RebuildPublicList.
''' </summary>
Public Class ExecutiveWorkflowReportRows
    Implements IBindingList
    Implements IRaiseItemChangedEvents
    Implements ITypedList
    Implements IMultiSortableBindingList
    Implements IList(Of WorkflowReportRow)

    ''' <summary>
    ''' Holds what clients see: the data rows in their current order, followed by the statistic
    ''' rows. RebuildPublicList refills it from scratch.
    ''' </summary>
    Private WithEvents m_PublicList As New DynamicEntityBindingList(Of WorkflowReportRow)

    Private _ColumnsToDisplay As IEnumerable(Of ExecutiveReportColumnWrapper)

    ''' <summary>
    ''' The rows are created with this instance as their owner. Both fields must be set before
    ''' RebuildPublicList, which reads InternalList and ColumnsToDisplay. GetItemsForPublicList is
    ''' overridable and runs here, so an override executes before a derived class's own field
    ''' initializers.
    ''' </summary>
    Private Sub New(internalItems As IEnumerable(Of Workflow), columnsToDisplay As IEnumerable(Of ExecutiveReportColumnWrapper))
        m_InternalList = internalItems.Select(Of WorkflowReportDataRow)(Function(it) New WorkflowReportDataRow(it, Me)).ToDynamicEntityBindingList
        _ColumnsToDisplay = columnsToDisplay
        RebuildPublicList()
    End Sub

    ''' <summary>
    ''' Only the workflows that meet every active column filter become rows.
    ''' </summary>
    Protected Sub New(internalItems As IEnumerable(Of Workflow), columnFilters As IEnumerable(Of WorkflowColumnFilter), columnsToDisplay As IEnumerable(Of ExecutiveReportColumnWrapper))
        ' An empty filter set keeps every workflow, and a filter whose Active is False never
        ' excludes one. ToList evaluates the filters once, before the rows are built.
        Me.New(internalItems.Where(Function(w) columnFilters.All(Function(cf) Not cf.Active OrElse cf.WorkflowMeetsFilter(w))).ToList, columnsToDisplay)
    End Sub

    ''' <summary>
    ''' Rows of another collection (e.g. one group), rebuilt so that this collection owns them.
    ''' </summary>
    Protected Sub New(internalItems As IEnumerable(Of WorkflowReportDataRow), columnsToDisplay As IEnumerable(Of ExecutiveReportColumnWrapper))
        ' Only the referenced workflows are kept, so the passed-in rows are not reused and the new
        ' rows point at this collection.
        Me.New(internalItems.Select(Function(r) r.ReferencedWorkflow).ToList, columnsToDisplay)
    End Sub


    ''' <summary>
    ''' Gets the Columns that can be displayed in this report.
    ''' </summary>
    ''' <value>The Columns to display.</value>
    Public ReadOnly Property ColumnsToDisplay As IEnumerable(Of ExecutiveReportColumnWrapper)
        Get
            Return _ColumnsToDisplay
        End Get
    End Property

    ''' <summary>
    ''' Gets the internalList for non constrained work.
    ''' </summary>
    ''' <value>The internal list.</value>
    Protected ReadOnly Property InternalList As IEnumerable(Of WorkflowReportDataRow)
        Get
            Return m_InternalList
        End Get
    End Property

    ''' <summary>
    ''' The internal list.
    ''' </summary>
    Private WithEvents m_InternalList As CsBindingList(Of WorkflowReportDataRow)
    ''' <summary>
    ''' Gets the count of the internal list.
    ''' </summary>
    ''' <value>The count.</value>
    Public ReadOnly Property InternalCount As Integer
        Get
            ' Counts data rows only.
            Return m_InternalList.Count
        End Get
    End Property

#Region "ICollection Implementation"

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

    ''' <summary>
    ''' Enumerates the public list, so the statistic rows come after the data rows.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator(Of WorkflowReportRow) Implements IEnumerable(Of WorkflowReportRow).GetEnumerator
        Return m_PublicList.GetEnumerator
    End Function

    Public ReadOnly Property Count As Integer Implements ICollection.Count, ICollection(Of WorkflowReportRow).Count
        Get
            ' Includes the statistic rows, unlike InternalCount.
            Return m_PublicList.Count
        End Get
    End Property

    Public ReadOnly Property IsSynchronized As Boolean Implements ICollection.IsSynchronized
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property SyncRoot As Object Implements ICollection.SyncRoot
        Get
            ' Locking uses the public list object, while IsSynchronized reports that the
            ' collection itself does no synchronization.
            Return m_PublicList
        End Get
    End Property

    Public Sub CopyTo(ByVal array As Array, ByVal index As Integer) Implements ICollection.CopyTo
        ' The array must actually be a WorkflowReportRow array, or DirectCast throws
        ' InvalidCastException.
        Me.CopyTo(DirectCast(array, WorkflowReportRow()), index)
    End Sub

    Public ReadOnly Property IsReadOnly As Boolean Implements ICollection(Of WorkflowReportRow).IsReadOnly, IList.IsReadOnly
        Get
            Return True
        End Get
    End Property

    Public Sub Clear() Implements IList.Clear, ICollection(Of WorkflowReportRow).Clear
        Throw New NotSupportedException(Me.GetType.Name & " is read-only, you cannot clear all items.")
    End Sub

    Public Function Contains(item As WorkflowReportRow) As Boolean Implements ICollection(Of WorkflowReportRow).Contains
        Return m_PublicList.Contains(item)
    End Function

    Public Function Remove(item As WorkflowReportRow) As Boolean Implements ICollection(Of WorkflowReportRow).Remove
        ' Returns False when the item is absent. When the item is found, RemoveAt throws, so
        ' nothing is ever removed.
        Dim index = IndexOf(item)
        If index <> -1 Then RemoveAt(index)
    End Function

    Private Sub CopyTo(array() As WorkflowReportRow, arrayIndex As Integer) Implements ICollection(Of WorkflowReportRow).CopyTo
        m_PublicList.CopyTo(array, arrayIndex)
    End Sub

    Private Sub Add(item As WorkflowReportRow) Implements ICollection(Of WorkflowReportRow).Add
        ' Goes through Insert, so it throws like every other mutation.
        Insert(Count, item)
    End Sub

#End Region

#Region "IList Implemenation"

    Public ReadOnly Property IsFixedSize As Boolean Implements IList.IsFixedSize
        Get
            Return True
        End Get
    End Property

    Private Property Item1(ByVal index As Integer) As Object Implements IList.Item
        Get
            Return Me(index)
        End Get
        Set(ByVal value As Object)
            ' The cast happens first, so a value of another type throws InvalidCastException
            ' before the read-only setter can throw NotSupportedException.
            Me(index) = DirectCast(value, WorkflowReportRow)
        End Set
    End Property

    Public Function IndexOf(ByVal value As Object) As Integer Implements IList.IndexOf
        Return IndexOf(DirectCast(value, WorkflowReportRow))
    End Function

    Public Sub Insert(ByVal index As Integer, ByVal value As Object) Implements IList.Insert
        Me.Insert(index, DirectCast(value, WorkflowReportRow))
    End Sub

    Public Sub Remove(ByVal value As Object) Implements IList.Remove
        Me.Remove(DirectCast(value, WorkflowReportRow))
    End Sub

    Public Sub RemoveAt(ByVal index As Integer) Implements IList(Of WorkflowReportRow).RemoveAt, IList.RemoveAt
        Throw New NotSupportedException(Me.GetType.Name & " is read-only, you cannot remove an item.")
    End Sub

    Private Function Add1(ByVal value As Object) As Integer Implements IList.Add
        Me.Add(DirectCast(value, WorkflowReportRow))
    End Function

    Private Function Contains1(ByVal value As Object) As Boolean Implements IList.Contains
        Return Me.Contains(DirectCast(value, WorkflowReportRow))
    End Function

    Default Public Property Item(ByVal index As Integer) As WorkflowReportRow Implements IList(Of WorkflowReportRow).Item
        Get
            Return m_PublicList.Item(index)
        End Get
        Set(ByVal value As WorkflowReportRow)
            Throw New NotSupportedException(Me.GetType.Name & " is read-only, you cannot set an item.")
        End Set
    End Property

    Public Function IndexOf(item As WorkflowReportRow) As Integer Implements IList(Of WorkflowReportRow).IndexOf
        Return m_PublicList.IndexOf(item)
    End Function

    Public Sub Insert(index As Integer, item As WorkflowReportRow) Implements IList(Of WorkflowReportRow).Insert
        Throw New NotSupportedException(Me.GetType.Name & " is read-only, you cannot insert an item.")
    End Sub

#End Region

#Region "IBindingList(Of WorkflowReportRow) Implementation"

    Public Shadows Event ListChanged As ListChangedEventHandler Implements IBindingList.ListChanged
    Public ReadOnly Property SortDirection As ListSortDirection Implements IBindingList.SortDirection
        Get
            ' Sort state is read from the internal list because only the data rows are sorted; the
            ' statistic rows stay at the end.
            Return m_InternalList.SortDirection
        End Get
    End Property

    Public ReadOnly Property SortProperty As PropertyDescriptor Implements IBindingList.SortProperty
        Get
            Return m_InternalList.SortProperty
        End Get
    End Property

    Public ReadOnly Property SupportsChangeNotification As Boolean Implements IBindingList.SupportsChangeNotification
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property SupportsSearching As Boolean Implements IBindingList.SupportsSearching
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property SupportsSorting As Boolean Implements IBindingList.SupportsSorting
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property AllowEdit As Boolean Implements IBindingList.AllowEdit
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property AllowNew As Boolean Implements IBindingList.AllowNew
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property AllowRemove As Boolean Implements IBindingList.AllowRemove
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property IsSorted As Boolean Implements IBindingList.IsSorted
        Get
            Return m_InternalList.IsSorted
        End Get
    End Property

    Public Sub ApplySort(ByVal [property] As PropertyDescriptor, ByVal direction As ListSortDirection) Implements IBindingList.ApplySort
        ' Sorts only the data rows. The public list follows once the internal list raises
        ' SortComplete, which m_PrivateList_SortComplete handles.
        m_InternalList.ApplySort([property], direction)
    End Sub

    Public Function Find(ByVal [property] As PropertyDescriptor, ByVal key As Object) As Integer Implements IBindingList.Find
        ' Linear search over the public list, statistic rows included. Each property value is
        ' compared to key with Object.Equals, so a Nothing key matches a Nothing value. Returns -1
        ' when nothing matches.
        For i As Integer = 0 To Me.Count - 1
            Dim item = Me(i)
            If Object.Equals([property].GetValue(item), key) Then
                Return i
            End If
        Next
        Return -1
    End Function

    Public Function AddNew() As Object Implements IBindingList.AddNew
        Throw New NotSupportedException
    End Function

    Public Sub AddIndex(ByVal [property] As PropertyDescriptor) Implements IBindingList.AddIndex
        ' Not support
    End Sub

    Public Sub RemoveIndex(ByVal [property] As PropertyDescriptor) Implements IBindingList.RemoveIndex
        ' Not support
    End Sub

    Protected Overridable Sub OnListChanged(e As ListChangedEventArgs)
        ' Every change except ItemChanged is forwarded. ItemChanged passes only while the internal
        ' list raises list-changed events.
        If e.ListChangedType <> ListChangedType.ItemChanged Or RaisesItemChangedEvents Then
            RaiseEvent ListChanged(Me, e)
        End If
    End Sub

    ''' <summary>
    ''' Does nothing, so the internal list keeps its current sort ordering.
    ''' </summary>
    Private Sub RemoveSort() Implements IBindingList.RemoveSort
    End Sub

    Public Function GetItemProperties(ByVal listAccessors As PropertyDescriptor()) As PropertyDescriptorCollection Implements ITypedList.GetItemProperties
        ' The properties offered to data binding come from the public list.
        Return m_PublicList.GetItemProperties(listAccessors)
    End Function

    Public Function GetListName(ByVal listAccessors As PropertyDescriptor()) As String Implements ITypedList.GetListName
        Return DirectCast(m_PublicList, ITypedList).GetListName(listAccessors)
    End Function


    Public ReadOnly Property RaisesItemChangedEvents As Boolean Implements IRaiseItemChangedEvents.RaisesItemChangedEvents
        Get
            ' Follows the internal list's RaiseListChangedEvents flag, which also gates
            ' ItemChanged forwarding in OnListChanged.
            Return m_InternalList.RaiseListChangedEvents
        End Get
    End Property

#End Region

#Region "IMultiSortableBindingList Implementations"

    Public Shadows Event SortComplete As IMultiSortableBindingList.SortCompleteEventHandler Implements IMultiSortableBindingList.SortComplete

    Public Sub AddMultiSort(sortOrderItem As IMultiSortableBindingList.SortOrderItem) Implements IMultiSortableBindingList.AddMultiSort
        m_InternalList.AddMultiSort(sortOrderItem)
    End Sub

    Public Function GetPropertyDescriptor(ByVal propertyName As String) As PropertyDescriptor Implements IMultiSortableBindingList.GetPropertyDescriptor
        Return m_PublicList.GetPropertyDescriptor(propertyName)
    End Function

    Public Function GetSortOrdering() As ReadOnlyCollection(Of IMultiSortableBindingList.SortOrderItem) Implements IMultiSortableBindingList.GetSortOrdering
        Return m_InternalList.GetSortOrdering
    End Function

    Public Overloads Sub ReSort(Optional ByVal raiseListChangedEvents As Boolean = True) Implements IMultiSortableBindingList.ReSort
        ' The SortComplete handler reads this flag, so it only affects a SortComplete that the
        ' internal list raises before this call returns. Afterwards the flag goes back to True.
        m_RaiseResetOnSortComplete = raiseListChangedEvents
        m_InternalList.ReSort(raiseListChangedEvents)
        m_RaiseResetOnSortComplete = True
    End Sub

    Public Overloads Sub ReSort(sortOrdering As IEnumerable(Of IMultiSortableBindingList.SortOrderItem), Optional ByVal raiseListChangedEvents As Boolean = True) Implements IMultiSortableBindingList.ReSort
        m_RaiseResetOnSortComplete = raiseListChangedEvents
        m_InternalList.ReSort(sortOrdering, raiseListChangedEvents)
        m_RaiseResetOnSortComplete = True
    End Sub
    ' False only during a ReSort asked to raise no list-changed events.
    Private m_RaiseResetOnSortComplete As Boolean = True

    Protected Overridable Sub OnSortComplete()
        If SortCompleteEvent IsNot Nothing Then
            RaiseEvent SortComplete(Me, New EventArgs)
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Calculates the statistic for column.
    ''' </summary>
    ''' <param name="column">The column.</param>
    ''' <param name="statisticType">Type of the statistic.</param>
    ''' <returns>Decimal.</returns>
    Public Function CalculateStatisticForColumn(column As ExecutiveReportColumnWrapper, statisticType As WorkflowReportStatisticRow.StatisticType) As Decimal
        ' A Static local in an instance method belongs to the instance, so each report keeps its
        ' own cache, mapping column, then statistic type, to the result. Entries are never
        ' removed, so each pair is computed once for the lifetime of this instance. Sorting
        ' changes only the order of the values, not the values themselves.
        Static statStore As New Dictionary(Of ExecutiveReportColumnWrapper, Dictionary(Of WorkflowReportStatisticRow.StatisticType, Decimal))
        Dim resultStore As Dictionary(Of WorkflowReportStatisticRow.StatisticType, Decimal)
        Dim retVal As Decimal

        ' Columns that show no statistics give 0, and that result is not cached.
        If Not column.DoesColumnShowStatisticalInformation Then
            Return 0
        End If

        If statStore.ContainsKey(column) Then
            If statStore(column).TryGetValue(statisticType, retVal) Then
                Return retVal
            End If
        End If

        ' Fetches the column's inner dictionary, creating an empty one when the column has none
        ' yet.
        resultStore = statStore.GetOrAdd(column, Function(c) New Dictionary(Of WorkflowReportStatisticRow.StatisticType, Decimal))

        Dim values As List(Of Decimal)

        ' The values come from the data rows only, never from statistic rows. Nothing values, Double
        ' NaN values and values whose type IsNumber rejects are dropped. A Double infinity is counted
        ' as 1, because CDec would throw OverflowException on it.
        values = GetValuesForColumn(column).Where(Function(v) v IsNot Nothing AndAlso v.GetType.IsNumber AndAlso Not (TypeOf v Is Double AndAlso Double.IsNaN(CDbl(v)))).Select(Function(x) If(TypeOf x Is Double AndAlso Double.IsInfinity(CDbl(x)), 1, CDec(x))).ToList

        ' For example, the values 2, 4 and 9 give an Average of 5 and a SubTotal of 15. The result
        ' is stored, so the next call for the same column and type returns it directly.
        retVal = CalculateStatistic(values, statisticType)
        resultStore.Add(statisticType, retVal)

        Return retVal
    End Function

    Public Function GetValuesForColumn(column As ExecutiveReportColumnWrapper) As IEnumerable(Of Object)
        ' Reads data rows only, in the internal list's current order. The query is lazy and runs
        ' again each time it is enumerated.
        Return From il In m_InternalList Select il.GetColumnValue(column)
    End Function

    Public Overridable Function ShouldDescriptionColumnBeVisible() As Boolean
        ' With no columns to display, the description column stays visible. Otherwise it is shown
        ' only when some column shows statistics.
        If Not ColumnsToDisplay.IsNullOrEmpty Then
            Return ColumnsToDisplay.Any(Function(c) c.DoesColumnShowStatisticalInformation)
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Runs after every sort of the data rows and rebuilds the public list so the statistic rows
    ''' follow the new order. Bound clients are told by a Reset, unless the ReSort asked for no
    ''' list-changed events. Only then is SortComplete raised, so handlers see the rebuilt list.
    ''' </summary>
    Public Sub m_PrivateList_SortComplete(sender As Object, e As EventArgs) Handles m_InternalList.SortComplete
        RebuildPublicList()
        If m_RaiseResetOnSortComplete Then OnListChanged(New ListChangedEventArgs(ListChangedType.Reset, -1))
        OnSortComplete()
    End Sub

    Public Function CalculateStatisticForProperty(propertyName As String, statisticType As WorkflowReportStatisticRow.StatisticType) As Decimal?
        ' The lookup compares propertyName with the text of each column identifier,
        ' case-sensitively. When no column matches, the result is 0, not Nothing.
        Dim column = GetColumnByPropertyName(propertyName)
        Return If(column Is Nothing, 0, CalculateStatisticForColumn(column, statisticType))
    End Function

    Public Function GetColumnByPropertyName(propertyName As String) As ExecutiveReportColumnWrapper
        ' Returns the first match in display order, or Nothing when there is none.
        Return ColumnsToDisplay.FirstOrDefault(Function(c) String.Equals(propertyName, c.ColumnIdentifier.ToString()))
    End Function

    Protected Sub RebuildPublicList()
        ' Events are switched off during the rebuild so that Clear and AddRange neither reach
        ' bound clients nor re-enter m_PublicList_ListChanged. The previous setting is restored
        ' afterwards rather than forced on.
        Dim raiseListChangedEvents = m_PublicList.RaiseListChangedEvents
        m_PublicList.RaiseListChangedEvents = False
        m_PublicList.Clear()
        ' Data rows go first and statistic rows after them, so the statistic rows always sit at
        ' the end.
        m_PublicList.AddRange(GetItemsForPublicList())
        m_PublicList.AddRange(GetStatisticRows())
        m_PublicList.RaiseListChangedEvents = raiseListChangedEvents
    End Sub

    ''' <summary>
    ''' Derived classes can replace the data rows shown; the statistic rows are still appended after
    ''' them.
    ''' </summary>
    Protected Overridable Function GetItemsForPublicList() As IEnumerable(Of WorkflowReportRow)
        Return InternalList
    End Function

    Private Function GetStatisticRows() As IEnumerable(Of WorkflowReportStatisticRow)
        Dim retList As New List(Of WorkflowReportStatisticRow)
        ' Tracks the types that already have a row, so each statistic type appears once no matter
        ' how many columns request it.
        Dim addedTypes As New HashSet(Of WorkflowReportStatisticRow.StatisticType)

        For Each col In ColumnsToDisplay
            Dim foundStats = Sub(statType As WorkflowReportStatisticRow.StatisticType)
                                 If Not addedTypes.Contains(statType) Then
                                     addedTypes.Add(statType)
                                     Dim ri As New WorkflowReportStatisticRow(statType, Me)
                                     retList.Add(ri)
                                 End If
                             End Sub

            ' Rows follow the order of first request. Walking the columns, each one checks
            ' Average, Median, StandardDeviation and SubTotal in turn. If the first column shows
            ' only Median and the second shows Average and Median, the rows are Median, then
            ' Average.
            If col.ShowAverage Then foundStats(WorkflowReportStatisticRow.StatisticType.Average)
            If col.ShowMedian Then foundStats(WorkflowReportStatisticRow.StatisticType.Median)
            If col.ShowStandardDeviation Then foundStats(WorkflowReportStatisticRow.StatisticType.StandardDeviation)
            If col.ShowSubTotal Then foundStats(WorkflowReportStatisticRow.StatisticType.SubTotal)
        Next

        Return retList
    End Function
    ''' <summary>
    ''' Calculates the statistic.
    ''' </summary>
    ''' <param name="values">The values.</param>
    ''' <param name="statisticType">Type of the Statistic</param>
    ''' <returns>Decimal.</returns>
    Private Function CalculateStatistic(values As List(Of Decimal), statisticType As WorkflowReportStatisticRow.StatisticType) As Decimal
        ' An empty or missing list gives 0 for every statistic type, before the Select is reached.
        If values.IsNullOrEmpty() Then Return 0

        Select Case statisticType
            Case WorkflowReportStatisticRow.StatisticType.Average
                Return If(values.Any, values.Average, 0)
            Case WorkflowReportStatisticRow.StatisticType.Median
                Return values.Median
            Case WorkflowReportStatisticRow.StatisticType.StandardDeviation
                Return values.StandardDeviation
            Case WorkflowReportStatisticRow.StatisticType.SubTotal
                Return values.Sum
            Case Else
                ' Any other statistic type throws NotImplementedException, which reaches the
                ' caller of CalculateStatisticForColumn before anything is cached.
                Throw New NotImplementedException("Statistical Information " & statisticType.ToString & " is not supported.")
        End Select
    End Function

    Private Sub m_PublicList_ListChanged(sender As Object, e As ListChangedEventArgs) Handles m_PublicList.ListChanged
        ' A Reset from the public list rebuilds it before the event is forwarded, so clients that
        ' reload on Reset read the rebuilt rows. The rebuild runs with events switched off, so
        ' this handler does not recurse.
        If e.ListChangedType = ListChangedType.Reset Then RebuildPublicList()
        OnListChanged(e)
    End Sub

End Class
