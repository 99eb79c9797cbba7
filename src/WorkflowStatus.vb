' Defines an abstract workflow status entity: a database-backed record with active flags, a name,
' a sort sequence and an optional system code, plus three shared sentinel instances that act as
' filters. Property setters raise change notifications only when the value really changes, while
' GetLoadBuilder fills the backing fields directly and GetSaveBuilder writes them back out, each
' keyed by the descriptor declared beside the property. IsWithin matches a status against a
' concrete status or a sentinel. IsBusinessRuleCompliant gates edits and deletes, querying the
' entity's own table, and derived types supply the usage check through IsUsedInService.
Imports System.Text
Imports FenvoRix.Foundation
Imports FenvoRix.Foundation.ObjectExtensions

Public MustInherit Class WorkflowStatus
	Inherits OnSiteBusinessEntityBaseWithSavePattern
	Implements IPrimaryKey(Of Guid)

	''' <summary>
	''' Concrete private subclass used only to build the shared sentinel statuses below, since
	''' WorkflowStatus itself cannot be instantiated.
	''' </summary>
	Private Class SystemWorkflowStatus
		Inherits WorkflowStatus

		''' <summary>
		''' Answering without a query means the sentinels never touch the database when asked
		''' whether they are in use.
		''' </summary>
		Protected Overrides Function IsUsedInService(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Boolean
			' FOR the SystemWorkflowStatus class, we simply return FALSE.
			Return False
		End Function
	End Class

	Protected Sub New()
		MyBase.New()
	End Sub

	'=========================================================================
	Protected Overrides Function GetNewDataKey() As DataKey
		' The key is built from PrimaryKey, so a new unsaved entity gets the lazily generated Guid
		' as its data key element.
		Dim key As New DataKey(Of Guid)
		key.Element1 = key.GetNewElement(Of Guid)(WorkflowStatusIDDescriptor, Me.PrimaryKey)
		Return key
	End Function

	'=========================================================================
	'
	'	Private Member Variables and Public Property Access
	'
	'=========================================================================
	<BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
	Public ReadOnly Property PrimaryKey As Guid Implements IPrimaryKey(Of Guid).PrimaryKey
		<DebuggerStepThrough>
		Get
			' The ID is resolved once and cached in the nullable field, so repeated reads return
			' the same Guid.
			If Me.m_WorkflowStatusID Is Nothing Then
				' A loaded entity takes its ID from the initialised data key; otherwise a fresh
				' Guid is created here, which is how new entities get their key.
				Me.m_WorkflowStatusID = If(Me.IsDataKeyInitialised, Me.GetDataKey(Of Guid)().Element1.Value, Guid.NewGuid())
			End If

			Return Me.m_WorkflowStatusID
		End Get
	End Property
	Public Shared ReadOnly WorkflowStatusIDDescriptor As BusinessEntityPropertyDescriptor
	Private m_WorkflowStatusID As Guid?

	'-------------------------------------------------------------------------
	<BusinessEntityPropertyDescriptor(SqlDbType.Bit)> _
	Public Property IsActive() As Boolean
		<DebuggerStepThrough>
		Get
			Return Me.m_IsActive
		End Get
		Set(ByVal Value As Boolean)
			' Setting the same value is a no-op, so no change notification fires and the entity is
			' not marked as changed.
			If Not Value.Equals(Me.m_IsActive) Then
				Me.OnPropertyChanging()
				Me.m_IsActive = Value
				Me.OnPropertyChanged(WorkflowStatus.IsActiveDescriptor, Foundation.BusinessEntityBase.PropertyChangeBehaviourEnum.None)
			End If
		End Set
	End Property
	Public Shared ReadOnly IsActiveDescriptor As BusinessEntityPropertyDescriptor
	Private m_IsActive As Boolean

	'-------------------------------------------------------------------------
	<BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
	Public Property IsActiveWorkflow() As Boolean
		<DebuggerStepThrough>
		Get
			Return Me.m_IsActiveWorkflow
		End Get
		Set(ByVal Value As Boolean)
			If Not Value.Equals(Me.m_IsActiveWorkflow) Then
				Me.OnPropertyChanging()
				Me.m_IsActiveWorkflow = Value
				Me.OnPropertyChanged(WorkflowStatus.IsActiveWorkflowDescriptor, Foundation.BusinessEntityBase.PropertyChangeBehaviourEnum.None)
			End If
		End Set
	End Property
	Public Shared ReadOnly IsActiveWorkflowDescriptor As BusinessEntityPropertyDescriptor
	Private m_IsActiveWorkflow As Boolean


	'-------------------------------------------------------------------------
	<BusinessEntityPropertyDescriptor(SqlDbType.Bit)> _
	Public Overridable Property IsAutoRecalculatedStatus() As Boolean
		<DebuggerStepThrough>
		Get
			Return Me.m_IsAutoRecalculatedStatus
		End Get
		Set(ByVal Value As Boolean)
			If Not Value.Equals(Me.m_IsAutoRecalculatedStatus) Then
				Me.OnPropertyChanging()
				Me.m_IsAutoRecalculatedStatus = Value
				Me.OnPropertyChanged(WorkflowStatus.IsAutoRecalculatedStatusDescriptor, Foundation.BusinessEntityBase.PropertyChangeBehaviourEnum.None)
			End If
		End Set
	End Property
	Public Shared ReadOnly IsAutoRecalculatedStatusDescriptor As BusinessEntityPropertyDescriptor
	Private m_IsAutoRecalculatedStatus As Boolean

	'-------------------------------------------------------------------------
	<BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=50)>
	Public Property Name() As String
		<DebuggerStepThrough>
		Get
			Return Me.m_Name
		End Get
		Set(ByVal Value As String)
			' Non-empty values are trimmed before comparison, so "  Open " and "Open" count as the
			' same name; Nothing and empty strings are stored unchanged.
			If Not String.IsNullOrEmpty(Value) Then
				Value = Value.Trim
			End If
			If Not String.Equals(Value, Me.m_Name) Then
				Me.OnPropertyChanging()
				Me.m_Name = Value
				Me.OnPropertyChanged(WorkflowStatus.NameDescriptor, Foundation.BusinessEntityBase.PropertyChangeBehaviourEnum.None)
				' DisplayName is derived from Name, so listeners are told it changed as well.
				Me.OnPropertyChanged(WorkflowStatus.DisplayNameDescriptor, Foundation.BusinessEntityBase.PropertyChangeBehaviourEnum.None)
			End If
		End Set
	End Property
	Public Shared ReadOnly NameDescriptor As BusinessEntityPropertyDescriptor
	Private m_Name As String

	'-------------------------------------------------------------------------
	<BusinessEntityPropertyDescriptor(SqlDbType.Int)> _
	Public Property Sequence() As Integer
		<DebuggerStepThrough()>
		Get
			Return Me.m_Sequence
		End Get
		Set(ByVal Value As Integer)
			If Not Value.Equals(Me.m_Sequence) Then
				Me.OnPropertyChanging()
				Me.m_Sequence = Value
				Me.OnPropertyChanged(WorkflowStatus.SequenceDescriptor, Foundation.BusinessEntityBase.PropertyChangeBehaviourEnum.None)
			End If
		End Set
	End Property
	Public Shared ReadOnly SequenceDescriptor As BusinessEntityPropertyDescriptor
	Private m_Sequence As Integer

	'-------------------------------------------------------------------------
	<BusinessEntityPropertyDescriptor(SqlDbType.VarChar, MaxLength:=50, IsNullable:=True)>
	Public Property SystemCode As String
		<DebuggerStepThrough>
		Get
			Return Me.m_SystemCode
		End Get
		<DebuggerStepThrough>
		Private Set(ByVal Value As String)
			' The setter is private and raises no notification; the value arrives only through the
			' sentinel initialisers and the load builder, and GetSaveBuilder never writes it.
			Me.m_SystemCode = Value
		End Set
	End Property
	Public Shared ReadOnly SystemCodeDescriptor As BusinessEntityPropertyDescriptor
	Private m_SystemCode As String

	'-------------------------------------------------------------------------
	<BusinessEntityPropertyDescriptor()>
	Public Property WorkflowSequenceNumber As Integer?
		<DebuggerStepThrough>
		Get
			Return m_WorkflowSequenceNumber
		End Get
		Set
			' Shared Equals compares the nullable values, so Nothing to Nothing is treated as
			' unchanged, while Nothing to 3 is a change.
			If Not Equals(Value, m_WorkflowSequenceNumber) Then
				OnPropertyChanging()
				m_WorkflowSequenceNumber = Value
				OnPropertyChanged(WorkflowSequenceNumberDescriptor, Foundation.BusinessEntityBase.PropertyChangeBehaviourEnum.None)
			End If
		End Set
	End Property
	Public Shared ReadOnly WorkflowSequenceNumberDescriptor As BusinessEntityPropertyDescriptor
	Private m_WorkflowSequenceNumber As Integer?

	'=========================================================================
	Public Function IsSystemType() As Boolean
		' A status counts as system-defined whenever it carries any SystemCode; the business rules
		' use this to block changes and deletes.
		Return Not String.IsNullOrEmpty(Me.SystemCode)
	End Function

	'-------------------------------------------------------------------------
	<BusinessEntityPropertyDescriptor()>
	Public ReadOnly Property DisplayName As String
		<DebuggerStepThrough>
		Get
			' For example, Name "Open" with IsActiveWorkflow False yields "Open - (Inactive
			' Workflow)"; an active workflow shows the bare name.
			Return Me.Name & If(Me.IsActiveWorkflow, String.Empty, " - (Inactive Workflow)")
		End Get
	End Property
	Public Shared ReadOnly DisplayNameDescriptor As BusinessEntityPropertyDescriptor

	'=========================================================================
	Public Shared ReadOnly Property AnyWorkflowStatus As WorkflowStatus
		Get
			' The Static local is created once and then shared, so every call returns the same
			' instance; IsWithin relies on this by comparing sentinels with Is. The fixed Guid in
			' the data key gives the sentinel a stable PrimaryKey.
			Static anyWS As New SystemWorkflowStatus With {.IsActiveWorkflow = True, .Name = "Any Status", .SystemCode = "Any Status",
				.DataKey = New DataKey(Of Guid)() With {.Element1 = .GetNewElement(Of Guid)(WorkflowStatusIDDescriptor, New Guid("dddddddddddddddddddddddddddddddd"))}}

			Return anyWS
		End Get
	End Property

	'=========================================================================
	Public Shared ReadOnly Property AllActiveJobWorkflowStatus As WorkflowStatus
		Get
			Static allWS As New SystemWorkflowStatus With {.IsActiveWorkflow = True, .Name = "All Active Workflows", .SystemCode = "All Active Workflows",
				.DataKey = New DataKey(Of Guid)() With {.Element1 = .GetNewElement(Of Guid)(WorkflowStatusIDDescriptor, New Guid("eeeeeeeeeeeeeeeeeeeeeeeeeeeeeeee"))}}

			Return allWS
		End Get
	End Property

	'=========================================================================
	Public Shared ReadOnly Property AllInactiveJobWorkflowStatus As WorkflowStatus
		Get
			Static allWS As New SystemWorkflowStatus With {.IsActiveWorkflow = False, .Name = "All Inactive Workflows", .SystemCode = "All Inactive Workflows",
				.DataKey = New DataKey(Of Guid)() With {.Element1 = .GetNewElement(Of Guid)(WorkflowStatusIDDescriptor, New Guid("ffffffffffffffffffffffffffffffff"))}}

			Return allWS
		End Get
	End Property

	'=========================================================================
	' In this function, we allow a standard WorklfowStatus or "ALL" type WorkflowStatus.
	Public Shared Function IsWithin(ByVal thisWorkflowStatus As WorkflowStatus, ByVal comparisonWorkflowStatus As WorkflowStatus) As Boolean
		' A missing status matches only a missing comparison.
		If thisWorkflowStatus Is Nothing Then
			Return comparisonWorkflowStatus Is Nothing
		End If

		' Any Workflow Status always returns true.
		If comparisonWorkflowStatus Is AnyWorkflowStatus Then
			Return True
		End If

		' Sentinel matches are by reference: a status with an active workflow is within the
		' all-active sentinel, and one with an inactive workflow is within the all-inactive
		' sentinel.
		If comparisonWorkflowStatus Is AllActiveJobWorkflowStatus And thisWorkflowStatus.IsActiveWorkflow Then
			Return True
		End If

		If comparisonWorkflowStatus Is AllInactiveJobWorkflowStatus And Not thisWorkflowStatus.IsActiveWorkflow Then
			Return True
		End If

		' Anything not caught above, including a status tested against the sentinel of the other
		' activity, falls back to data-key equivalence with the comparison.
		Return IDataKeySupport.Equivalent(thisWorkflowStatus, comparisonWorkflowStatus)
	End Function

	'=========================================================================
	' In this function, we allow a standard WorklfowStatus or "ALL" type WorkflowStatus.
	Public Shared Function IsWithin(ByVal thisWorkflowStatus As WorkflowStatus, ByVal comparisonWorkflowStatuses As IEnumerable(Of WorkflowStatus)) As Boolean
		' Unlike the single-status overload, a missing status never matches a list.
		If thisWorkflowStatus Is Nothing Then
			Return False
		End If

		' A null or empty list means no filter, so every non-null status passes; otherwise one
		' match in the list suffices, for example an active status against {a specific status,
		' AllActiveJobWorkflowStatus} passes through the sentinel.
		Return If(comparisonWorkflowStatuses.IsNullOrEmpty, True, comparisonWorkflowStatuses.Any(Function(x) IsWithin(thisWorkflowStatus, x)))
	End Function

	'=========================================================================
	Protected Shared Function GetLoadBuilder(Of TWorkflowStatus As WorkflowStatus)() As SqlLoadBuilderWithContext(Of TWorkflowStatus)
		' Generic over the concrete type so derived classes can start from these mappings and add
		' their own columns.
		Dim builder As SqlLoadBuilderWithContext(Of TWorkflowStatus) = OnSiteBusinessEntityBaseWithSavePattern.GetLoadBuilder3G(Of TWorkflowStatus)()

		' Loaded values go straight into the backing fields, bypassing the setters so loading
		' raises no change notifications.
		builder.AddColumn(WorkflowStatus.IsActiveDescriptor, Sub(ws As TWorkflowStatus, valueFromDatabase As Boolean) ws.m_IsActive = valueFromDatabase)
		builder.AddColumn(WorkflowStatus.IsActiveWorkflowDescriptor, Sub(ws As TWorkflowStatus, valueFromDatabase As Boolean) ws.m_IsActiveWorkflow = valueFromDatabase)
		builder.AddColumn(WorkflowStatus.IsAutoRecalculatedStatusDescriptor, Sub(ws As TWorkflowStatus, valueFromDatabase As Boolean) ws.m_IsAutoRecalculatedStatus = valueFromDatabase)
		builder.AddColumn(WorkflowStatus.NameDescriptor, Sub(ws As TWorkflowStatus, valueFromDatabase As String) ws.m_Name = valueFromDatabase)
		builder.AddColumn(WorkflowStatus.SequenceDescriptor, Sub(ws As TWorkflowStatus, valueFromDatabase As Integer) ws.m_Sequence = valueFromDatabase)
		builder.AddColumn(WorkflowStatus.SystemCodeDescriptor, Sub(ws As TWorkflowStatus, valueFromDatabase As String) ws.m_SystemCode = valueFromDatabase)

		Return builder.GetSelf()
	End Function

	'=========================================================================
	Protected Overrides Function GetSaveBuilder() As SqlBuilder
		' The base builder is extended here; SystemCode and WorkflowSequenceNumber are not added,
		' so a save writes neither of them.
		Dim builder As SqlBuilder = MyBase.GetSaveBuilder()

		' Reading PrimaryKey here generates and caches the ID for a new entity if it has none yet.
		builder.AddColumn(WorkflowStatusIDDescriptor, Me.PrimaryKey).IsPrimaryKeyColumn = True
		builder.AddColumn(WorkflowStatus.IsActiveDescriptor, Me.IsActive)
		builder.AddColumn(WorkflowStatus.IsActiveWorkflowDescriptor, Me.IsActiveWorkflow)
		builder.AddColumn(WorkflowStatus.IsAutoRecalculatedStatusDescriptor, Me.m_IsAutoRecalculatedStatus)
		builder.AddColumn(WorkflowStatus.NameDescriptor, Me.Name)
		builder.AddColumn(WorkflowStatus.SequenceDescriptor, Me.Sequence)

		Return builder.GetSelf()
	End Function

	''' <summary>
	''' Convenience overload that opens its own connection and disposes it when the check returns.
	''' </summary>
	Public Function IsUsedInService() As Boolean
		Using sqlConn As SqlClient.SqlConnection = OnSiteBusinessEntityBase.Connectivity.GetSqlConnection()
			sqlConn.Open()
			Return Me.IsUsedInService(sqlConn)
		End Using
	End Function

	''' <summary>
	''' Overridable entry point that reuses the caller's connection and optional transaction.
	''' </summary>
	Public Overridable Function IsUsed(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Boolean
		Return Me.IsUsedInService(sqlConn, sqlTrans)
	End Function

	''' <summary>
	''' Each derived type decides what counts as in use, typically by calling DependencyInTable on
	''' the tables that reference it.
	''' </summary>
	Protected MustOverride Function IsUsedInService(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Boolean

	''' <summary>
	''' Reports whether this status's PrimaryKey appears in the given column of the named table in
	''' the dbo schema.
	''' </summary>
	Protected Function DependencyInTable(sqlConn As SqlClient.SqlConnection, sqlTrans As SqlClient.SqlTransaction, tableName As String, fieldDescriptor As BusinessEntityPropertyDescriptor) As Boolean
		Return OnSiteBusinessEntityBase.DoesValueOccurInTable(tableName, fieldDescriptor.DatabaseColumnName, Me.PrimaryKey, sqlConn, sqlTrans, "dbo")
	End Function

	''' <summary>
	''' Shadows the base shared method: the created-by and created-on columns always count as used,
	''' and every other descriptor defers to the base rule.
	''' </summary>
	Protected Shared Function IsPropertyUsedInClass(propertyDescriptor As BusinessEntityPropertyDescriptor, intent As BusinessEntityBase.IsPropertyUsedIntentEnum) As Boolean
		If propertyDescriptor Is OnSiteBusinessEntityBaseWithSavePattern.CreatedByDescriptor Then
			Return True
		End If
		If propertyDescriptor Is OnSiteBusinessEntityBaseWithSavePattern.CreatedOnDescriptor Then
			Return True
		End If

		Return OnSiteBusinessEntityBaseWithSavePattern.IsPropertyUsedInClass(propertyDescriptor, intent)
	End Function

	Protected Function IsOnlyActiveRecalculatingStatus() As Boolean
		' Only an active, auto-recalculated status can be the sole one, so any other status
		' answers False without querying.
		If Not Me.IsAutoRecalculatedStatus Or Not Me.IsActive Then
			Return False
		End If

		' The query counts rows in this entity's table that are both active and auto-recalculated.
		Dim sqlStr As New StringBuilder(64)
		sqlStr.AppendFormat("SELECT COUNT(*)").AppendLine()
		sqlStr.AppendFormat("FROM {0}", Me.DatabaseTableName).AppendLine()
		sqlStr.AppendFormat("WHERE {0} = 1 AND {1} = 1", Me.IsActiveDescriptor.DatabaseColumnName, Me.IsAutoRecalculatedStatusDescriptor.DatabaseColumnName).AppendLine()

		Using sqlConn As SqlClient.SqlConnection = OnSiteBusinessEntityBase.Connectivity.GetSqlConnection()
			sqlConn.Open()

			Using sqlCmd As New SqlClient.SqlCommand(sqlStr.ToString(), sqlConn)
				' Because this status already qualifies, a count of 1 means it is the only one;
				' with three qualifying rows the count is 3 and the result is False.
				Return CType(sqlCmd.ExecuteScalar(), Integer) <= 1
			End Using
		End Using
	End Function

	Private Function IsFirstSequencedStatus() As Boolean
		Dim sqlStr As String = String.Format("SELECT MIN({0}) FROM {1}", Me.SequenceDescriptor.DatabaseColumnName, Me.DatabaseTableName)

		Using sqlConn As SqlClient.SqlConnection = OnSiteBusinessEntityBase.Connectivity.GetSqlConnection()
			sqlConn.Open()

			Using sqlCmd As New SqlClient.SqlCommand(sqlStr, sqlConn)
				' True when no row in the table has a lower Sequence than this status.
				Return CType(sqlCmd.ExecuteScalar(), Integer) = Me.Sequence
			End Using
		End Using
	End Function

	Private Function IsLastSequencedStatus() As Boolean
		Dim sqlStr As String = String.Format("SELECT MAX({0}) FROM {1}", Me.SequenceDescriptor.DatabaseColumnName, Me.DatabaseTableName)

		Using sqlConn As SqlClient.SqlConnection = OnSiteBusinessEntityBase.Connectivity.GetSqlConnection()
			sqlConn.Open()

			Using sqlCmd As New SqlClient.SqlCommand(sqlStr, sqlConn)
				' True when no row in the table has a higher Sequence than this status.
				Return CType(sqlCmd.ExecuteScalar(), Integer) = Me.Sequence
			End Using
		End Using
	End Function

	Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean
		' Base rules are checked first, and any refusal there stands.
		If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then
			Return False
		End If

		' Edit checks are chosen by the property name carried in the request; the edit and delete
		' flags are tested separately, so one request can face both sets of rules.
		If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.IsOK) Then
			If permissionAssister.Name = WorkflowStatus.IsActiveDescriptor.Name Then
				' If we have a system-defined status type, it cannot be deactivated.
				If IsSystemType() Then
					Return False
				End If
				' An active status that is the only active auto-recalculated one cannot have
				' IsActive changed, so at least one such status stays active.
				If Me.IsActive And Me.IsOnlyActiveRecalculatingStatus() Then
					Return False
				End If
			ElseIf permissionAssister.Name = WorkflowStatus.IsActiveWorkflowDescriptor.Name Then
				' If we have a system-defined status type, it cannot be deactivated.
				If IsSystemType() Then
					Return False
				End If
				' The workflow flag is locked while the status is auto-recalculated and its
				' workflow is active.
				If Me.IsAutoRecalculatedStatus And Me.IsActiveWorkflow Then
					Return False
				End If
			ElseIf permissionAssister.Name = WorkflowStatus.SequenceDescriptor.Name Then
				' IsBusinessRuleCompliant is called BEFORE the value is updated on the server.
				' As such, the field's value is the proposed value that we need to check.
				Dim sequencePermissionAssister As PropertyPermissionAssister = CType(permissionAssister, PropertyPermissionAssister)

				' If we have a proposed new sequence lower than our existing sequence
				' And we are the current firstSequencedStatus
				If CInt(sequencePermissionAssister.Value) < Me.Sequence AndAlso Me.IsFirstSequencedStatus Then
					' The assister holds the proposed value, compared with the stored Sequence.
					' For example, with sequences 1 to 5 and this status at 1, a proposal of 0 is
					' refused because MIN is 1 and equals our Sequence.
					Return False
				End If

				' If we have a proposed new sequence higher than our existing sequence
				' and we are the final sequenced status.
				If CInt(sequencePermissionAssister.Value) > Me.Sequence AndAlso Me.IsLastSequencedStatus Then
					' Likewise the status holding the highest Sequence cannot be moved higher; at
					' 5 of 1 to 5, a proposal of 6 is refused.
					Return False
				End If
			ElseIf permissionAssister.Name = WorkflowStatus.IsAutoRecalculatedStatusDescriptor.Name Then
				' IsBusinessRuleCompliant is called BEFORE the value is updated on the server.
				' As such, the field's value is the proposed value that we need to check.
				Dim boolPermissionAssister As PropertyPermissionAssister = CType(permissionAssister, PropertyPermissionAssister)

				' Current Rule #4 - System Code type StatusWorkflow cannot be modified by the user.
				If Me.IsSystemType() Then
					Return False
				End If

				' Current Rule #5 - IsAutoRecalculating flag cannot be changed on non-spawning, 
				If Not Me.IsActiveWorkflow Then
					' The flag can only be changed while the status belongs to an active workflow.
					Return False
				End If

				' Current Rule #6 - IsAutoRecalculated flag cannot be changed to FALSE if 
				If Not CBool(boolPermissionAssister.Value) AndAlso Me.IsOnlyActiveRecalculatingStatus Then
					' Turning the flag off is refused when this is the last active
					' auto-recalculated status; turning it on is not checked here.
					Return False
				End If

				' Current Rule #7 - IsAutoRecalculated status cannot be changed if in use in the service.
				'							Periodically there is some situation where something can appear to be used in the service
				'							even if that is not true
				If Not CBool(boolPermissionAssister.Value) AndAlso Me.IsUsedInService Then
					' The parameterless IsUsedInService opens a separate connection, so this check
					' runs outside any transaction the caller may hold.
					Return False
				End If
			End If
		End If

		If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.CanDelete) Then
			' Current Rule #1 - System Code type StatusWorkflow cannot be deleted by the user.
			If Me.IsSystemType() Then
				Return False
			End If

			' Current Rule #2 - Status within a WorkflowStatus marked IsAutoRecalculated cannot be deleted by the user.
			If Me.IsOnlyActiveRecalculatingStatus Then
				' Deletion is refused for the only active auto-recalculated status, matching the
				' edit rules that keep at least one in place.
				Return False
			End If
		End If

		Return True
	End Function

End Class
