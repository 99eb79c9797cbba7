''' <summary>
''' Holds one on/off flag per client field that a duplicate search may use; the constructor turns
''' every flag on, so callers switch off the fields they do not want.
''' </summary>
Public Class ClientDuplicatesFilterFields

    Public Sub New()
        OrganisationName = True
        WorkEmail = True
        WorkMobile = True
        WorkPhone = True
        WorkDirect = True
        WorkFax = True
    End Sub

    Public Property OrganisationName As Boolean

    Public Property WorkEmail As Boolean

    Public Property WorkMobile As Boolean

    Public Property WorkPhone As Boolean

    Public Property WorkDirect As Boolean

    Public Property WorkFax As Boolean

End Class
