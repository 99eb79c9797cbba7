Option Explicit On
Option Strict On

Imports System.ComponentModel
Imports FenvoRix.Foundation

Public Class EmailingListCollection
  Inherits BusinessEntityCollection(Of EmailingList)

  Public Overrides Function MoveUp(emailingListMovingUp As EmailingList) As EmailingList

    ''don't bother if already sorted by sequence, no point
    ''or, could be techncially correct, but not up
    If Not IsSortedBySequenceAscending() Then Return Nothing

    ''to make the swap
    ''need to make sure this sequence is not "new", since
    ''we need write this sequnce

    If emailingListMovingUp.Sequence = Integer.MinValue _
    Then emailingListMovingUp.Sequence = GetNextSequenceNumber()

    ''call the entity moveup
    Dim swappedEmailingList As EmailingList = MyBase.MoveUp(emailingListMovingUp)

    ''swap
    If swappedEmailingList IsNot Nothing Then
      Dim tmp As Integer
      ' Exchanging the two values leaves the set of sequence numbers unchanged, so no
      ' renumbering is needed after the move.
      tmp = emailingListMovingUp.Sequence
      emailingListMovingUp.Sequence = swappedEmailingList.Sequence
      swappedEmailingList.Sequence = tmp
    End If

    Return swappedEmailingList
  End Function

  Public Sub Resequence()
    ' Sorts by the current Sequence and then renumbers from 1. For example, sequences 5, 2, 9
    ' become 2→1, 5→2, 9→3. Gaps and duplicates are removed, and ties keep their existing order
    ' because OrderBy is stable.
    Me.OrderBy(Function(s) s.Sequence).ToList.ForEachWithIndex(Sub(s, i) s.Sequence = i + 1)
  End Sub

  Public Overrides Function MoveDown(emailingListMovingDown As EmailingList) As EmailingList

    ''don't bother if already sorted by sequence, no point
    ''or, could be techncially correct, but not up
    If Not IsSortedBySequenceAscending() Then Return Nothing

    ''call the entity movedown
    Dim downSequencer As EmailingList = MyBase.MoveDown(emailingListMovingDown)

    ''there was a down sequencer to swap with
    If downSequencer IsNot Nothing Then

      ''still not bothered if already sorted by sequence, no point
      ''or, could be techncially correct, but not up

      ''but, need to do this after the base.down stuff
      ''because need to make sure this sequence is not "new", since
      ''we need write this sequnce
      If downSequencer.Sequence = Integer.MinValue _
        Then downSequencer.Sequence = GetNextSequenceNumber()

      ''do the swap
      Dim tmp As Integer
      tmp = emailingListMovingDown.Sequence
      emailingListMovingDown.Sequence = downSequencer.Sequence
      downSequencer.Sequence = tmp

    End If

    Return downSequencer
  End Function

  Public Function IsSortedBySequenceAscending() As Boolean
    '' If there is no data then we can have a pass..
    If Not Me.Any Then Return True
    If _
      Me.IsSortedCore And _
        Me.SortDirectionCore = ListSortDirection.Ascending AndAlso _
    String.Equals(Me.SortPropertyCore.Name, EmailingList.SequenceDescriptor.Name) _
      Then
      ' Requires ascending order on Sequence with non-decreasing neighbours, and equal
      ' neighbours pass. When this is false, MoveUp and MoveDown return Nothing.
      Return _
        Me.Select(Function(s, i) i _
                     ) _
          .All(Function(index)
                 Return (index = 0 OrElse Me(index).Sequence >= Me(index - 1).Sequence)
               End Function)
    End If

    Return False

  End Function

  Private Function GetNextSequenceNumber() As Integer
    ' Max throws on an empty collection, so this needs at least one item.
    Return Me.Max(Function(s) s.Sequence) + 1
  End Function

  Protected Overrides Sub InsertItem(index As Integer, item As EmailingList)

    ''this is the best way to determine if we are loading data

    If item.PersistenceState = IPersistenceState.PersistenceStateEnum.[New] Then
      ' A new item takes its index as a provisional sequence, and the Resequence call below
      ' turns that into its final number. Loaded items keep the value read from the database.
      item.Sequence = index
    End If

    MyBase.InsertItem(index, item)
    If item.PersistenceState = IPersistenceState.PersistenceStateEnum.[New] Then
      Me.Resequence()
    End If

  End Sub

  Protected Overrides Sub OnItemRemoved(item As EmailingList)
    MyBase.OnItemRemoved(item)
    ' Renumbers so sequences stay contiguous. For example, removing 2 from 1, 2, 3 leaves 1, 2.
    Resequence()
  End Sub

End Class
