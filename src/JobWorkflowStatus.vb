' Models job workflow statuses in the WorkflowStatus table, adding on-hold and defect flags to the
' base workflow status. Shared lookups find the complete status (system code "Complete", cached
' after the first call), the defect status (the flagged row, or a fallback) and the default status
' (lowest active auto-recalculated sequence). Load reads every row through the shared load builder
' and numbers the active auto-recalculated statuses, other than complete and defect, in sequence
' order. Changing DefectStatus raises notifications that the collection class uses to clear the
' flag on other statuses and renumber. Business rules block edits and deletes that would break
' these flags.
Imports System.Text
Imports System.Data.SqlClient
Imports FenvoRix.Foundation

Public Class JobWorkflowStatus
    Inherits WorkflowStatus

    ''' <summary>
    ''' The same name feeds the load builder, DatabaseTableName and the raw SQL subquery in
    ''' GetDefaultJobWorkflowStatus.
    ''' </summary>
    Public Const JOB_WORKFLOW_STATUS_DATABASE_TABLE As String = "WorkflowStatus"

    ''' <summary>
    ''' Shared descriptors are reused for change notifications, load and save column mapping, and
    ''' matching permission names in IsBusinessRuleCompliant.
    ''' </summary>
    Public Shared ReadOnly IsOnHoldDescriptor As BusinessEntityPropertyDescriptor =
            BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobWorkflowStatus, Boolean)(
                Function(jws) jws.IsOnHold)
    Public Shared ReadOnly DefectStatusDescriptor As BusinessEntityPropertyDescriptor =
            BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobWorkflowStatus, Boolean)(
                Function(jws) jws.DefectStatus)

    Public Sub New()

    End Sub

    Public Overloads Overrides Property IsAutoRecalculatedStatus() As Boolean
        Get
            ' Or evaluates every operand, so GetCompleteWorkflowStatus runs on each read. Defect
            ' and complete statuses always read as auto-recalculated, whatever value the setter
            ' stored.
            Return MyBase.IsAutoRecalculatedStatus Or DefectStatus Or Me Is GetCompleteWorkflowStatus()
        End Get
        Set(value As Boolean)
            MyBase.IsAutoRecalculatedStatus = value
        End Set
    End Property

    Private m_IsOnHold As Boolean
    <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
    Public Property IsOnHold() As Boolean
        <DebuggerStepThrough()>
        Get
            Return m_IsOnHold
        End Get
        Set(value As Boolean)
            ' Notifications fire only on a real change, and OnPropertyChanging runs before the
            ' field is assigned.
            If Not Object.Equals(value, Me.m_IsOnHold) Then
                OnPropertyChanging()
                m_IsOnHold = value
                OnPropertyChanged(IsOnHoldDescriptor, PropertyChangeBehaviourEnum.Default)
            End If
        End Set
    End Property

    Private m_DefectDefault As Boolean
    <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
    Public Property DefectStatus() As Boolean
        <DebuggerStepThrough()>
        Get
            Return m_DefectDefault
        End Get
        Set(value As Boolean)
            If Not Object.Equals(value, Me.m_DefectDefault) Then
                OnPropertyChanging()
                m_DefectDefault = value
                OnPropertyChanged(DefectStatusDescriptor, PropertyChangeBehaviourEnum.Default)
                ' IsAutoRecalculatedStatus is also announced because its getter depends on
                ' DefectStatus.
                OnPropertyChanged(IsAutoRecalculatedStatusDescriptor, PropertyChangeBehaviourEnum.Default)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Falls back to the database when the data context holds no flagged status. If no row is
    ''' flagged either, it returns the highest-sequence auto-recalculated status other than
    ''' complete. For example, auto rows with sequences 1 and 2 plus complete at 3 give the row with
    ''' sequence 2. Last throws if no candidate matches.
    ''' </summary>
    Public Shared Function GetDefectStatus() As JobWorkflowStatus
        Dim defectWorkflowStatus As JobWorkflowStatus = DataContext.GetEntities(Of JobWorkflowStatus).
            FirstOrDefault(Function(ws) ws.DefectStatus)

        If defectWorkflowStatus Is Nothing Then
            Dim allWorkflowStatuses As List(Of JobWorkflowStatus)

            Using sqlConn As SqlConnection = Connectivity.GetSqlConnection
                sqlConn.Open()
                ' Ordering by Sequence is what makes the Last fallback pick the highest sequence.
                allWorkflowStatuses = GetLoadBuilder.Load(sqlConn).OrderBy(Function(jws) jws.Sequence).ToList
            End Using

            defectWorkflowStatus = allWorkflowStatuses.FirstOrDefault(Function(ws) ws.DefectStatus)
            If defectWorkflowStatus Is Nothing Then
                defectWorkflowStatus = allWorkflowStatuses.Except({GetCompleteWorkflowStatus}).
                    Last(Function(ws) ws.IsAutoRecalculatedStatus)
            End If
        End If
        Return defectWorkflowStatus
    End Function

    ''' <summary>
    ''' Without a connection, it opens one and calls itself with it. With a connection, it loads the
    ''' row whose sequence equals the minimum among active auto-recalculated rows. Active auto rows
    ''' with sequences 3 and 5 give the row with sequence 3. The result is Nothing when no row
    ''' matches.
    ''' </summary>
    Public Shared Function GetDefaultJobWorkflowStatus(Optional sqlConn As SqlClient.SqlConnection = Nothing,
                                                       Optional sqlTrans As SqlClient.SqlTransaction = Nothing
                                                       ) As JobWorkflowStatus

        Dim defaultStatus As JobWorkflowStatus
        If sqlConn Is Nothing Then
            Using localSqlConn As SqlConnection = Connectivity.GetSqlConnection
                localSqlConn.Open()
                defaultStatus = GetDefaultJobWorkflowStatus(localSqlConn)
            End Using
        Else
            Dim sqlLoadBuilder As SqlLoadBuilderWithContext(Of JobWorkflowStatus) = GetLoadBuilder()

            ' The placeholders are replaced below with the real table alias, table name and column
            ' names from the descriptors.
            Dim defaultCondition As New StringBuilder("<TableAlias>.<Sequence> = (SELECT MIN(<Sequence>) " &
                                                      "FROM <JobWorkflowStatusTable> " &
                                                      "WHERE <IsActive> = 1 AND <IsAutoRecalculatedStatus> = 1)", 128)
            defaultCondition.Replace("<TableAlias>", sqlLoadBuilder.DatabaseTableAlias)
            defaultCondition.Replace("<Sequence>", WorkflowStatus.SequenceDescriptor.DatabaseColumnName)
            defaultCondition.Replace("<JobWorkflowStatusTable>", JOB_WORKFLOW_STATUS_DATABASE_TABLE)
            defaultCondition.Replace("<IsActive>", WorkflowStatus.IsActiveDescriptor.DatabaseColumnName)
            defaultCondition.Replace("<IsAutoRecalculatedStatus>",
                                     WorkflowStatus.IsAutoRecalculatedStatusDescriptor.DatabaseColumnName)
            sqlLoadBuilder.WhereBuilder.Where(defaultCondition.ToString())

            defaultStatus = sqlLoadBuilder.Load(sqlConn, sqlTrans).FirstOrDefault
        End If
        Return defaultStatus
    End Function

    Public Shared Function GetCompleteWorkflowStatus() As JobWorkflowStatus

        ' A Static local in a Shared function is initialised once, so later calls return the
        ' cached instance. When the data context lacks it, the database load below fills the
        ' cache. Single throws unless exactly one row has the code "Complete".
        Static completeWorkflowStatus As JobWorkflowStatus = DataContext.GetEntities(Of JobWorkflowStatus).FirstOrDefault(Function(ws) ws.SystemCode = "Complete")

        If completeWorkflowStatus Is Nothing Then
            Dim completeConditionBuilder As SqlLoadBuilderWithContext(Of JobWorkflowStatus) = GetLoadBuilder()

            completeConditionBuilder.WhereBuilder.Where(WorkflowStatus.SystemCodeDescriptor, Op.Equals, "Complete")
            Using sqlConn As SqlClient.SqlConnection = Connectivity.GetSqlConnection
                sqlConn.Open()
                completeWorkflowStatus = completeConditionBuilder.Load(sqlConn).Single
            End Using
            completeConditionBuilder = Nothing
        End If
        Return completeWorkflowStatus
    End Function

    Protected Overrides ReadOnly Property DatabaseTableName As String
        Get
            Return JOB_WORKFLOW_STATUS_DATABASE_TABLE
        End Get
    End Property

    ''' <summary>
    ''' Entities are built by a factory keyed on the Guid WorkflowStatusID. The two extra bit
    ''' columns are written straight into the backing fields, so loading raises no change
    ''' notifications.
    ''' </summary>
    Public Overloads Shared Function GetLoadBuilder() As SqlLoadBuilderWithContext(Of JobWorkflowStatus)
        Dim sqlLoadBuilder As SqlLoadBuilderWithContext(Of JobWorkflowStatus) =
            GetLoadBuilder(Of JobWorkflowStatus)()
        sqlLoadBuilder.DatabaseTable = JOB_WORKFLOW_STATUS_DATABASE_TABLE

        sqlLoadBuilder.GetAndSetEntityFactory(Of Guid)(Function() New JobWorkflowStatus, True).
            AddDataKeyElement(WorkflowStatusIDDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element1 = valueFromDatabase)

        sqlLoadBuilder.AddColumn(DefectStatusDescriptor, Sub(ws As JobWorkflowStatus, valueFromDatabase As Boolean) ws.m_DefectDefault = valueFromDatabase)
        sqlLoadBuilder.AddColumn(IsOnHoldDescriptor, Sub(ws As JobWorkflowStatus, valueFromDatabase As Boolean) ws.m_IsOnHold = valueFromDatabase)

        Return sqlLoadBuilder.GetSelf
    End Function


    ''' <summary>
    ''' Adds the defect and on-hold bits to the columns the base class saves.
    ''' </summary>
    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        Dim sqlSaveBuilder As SqlBuilder = MyBase.GetSaveBuilder()
        sqlSaveBuilder.AddColumn(DefectStatusDescriptor, DefectStatus)
        sqlSaveBuilder.AddColumn(IsOnHoldDescriptor, Me.m_IsOnHold)
        Return sqlSaveBuilder.GetSelf
    End Function

    ''' <summary>
    ''' The Static preventer is shared by every call, and the disposable it returns for the current
    ''' thread id is held for the whole load and numbering.
    ''' </summary>
    Public Shared Function Load(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As List(Of JobWorkflowStatus)
        Static executionPreventer As New SimultanousExecutionPreventer()

        Using executionPreventer.ContinueWorkWhenOtherThreadsCompleted(Threading.Thread.CurrentThread.ManagedThreadId)
            Dim allJobWorkflowStatuses As List(Of JobWorkflowStatus) = GetLoadBuilder.Load(sqlConn, sqlTrans)

            ' Numbering starts at zero. With active auto statuses at sequences 10, 20 and 30,
            ' where 30 is the defect status, 10 gets 0 and 20 gets 1. The returned list still
            ' holds every loaded status, including inactive ones.
            Dim sequencedJobWorkflowStatuses As List(Of JobWorkflowStatus) = (From jws As JobWorkflowStatus In allJobWorkflowStatuses
                                                                              Where jws.IsActive And
                                                                                    jws.IsAutoRecalculatedStatus).
                Except({GetCompleteWorkflowStatus, GetDefectStatus}).OrderBy(Function(jws) jws.Sequence).ToList
            sequencedJobWorkflowStatuses.ForEachWithIndex(
                Sub(jws, index)
                    jws.WorkflowSequenceNumber = index
                End Sub)
            Return allJobWorkflowStatuses
        End Using
    End Function

    ''' <summary>
    ''' A status also counts as used when any row in the Jobs table references it through the
    ''' workflow status column.
    ''' </summary>
    Public Overrides Function IsUsed(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Boolean
        Return MyBase.IsUsed(sqlConn, sqlTrans) OrElse
            DependencyInTable(sqlConn, sqlTrans, "Jobs", Workflow.WorkflowStatusDescriptor)
    End Function

    ''' <summary>
    ''' Usage in services is checked against the Service table's workflow status column.
    ''' </summary>
    Protected Overrides Function IsUsedInService(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Boolean
        Return DependencyInTable(sqlConn, sqlTrans, "Service", Service.WorkflowStatusDescriptor)
    End Function

    Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean
        If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then Return False

        ' DefectStatus cannot be edited on a system status, an inactive one, or the current defect
        ' status. Moving the flag therefore means setting it on another status. An active defect
        ' status cannot be deactivated.
        If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.IsNotDefaultStatusEditable) Then
            If (permissionAssister.Name = DefectStatusDescriptor.Name) AndAlso
                (IsSystemType() OrElse Not IsActive OrElse DefectStatus) Then

                Return False
            End If
            If (permissionAssister.Name = IsActiveDescriptor.Name) And
                      Me.IsActive And
                      Me.DefectStatus Then
                Return False
            End If

            ' These two checks together stop IsOnHold and IsActiveWorkflow from both being
            ' switched on.
            If (permissionAssister.Name = IsOnHoldDescriptor.Name) And
                Me.IsActiveWorkflow And
                      Not Me.IsOnHold Then
                Return False
            End If

            If (permissionAssister.Name = IsActiveWorkflowDescriptor.Name) And
                      Me.IsOnHold And
                      Not Me.IsActiveWorkflow Then
                Return False
            End If
        End If
        ' The defect status cannot be deleted.
        If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.CannotDelete) Then
            If Me.DefectStatus Then
                Return False
            End If
        End If
        Return True
    End Function

End Class

#Region " JobWorkflowStatusCollection "

Public Class JobWorkflowStatusCollection
    Inherits WorkflowStatusCollection(Of JobWorkflowStatus)

    ''' <summary>
    ''' Complete and defect are left out of sequencing, matching the numbering done in
    ''' JobWorkflowStatus.Load.
    ''' </summary>
    Protected Overrides Function GetWorkflowSequencableStatuses() As IEnumerable(Of JobWorkflowStatus)
        Return MyBase.GetWorkflowSequencableStatuses().Except({JobWorkflowStatus.GetCompleteWorkflowStatus,
                                                               JobWorkflowStatus.GetDefectStatus})
    End Function

    Protected Overrides Sub WorkflowStatus_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = JobWorkflowStatus.DefectStatusDescriptor.Name Then
            Dim defectStatus As JobWorkflowStatus = CType(sender, JobWorkflowStatus)
            ' Clearing the flag on each other status raises its own PropertyChanged, which
            ' re-enters this handler with DefectStatus False and only renumbers. The result is at
            ' most one defect status in the collection.
            If defectStatus.DefectStatus Then

                For Each workflowStatus As JobWorkflowStatus In Me.Except({defectStatus}).Where(Function(ws) ws.DefectStatus)
                    workflowStatus.DefectStatus = False
                Next
            End If
            ' Renumbering runs on every defect change, because defect statuses are excluded from
            ' sequencing.
            ReCalculateWorkflowSequenceNumbers()
        End If
        ' The base handler still runs for every property, including DefectStatus.
        MyBase.WorkflowStatus_PropertyChanged(sender, e)
    End Sub
End Class

#End Region
