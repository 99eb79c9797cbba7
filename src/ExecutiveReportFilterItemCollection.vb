' Keeps each filter item's Sequence in step with its place in the list. Inserting a newly created
' item and removing any item both end in Resequence, which renumbers from 1 by current Sequence.
' MoveUp and MoveDown run only while the list is sorted ascending by Sequence, and they swap the
' Sequence values of the item moved and the item the base move returns.
Imports FenvoRix.Foundation

Public Class ExecutiveReportFilterItemCollection
	Inherits BusinessEntityCollection(Of ExecutiveReportFilterItem)
	
	Public Overrides Function MoveUp(ByVal exectuveReportFilterItemMovingUp As ExecutiveReportFilterItem) As ExecutiveReportFilterItem
		' Without an ascending Sequence sort there is no order to swap into, so the move is
		' refused and Nothing is returned.
		If Not IsSortedBySequenceAscending() Then Return Nothing
		If exectuveReportFilterItemMovingUp.Sequence = Integer.MinValue Then exectuveReportFilterItemMovingUp.Sequence = GetNextSequenceNumber
		
		Dim itemMoved As ExecutiveReportFilterItem =  MyBase.MoveUp(exectuveReportFilterItemMovingUp)
		
		If Not itemMoved Is Nothing Then 
			' Swapping the two values keeps each number in use exactly once. For example, moving
			' an item with 3 above one with 2 gives 2 and 3.
			Dim j As Integer = exectuveReportFilterItemMovingUp.Sequence
			exectuveReportFilterItemMovingUp.Sequence = itemMoved.Sequence
			itemMoved.Sequence = j
		End If
		Return itemMoved
	End Function
	
	Public Sub Resequence()
		' LINQ Order By is stable, so items with equal Sequence keep their list order. After
		' inserting N at index 1 into A(1), B(2), C(3), the list is A(1), N(2), B(2), C(3), which
		' becomes 1, 2, 3, 4.
		Dim items = (From s As ExecutiveReportFilterItem In Me Order By s.Sequence).ToList
		items.ForEachWithIndex(Sub(s, i) s.Sequence = i + 1)
	End Sub
	
	Public Overrides Function MoveDown(ByVal exectuveReportFilterItemMovingDown As ExecutiveReportFilterItem) As ExecutiveReportFilterItem
		If Not IsSortedBySequenceAscending() Then Return Nothing

		Dim execItemMoved As ExecutiveReportFilterItem = MyBase.MoveDown( exectuveReportFilterItemMovingDown )
		
		If Not execItemMoved Is Nothing Then
			If execItemMoved.Sequence = Integer.MinValue Then
				execItemMoved.Sequence = GetNextSequenceNumber()
			End If
			Dim j As Integer = exectuveReportFilterItemMovingDown.Sequence
			exectuveReportFilterItemMovingDown.Sequence = execItemMoved.Sequence
			execItemMoved.Sequence = j
		End If
		Return execItemMoved
	End Function
	
	Public Function IsSortedBySequenceAscending() As Boolean
		If Not Me.Any Then Return True
		' The sort state says the list is sorted ascending on Sequence. The pairwise check then
		' confirms that no value is lower than the one before it: 1, 2, 2, 5 passes, and 1, 3, 2
		' fails.
		If (Me.IsSortedCore And Me.SortDirectionCore = ComponentModel.ListSortDirection.Ascending AndAlso String.Equals(Me.SortPropertyCore.Name, ExecutiveReportFilterItem.SequenceDescriptor.Name)) Then
		'already sorted
			Return Me.Select(Function(s, i) i).All( Function(index) (index = 0) OrElse (Me(index).Sequence >= Me(index-1).Sequence))
		End If
		Return False
	End Function
	
	Private Function GetNextSequenceNumber() As Integer
		Return (From s As ExecutiveReportFilterItem In Me Select s.Sequence).Max + 1
	End Function
	
	Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As ExecutiveReportFilterItem)
		' Only new items added outside loading get the position-based number, so loaded rows keep
		' their stored Sequence.
		If item.PersistenceState = IPersistenceState.PersistenceStateEnum.Created And Not item.IsLoading Then item.Sequence = index + 1
		MyBase.InsertItem(index, item)
		If item.PersistenceState = IPersistenceState.PersistenceStateEnum.Created And Not item.IsLoading Then
			Resequence()
		End If
	End Sub
	
	Protected Overrides Sub OnItemRemoved(ByVal item As ExecutiveReportFilterItem)
		MyBase.OnItemRemoved(item)
		Resequence()
	End Sub
End Class
