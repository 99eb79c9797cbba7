''' <summary>
''' Typed collection of contact workflow statuses using the generic base behaviour.
''' </summary>
Public Class ContactWorkflowStatusCollection
    Inherits WorkflowStatusCollection(Of ContactWorkflowStatus)

End Class
