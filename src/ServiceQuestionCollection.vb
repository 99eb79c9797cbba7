''' <summary>
''' Keeps each question's Sequence equal to its position. After a MoveUp, MoveDown or Swap, when the
''' base returns a question, Resequence renumbers the whole collection; when the base returns
''' Nothing, sequences are left as they were.
''' </summary>
Public Class ServiceQuestionCollection
  Inherits Foundation.BusinessEntityCollection(Of ServiceQuestion)

#Region "Public Methods"
  Public Overrides Function MoveUp(ByVal questionToMove As ServiceQuestion) As ServiceQuestion
    Dim movedQuestion As ServiceQuestion = MyBase.MoveUp(questionToMove)
    If movedQuestion IsNot Nothing Then
      Resequence()
    End If

    Return movedQuestion
  End Function

  Public Overrides Function MoveDown(ByVal questionToMove As ServiceQuestion) As ServiceQuestion
    Dim movedQuestion As ServiceQuestion = MyBase.MoveDown(questionToMove)
    If movedQuestion IsNot Nothing Then
      Resequence()
    End If

    Return movedQuestion
  End Function

  Public Overrides Function Swap(ByVal questionToMove As ServiceQuestion, ByVal newIndex As Integer) As ServiceQuestion
    Dim movedQuestion As ServiceQuestion = MyBase.Swap(questionToMove, newIndex)
    If movedQuestion IsNot Nothing Then
      Resequence()
    End If

    Return movedQuestion
  End Function

  Public Sub Resequence()
    ' Numbers from 0 in enumeration order, so after the third of three questions is moved up, the
    ' three read 0, 1, 2 in their new order.
    Dim newSequence As Integer = 0

    For Each q As ServiceQuestion In Me
      q.Sequence = newSequence
      newSequence += 1
    Next
  End Sub
#End Region

End Class
