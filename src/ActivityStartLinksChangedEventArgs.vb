''' <summary>
''' Event data describing one ActivityStartLink and whether it was inserted or removed, held in
''' read-only fields set by the constructor.
''' </summary>
Public Class ActivityStartLinksChangedEventArgs
  Inherits EventArgs

  Public Enum LinkChangeTypeEnum
    ItemInserted
    ItemRemoved
  End Enum

  Public Sub New(itemChanged As ActivityStartLink, linkChangeType As LinkChangeTypeEnum)
    MyBase.new()
    Me.ItemChanged = itemChanged
    Me.LinkChangeType = linkChangeType
  End Sub

  Public ReadOnly ItemChanged As ActivityStartLink
  Public ReadOnly LinkChangeType As LinkChangeTypeEnum

End Class
