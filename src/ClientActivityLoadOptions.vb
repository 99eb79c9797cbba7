''' <summary>
''' Points the generic contact activity load options at the client activity table, the client
''' activity predecessor table and the client workflow column, so filtering and predecessor queries
''' target the client tables.
''' </summary>
Public Class ClientActivityLoadOptions
    Inherits ContactActivityLoadOptions(Of ClientWorkflow)

    Public Overrides Function GetActivityTableName() As String
        Return ClientActivity.CLIENT_ACTIVITY_DATABASE_TABLE
    End Function

    Public Overrides Function GetActivityWorkflowDescriptor() As FenvoRix.Foundation.BusinessEntityPropertyDescriptor
        Return ClientActivity.ClientWorkflowDescriptor
    End Function

    Protected Overrides Function GetPredecessorTableName() As String
        Return ClientActivity.CLIENT_ACTIVITY_PREDECESSOR_DATABASE_TABLE
    End Function

End Class
