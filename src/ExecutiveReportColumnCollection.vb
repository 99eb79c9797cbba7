' Keeps each column's Sequence matching its place in the collection. Inserts and removals reorder
' the columns by their current Sequence and renumber them by position. Resequence instead numbers
' them in the collection's own order.
Imports FenvoRix.Foundation
''' <summary>
''' Class representing a collection of ExecutiveReportColumn objects.
''' </summary>
Public Class ExecutiveReportColumnCollection
    Inherits BusinessEntityCollection(Of ExecutiveReportColumn)

    Public Sub Resequence()
        ResequenceCollection(Me)
    End Sub

    Protected Overrides Sub OnItemInserted(item As ExecutiveReportColumn)
        MyBase.OnItemInserted(item)
        If Not item.IsLoading Then
            ' Count already includes the new item, so Count + 1 sorts it after every existing
            ' column before the renumbering.
            item.Sequence = Count + 1
            ResequenceCollection(Me.OrderBy(Function(c) c.Sequence).ToList)
        End If
    End Sub

    Protected Overrides Sub OnItemRemoved(item As ExecutiveReportColumn)
        MyBase.OnItemRemoved(item)
        ResequenceCollection(Me.OrderBy(Function(c) c.Sequence).ToList)
    End Sub

    Private Sub ResequenceCollection(collectionToSequence As IList(Of ExecutiveReportColumn))
        collectionToSequence.ForEachWithIndex(Sub(c, i) c.Sequence = i)
    End Sub
End Class
