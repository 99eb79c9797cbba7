' Keeps the variations of one job. When built with a parent job, inserting a variation whose
' ParentJob is a different instance throws ArgumentException; a collection built without one
' accepts any variation.
Imports FenvoRix.Foundation

Public Class VariationCollection
  Inherits BusinessEntityCollection(Of JobVariation)

  Private m_ParentJob As Job = Nothing

  Public Sub New()
    MyBase.New()
  End Sub

  Public Sub New(ByVal parentJob As Job)
    Me.New()
    m_ParentJob = parentJob
  End Sub

  Public ReadOnly Property ParentJob As Job
    <System.Diagnostics.DebuggerStepThrough()>
    Get
      Return Me.m_ParentJob
    End Get
  End Property

  Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As JobVariation)
    If ParentJob IsNot Nothing Then ' If our ParentJob is set, It must match the item's parent
      ' The check compares references, so a separate Job instance describing the same job is still
      ' rejected.
      If (Me.ParentJob IsNot item.ParentJob) Then Throw New System.ArgumentException("Variation ParentJob does not match this VariationCollection's ParentJob.")
    End If

    MyBase.InsertItem(index, item)
  End Sub
End Class
