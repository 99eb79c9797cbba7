' A separate Suppressor type whose constructor passes its dispose action to the base.
Imports FenvoRix.Foundation

Public Class ReforecastSuppressor
  Inherits Suppressor

  Public Sub New(disposeAction As Action)
    MyBase.New(disposeAction)
  End Sub

End Class
