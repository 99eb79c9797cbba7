' Keeps column formatters ordered by an integer Sequence that is renumbered 1..n after every
' non-loading insert and after every removal, and uses that order to pick which formatter colours
' a cell. MoveUp and MoveDown let the base class move the item, then swap Sequence values with the
' neighbour it returns. They do nothing unless the list is currently sorted ascending by Sequence,
' so that list position and Sequence agree. CalculateCellColours checks formatters in Sequence
' order, and the first one whose condition matches supplies both colours.
Imports System.ComponentModel
Imports System.Drawing
Imports FenvoRix.Foundation

Public Class ColumnFormatterCollection
    Inherits BusinessEntityCollection(Of ColumnFormatter)

    Public Overrides Function MoveUp(itemMovingUp As ColumnFormatter) As ColumnFormatter
        ' When the list is not sorted by Sequence, nothing moves and Nothing is returned.
        If Not Me.IsSortedBySequenceAscending() Then Return Nothing
        ' Integer.MinValue marks an unassigned Sequence; giving it highest+1 ensures the swap
        ' below exchanges real numbers.
        If itemMovingUp.Sequence = Integer.MinValue Then
            itemMovingUp.Sequence = Me.GetNextSequenceNumber
        End If
        Dim itemMovingDown As ColumnFormatter = MyBase.MoveUp(itemMovingUp)
        If itemMovingDown IsNot Nothing Then
            ' Swap example: the item moving up has 3 and its neighbour has 2, so afterwards they
            ' hold 2 and 3.
            Dim itemMovingUpSequence As Integer = itemMovingUp.Sequence
            itemMovingUp.Sequence = itemMovingDown.Sequence
            itemMovingDown.Sequence = itemMovingUpSequence
        End If
        Return itemMovingDown
    End Function

    Public Overrides Function MoveDown(itemMovingDown As ColumnFormatter) As ColumnFormatter
        If Not Me.IsSortedBySequenceAscending() Then Return Nothing
        Dim itemMovingUp As ColumnFormatter = MyBase.MoveDown(itemMovingDown)
        If itemMovingUp IsNot Nothing Then
            ' The neighbour returned by the base move gets the same unassigned-Sequence treatment
            ' before the swap.
            If itemMovingUp.Sequence = Integer.MinValue Then
                itemMovingUp.Sequence = Me.GetNextSequenceNumber
            End If
            Dim itemMovingDownSequence As Integer = itemMovingDown.Sequence
            itemMovingDown.Sequence = itemMovingUp.Sequence
            itemMovingUp.Sequence = itemMovingDownSequence
        End If
        Return itemMovingUp
    End Function

    Public Function IsSortedBySequenceAscending() As Boolean
        If Not Me.Any Then Return True
        ' The sort check matches the sort property only by name against
        ' EmailingList.SequenceDescriptor.
        If Not (Me.IsSortedCore And Me.SortDirectionCore = ListSortDirection.Ascending) Then Return False
        If Not String.Equals(Me.SortPropertyCore.Name, EmailingList.SequenceDescriptor.Name) Then Return False
        ' Requires each Sequence to be no smaller than the one before it, so equal neighbours
        ' still count as sorted.
        Return Me.Select(Function(s, i) i).All(Function(index) index = 0 OrElse
                                                               Not Me(index).Sequence < Me(index - 1).Sequence)
    End Function

    ''' <summary>
    ''' Numbers items by their current list position; insert and removal renumber by existing
    ''' Sequence order instead.
    ''' </summary>
    Public Sub Resequence()
        ResequenceCollection(Me)
    End Sub

    ''' <summary>
    ''' With no matching formatter, the default tuple is returned and both colours are Nothing.
    ''' </summary>
    Public Function CalculateCellColours(value As Object, Optional columnValueRetrivalFunction As Func(Of Boolean, IEnumerable(Of Object)) = Nothing) As (backColour As Color?, fontColour As Color?)
        Dim columnFormatter As ColumnFormatter = Me.OrderBy(Function(cf) cf.Sequence).FirstOrDefault(Function(cf) cf.ShouldApplyCellColouring(value, columnValueRetrivalFunction))
        If columnFormatter Is Nothing Then Return Nothing
        Return (columnFormatter.CalculateCellColour(value, columnValueRetrivalFunction), columnFormatter.FontColour)
    End Function

    Private Function GetNextSequenceNumber() As Integer
        ' One more than the highest existing Sequence, so the collection must hold at least one
        ' item.
        Return Me.Max(Function(s) s.Sequence) + 1
    End Function

    Protected Overrides Sub OnItemInserted(item As ColumnFormatter)
        MyBase.OnItemInserted(item)
        ' Items being loaded keep their stored Sequence.
        If item.IsLoading Then Return
        ' Count+1 is higher than any 1-based Sequence already present, so the new item sorts last;
        ' for example, with 1,2,3 it is renumbered to 4.
        item.Sequence = Me.Count + 1
        Me.ResequenceCollection(Me.OrderBy(Function(c) c.Sequence).ToList)
    End Sub

    Protected Overrides Sub OnItemRemoved(item As ColumnFormatter)
        MyBase.OnItemRemoved(item)
        Me.ResequenceCollection(Me.OrderBy(Function(c) c.Sequence).ToList)
    End Sub

    Private Sub ResequenceCollection(collectionToSequence As IList(Of ColumnFormatter))
        ' The prior event setting is saved and restored rather than forced back to True, so an
        ' outer caller's suppression survives.
        Dim previousRaiseListChangedEvents As Boolean = Me.RaiseListChangedEvents

        Me.RaiseListChangedEvents = False
        ' Assigns 1, 2, 3 and so on in the given list order.
        collectionToSequence.ForEachWithIndex(Sub(c, i) c.Sequence = i + 1)
        Me.RaiseListChangedEvents = previousRaiseListChangedEvents
    End Sub

End Class
