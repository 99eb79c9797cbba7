' Loads and manages contact workflow statuses stored in the ContactWorkflowStatus table, using a
' load builder that sets the table and a factory keyed by the Guid status ID. Load lets only one
' caller run at a time, then numbers active auto-recalculated statuses by Sequence. Shared lookups
' return the "ConvertedToJob" status and the default status. Usage checks and deletion add client,
' person and service dependencies to the base behaviour.
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports FenvoRix.Foundation

Public Class ContactWorkflowStatus
    Inherits WorkflowStatus

#Region "Constants"
    Public Const CONTACT_WORKFLOW_STATUS_DATABASE_TABLE As String = "ContactWorkflowStatus"
#End Region

#Region "Shared Methods"

    Public Shared Function GetConvertedToJobWorkflowStatus() As ContactWorkflowStatus
        ' The static value is set on first call from the cached entities; if none matches, the
        ' database result assigned below is kept for later calls.
        Static convertedToJobWorkflowStatus As ContactWorkflowStatus = DataContext.GetEntities(Of ContactWorkflowStatus).FirstOrDefault(Function(ws) ws.SystemCode = "ConvertedToJob")
        If convertedToJobWorkflowStatus Is Nothing Then
            Dim contactWorkflowStatusLoadBuilder = GetLoadBuilder()
            contactWorkflowStatusLoadBuilder.WhereBuilder.Where(WorkflowStatus.SystemCodeDescriptor, Op.Equals, "ConvertedToJob")
            Using sqlConn = Connectivity.GetSqlConnection()
                sqlConn.Open()
                ' Single throws unless exactly one row has this system code.
                convertedToJobWorkflowStatus = contactWorkflowStatusLoadBuilder.Load(sqlConn).Single
            End Using
        End If
        Return convertedToJobWorkflowStatus
    End Function

    Public Shared Function GetDefaultContactWorkflowStatus() As ContactWorkflowStatus

        Using sqlConnection = Connectivity.GetSqlConnection()
            sqlConnection.Open()
            ' Returns the active auto-recalculated status with the lowest Sequence, or Nothing
            ' when none qualifies.
            Return Load(sqlConnection).Where(Function(cws) cws.IsActive).Where(Function(cws) cws.IsAutoRecalculatedStatus).OrderBy(Function(cws) cws.Sequence).FirstOrDefault()
        End Using
    End Function
#End Region

#Region "Public Properties"

    Protected Overrides ReadOnly Property DatabaseTableName As String
        Get
            Return CONTACT_WORKFLOW_STATUS_DATABASE_TABLE
        End Get
    End Property

#End Region

#Region "Private Methods"

    Private Shared Function GetLoadBuilder() As SqlLoadBuilderWithContext(Of ContactWorkflowStatus)
        With WorkflowStatus.GetLoadBuilder(Of ContactWorkflowStatus)()
            .DatabaseTable = CONTACT_WORKFLOW_STATUS_DATABASE_TABLE
            ' The Guid key is filled from the WorkflowStatusID column of each row.
            .GetAndSetEntityFactory(Of Guid)(Function() New ContactWorkflowStatus(), True).AddDataKeyElement(Of Guid)(WorkflowStatusIDDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element1 = valueFromDatabase)
            Return .GetSelf
        End With
    End Function
#End Region

#Region "Shared Methods "
    Public Overloads Shared Function Load(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As List(Of ContactWorkflowStatus)
        ' The static preventer is shared by every call, so concurrent loads wait for each other.
        Static sep As New SimultanousExecutionPreventer
        'sort when we load
        Using sep.ContinueWorkWhenOtherThreadsCompleted(System.Threading.Thread.CurrentThread.ManagedThreadId)
            Dim ret = GetLoadBuilder().Load(sqlConn, sqlTrans)
            ' Only active auto-recalculated statuses are renumbered; for example, Sequence values
            ' 5, 2 and 9 are numbered in the order 2, 5, 9 by position, while other statuses keep
            ' their value.
            ret.Where(Function(cws) cws.IsActive And cws.IsAutoRecalculatedStatus).OrderBy(Function(cws) cws.Sequence).ToList().ForEachWithIndex(Sub(cws, index) cws.WorkflowSequenceNumber = index)

            Return ret
        End Using
    End Function
#End Region

#Region "Public Methods"
    Public Overrides Function IsUsed(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Boolean
        ' The status counts as used if the base check finds it or any PersonWorkflow or
        ' ClientWorkflow row refers to it.
        Return MyBase.IsUsed(sqlConn, sqlTrans) OrElse DependencyInTable(sqlConn, sqlTrans, "PersonWorkflow", Workflow.WorkflowStatusDescriptor) OrElse DependencyInTable(sqlConn, sqlTrans, "ClientWorkflow", Workflow.WorkflowStatusDescriptor)
    End Function

#End Region

#Region "Overridable Methods"

    Protected Overrides Function IsUsedInService(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Boolean
        Return DependencyInTable(sqlConn, sqlTrans, "Service", Service.ContactWorkflowStatusDescriptor)
    End Function

    Protected Overrides Function SaveDeleted(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
        ' Clears audit references in clients and persons before the base delete, returning the
        ' summed counts.
        Return 0 +
            Client.RemoveAuditWorkflowStatusID(Me.PrimaryKey, sqlConn, sqlTrans) +
            Person.RemoveAuditWorkflowStatusID(Me.PrimaryKey, sqlConn, sqlTrans) +
            MyBase.SaveDeleted(sqlConn, sqlTrans)
    End Function
#End Region

End Class
