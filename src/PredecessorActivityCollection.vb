''' <summary>
''' Provides a collection of predecessors for an Activity, where each predecessor is
''' represented by the ActivityStart object referenced by the Activity.
''' </summary>
Public Class PredecessorActivityCollection
  Inherits Foundation.PersistedList(Of ActivityStartLink)

  ''' <summary>
  ''' Returns the destination Activity of each ActivityStart link
  ''' in this collection.
  ''' </summary>
  Public Function GetActivities() As IEnumerable(Of Activity)
    Return Me.Select(Function(x) x.DestinationActivity)
  End Function

  Protected Overrides Sub InsertItem(index As Integer, item As ActivityStartLink)
    ' Notifications run only after the base insert, so an insert that throws notifies neither
    ' activity.
    MyBase.InsertItem(index, item)
    Me.OwningActivity.PredecessorItemInserted(item)
    ' The source activity is told too, so its successor side stays in step with this list.
    item.SourceActivity.SuccessorItemInserted(item)
  End Sub

  Protected Overrides Function RemoveItem(item As ActivityStartLink) As Boolean
    ' Notifications fire only when the base list reports a removal. Removing an item that is not
    ' in the list notifies nobody and returns False.
    If MyBase.RemoveItem(item) Then
      Me.OwningActivity.PredecessorItemRemoved(item)
      item.SourceActivity.SuccessorItemRemoved(item)
      Return True
    Else
      Return False
    End If
  End Function

  Public Sub New(owningActivity As Activity)
    MyBase.New(New List(Of ActivityStartLink))
    _OwningActivity = owningActivity
  End Sub

  Public ReadOnly Property OwningActivity As Activity
    Get
      Return _OwningActivity
    End Get
  End Property

  Private _OwningActivity As Activity
End Class
