''' <summary>
''' Provides a collection of successors for an Activity, 
''' where each successor is represented by the ActivityStart object 
''' referenced by the Activity.
''' </summary>
Public Class SuccessorActivityCollection
  Inherits List(Of ActivityStartLink)

  ''' <summary>
  ''' Lazily yields the SourceActivity of each link.
  ''' </summary>
  Public Function GetActivities() As IEnumerable(Of Activity)
    Return Me.Select(Function(x) x.SourceActivity)
  End Function

  ''' <summary>
  ''' [thread safe]
  ''' Add a successor activity to this collection. During
  ''' database fetch, the Connection is assigned to 
  ''' activities as they are loaded, and the connection
  ''' in turn has a collection of SuccessorActivityCollection
  ''' objects that need to be filled. 
  ''' It is possible the activities will actually be received
  ''' in chunks, and possibly even on different threads.
  ''' </summary>
  Public Sub AddFromDatabase(ByVal item As ActivityStartLink)
    Try
      ' Spin until CompareExchange swaps 0 to 1. It returns the prior value, so 0 means this
      ' thread now holds the lock.
      System.Threading.SpinWait.SpinUntil(Function() Threading.Interlocked.CompareExchange(_addLock, 1, 0) = 0)
      MyBase.Add(item)
    Finally
      Threading.Interlocked.Exchange(_addLock, 0)
    End Try
  End Sub

  ''' <summary>
  ''' 0 while free and 1 while an add holds the lock.
  ''' </summary>
  Private _addLock As Integer
End Class
