' Holds DollarValue items in display order, totals their amounts and keeps Sequence numbers
' contiguous from 1 after any move or removal. Removing an item also deletes its JobDollarValue
' row at once through DollarValueDAL, outside any save transaction.
Imports FenvoRix.Foundation

Public Class DollarValueCollection
    Inherits CsBindingList(Of DollarValue)

    Public Sub New()
        MyBase.New()
    End Sub

    Public ReadOnly Property TotalAcutalAmount() As Decimal
        Get
            If Not Any() Then
                Return 0
            End If

            Return Sum(Function(dv As DollarValue) dv.ActualAmount)
        End Get
    End Property

    Public ReadOnly Property TotalEstimatedAmount() As Decimal
        Get
            If Not Any() Then
                Return 0
            End If

            Return Sum(Function(dv As DollarValue) dv.EstimatedAmount)
        End Get
    End Property

    ''' <summary>
    ''' Returns the highest Sequence plus one: sequences 1, 4, 2 give 5, and an empty list gives 1.
    ''' </summary>
    Public Function GetNextSequenceNumber() As Integer
        Dim seq As Integer = 0

        For Each dv As DollarValue In Me
            If dv.Sequence > seq Then
                seq = dv.Sequence
            End If
        Next

        Return seq + 1
    End Function

    Public Overloads Sub MoveUp(ByVal index As Integer)
        MyBase.MoveUp(Me(index))
        Resequence()
    End Sub

    Public Overloads Sub MoveDown(ByVal index As Integer)
        MyBase.MoveDown(Me(index))
        Resequence()
    End Sub


    ''' <summary>
    ''' Numbers items 1..n in list order; each assignment goes through the Sequence setter and so
    ''' updates the item's ObjectState.
    ''' </summary>
    Public Sub Resequence()
        Dim seq As Integer = 1

        For Each dv As DollarValue In Me
            dv.Sequence = seq
            seq += 1
        Next
    End Sub


    Protected Overrides Sub RemoveItem(ByVal index As Integer)
        ' An out-of-range index is ignored rather than thrown.
        If (index >= 0 And index < Count) Then
            Dim dv As DollarValue = Me(index)
            MyBase.RemoveItem(index)
            ' The delete runs on its own connection after the list removal; a line that was never
            ' saved matches no row.
            DollarValueDAL.DeleteJobDollarValue(dv)
            Resequence()
        End If
    End Sub
End Class
