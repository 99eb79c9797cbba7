' Nested subclass groups defect activities by one user, passing the activities to the base
' constructor and naming the group after that user.
Partial Public MustInherit Class DefectGroup

  Private Class DefectGroup_AssignedUser
    Inherits DefectGroup

    Private m_User As User

    Public Sub New(ByVal user As User, ByVal defectActivities As IEnumerable(Of DefectActivity))
      MyBase.New(defectActivities)
      m_User = user
    End Sub

    Public Overrides ReadOnly Property GroupingObjectIdentitifer As String
      Get
        ' A Nothing user gives the fixed label "No User" rather than a null reference error.
        Return If(m_User IsNot Nothing, m_User.FullName, "No User")
      End Get
    End Property
  End Class
End Class
