' Stand-in for FenvoRix.Foundation (the maker's framework, which can't be had): entity collections, sorting and sequencing.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Reflection

Namespace FenvoRix.Foundation

    Public Interface ISequencedItem
        Property Sequence As Integer
        Function ShouldResequenceAfterInsert() As Boolean
    End Interface

    ''' <summary>A binding list that sorts on several properties at once.</summary>
    Public Interface IMultiSortableBindingList
        Delegate Sub SortCompleteEventHandler(sender As Object, e As EventArgs)

        ''' <summary>One sort key: a property name and its direction.</summary>
        Class SortOrderItem
            Public Sub New()
            End Sub
            Public Sub New(propertyName As String, direction As ListSortDirection)
                Me.PropertyName = propertyName
                Me.Direction = direction
            End Sub
            Public Property PropertyName As String
            Public Property Direction As ListSortDirection
        End Class

        Event SortComplete As SortCompleteEventHandler
        Sub AddMultiSort(sortOrderItem As SortOrderItem)
        Function GetPropertyDescriptor(propertyName As String) As PropertyDescriptor
        Function GetSortOrdering() As ReadOnlyCollection(Of SortOrderItem)
        Sub ReSort(Optional raiseListChangedEvents As Boolean = True)
        Sub ReSort(sortOrdering As IEnumerable(Of SortOrderItem), Optional raiseListChangedEvents As Boolean = True)
    End Interface

    ''' <summary>
    ''' Compares items by one or more property names in turn, each ascending or descending.
    ''' Nothing sorts before any value.
    ''' </summary>
    Public Class SortingSupporter(Of T)
        Implements IComparer(Of T)

        Public Class SortOrder
            Public Sub New(propertyName As String, direction As ListSortDirection)
                Me.PropertyName = propertyName
                Me.Direction = direction
            End Sub
            Public ReadOnly Property PropertyName As String
            Public ReadOnly Property Direction As ListSortDirection
            Public Function ToIMultiSortOrderItem() As IMultiSortableBindingList.SortOrderItem
                Return New IMultiSortableBindingList.SortOrderItem(PropertyName, Direction)
            End Function
        End Class

        Private ReadOnly m_SortOrderItems As List(Of SortOrder)

        Private Sub New(items As IEnumerable(Of SortOrder))
            m_SortOrderItems = items.ToList()
        End Sub

        Public ReadOnly Property SortOrderItems As IReadOnlyList(Of SortOrder)
            Get
                Return m_SortOrderItems
            End Get
        End Property

        Public Shared Function Create(propertyName As String, direction As ListSortDirection) As SortingSupporter(Of T)
            Return New SortingSupporter(Of T)({New SortOrder(propertyName, direction)})
        End Function

        Public Shared Function Create(ParamArray sortOrders As ValueTuple(Of String, ListSortDirection)()) As SortingSupporter(Of T)
            Return New SortingSupporter(Of T)(sortOrders.Select(Function(s) New SortOrder(s.Item1, s.Item2)))
        End Function

        Public Shared Function Create(sortOrders As IEnumerable(Of IMultiSortableBindingList.SortOrderItem)) As SortingSupporter(Of T)
            Return New SortingSupporter(Of T)(sortOrders.Select(Function(s) New SortOrder(s.PropertyName, s.Direction)))
        End Function

        Public Function Compare(x As T, y As T) As Integer Implements IComparer(Of T).Compare
            For Each item In m_SortOrderItems
                Dim result = CompareValues(GetPropertyValue(x, item.PropertyName), GetPropertyValue(y, item.PropertyName))
                If result <> 0 Then Return If(item.Direction = ListSortDirection.Descending, -result, result)
            Next
            Return 0
        End Function

        Friend Shared Function GetPropertyValue(item As Object, propertyName As String) As Object
            If item Is Nothing Then Return Nothing
            Dim pd = TypeDescriptor.GetProperties(item).Find(propertyName, False)
            If pd IsNot Nothing Then Return pd.GetValue(item)
            Dim info = item.GetType().GetProperty(propertyName, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.FlattenHierarchy)
            Return info?.GetValue(item, Nothing)
        End Function

        Friend Shared Function CompareValues(a As Object, b As Object) As Integer
            If a Is Nothing Then Return If(b Is Nothing, 0, -1)
            If b Is Nothing Then Return 1
            If TypeOf a Is String AndAlso TypeOf b Is String Then Return String.Compare(DirectCast(a, String), DirectCast(b, String), StringComparison.CurrentCultureIgnoreCase)
            If TypeOf a Is IComparable AndAlso a.GetType() Is b.GetType() Then Return DirectCast(a, IComparable).CompareTo(b)
            Return String.Compare(a.ToString(), b.ToString(), StringComparison.CurrentCultureIgnoreCase)
        End Function
    End Class


    ''' <summary>
    ''' A BindingList with multi-property sorting (IMultiSortableBindingList), AddRange, and events
    ''' for each item inserted or removed.
    ''' </summary>
    Public Class CsBindingList(Of T)
        Inherits BindingList(Of T)
        Implements IMultiSortableBindingList

        Public Event ItemInserted(item As T)
        Public Event ItemRemoved(item As T)
        Public Event SortComplete As IMultiSortableBindingList.SortCompleteEventHandler Implements IMultiSortableBindingList.SortComplete

        Private ReadOnly m_SortOrdering As New List(Of IMultiSortableBindingList.SortOrderItem)
        Private m_IsSorted As Boolean

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(items As IEnumerable(Of T))
            Me.New()
            AddRange(items)
        End Sub

        Public Overridable Sub AddRange(items As IEnumerable(Of T))
            If items Is Nothing Then Return
            For Each entry In items.ToList()
                Add(entry)
            Next
        End Sub

        ''' <summary>Removes every item, as if each were removed in turn.</summary>
        Public Function RemoveAll() As Integer
            Return RemoveAll(Function(x) True)
        End Function

        Public Function RemoveAll(match As Predicate(Of T)) As Integer
            Dim toRemove = Me.Where(Function(x) match(x)).ToList()
            For Each entry In toRemove
                Remove(entry)
            Next
            Return toRemove.Count
        End Function

        Protected Overrides Sub InsertItem(index As Integer, item As T)
            MyBase.InsertItem(index, item)
            OnItemInserted(item)
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)
            Dim item = Me(index)
            MyBase.RemoveItem(index)
            OnItemRemoved(item)
        End Sub

        Protected Overrides Sub ClearItems()
            Dim items = Me.ToList()
            MyBase.ClearItems()
            For Each entry In items
                OnItemRemoved(entry)
            Next
        End Sub

        Protected Overridable Sub OnItemInserted(item As T)
            RaiseEvent ItemInserted(item)
        End Sub

        Protected Overridable Sub OnItemRemoved(item As T)
            RaiseEvent ItemRemoved(item)
        End Sub

#Region "Entities"

        ''' <summary>Validates every entity of the list.</summary>
        Public Sub Validate()
            EntityCollectionSupport.Validate(Me)
        End Sub

        Public ReadOnly Property HasErrors As Boolean
            Get
                Return EntityCollectionSupport.HasErrors(Me)
            End Get
        End Property

        Public Function HasWarnings() As Boolean
            Return EntityCollectionSupport.HasWarnings(Me)
        End Function

        Public Function GetVerboseErrors(Optional indentation As Integer = 0) As Text.StringBuilder
            Return EntityCollectionSupport.GetVerboseErrors(Me, indentation)
        End Function

        ''' <summary>True when an entity of the list needs saving, or the list has removals to save.</summary>
        Public Overridable ReadOnly Property ShouldSaveEntities As Boolean
            Get
                Return EntityCollectionSupport.ShouldSaveEntities(Me)
            End Get
        End Property

        ''' <summary>The items by their Guid key (IPrimaryKey(Of Guid), else the first data key element).</summary>
        Public ReadOnly Property GuidIndex As Concurrent.ConcurrentDictionary(Of Guid, T)
            Get
                Return EntityCollectionSupport.GuidIndex(Me)
            End Get
        End Property

        ''' <summary>Moves the item one place towards the start; returns the item it swapped with, or Nothing.</summary>
        Public Overridable Function MoveUp(item As T) As T
            Dim index = IndexOf(item)
            If index <= 0 Then Return Nothing
            Return Swap(item, index - 1)
        End Function

        Public Overridable Function MoveDown(item As T) As T
            Dim index = IndexOf(item)
            If index < 0 OrElse index >= Count - 1 Then Return Nothing
            Return Swap(item, index + 1)
        End Function

        ''' <summary>Swaps the item with the one at newIndex and returns that other item.</summary>
        Public Overridable Function Swap(item As T, newIndex As Integer) As T
            Dim index = IndexOf(item)
            If index < 0 OrElse newIndex < 0 OrElse newIndex >= Count OrElse index = newIndex Then Return Nothing
            Dim other = Me(newIndex)
            Items(newIndex) = item
            Items(index) = other
            If RaiseListChangedEvents Then OnListChanged(New ListChangedEventArgs(ListChangedType.ItemMoved, newIndex, index))
            Return other
        End Function

#End Region

#Region "Sorting"

        Protected Overrides ReadOnly Property SupportsSortingCore As Boolean
            Get
                Return True
            End Get
        End Property

        Protected Overrides ReadOnly Property IsSortedCore As Boolean
            Get
                Return m_IsSorted
            End Get
        End Property

        Protected Overrides ReadOnly Property SortPropertyCore As PropertyDescriptor
            Get
                Return If(m_SortOrdering.Count = 0, Nothing, GetPropertyDescriptor(m_SortOrdering(0).PropertyName))
            End Get
        End Property

        Protected Overrides ReadOnly Property SortDirectionCore As ListSortDirection
            Get
                Return If(m_SortOrdering.Count = 0, ListSortDirection.Ascending, m_SortOrdering(0).Direction)
            End Get
        End Property

        ''' <summary>Sorting on one column replaces the ordering with that column alone.</summary>
        Protected Overrides Sub ApplySortCore(prop As PropertyDescriptor, direction As ListSortDirection)
            ReSort({New IMultiSortableBindingList.SortOrderItem(prop.Name, direction)})
        End Sub

        Public ReadOnly Property IsSorted As Boolean
            Get
                Return IsSortedCore
            End Get
        End Property

        Public ReadOnly Property SortProperty As PropertyDescriptor
            Get
                Return SortPropertyCore
            End Get
        End Property

        Public ReadOnly Property SortDirection As ListSortDirection
            Get
                Return SortDirectionCore
            End Get
        End Property

        Public Sub ApplySort(prop As PropertyDescriptor, direction As ListSortDirection)
            ApplySortCore(prop, direction)
        End Sub

        Public Sub ApplySort(propertyName As String, direction As ListSortDirection)
            ReSort({New IMultiSortableBindingList.SortOrderItem(propertyName, direction)})
        End Sub

        Protected Overrides Sub RemoveSortCore()
            m_SortOrdering.Clear()
            m_IsSorted = False
        End Sub

        ''' <summary>Adds a key after the present ones (or changes its direction) and sorts.</summary>
        Public Sub AddMultiSort(sortOrderItem As IMultiSortableBindingList.SortOrderItem) Implements IMultiSortableBindingList.AddMultiSort
            m_SortOrdering.RemoveAll(Function(s) s.PropertyName = sortOrderItem.PropertyName)
            m_SortOrdering.Add(sortOrderItem)
            ReSort()
        End Sub

        Public Overridable Function GetPropertyDescriptor(propertyName As String) As PropertyDescriptor Implements IMultiSortableBindingList.GetPropertyDescriptor
            Return TypeDescriptor.GetProperties(GetType(T)).Find(propertyName, False)
        End Function

        Public Function GetSortOrdering() As ReadOnlyCollection(Of IMultiSortableBindingList.SortOrderItem) Implements IMultiSortableBindingList.GetSortOrdering
            Return m_SortOrdering.AsReadOnly()
        End Function

        ''' <summary>Sorts again by the present ordering; the sort is stable.</summary>
        Public Sub ReSort(Optional raiseListChangedEvents As Boolean = True) Implements IMultiSortableBindingList.ReSort
            If m_SortOrdering.Count = 0 Then Return
            Dim sorter = SortingSupporter(Of T).Create(m_SortOrdering)
            Dim sorted = Me.OrderBy(Function(x) x, sorter).ToList()
            Dim raise = Me.RaiseListChangedEvents
            Me.RaiseListChangedEvents = False
            Try
                For i = 0 To sorted.Count - 1
                    Items(i) = sorted(i)
                Next
            Finally
                Me.RaiseListChangedEvents = raise
            End Try
            m_IsSorted = True
            If raiseListChangedEvents AndAlso raise Then OnListChanged(New ListChangedEventArgs(ListChangedType.Reset, -1))
            RaiseEvent SortComplete(Me, EventArgs.Empty)
        End Sub

        Public Sub ReSort(sortOrdering As IEnumerable(Of IMultiSortableBindingList.SortOrderItem), Optional raiseListChangedEvents As Boolean = True) Implements IMultiSortableBindingList.ReSort
            Dim ordering = sortOrdering.ToList()
            m_SortOrdering.Clear()
            m_SortOrdering.AddRange(ordering)
            ReSort(raiseListChangedEvents)
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' The entities of one owner. An entity removed from the collection that is already in the
    ''' database is marked deleted and kept in DeleteBucket until its deletion is saved; a new
    ''' one is simply dropped.
    ''' </summary>
    Public Class BusinessEntityCollection(Of T)
        Inherits CsBindingList(Of T)

        Private ReadOnly m_DeleteBucket As New List(Of T)
        Private ReadOnly m_InsertBucket As New List(Of T)
        Private m_IsAddingFromDatabase As Boolean

        ''' <summary>True for reference collections: removal records the link only and never marks the entity deleted.</summary>
        Protected Property IsReferenceCollection As Boolean
        Protected Property ItemComparer As IEqualityComparer(Of T) = EqualityComparer(Of T).Default

        Private Function RemoveMatch(list As List(Of T), item As T) As Boolean
            Dim index = list.FindIndex(Function(x) ItemComparer.Equals(x, item))
            If index < 0 Then Return False
            list.RemoveAt(index)
            Return True
        End Function

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(items As IEnumerable(Of T))
            MyBase.New(items)
        End Sub

        ''' <summary>The removed entities waiting for their deletion to be saved (the live list).</summary>
        Public ReadOnly Property DeleteBucket As List(Of T)
            Get
                Return m_DeleteBucket
            End Get
        End Property

        ''' <summary>The removed entities waiting for their deletion to be saved (the live list).</summary>
        Public ReadOnly Property DeletedObjects As ICollection(Of T)
            Get
                Return m_DeleteBucket
            End Get
        End Property

        ''' <summary>The entities added since loading or the last save (the live list).</summary>
        Public ReadOnly Property InsertBucket As List(Of T)
            Get
                Return m_InsertBucket
            End Get
        End Property

        Public ReadOnly Property HasDeletedEntities As Boolean
            Get
                Return m_DeleteBucket.Count > 0
            End Get
        End Property

        Public ReadOnly Property HasPendingInsertedEntities As Boolean
            Get
                Return m_InsertBucket.Count > 0
            End Get
        End Property

        Public Overrides ReadOnly Property ShouldSaveEntities As Boolean
            Get
                Return HasDeletedEntities OrElse (If(IsReferenceCollection, HasPendingInsertedEntities, MyBase.ShouldSaveEntities))
            End Get
        End Property

        Protected Overrides Sub OnItemRemoved(item As T)
            Dim wasInserted = RemoveMatch(m_InsertBucket, item)
            If IsReferenceCollection Then
                If Not wasInserted Then m_DeleteBucket.Add(item)
            Else
                Dim entity = TryCast(item, BusinessEntityBase)
                If entity IsNot Nothing AndAlso Not entity.IsNew Then
                    entity.MarkDeleted()
                    If Not m_DeleteBucket.Contains(item) Then m_DeleteBucket.Add(item)
                End If
            End If
            MyBase.OnItemRemoved(item)
        End Sub

        Protected Overrides Sub OnItemInserted(item As T)
            Dim wasDeleted = RemoveMatch(m_DeleteBucket, item)
            If Not IsReferenceCollection Then
                Dim entity = TryCast(item, BusinessEntityBase)
                If wasDeleted AndAlso entity IsNot Nothing Then entity.UndoMarkDeleted()
            End If
            If Not m_IsAddingFromDatabase AndAlso Not (IsReferenceCollection AndAlso wasDeleted) AndAlso Not m_InsertBucket.Contains(item) Then m_InsertBucket.Add(item)
            MyBase.OnItemInserted(item)
        End Sub

        ''' <summary>The deletions were saved: the bucket is emptied. Returns Me.</summary>
        Public Overridable Function EndSaveDeletedEntities() As BusinessEntityCollection(Of T)
            If Not IsReferenceCollection Then
                For Each entry In m_DeleteBucket.ToList()
                    TryCast(entry, BusinessEntityBase)?.EndSaveEntity()
                Next
            End If
            m_DeleteBucket.Clear()
            Return Me
        End Function

        Public Overridable Function CancelSaveDeletedEntities() As BusinessEntityCollection(Of T)
            If IsReferenceCollection Then Return Me
            For Each entry In m_DeleteBucket.ToList()
                TryCast(entry, BusinessEntityBase)?.CancelSaveEntity()
            Next
            Return Me
        End Function

        ''' <summary>The whole collection was saved: every entity that is saving (a referenced one too) ends its save and both buckets are emptied.</summary>
        Public Sub EndSaveEntities()
            For Each entry In Me.ToList()
                TryCast(entry, BusinessEntityBase)?.EndSaveEntity()
            Next
            EndSaveDeletedEntities()
            m_InsertBucket.Clear()
        End Sub

        Public Sub CancelSaveEntities()
            For Each entry In Me.ToList()
                TryCast(entry, BusinessEntityBase)?.CancelSaveEntity()
            Next
            CancelSaveDeletedEntities()
        End Sub

        ''' <summary>Adds entities read from the database: they do not go to InsertBucket.</summary>
        Public Sub AddRangeFromDatabase(items As IEnumerable(Of T))
            m_IsAddingFromDatabase = True
            Try
                AddRange(items)
            Finally
                m_IsAddingFromDatabase = False
            End Try
        End Sub

        Public Sub AddFromDatabase(item As T)
            AddRangeFromDatabase({item})
        End Sub

    End Class

    ''' <summary>
    ''' References from an owner to entities that live on their own: removing one drops only the
    ''' link, never the entity (it is not marked deleted). Added (InsertBucket) and removed
    ''' (DeleteBucket) references are kept until saved. References are told apart by
    ''' BusinessEntityEqualityComparer (default: Equals).
    ''' </summary>
    Public Class BusinessEntityReferenceCollection(Of T)
        Inherits BusinessEntityCollection(Of T)

        Public Sub New()
            MyBase.New()
            IsReferenceCollection = True
        End Sub

        Public Sub New(items As IEnumerable(Of T))
            Me.New()
            AddRangeFromDatabase(items)
        End Sub

        Public Property BusinessEntityEqualityComparer As IEqualityComparer(Of T)
            Get
                Return ItemComparer
            End Get
            Set(value As IEqualityComparer(Of T))
                ItemComparer = If(value, EqualityComparer(Of T).Default)
            End Set
        End Property

        ''' <summary>True when a reference equal (by BusinessEntityEqualityComparer) to the item is held.</summary>
        Public Shadows Function Contains(item As T) As Boolean
            Return Me.Any(Function(x) ItemComparer.Equals(x, item))
        End Function

        ''' <summary>Adds the reference unless an equal one is held; True when added.</summary>
        Public Function AddIfNew(item As T) As Boolean
            If Contains(item) Then Return False
            Add(item)
            Return True
        End Function

    End Class

    ''' <summary>
    ''' A list of entities over a given IList. Items removed that are in the database are marked
    ''' deleted and kept in DeleteBucket until their deletion is saved.
    ''' </summary>
    Public Class PersistedList(Of T)
        Implements IList(Of T), IList

        Private ReadOnly m_Source As IList(Of T)
        Private ReadOnly m_DeleteBucket As New List(Of T)

        Public Event ListChanged As ListChangedEventHandler

        Public Sub New()
            Me.New(New List(Of T))
        End Sub

        Public Sub New(source As IList(Of T))
            m_Source = source
        End Sub

        Protected ReadOnly Property Items As IList(Of T)
            Get
                Return m_Source
            End Get
        End Property

        Public ReadOnly Property DeleteBucket As List(Of T)
            Get
                Return m_DeleteBucket
            End Get
        End Property

        Public ReadOnly Property HasDeletedEntities As Boolean
            Get
                Return m_DeleteBucket.Count > 0
            End Get
        End Property

        Public Sub EndSaveDeletedEntities()
            For Each entry In m_DeleteBucket.ToList()
                TryCast(entry, BusinessEntityBase)?.EndSaveEntity()
            Next
            m_DeleteBucket.Clear()
        End Sub

        Public Sub CancelSaveDeletedEntities()
            For Each entry In m_DeleteBucket.ToList()
                TryCast(entry, BusinessEntityBase)?.CancelSaveEntity()
            Next
        End Sub

        ''' <summary>The whole list was saved: every entity ends its save and the delete bucket is emptied.</summary>
        Public Sub EndSaveEntities()
            For Each entry In m_Source.ToList()
                TryCast(entry, BusinessEntityBase)?.EndSaveEntity()
            Next
            EndSaveDeletedEntities()
        End Sub

        Public Sub CancelSaveEntities()
            For Each entry In m_Source.Concat(m_DeleteBucket).ToList()
                TryCast(entry, BusinessEntityBase)?.CancelSaveEntity()
            Next
        End Sub

        Protected Overridable Sub OnListChanged(e As ListChangedEventArgs)
            RaiseEvent ListChanged(Me, e)
        End Sub

        Public Sub Validate()
            EntityCollectionSupport.Validate(Me)
        End Sub

        Public ReadOnly Property HasErrors As Boolean
            Get
                Return EntityCollectionSupport.HasErrors(Me)
            End Get
        End Property

        Public Function GetVerboseErrors(Optional indentation As Integer = 0) As Text.StringBuilder
            Return EntityCollectionSupport.GetVerboseErrors(Me, indentation)
        End Function


        ''' <summary>True while items read from the database are being added.</summary>
        Protected Property IsAddingFromDatabase As Boolean

        ''' <summary>Adds entities read from the database.</summary>
        Public Sub AddFromDatabase(item As T)
            AddRangeFromDatabase({item})
        End Sub

        Public Sub AddRangeFromDatabase(items As IEnumerable(Of T))
            IsAddingFromDatabase = True
            Try
                AddRange(items)
            Finally
                IsAddingFromDatabase = False
            End Try
        End Sub

        Protected Overridable Sub AddEventHandlers(forItem As T)
        End Sub

        Protected Overridable Sub RemoveEventHandlers(forItem As T)
        End Sub

        Protected Overridable Sub InsertItem(index As Integer, item As T)
            m_Source.Insert(index, item)
            m_DeleteBucket.Remove(item)
            AddEventHandlers(item)
            OnListChanged(New ListChangedEventArgs(ListChangedType.ItemAdded, index))
        End Sub

        ''' <summary>Removes the item; False when it was not in the list.</summary>
        Protected Overridable Function RemoveItem(item As T) As Boolean
            Dim index = m_Source.IndexOf(item)
            If index < 0 Then Return False
            m_Source.RemoveAt(index)
            RemoveEventHandlers(item)
            Dim entity = TryCast(item, BusinessEntityBase)
            If entity IsNot Nothing AndAlso Not entity.IsNew Then
                entity.MarkDeleted()
                m_DeleteBucket.Add(item)
            End If
            OnListChanged(New ListChangedEventArgs(ListChangedType.ItemDeleted, index))
            Return True
        End Function

        Protected Overridable Sub ClearItems()
            For Each entry In m_Source.ToList()
                RemoveItem(entry)
            Next
        End Sub

        Public Overridable Sub AddRange(items As IEnumerable(Of T))
            For Each entry In items.ToList()
                Add(entry)
            Next
        End Sub

        Public Sub Add(item As T) Implements ICollection(Of T).Add
            InsertItem(m_Source.Count, item)
        End Sub

        Public Sub Insert(index As Integer, item As T) Implements IList(Of T).Insert
            InsertItem(index, item)
        End Sub

        Public Function Remove(item As T) As Boolean Implements ICollection(Of T).Remove
            Return RemoveItem(item)
        End Function

        Public Sub RemoveAt(index As Integer) Implements IList(Of T).RemoveAt, IList.RemoveAt
            RemoveItem(m_Source(index))
        End Sub

        Public Sub Clear() Implements ICollection(Of T).Clear, IList.Clear
            ClearItems()
        End Sub

        Default Public Property Item(index As Integer) As T Implements IList(Of T).Item
            Get
                Return m_Source(index)
            End Get
            Set(value As T)
                RemoveAt(index)
                Insert(index, value)
            End Set
        End Property

        Public Function IndexOf(item As T) As Integer Implements IList(Of T).IndexOf
            Return m_Source.IndexOf(item)
        End Function

        Public Function Contains(item As T) As Boolean Implements ICollection(Of T).Contains
            Return m_Source.Contains(item)
        End Function

        Public Sub CopyTo(array() As T, arrayIndex As Integer) Implements ICollection(Of T).CopyTo
            m_Source.CopyTo(array, arrayIndex)
        End Sub

        Public ReadOnly Property Count As Integer Implements ICollection(Of T).Count, ICollection.Count
            Get
                Return m_Source.Count
            End Get
        End Property

        Public ReadOnly Property IsReadOnly As Boolean Implements ICollection(Of T).IsReadOnly, IList.IsReadOnly
            Get
                Return False
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return m_Source.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

        Private Property IList_Item(index As Integer) As Object Implements IList.Item
            Get
                Return Item(index)
            End Get
            Set(value As Object)
                Item(index) = DirectCast(value, T)
            End Set
        End Property

        Private Function IList_Add(value As Object) As Integer Implements IList.Add
            Add(DirectCast(value, T))
            Return Count - 1
        End Function

        Private Function IList_Contains(value As Object) As Boolean Implements IList.Contains
            Return TypeOf value Is T AndAlso Contains(DirectCast(value, T))
        End Function

        Private Function IList_IndexOf(value As Object) As Integer Implements IList.IndexOf
            Return If(TypeOf value Is T, IndexOf(DirectCast(value, T)), -1)
        End Function

        Private Sub IList_Insert(index As Integer, value As Object) Implements IList.Insert
            Insert(index, DirectCast(value, T))
        End Sub

        Private Sub IList_Remove(value As Object) Implements IList.Remove
            If TypeOf value Is T Then Remove(DirectCast(value, T))
        End Sub

        Private ReadOnly Property IList_IsFixedSize As Boolean Implements IList.IsFixedSize
            Get
                Return False
            End Get
        End Property

        Private Sub ICollection_CopyTo(array As Array, index As Integer) Implements ICollection.CopyTo
            DirectCast(m_Source, ICollection).CopyTo(array, index)
        End Sub

        Private ReadOnly Property ICollection_SyncRoot As Object Implements ICollection.SyncRoot
            Get
                Return m_Source
            End Get
        End Property

        Private ReadOnly Property ICollection_IsSynchronized As Boolean Implements ICollection.IsSynchronized
            Get
                Return False
            End Get
        End Property

    End Class

    ''' <summary>
    ''' A persisted list whose items carry a Sequence kept as 1, 2, 3... in list order. Inserting,
    ''' removing or moving renumbers the items, unless a resequence suppressor is held: then
    ''' one renumbering runs when the last suppressor is released.
    ''' </summary>
    Public Class PersistedSequencedList(Of T As ISequencedItem)
        Inherits PersistedList(Of T)

        Private m_ResequenceNeeded As Boolean
        Private ReadOnly m_ResequenceSuppressor As SuppressorGenerator

        Public Sub New()
            Me.New(New List(Of T))
        End Sub

        Public Sub New(source As IList(Of T))
            MyBase.New(source)
            m_ResequenceSuppressor = New SuppressorGenerator(Sub() m_ResequenceNeeded = False,
                                                             Sub()
                                                                 If m_ResequenceNeeded Then Resequence()
                                                             End Sub)
        End Sub

        ''' <summary>The list itself, seen as a sequenced list (for moving items).</summary>
        Public ReadOnly Property Source As PersistedSequencedList(Of T)
            Get
                Return Me
            End Get
        End Property

        Public Function GetResequenceSuppressor() As Suppressor
            Return m_ResequenceSuppressor.GetSuppressor()
        End Function

        ''' <summary>Numbers the items 1, 2, 3... in list order.</summary>
        Public Sub Resequence()
            If m_ResequenceSuppressor.IsSuppressed Then
                m_ResequenceNeeded = True
                Return
            End If
            For i = 0 To Count - 1
                If Me(i).Sequence <> i + 1 Then Me(i).Sequence = i + 1
            Next
        End Sub

        ''' <summary>Renumbers after an insert when the item asks for it (never for items read from the database).</summary>
        Protected Overrides Sub InsertItem(index As Integer, item As T)
            MyBase.InsertItem(index, item)
            If Not IsAddingFromDatabase AndAlso item.ShouldResequenceAfterInsert() Then Resequence()
        End Sub

        Protected Overrides Function RemoveItem(item As T) As Boolean
            If Not MyBase.RemoveItem(item) Then Return False
            Resequence()
            Return True
        End Function

        ''' <summary>Moves the item one place up (towards sequence 1); returns the item it swapped with, or Nothing when it is first or absent.</summary>
        Public Function MoveUp(item As T) As T
            Dim index = IndexOf(item)
            If index <= 0 Then Return Nothing
            Return MoveTo(item, index, index - 1)
        End Function

        Public Function MoveDown(item As T) As T
            Dim index = IndexOf(item)
            If index < 0 OrElse index >= Count - 1 Then Return Nothing
            Return MoveTo(item, index, index + 1)
        End Function

        Private Function MoveTo(item As T, fromIndex As Integer, toIndex As Integer) As T
            Dim other = Items(toIndex)
            Items(toIndex) = item
            Items(fromIndex) = other
            Resequence()
            OnListChanged(New ListChangedEventArgs(ListChangedType.ItemMoved, toIndex, fromIndex))
            Return other
        End Function

    End Class

    ''' <summary>
    ''' A sortable, bindable view of a sequenced list: the source items that pass ItemFilterFunction.
    ''' Refresh rebuilds it from the source and keeps the present sort.
    ''' </summary>
    Public Class BindableViewPersistedSequenceList(Of TItem As ISequencedItem, TSource As PersistedSequencedList(Of TItem))
        Inherits CsBindingList(Of TItem)

        Public Event AddedItemNotDisplayed(item As TItem)

        Public Sub New(sourceCollection As TSource)
            MyBase.New()
            Me.SourceCollection = sourceCollection
            Refresh()
        End Sub

        Public ReadOnly Property SourceCollection As TSource

        Private m_ItemFilterFunction As Func(Of TItem, Boolean) = Function(x) True
        Public Property ItemFilterFunction As Func(Of TItem, Boolean)
            Get
                Return m_ItemFilterFunction
            End Get
            Set(value As Func(Of TItem, Boolean))
                m_ItemFilterFunction = If(value, Function(x) True)
                Refresh()
            End Set
        End Property

        Public Sub Refresh()
            Dim raise = RaiseListChangedEvents
            RaiseListChangedEvents = False
            Try
                For Each entry In Me.ToList()
                    RemoveEventHandlers(entry)
                Next
                Items.Clear()
                For Each entry In SourceCollection.Where(Function(x) ItemFilterFunction(x))
                    Items.Add(entry)
                    AddEventHandlers(entry)
                Next
            Finally
                RaiseListChangedEvents = raise
            End Try
            If IsSortedCore Then ReSort(False)
            If raise Then ResetBindings()
        End Sub

        Protected Overridable Sub OnAddedItemNotDisplayed(item As TItem)
            RaiseEvent AddedItemNotDisplayed(item)
        End Sub

        Protected Overridable Sub AddEventHandlers(forItem As TItem)
            Dim notifier = TryCast(forItem, INotifyPropertyChanged)
            If notifier IsNot Nothing Then AddHandler notifier.PropertyChanged, AddressOf Item_PropertyChanged
        End Sub

        Protected Overridable Sub RemoveEventHandlers(forItem As TItem)
            Dim notifier = TryCast(forItem, INotifyPropertyChanged)
            If notifier IsNot Nothing Then RemoveHandler notifier.PropertyChanged, AddressOf Item_PropertyChanged
        End Sub

        Private Sub Item_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            Dim index = IndexOf(DirectCast(sender, TItem))
            If index >= 0 AndAlso RaiseListChangedEvents Then ResetItem(index)
        End Sub

        Public Overridable Function IsSortedBySequenceAscending() As Boolean
            For i = 1 To Count - 1
                If Me(i - 1).Sequence > Me(i).Sequence Then Return False
            Next
            Return True
        End Function

    End Class

    ''' <summary>What the entity lists share: validation, errors and saving state over their entities.</summary>
    Friend Module EntityCollectionSupport

        Private Function Entities(items As IEnumerable) As IEnumerable(Of BusinessEntityBase)
            Return items.OfType(Of BusinessEntityBase)().ToList()
        End Function

        Public Sub Validate(items As IEnumerable)
            For Each e In Entities(items)
                e.Validate()
            Next
        End Sub

        Public Function HasErrors(items As IEnumerable) As Boolean
            Return Entities(items).Any(Function(e) e.HasErrors)
        End Function

        Public Function HasWarnings(items As IEnumerable) As Boolean
            Return Entities(items).Any(Function(e) e.HasWarnings())
        End Function

        ''' <summary>Each entity with errors: its alias, then its errors indented one step further.</summary>
        Public Function GetVerboseErrors(items As IEnumerable, indentation As Integer) As Text.StringBuilder
            Dim sb As New Text.StringBuilder
            For Each e In Entities(items).Where(Function(x) x.HasErrors)
                sb.Append(New String(" "c, indentation * 2)).AppendLine(e.GetAlias())
                sb.Append(e.GetVerboseError(indentation + 1).ToString())
            Next
            Return sb
        End Function

        Public Function ShouldSaveEntities(items As IEnumerable) As Boolean
            Return Entities(items).Any(Function(e) e.ShouldSaveEntity)
        End Function

        Public Function GuidIndex(Of T)(items As IEnumerable(Of T)) As Concurrent.ConcurrentDictionary(Of Guid, T)
            Dim result As New Concurrent.ConcurrentDictionary(Of Guid, T)
            For Each entry In items
                Dim key As Object = Nothing
                If TypeOf entry Is IPrimaryKey(Of Guid) Then
                    key = DirectCast(entry, IPrimaryKey(Of Guid)).PrimaryKey
                ElseIf TypeOf entry Is IDataKey Then
                    key = DirectCast(entry, IDataKey).DataKey?.GetElements().FirstOrDefault()?.GetValue()
                End If
                If TypeOf key Is Guid Then result.TryAdd(DirectCast(key, Guid), entry)
            Next
            Return result
        End Function

    End Module

End Namespace

Namespace System.Linq
    ''' <summary>
    ''' OrderBy with a SortingSupporter (source.OrderBy(Activity.GetSortBySequence)). It sits beside
    ''' Enumerable's OrderBy so that both are found together wherever System.Linq is imported.
    ''' </summary>
    Public Module SortingSupporterExtensions
        <Runtime.CompilerServices.Extension()>
        Public Function OrderBy(Of T)(source As IEnumerable(Of T), sorter As FenvoRix.Foundation.SortingSupporter(Of T)) As IOrderedEnumerable(Of T)
            Return Enumerable.OrderBy(source, Function(x) x, sorter)
        End Function
    End Module
End Namespace
