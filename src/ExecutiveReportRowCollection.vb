' Keeps rows numbered 1 to n. Resequence numbers rows by list position. Insert and remove number
' them by sorted Sequence, and an inserted row is given Count + 1 first, which puts it last: a
' fourth row becomes 5, then 4.
Imports FenvoRix.Foundation

Public Class ExecutiveReportRowCollection
    Inherits BusinessEntityCollection(Of ExecutiveReportRow)

    Public Sub Resequence()
        Dim MaxSequence As Int32 = Me.Count
        For i As Integer = 1 To MaxSequence
            Me(i - 1).Sequence = i
        Next
    End Sub

    Protected Overrides Sub OnItemInserted(ByVal item As ExecutiveReportRow)
        MyBase.OnItemInserted(item)
        If Not item.IsLoading Then
            item.Sequence = Me.Count + 1
            Dim reports = Me.OrderBy( Function(r) r.Sequence ).toList
            For i As Integer = 1 To reports.Count
                reports(i -1).Sequence = i
            Next
        End If
    End Sub

    Protected Overrides Sub OnItemRemoved(ByVal item As ExecutiveReportRow)
        MyBase.OnItemRemoved(item)
        Dim reports = Me.OrderBy( Function(r) r.Sequence ).toList 
        For i As Integer = 1 To reports.Count
            reports(i -1).Sequence = i
        Next
    End Sub

End Class
