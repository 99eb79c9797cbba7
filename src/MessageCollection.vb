' Keeps a collection of messages together with a lazily created, filtered view of it, and keeps
' each message's parent Replies list in step as items are inserted or removed. Changes to the
' collection are pushed into the view once the view exists. Reading MessageView while
' InvalidateMessageView is True rebuilds the view from scratch. Removals made through the view are
' passed back to the collection when PullDeletesFromView is True.
Imports FenvoRix.Foundation

Public Class MessageCollection(Of TMessage As OnSiteBusinessEntities.Message)
  Inherits Foundation.BusinessEntityCollection(Of TMessage)

  Public Sub New()
    MyBase.New()
  End Sub


  Public Sub New(messages As IEnumerable(Of TMessage))
    MyBase.New(messages)
  End Sub


  Protected Overrides Sub OnItemInserted(item As TMessage)
    MyBase.OnItemInserted(item)
    ' Only messages that are not New and have a parent are attached to that parent's Replies, and
    ' the data-key comparer keeps a reply from being listed there twice.
    If item.PersistenceState <> IPersistenceState.PersistenceStateEnum.New _
       And item.ParentMessage IsNot Nothing _
       AndAlso Not item.ParentMessage.Replies.Contains(item, IDataKeySupport.GetComparerByDataKey()) Then
      item.ParentMessage.Replies.Add(item)
    End If
    ' The view is not created here, so inserts made before the first MessageView read are picked
    ' up by that read's rebuild, since InvalidateMessageView starts True.
    If m_MessageView IsNot Nothing AndAlso MeetsFilterCritera(item) Then
      m_MessageView.Add(item)
    End If
  End Sub


  Protected Overrides Sub OnItemRemoved(item As TMessage)
    MyBase.OnItemRemoved(item)
    If item.ParentMessage IsNot Nothing Then
      item.ParentMessage.Replies.Remove(item)
    End If
    If m_MessageView IsNot Nothing AndAlso m_MessageView.Contains(item) Then
      m_MessageView.Remove(item)
    End If
  End Sub


  Private m_MessageView As CsMessageView(Of TMessage) = Nothing

  ' This returns the filtered view - the filtering occurs because the RefilterCollection function adds or removes elements
  ' based on the filters.
  Public ReadOnly Property [MessageView] As CsMessageView(Of TMessage)
    Get
      If m_MessageView Is Nothing Then
        m_MessageView = New CsMessageView(Of TMessage)(Me)
      End If
      ' Editing FilterCollection alone leaves the view stale; setting InvalidateMessageView to
      ' True makes the next read rebuild it against the current filters.
      If InvalidateMessageView Then
        RefilterCollection()
        InvalidateMessageView = False
      End If
      Return m_MessageView
    End Get
  End Property

  ''' <summary>
  ''' With no filters, All returns True, so an empty FilterCollection lets every message into the
  ''' view.
  ''' </summary>
  Private Function MeetsFilterCritera(message As TMessage) As Boolean
    ' All means ALL of the filters must be TRUE
    Return FilterCollection.All(Function(f) f(message))
  End Function


  Private m_FilterCollection As New List(Of Func(Of TMessage, Boolean))
  Public ReadOnly Property FilterCollection As List(Of Func(Of TMessage, Boolean))
    Get
      Return m_FilterCollection
    End Get
  End Property

  Private _InvalidateMessageView As Boolean = True
  Public Property InvalidateMessageView As Boolean
    Get
      Return _InvalidateMessageView
    End Get
    Set(ByVal Value As Boolean)
      _InvalidateMessageView = Value
    End Set
  End Property

  Private _PullDeletesFromView As Boolean = True
  Public Property PullDeletesFromView As Boolean
    Get
      Return _PullDeletesFromView
    End Get
    Set(Value As Boolean)
      _PullDeletesFromView = Value
    End Set
  End Property

  Public Sub RefilterCollection()
    Dim filteredCustomers As IEnumerable(Of TMessage) = From m In Me Where MeetsFilterCritera(m)
    ' Change events are off during the rebuild and ResetBindings follows, so listeners see one
    ' refresh rather than one per Clear and Add.
    m_MessageView.RaiseListChangedEvents = False
    m_MessageView.Clear()
    For Each obj As TMessage In filteredCustomers
      m_MessageView.Add(obj)
    Next
    m_MessageView.RaiseListChangedEvents = True
    m_MessageView.ResetBindings()
  End Sub

End Class


Public Class CsMessageView(Of TMessage As OnSiteBusinessEntities.Message)
  Inherits CsBindingList(Of TMessage) ' Should act JUST like a plain collection

  Public Property ParentMessageCollection As MessageCollection(Of TMessage)

  Public Sub New(parentMessageCollection As MessageCollection(Of TMessage))
    MyBase.New()
    Me.ParentMessageCollection = parentMessageCollection
  End Sub


  Private Sub m_MessageCollection_ItemRemoved(ByVal Message As TMessage) Handles MyBase.ItemRemoved
    ' Removing the message from the parent runs its OnItemRemoved, which then finds the message
    ' already gone from the view and so does not remove it a second time.
    If ParentMessageCollection.Contains(Message) And ParentMessageCollection.PullDeletesFromView Then
      ParentMessageCollection.Remove(Message)
    End If
  End Sub

End Class
