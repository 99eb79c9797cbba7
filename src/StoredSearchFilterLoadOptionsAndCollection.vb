' Builds database queries for stored search filters and keeps an in-memory collection of them
' ordered by a Sequence number. The load options turn optional owner, filter ID and identifier
' criteria into filters on the StoredSearchFilter table, and join a filter table from the linked
' quick-filter options only when that table exists. The collection keeps Sequence values numbered
' 1 to n after inserts and removals, and swaps them when entries move up or down. It can defer
' renumbering while its suppressor is active, then replay it once if something asked for it.
Imports FenvoRix.Foundation
Imports FenvoRix.OnSiteBusinessEntities.ApplicationConfiguration
Public Class StoredSearchFilterLoadOptions
    Inherits OnSiteBusinessEntityLoadOptions
    ''' <summary>
    ''' The list itself cannot be replaced, so callers add identifiers to it; an empty list adds no
    ''' identifier filter.
    ''' </summary>
    Public ReadOnly Property Identifiers As New List(Of Guid)


    Public Property FilterOwner As Guid?
    Public Property StoredFilterID As Guid?

#Region " Query Builder Overrides "

    Protected Overrides Function GetPopulatedQueryBuilder() As Foundation.BusinessEntityLoadOptions.LoadOptionsQueryBuilder
        Dim qb = MyBase.GetPopulatedQueryBuilder

        qb.PrimaryTable = New Foundation.BusinessEntityLoadOptions.LoadOptionsQueryBuilderTable With
                               {.TableAlias = "t", .TableName = "StoredSearchFilter"}
        qb.PrimaryKeyColumns.Add(StoredSearchFilter.StoredSearchFilterIDDescriptor)

        ' Each criterion left as Nothing is skipped, so with none set the query carries only what
        ' the base builder adds.
        If FilterOwner.HasValue Then qb.AddEqualityFilter(StoredSearchFilter.FilterOwnerDescriptor, FilterOwner.Value)
        If StoredFilterID.HasValue Then qb.AddEqualityFilter(StoredSearchFilter.StoredSearchFilterIDDescriptor, StoredFilterID.Value)

        If Identifiers.Any Then qb.AddIDInCollectionFilter(StoredSearchFilter.IdentifierDescriptor, Identifiers, "<PrimaryTableAlias>")

        'IMPORTANT: If you bring additional JOINs, you MUST make sure they don't create any duplicates of the primary records
        If m_UserQuickStoredSearchFilterLoadOptions IsNot Nothing AndAlso UserQuickStoredSearchFilterLoadOptions.WasFilterTableCreated Then
            ' The join is added only when the linked options already exist and their filter table
            ' was created. The backing field is tested so that this check does not create the
            ' linked options through the lazy property. The inner join keeps only stored filters
            ' whose ID appears in that table.
            Dim filterTableJoin = New Foundation.BusinessEntityLoadOptions.LoadOptionsQueryBuilderTable With {.TableName = UserQuickStoredSearchFilterLoadOptions.FilterTableName}
            Dim tableJoinQuery = New Text.StringBuilder(256)
            ' The placeholders are replaced below with the table name, the primary alias "t" and
            ' the two ID column names.
            tableJoinQuery.AppendLine("INNER JOIN <FilterTable> xx ON <Alias>.<StoredSearchFilterID> = xx.<StoredSearchFilter>")
            tableJoinQuery.Replace("<FilterTable>", UserQuickStoredSearchFilterLoadOptions.FilterTableName)
            tableJoinQuery.Replace("<Alias>", qb.PrimaryTable.TableAlias)
            tableJoinQuery.Replace("<StoredSearchFilterID>", StoredSearchFilter.StoredSearchFilterIDDescriptor.DatabaseColumnName)
            tableJoinQuery.Replace("<StoredSearchFilter>", UserQuickStoredSearchFilter.StoredSearchFilterIDDescriptor.DatabaseColumnName)

            filterTableJoin.TableJoinQuery = tableJoinQuery.ToString
            qb.JoinTables.Add(filterTableJoin)
        End If

        Return qb
    End Function

    Protected Overrides Function GetLinkedLoadOptions() As IEnumerable(Of Foundation.BusinessEntityLoadOptions)
        ' Reading the property here creates the linked options if absent, so this override always
        ' includes them in the linked set.
        Return MyBase.GetLinkedLoadOptions.Union(New Foundation.BusinessEntityLoadOptions() {UserQuickStoredSearchFilterLoadOptions})
    End Function

#End Region

#Region " Cascading Properties "

    Dim m_UserQuickStoredSearchFilterLoadOptions As UserQuickStoredSearchFilterLoadOptions
    Public ReadOnly Property UserQuickStoredSearchFilterLoadOptions As UserQuickStoredSearchFilterLoadOptions
        Get
            ' Created on first read and reused for every later read.
            If m_UserQuickStoredSearchFilterLoadOptions Is Nothing Then m_UserQuickStoredSearchFilterLoadOptions = New UserQuickStoredSearchFilterLoadOptions
            Return m_UserQuickStoredSearchFilterLoadOptions
        End Get
    End Property

#End Region

End Class

Public Class StoredSearchFilterCollection
    Inherits Foundation.BusinessEntityCollection(Of StoredSearchFilter)
#Region "Sequence Maintenance"
    Private m_ResequenceSuppressor As Foundation.SuppressorGenerator
    Public ReadOnly Property ResequenceSuppressor As Foundation.SuppressorGenerator
        Get
            Return m_ResequenceSuppressor
        End Get
    End Property

    Private m_ResequenceNeeded As Boolean

    Public Sub New()
        MyBase.New()
        ' The first callback clears any pending request, and the second runs one deferred
        ' Resequence if a call arrived while suppressed.
        m_ResequenceSuppressor = New Foundation.SuppressorGenerator(Sub()
                                                                        m_ResequenceNeeded = False
                                                                    End Sub,
                                                                    Sub()
                                                                        If m_ResequenceNeeded Then Resequence()
                                                                    End Sub)
    End Sub

    Public Overrides Function MoveUp(entityMovingUp As StoredSearchFilter) As StoredSearchFilter

        ' A move is refused, returning Nothing, unless the list is sorted ascending by Sequence
        ' after this re-sort.
        Me.ReSort(True)

        If Not IsSortedBySequenceAscending() Then Return Nothing

        ' An entry without a real sequence first takes one past the current maximum, so the swap
        ' below exchanges two usable numbers.
        If entityMovingUp.Sequence = Integer.MinValue Then entityMovingUp.Sequence = GetNextSequenceNumber()

        Dim previousEntity = MyBase.MoveUp(entityMovingUp)
        If previousEntity IsNot Nothing Then
            ' Moving B (4) above A (3) leaves B at 3 and A at 4.
            Dim entitySequence = entityMovingUp.Sequence
            entityMovingUp.Sequence = previousEntity.Sequence
            previousEntity.Sequence = entitySequence

        End If

        Return previousEntity

    End Function

    Public Overrides Function MoveDown(entityMovingDown As StoredSearchFilter) As StoredSearchFilter
        Me.ReSort(True)

        If Not IsSortedBySequenceAscending() Then Return Nothing

        ' As in MoveUp, the base moves the item and returns its neighbour, or Nothing when there
        ' is none, and the two sequences are then swapped.
        Dim nextEntity = MyBase.MoveDown(entityMovingDown)

        If nextEntity IsNot Nothing Then

            ' Integer.MaxValue on the neighbour triggers a renumbering of the sequences
            ' before the swap.
            If nextEntity.Sequence = Integer.MaxValue Then Resequence()

            Dim nextEntitySequence = entityMovingDown.Sequence
            entityMovingDown.Sequence = nextEntity.Sequence
            nextEntity.Sequence = nextEntitySequence
        End If

        Return nextEntity

    End Function

    Public Sub Resequence()
        'when collections are loaded, the identity could "point" to a sequence that is arbitrarily higher than another 
        'what we'll do is take the existing sort order and reorder the sequences to match always.
        If ResequenceSuppressor.IsSuppressed Then
            m_ResequenceNeeded = True
            Return
        End If
        ' OrderBy is stable, so ties keep collection order; sequences 5, 20 and 7 become 1, 3 and
        ' 2.
        Dim result = Me.OrderBy(Function(x) x.Sequence).ToList
        result.ForEachWithIndex(Sub(s, i) s.Sequence = i + 1)

    End Sub

    Public Function IsSortedBySequenceAscending() As Boolean

        ' An empty collection counts as sorted.
        If Not Me.Any Then Return True

        If (Me.IsSortedCore And
                   Me.SortDirectionCore = System.ComponentModel.ListSortDirection.Ascending AndAlso
                   String.Equals(Me.SortPropertyCore.Name, StoredSearchFilter.SequenceDescriptor.Name)) Then

            ' Compares each entry with the one before it, treating a missing Sequence as 0; equal
            ' neighbours pass.
            Return Me.Select(Function(s, i) i).All(Function(index) (index = 0) OrElse Not (Me(index).Sequence.GetValueOrDefault < Me(index - 1).Sequence.GetValueOrDefault))

        End If
        Return False
    End Function
#End Region

    Public Sub SetDefaultStoredSearchFilter(defaultStoredSearchFilter As StoredSearchFilter)

        ' Matching is by reference, so only that instance is marked default, and passing Nothing
        ' clears the flag on every entry.
        Me.ToList.ForEach(Sub(ssf) ssf.IsDefaultSearch = (ssf Is defaultStoredSearchFilter))

    End Sub

    Private Function GetNextSequenceNumber() As Integer
        ' Missing sequences count as 0, so sequences 1, 2 and 5 give 6.
        Return Me.Max(Function(s) s.Sequence.GetValueOrDefault) + 1
    End Function

    Protected Overrides Sub InsertItem(index As Integer, item As StoredSearchFilter)
        ' Items being loaded keep their stored Sequence. A new item takes its insertion index, and
        ' Resequence then settles the tie. Inserting at index 2 into 1, 2, 3 gives the newcomer 2,
        ' and the renumbering makes it 3 and pushes the old third entry to 4.
        If Not (item.IsLoading Or ResequenceSuppressor.IsSuppressed) Then item.Sequence = index
        MyBase.InsertItem(index, item)
        If Not item.IsLoading Then Resequence()
        item.CurrentStoredSearchFilterCollection = Me
    End Sub

    Protected Overrides Sub OnItemRemoved(item As StoredSearchFilter)
        MyBase.OnItemRemoved(item)
        ' Closes the gap left by the removed item, so 1, 2, 3 without the second becomes 1, 2.
        Resequence()
    End Sub
End Class
