Public Class ExecutiveToDoReport
    Inherits ExecutiveReport

    ''' <summary>
    ''' Used only for its Name, which IsBusinessRuleCompliant compares against the permission
    ''' request name.
    ''' </summary>
    Private Shared CopyDescriptor As New Foundation.BusinessEntityMethodDescriptor("Copy")

    Private Sub New()
    End Sub

    Public Overrides ReadOnly Property ReportType As ReportTypeEnum
        Get
            Return ReportTypeEnum.SystemReport
        End Get
    End Property

    Public Shared ReadOnly Property ToDoReport() As ExecutiveToDoReport
        Get
            ' A Static local is initialised on the first call to this getter, and every later call
            ' returns that same instance.
            Static s_ToDoReport As New ExecutiveToDoReport With {.Name = "ToDo Report"}

            Return s_ToDoReport
        End Get
    End Property

    Public Overrides Function Copy() As ExecutiveReport
        Throw New NotImplementedException("Cannot copy a ToDo Report")
    End Function

    Public Overrides Function GetReportData(ByVal reportDataSource As IEnumerable) As ExecutiveReportGeneratedData
        Throw New NotImplementedException("ToDo Report Form generates ToDo Report Data.")
    End Function

    ''' <summary>
    ''' The base rule runs first. HasFlag tests individual bits, so a combined request such as
    ''' Retrieve plus Update is refused by the Update branch. Plain Retrieve passes unless it is
    ''' named Copy.
    ''' </summary>
    Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As Foundation.PermissionAssister) As Boolean
        If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then
            Return False
        ElseIf permissionAssister.PermissionRequest.HasFlag(Foundation.PermissionRequestEnum.Delete) Then
            Return False
        ElseIf permissionAssister.PermissionRequest.HasFlag(Foundation.PermissionRequestEnum.Update) Then
            Return False
        ElseIf permissionAssister.PermissionRequest.HasFlag(Foundation.PermissionRequestEnum.Execute) Then
            Return False
        ElseIf permissionAssister.PermissionRequest.HasFlag(Foundation.PermissionRequestEnum.Create) Then
            Return False
        ElseIf permissionAssister.PermissionRequest.HasFlag(Foundation.PermissionRequestEnum.Retrieve) AndAlso permissionAssister.Name = CopyDescriptor.Name Then
            Return False
        End If

        Return True
    End Function
End Class
