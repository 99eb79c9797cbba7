' Adds display values that read the same whether or not the wrapped activity belongs to a job.
' When Entity2, the JobActivity view, is set, the value comes from the job; otherwise it comes
' from Entity1's workflow if that workflow is a ContactWorkflow. Each value property is paired
' with a shared descriptor built from the property's name and the String type, and the email
' helper hands callers the workflow's recipient container.
Imports FenvoRix.Foundation
Partial Public Class CombinedDisplayActivity

    Private Shared _EntityNameDescriptor As New BusinessEntityPropertyDescriptor("EntityName", GetType(String))

    Public ReadOnly Property EntityName As String
        Get
            ' Entity2 is set only for job activities, so this test picks between the job and the
            ' contact workflow as the source.
            If Entity2 IsNot Nothing Then
                Return Entity2.JobClientName

                'If there is no Job, then the Entity is the Contact attached to the Contact Workflow
            Else
                Dim wf As ContactWorkflow = TryCast(Entity1.Workflow, ContactWorkflow)
                ' Yields Nothing, rather than throwing, when the workflow is not a
                ' ContactWorkflow.
                Return wf?.OwningContact.DisplayName

            End If
        End Get
    End Property

Public Shared ReadOnly Property EntityNameDescriptor As BusinessEntityPropertyDescriptor
    Get
        Return _EntityNameDescriptor
    End Get
End Property

Private Shared _SingleLineAddressDescriptor As New BusinessEntityPropertyDescriptor("SingleLineAddress", GetType(String))

Public ReadOnly Property SingleLineAddress As String
    Get
        If Entity2 IsNot Nothing Then
            Return Entity2.Job.SingleLineAddress

            'If we are not associated with a job
        Else
            Dim wf As ContactWorkflow = TryCast(Entity1.Workflow, ContactWorkflow)
            Return wf?.SingleLineAddress

        End If
    End Get
End Property

Public Shared ReadOnly Property SingleLineAddressDescriptor As BusinessEntityPropertyDescriptor
    Get
        Return _SingleLineAddressDescriptor
    End Get
End Property

Public Function GetIEmailRecipientContainer() As IEmailRecipientContainer
    Dim emailRecipientContainer As IEmailRecipientContainer = TryCast(Entity1.Workflow, IEmailRecipientContainer)
    ' A workflow that does not implement the interface raises a general Exception instead of
    ' returning Nothing, so callers need not null-check the result.
    If emailRecipientContainer Is Nothing Then
        Throw New Exception("Unable to get the Email Recipient Container for the Group.")
    Else
        Return emailRecipientContainer
    End If
End Function

End Class
