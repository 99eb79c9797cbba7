' Represents a saved report filter: a named set of filter items joined by a logical operator
' string such as "1 or (2 and 4)", where each number is an item's Sequence. The string is checked
' in stages, and it is rendered as plain text, rich text or a SQL fragment by swapping each number
' for text built from that item. The nested LogicalStringCompiler turns the string into a parser
' result, then a precedence tree, then a predicate that tests workflows. Adding or removing items
' resequences them and resets the string to an all-"and" default. Load fills fields directly and
' then ends loading on the filter and its items, while saving runs deletions first, then inserts
' or updates, then the items.
Imports System.Text
Imports FenvoRix.Foundation

Public Class ExecutiveReportFilter
	Inherits OnSiteBusinessEntityBase


	Public Const REPORT_FILTER_DATABASE_TABLE As String = "ReportFilter"
	''' <summary>
	''' Only read by IsUsed, to find report workflows that point at this filter.
	''' </summary>
	Public Const REPORT_WORKFLOW_DATABASE_TABLE As String = "ReportWorkflow"
	''' <summary>
	''' These descriptors identify the columns in load, save, validation, error tracking and change
	''' notifications.
	''' </summary>
	Public Shared ReadOnly ReportFilterIDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExecutiveReportFilter, Guid)(Function(x) x.ReportFilterID)
	Public Shared ReadOnly NameDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExecutiveReportFilter, String)(Function(x) x.Name)
	Public Shared ReadOnly LogicalOperatorStringDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExecutiveReportFilter, String)(Function(x) x.LogicalOperatorString)
	''' <summary>
	''' The audit descriptors come from OnSiteBusinessEntityBaseWithSavePattern, so this class
	''' shares their column names and maximum lengths.
	''' </summary>
	Public Shared ReadOnly LastUpdatedByDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of OnSiteBusinessEntityBaseWithSavePattern, String)(Function(e) e.LastUpdatedBy)
	Public Shared ReadOnly LastUpdatedOnDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of OnSiteBusinessEntityBaseWithSavePattern, Date)(Function(e) e.LastUpdatedOn)

	''' <summary>
	''' These derived properties have no field behind them. Their change notices are raised by hand
	''' whenever the operator string or an item changes.
	''' </summary>
	Public Shared ReadOnly LongLogicalOperatorNormalTextDescriptionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExecutiveReportFilter, String)(Function(x) x.LongLogicalOperatorNormalTextDescription)
	Public Shared ReadOnly LongLogicalOperatorStringRichTextDescriptionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExecutiveReportFilter, String)(Function(x) x.LongLogicalOperatorStringRichTextDescription)

	''' <summary>
	''' Nullable so that a new entity can create its ID on first read, and Load can assign the
	''' stored one.
	''' </summary>
	Private m_ReportFilterID As Guid?
	Private m_Name As String
	''' <summary>
	''' WithEvents lets m_FilterItems_ListChanged react to items being added, removed or edited.
	''' </summary>
	Private WithEvents m_FilterItems As New ExecutiveReportFilterItemCollection()
	Public ReadOnly Property FilterItems As ExecutiveReportFilterItemCollection
		Get
			Return Me.m_FilterItems
		End Get
	End Property
	''' <summary>
	''' Nothing or empty means "use the default string", which the getter builds from the current
	''' items.
	''' </summary>
	Private m_LogicalOperatorString As String
	Protected m_LastUpdatedBy As String
	Protected m_LastUpdatedOn As Date?

	<BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
	Public ReadOnly Property ReportFilterID As Guid
		<DebuggerStepThrough()>
		Get
			' A new entity gets a fresh Guid on first access, and the same value is returned on
			' later reads. Any other state must already have the ID from Load, or this throws.
			If Not Me.m_ReportFilterID.HasValue Then
				If PersistenceState = IPersistenceState.PersistenceStateEnum.Created Then
					Me.m_ReportFilterID = Guid.NewGuid()
				Else
					Throw New Exception("Cannot initialise " & NameOf(ExecutiveReportFilter) & ".ReportFilterID when PersistenceState <> Created.")
				End If
			End If
			Return Me.m_ReportFilterID.Value
		End Get
	End Property

	<BusinessEntityPropertyDescriptor(SqlDbType.VarChar, MaxLength:=100)>
	Public Property Name As String

		<DebuggerStepThrough()>
		Get
			Return Me.m_Name
		End Get

		Set(Value As String)
			' In VB, Nothing and "" compare equal with =, so setting "" on a Nothing name raises
			' no change.
			If Not (String.IsNullOrEmpty(Value)) Then Value = Value.Trim()
			If Not (Value = Me.m_Name) Then
				Me.OnPropertyChanging()
				Me.m_Name = Value
				' Validation runs after the field is assigned, so errors describe the new value
				' before listeners are told of the change.
				MyBase.ValidateStringProperty(NameDescriptor, Me.Name)
				Me.OnPropertyChanged(NameDescriptor)
			End If
		End Set

	End Property

	''' <summary>
	''' Holds a functional string linking all of the Filter items with AND/OR/ and ( ) instructions
	''' ie "1 or (2 and 4)"
	''' </summary>
	<BusinessEntityPropertyDescriptor(SqlDbType.VarChar, MaxLength:=255, IsNullable:=True)>
	Public Property LogicalOperatorString As String
		Get
			' For items with sequences 1, 2 and 3, an empty stored string reads as "1 and 2 and
			' 3". Save writes this derived text to the database.
			If String.IsNullOrEmpty(Me.m_LogicalOperatorString) Then
				Return GetDefaultLogicalOperatorString()
			Else
				Return Me.m_LogicalOperatorString
			End If
		End Get
		Set(value As String)
			If Not (String.IsNullOrEmpty(value)) Then value = value.Trim()
			' String.Equals is ordinal and treats Nothing and "" as different, unlike the = test
			' in Name.
			If Not (String.Equals(Me.m_LogicalOperatorString, value)) Then
				Me.OnPropertyChanging()
				Me.m_LogicalOperatorString = value
				' Validation sets any error before the notices go out, so the description getters
				' can already see the error and return "In Error".
				Me.ValidateLogicalOperatorString()
				Me.OnPropertyChanged(LogicalOperatorStringDescriptor)
				' Both descriptions are built from this string, so listeners bound to them must be
				' told as well.
				Me.OnPropertyChanged(LongLogicalOperatorNormalTextDescriptionDescriptor)
				Me.OnPropertyChanged(LongLogicalOperatorStringRichTextDescriptionDescriptor)
			End If
		End Set
	End Property

	<BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=50)>
	Public Property LastUpdatedBy As String
		Get
			' The default is the current user's trimmed full name, cut to the CreatedBy column
			' length, or "System" when no user is logged in. It is cached on first read.
			If Me.m_LastUpdatedBy Is Nothing Then Me.m_LastUpdatedBy = If(User.CurrentlyLoggedInUser Is Nothing, "System", Left(User.CurrentlyLoggedInUser.FullName.Trim(), OnSiteBusinessEntityBaseWithSavePattern.CreatedByDescriptor.MaxLength).Trim())
			Return Me.m_LastUpdatedBy
		End Get
		Set(value As String)
			If Not (String.IsNullOrEmpty(value)) Then value = value.Trim()
			If Not (String.Equals(Me.m_LastUpdatedBy, value)) Then
				' Values longer than the column are silently truncated rather than flagged as
				' errors. No OnPropertyChanging call is made for this audit field.
				Me.m_LastUpdatedBy = Left(value, OnSiteBusinessEntityBaseWithSavePattern.LastUpdatedByDescriptor.MaxLength)
				MyBase.ValidateStringProperty(OnSiteBusinessEntityBaseWithSavePattern.LastUpdatedByDescriptor, Me.m_LastUpdatedBy)
				Me.OnPropertyChanged(OnSiteBusinessEntityBaseWithSavePattern.LastUpdatedByDescriptor)
			End If
		End Set
	End Property

	<BusinessEntityPropertyDescriptor(SqlDbType.DateTime, DatabaseColumnName:="LastUpdatedOnUTC")>
	Public Property LastUpdatedOn As DateTime
		Get
			' Held in local time. Save converts to UTC and Load converts back with ToLocalTime.
			If Not Me.m_LastUpdatedOn.HasValue Then Me.m_LastUpdatedOn = DateTime.Now()
			Return Me.m_LastUpdatedOn.Value
		End Get
		Set(value As DateTime)
			If Not Equals(value, Me.m_LastUpdatedOn) Then
				Me.m_LastUpdatedOn = value
				Me.OnPropertyChanged(OnSiteBusinessEntityBaseWithSavePattern.LastUpdatedOnDescriptor)
			End If
		End Set
	End Property

	''' <summary>
	''' Return a longhand full English description of what the logical operator is doing.
	''' </summary>
	<BusinessEntityPropertyDescriptor()>
	Public ReadOnly Property LongLogicalOperatorNormalTextDescription As String
		Get
			' An invalid string is never parsed for display, which keeps unknown tokens away from
			' the item lookup.
			If Me.HasError(LogicalOperatorStringDescriptor) Then Return "In Error"

			' Each number becomes "<service> <activity state>", while operators and brackets are
			' kept. For example, "1 or 2" reads as "A Done or B Open".
			Return FormatLogicalOperatorString(Function(erf As ExecutiveReportFilterItem) erf.ServiceDescription & " " & erf.ActivityStateDescription)
		End Get
	End Property

	''' <summary>
	''' Return the logical filter operator criteria with both the Filter Item Value, Key and the Values associated with it in a RichText element
	''' This allows reports to print out in situations where the full formula cannot be shown
	''' </summary>
	<BusinessEntityPropertyDescriptor()>
	Public ReadOnly Property LongLogicalOperatorStringRichTextDescription As String
		Get
			' Gives the same RTF prefix as the normal path, so consumers always get text that
			' starts as RTF.
			If Me.HasError(LogicalOperatorStringDescriptor) Then Return "{\rtf\ansi \i0 " & "In Error"

			Dim filterItemDict As Dictionary(Of String, ExecutiveReportFilterItem) = Me.FilterItems.ToDictionary(Function(fi) fi.Sequence.ToString())
			Dim returnString As New StringBuilder(128)

			returnString.Append("{\rtf\ansi \i0 ")
			' The service description is wrapped in \i ... \i0 so only that part is italic, and
			' the activity state follows in normal text.
			returnString.Append(FormatLogicalOperatorString(Function(erf As ExecutiveReportFilterItem) "\i " & erf.ServiceDescription & "\i0 " & " " & erf.ActivityStateDescription))

			Return returnString.ToString().Trim()
		End Get
	End Property

	''' <summary>
	''' Filter a collection of workflows based on a collection of filter items.
	''' </summary>
	''' <typeparam name="TWorkflow">The passed in Workflow collection may be a class that inherits from the Workflow class.</typeparam>
	''' <param name="alternateFilterItems">If this function is necessary for defining which filter items match the data, then an alternate set of filter items are expected to be passed.</param>
	Public Function FilterWorkflowsByFilterItems(Of TWorkflow As Workflow)(workflows As IEnumerable(Of TWorkflow), Optional alternateFilterItems As IEnumerable(Of ExecutiveReportFilterItem) = Nothing) As IEnumerable(Of TWorkflow)
		' Passing an explicit set replaces this filter's own items. The operator string still
		' comes from this filter, so those items' Sequence values must be the numbers the string
		' uses.
		Dim filterItemsToUse As IEnumerable(Of ExecutiveReportFilterItem) = If(alternateFilterItems, Me.FilterItems)

		' The predicate is built now, using the current operator string, but the Where is
		' deferred. The workflows are only tested when the result is enumerated.
		Return workflows.Where(Me.GetFilterFunction(filterItemsToUse))
	End Function

	Public Function GetMainFilterSqlQuery(activityTable As String, activityWorkflowColumn As String, workflowIdColumn As String, workflowTableAlias As String, Optional ByVal withNoLock As Boolean = False) As SqlStringWithParameters
		' With no items the method returns Nothing instead of an empty group, so callers must
		' handle that. The in-memory predicate, by contrast, matches everything in this case.
		If Me.FilterItems.Any() Then
			Dim sqlParameters As New List(Of SqlClient.SqlParameter)
			' Each number in the string is replaced by its item's SQL fragment, and the and/or
			' words and brackets pass through unchanged. The item parameters are collected in the
			' order the numbers appear, and the whole expression is wrapped in brackets so it can
			' be combined with other conditions.
			Dim sqlQuery As String = "(" & Me.FormatLogicalOperatorString(Function(er)
																			  Dim sqlStatement As SqlStringWithParameters = er.GetWorkflowSqlFilterStatement(activityTable, activityWorkflowColumn, workflowIdColumn, workflowTableAlias, withNoLock)
																			  sqlParameters.AddRange(sqlStatement.SqlParameters)
																			  Return sqlStatement.SqlString
																		  End Function) & ")"

			Return New SqlStringWithParameters() With {
				.SqlString = sqlQuery,
				.SqlParameters = sqlParameters
			}
		Else
			Return Nothing
		End If
	End Function

	''' <summary>
	''' Copies all of the filter items from one Executive Report Filter to another Executive Report Filter
	''' </summary>
	''' <param name="destinationReportFilter">The destination report has to be fresh and cannot have any previously loaded filter items.</param>
	Public Shared Sub CopyFilterItems(sourceReportFilter As ExecutiveReportFilter, destinationReportFilter As ExecutiveReportFilter)
		If sourceReportFilter Is Nothing Then Throw New ArgumentNullException(NameOf(sourceReportFilter))
		If destinationReportFilter Is Nothing Then Throw New ArgumentNullException(NameOf(destinationReportFilter))
		' Copying into a filter that already has items would mix two sets of sequences, so it is
		' refused up front.
		If Not destinationReportFilter.m_FilterItems.IsNullOrEmpty Then Throw New ArgumentException("The destination report filter is not empty.", NameOf(destinationReportFilter))

		' Each clone is linked to the destination and gets its own copy of the date range state
		' through DateRangePickerState.Clone. Service and ActivityState are assigned as they are.
		Dim clonedFilterItems = From sfi In sourceReportFilter.m_FilterItems
								Select New ExecutiveReportFilterItem With {
									.ReportFilter = destinationReportFilter,
									.Service = sfi.Service,
									.ActivityState = sfi.ActivityState,
									.Sequence = sfi.Sequence,
									.DateRangePickerState = DateRangePickerState.Clone(sfi.DateRangePickerState)
							   }
		' The items are added in Sequence order, so the destination's order matches the numbers
		' that the copied string refers to.
		destinationReportFilter.m_FilterItems.AddRange(clonedFilterItems.OrderBy(Function(sfi) sfi.Sequence))
		' The raw field is copied after AddRange, so any default that the ListChanged handler
		' writes on ItemAdded is replaced. Writing the field also skips validation and change
		' notices, and an empty source stays empty so the destination uses its own default.
		destinationReportFilter.m_LogicalOperatorString = sourceReportFilter.m_LogicalOperatorString
	End Sub
	''' <summary>
	''' Return a function to be used to return whether a workflow matches
	''' </summary>
	''' <param name="workflowFilterItems">If no workflow objects are passed then it will default to the filter items held in the Filter object</param>
	Public Function GetFilterFunction(Optional workflowFilterItems As IEnumerable(Of ExecutiveReportFilterItem) = Nothing) As Func(Of Workflow, Boolean)
		' Each call compiles a new predicate from the current string, so later edits to the filter
		' do not affect a predicate that was already returned.
		Return GetLogicalStringFilterFunctionFromFilter(Me.LogicalOperatorString, If(workflowFilterItems, Me.FilterItems))
	End Function

	Public Sub UpdateLastUpdatedOnAuditing(Optional newLastUpdatedBy As String = Nothing, Optional newLastUpdatedOn As Date? = Nothing)
		' Unlike the LastUpdatedBy getter, this default is not trimmed. The setter trims it and
		' cuts it to the column length.
		If newLastUpdatedBy Is Nothing Then newLastUpdatedBy = If(User.CurrentlyLoggedInUser Is Nothing, "System", User.CurrentlyLoggedInUser.FullName)
		If Not newLastUpdatedOn.HasValue Then newLastUpdatedOn = DateTime.Now()

		' These setters raise the LastUpdatedBy and LastUpdatedOn descriptors, which are not in
		' the audit set, so auditing does not call itself again.
		Me.LastUpdatedBy = newLastUpdatedBy
		Me.LastUpdatedOn = newLastUpdatedOn.Value
	End Sub


	Private Shared Function IsPropertyDescriptorTrackedForAuditing(propertyDescriptor As BusinessEntityPropertyDescriptor) As Boolean
		' The set is built once for the class. Because NameDescriptor is in it, renames are
		' audited. The normal-text description is raised when the operator string changes and when
		' an item is edited, so both of those are audited too.
		Static trackedProperties As New HashSet(Of BusinessEntityPropertyDescriptor) From {
			NameDescriptor,
			LongLogicalOperatorNormalTextDescriptionDescriptor
		}

		Return trackedProperties.Contains(propertyDescriptor)
	End Function

	Private Shared Function GetLogicalStringFilterFunctionFromFilter(operatorString As String, filterItems As IEnumerable(Of ExecutiveReportFilterItem)) As Func(Of Workflow, Boolean)
		Dim filterItemMapping As New List(Of Tuple(Of String, Func(Of Workflow, Boolean)))

		For Each filterItem In filterItems
			' Each iteration's lambda captures its own filterItem. An item counts as true only
			' when both its own match and its date range hold.
			Dim newFilter = New Tuple(Of String, Func(Of Workflow, Boolean))(filterItem.Sequence.ToString(), Function(w) filterItem.DoesWorkflowMeetFilterItem(w) AndAlso filterItem.DoesWorkflowMeetDateRange(w))

			filterItemMapping.Add(newFilter)
		Next

		' Sequence numbers are the keys, so the compiled predicate calls these lambdas for the
		' numbers found in the string.
		Return ExecutiveReportFilter.LogicalStringCompiler(Of Workflow).CreateCompilerFromString(operatorString, filterItemMapping).Compile()
	End Function

	Private Function GetDefaultLogicalOperatorString() As String
		Dim logicalOperator = " and "
		' For sequences 1, 2 and 3 this gives "1 and 2 and 3", and for no items it gives "". An
		' empty string compiles to a predicate that accepts every workflow.
		Return String.Join(logicalOperator, Me.FilterItems.Select(Function(fi) fi.Sequence.ToString()))
	End Function

	Private Function FormatLogicalOperatorString(formattingFunction As Func(Of ExecutiveReportFilterItem, String)) As String
		' The items are keyed by Sequence text, so two items with the same Sequence make
		' ToDictionary throw.
		Dim filterItemDict As Dictionary(Of String, ExecutiveReportFilterItem) = Me.FilterItems.ToDictionary(Function(fi) fi.Sequence.ToString())
		Dim stringParams As New List(Of String)

		' The string is split on single spaces, so a double space gives an empty token. That token
		' is kept as it is, and the join rebuilds the original spacing.
		For Each workflowFilterString In Me.LogicalOperatorString.Split(" "c)
			Dim foundWorkflowFilterItem As ExecutiveReportFilterItem = Nothing
			Dim concatString As New StringBuilder(64)

			' Brackets are trimmed only to look up the item. Every "(" and ")" is put back
			' around the formatted text, e.g. "3))" gives "C))".
			If filterItemDict.TryGetValue(workflowFilterString.Trim("("c, ")"c), foundWorkflowFilterItem) Then
				concatString.Append("("c, workflowFilterString.Length - workflowFilterString.TrimStart("("c).Length)

				concatString.Append(formattingFunction.Invoke(foundWorkflowFilterItem))

				concatString.Append(")"c, workflowFilterString.Length - workflowFilterString.TrimEnd(")"c).Length)
			Else
				' Operators, empty tokens and numbers with no matching item are copied through as
				' they are.
				concatString.Append(workflowFilterString)
			End If

			stringParams.Add(concatString.ToString())
		Next

		Return String.Join(" ", stringParams)
	End Function


	Protected Overrides Sub OnPropertyChanged(propertyDescriptor As BusinessEntityPropertyDescriptor,
											  Optional behaviour As PropertyChangeBehaviourEnum = PropertyChangeBehaviourEnum.None)
		' The base notification runs first, and auditing follows.
		MyBase.OnPropertyChanged(propertyDescriptor, behaviour)

		' Changes made through a property descriptor, and changes made while loading, do not stamp
		' the audit fields. This keeps loaded rows from looking edited.
		If IsPropertyDescriptorTrackedForAuditing(propertyDescriptor) And Not behaviour = PropertyChangeBehaviourEnum.PropertyDescriptorSetPropertyChangeBehaviour And Not Me.IsLoading Then
			UpdateLastUpdatedOnAuditing()
		End If
	End Sub

	Public Overrides ReadOnly Property HasErrors As Boolean
		Get
			If MyBase.HasErrors Then Return True
			' Errors on any item count as errors on the filter.
			If Me.FilterItems.HasErrors() Then Return True

			Return False
		End Get
	End Property

	Public Function IsUsed() As Boolean
		' This overload opens and disposes its own connection. Use the other overload to reuse a
		' connection that is already open.
		Using sqlConn As SqlClient.SqlConnection = Connectivity.GetSqlConnection()
			sqlConn.Open()

			Return Me.IsUsed(sqlConn)
		End Using
	End Function

	Public Function IsUsed(sqlConn As SqlClient.SqlConnection) As Boolean
		' A filter is in use when a ReportWorkflow row stores its ID in the column named by
		' ExecutiveWorkflowReport.MainFilterDescriptor.
		Return Me.DependencyInTable(sqlConn, REPORT_WORKFLOW_DATABASE_TABLE, ExecutiveWorkflowReport.MainFilterDescriptor.DatabaseColumnName)
	End Function

	Private Function DependencyInTable(sqlConn As SqlClient.SqlConnection, tableName As String, Optional fieldName As String = "ReportFilterID") As Boolean
		' Reading ReportFilterID here throws for an entity that is neither Created nor loaded.
		Return OnSiteBusinessEntityBase.DoesValueOccurInTable(tableName, fieldName, Me.ReportFilterID, sqlConn)
	End Function

	Public Shared Function Load(serviceDict As Dictionary(Of Guid, Service), sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As List(Of ExecutiveReportFilter)
		' Maps each filter ID to its entity, so that each item row can find its parent filter.
		Dim loadedFilters As New Concurrent.ConcurrentDictionary(Of Guid, ExecutiveReportFilter)
		Dim sqlLoadBuilder As New NewOnSiteSqlLoadBuilder(Of ExecutiveReportFilter)
		' Each item row is added to the filter whose ID it holds. The lookup uses the dictionary
		' indexer, so that filter's row must already have been read or the indexer throws.
		sqlLoadBuilder.AddLoadBuilder(Of ExecutiveReportFilterItem)(ExecutiveReportFilterItem.GetLoadBuilder(loadedFilters, serviceDict)).AddColumn(Of ExecutiveReportFilterItem, Guid)(ReportFilterIDDescriptor, Sub(fi, ValueFromDatabase) loadedFilters(ValueFromDatabase).FilterItems.AddFromDataBase(fi))
		sqlLoadBuilder.SqlTable = REPORT_FILTER_DATABASE_TABLE
		sqlLoadBuilder.BusinessEntityConstructorFunction = Function() New ExecutiveReportFilter()
		' The ID is written straight to the field and registered in the dictionary, so the lazy ID
		' getter is never used during load.
		sqlLoadBuilder.AddColumn(Of ExecutiveReportFilter, Guid)(ReportFilterIDDescriptor, Sub(f, ValueFromDatabase)
																							 f.m_ReportFilterID = ValueFromDatabase
																							 loadedFilters.TryAdd(ValueFromDatabase, f)
																						 End Sub)
		' Fields are assigned directly, so loading runs no trimming, validation, change notices or
		' auditing.
		sqlLoadBuilder.AddColumn(Of ExecutiveReportFilter, String)(NameDescriptor, Sub(r, ValueFromDatabase) r.m_Name = ValueFromDatabase)
		sqlLoadBuilder.AddColumn(Of ExecutiveReportFilter, String)(LogicalOperatorStringDescriptor, Sub(r, valueFromDatabase) r.m_LogicalOperatorString = valueFromDatabase)
		sqlLoadBuilder.AddColumn(Of ExecutiveReportFilter, String)(LastUpdatedByDescriptor, Sub(e, ValueFromDatabase) e.m_LastUpdatedBy = ValueFromDatabase)
		' The column holds UTC, and it is converted to local time to match values created in
		' memory with DateTime.Now.
		sqlLoadBuilder.AddColumn(Of ExecutiveReportFilter, DateTime)(OnSiteBusinessEntityBaseWithSavePattern.LastUpdatedOnDescriptor, Sub(e, ValueFromDatabase) e.m_LastUpdatedOn = ValueFromDatabase.ToLocalTime())

		sqlLoadBuilder.Load(sqlConn, sqlTrans)
		' Ending the load also ends the load on each filter's items, through
		' EndLoadEntityInternal.
		sqlLoadBuilder.LoadedItems.ForEach(Sub(f) f.EndLoadEntity())

		Return sqlLoadBuilder.LoadedItems()
	End Function

	Public Shared Function Save(entitiesToSave As BusinessEntityCollection(Of ExecutiveReportFilter), transaction As SqlClient.SqlTransaction) As Integer
		If entitiesToSave Is Nothing Then Throw New ArgumentNullException(NameOf(entitiesToSave), "Cannot save Business Entities while the Business Entity collection is nothing.")
		If transaction Is Nothing Then Throw New ArgumentNullException(NameOf(transaction), "Cannot save Business Entities while the transaction is nothing.")

		Dim rowsAffected As Integer = 0
		' Deletions run before the inserts and updates, all in the same transaction. The returned
		' total adds up the rows from both passes.
		rowsAffected += SaveDeleted(entitiesToSave, transaction)
		For Each entity In entitiesToSave
			rowsAffected += entity.Save(transaction)
		Next

		Return rowsAffected
	End Function

	Public Shared Function SaveDeleted(entitiesToSave As BusinessEntityCollection(Of ExecutiveReportFilter), transaction As SqlClient.SqlTransaction) As Integer
		If entitiesToSave Is Nothing Then Throw New ArgumentNullException(NameOf(entitiesToSave), "Cannot save Business Entities while the Business Entity collection is nothing.")
		If transaction Is Nothing Then Throw New ArgumentNullException(NameOf(transaction), "Cannot save Business Entities while the transaction is nothing.")

		Dim rowsAffected As Integer = 0
		For Each entity In entitiesToSave.DeletedObjects
			rowsAffected += entity.SaveDeleted(transaction)
		Next

		Return rowsAffected
	End Function

	Public Function Save(transaction As SqlClient.SqlTransaction) As Integer
		Dim rowsAffected As Integer = 0
		' The IsSaving guard makes a second call during a save do nothing and return 0.
		If Not Me.IsSaving Then
			If Me.PersistenceState = IPersistenceState.PersistenceStateEnum.Created Then
				Me.BeginSaveEntity()
				rowsAffected += SaveCreated(transaction)
			ElseIf Me.PersistenceState = IPersistenceState.PersistenceStateEnum.Modified Then
				Me.BeginSaveEntity()
				rowsAffected += SaveModified(transaction)
			End If

			' Items are saved even when the filter itself is unchanged, because item edits do not
			' always mark the parent as modified.
			rowsAffected += Me.SaveDependencies(transaction)
		End If
		Return rowsAffected
	End Function

	Private Function SaveCreated(transaction As SqlClient.SqlTransaction) As Integer
		Dim sqlBuilder As SqlBuilder = New OnSiteSaveCreatedSqlBuilder(Me)
		sqlBuilder.AddColumn(ReportFilterIDDescriptor, Me.ReportFilterID)
		sqlBuilder.AddColumn(NameDescriptor, Me.Name)
		sqlBuilder.AddColumn(LogicalOperatorStringDescriptor, Me.LogicalOperatorString)

		sqlBuilder.AddColumn(OnSiteBusinessEntityBaseWithSavePattern.LastUpdatedByDescriptor, Me.LastUpdatedBy)
		sqlBuilder.AddColumn(OnSiteBusinessEntityBaseWithSavePattern.LastUpdatedOnDescriptor, Me.LastUpdatedOn.ToUniversalTime())

		Return sqlBuilder.UpdateDatabase(transaction, REPORT_FILTER_DATABASE_TABLE)
	End Function

	Private Function SaveDeleted(transaction As SqlClient.SqlTransaction) As Integer
		Dim rowsAffected As Integer = 0

		' Every item is marked as removed so that the item save below deletes their rows. The
		' child rows go first, then the filter row.
		m_FilterItems.RemoveAll()

		rowsAffected += ExecutiveReportFilterItem.SaveDeleted(m_FilterItems, transaction)
		Using sqlCommand As New SqlClient.SqlCommand() With {
			.Connection = transaction.Connection,
			.Transaction = transaction
		}
			' The table and column names come from constants and descriptors, and the ID value is
			' passed as a parameter.
			sqlCommand.CommandText = String.Format("DELETE FROM {0} WHERE {1} = @{1}", REPORT_FILTER_DATABASE_TABLE, ReportFilterIDDescriptor.DatabaseColumnName)
			sqlCommand.Parameters.AddDescriptor(ReportFilterIDDescriptor).Value = Me.ReportFilterID

			rowsAffected += sqlCommand.ExecuteNonQuery()
		End Using

		Return rowsAffected
	End Function

	Private Function SaveModified(transaction As SqlClient.SqlTransaction) As Integer
		Dim sqlBuilder As New OnSiteSaveModifiedSqlBuilder(Me)
		' The ID is added as the key that identifies the row to update, and the other columns
		' carry the current values.
		sqlBuilder.AddPrimaryKey(ReportFilterIDDescriptor, Me.ReportFilterID)
		sqlBuilder.AddColumn(NameDescriptor, Me.Name)
		sqlBuilder.AddColumn(LogicalOperatorStringDescriptor, Me.LogicalOperatorString)

		sqlBuilder.AddColumn(OnSiteBusinessEntityBaseWithSavePattern.LastUpdatedByDescriptor, Me.LastUpdatedBy)
		sqlBuilder.AddColumn(OnSiteBusinessEntityBaseWithSavePattern.LastUpdatedOnDescriptor, Me.LastUpdatedOn.ToUniversalTime())

		Return sqlBuilder.UpdateDatabase(transaction, REPORT_FILTER_DATABASE_TABLE)
	End Function

	Private Function SaveDependencies(transaction As SqlClient.SqlTransaction) As Integer
		Return ExecutiveReportFilterItem.Save(Me.m_FilterItems, transaction)
	End Function

	Protected Overrides Sub CancelSaveEntityInternal()
		' On cancel the items are rolled back before the filter. On end the filter finishes first
		' and the items follow.
		Me.FilterItems.CancelSaveEntities()
		MyBase.CancelSaveEntityInternal()
	End Sub

	Protected Overrides Sub EndSaveEntityInternal()
		MyBase.EndSaveEntityInternal()
		Me.FilterItems.EndSaveEntities()
	End Sub

	Protected Overrides Sub EndLoadEntityInternal()
		MyBase.EndLoadEntityInternal()
		Me.FilterItems.EndLoadEntities()
	End Sub

	Public Overrides Sub Validate()
		MyBase.Validate()

		' The property getters are validated, so an empty operator string is checked as its
		' derived default.
		ValidateStringProperty(NameDescriptor, Me.Name)
		ValidateLogicalOperatorString()


		' The list is copied with ToList before each item is validated.
		m_FilterItems.ToList.ForEach(Sub(fi) fi.Validate())
	End Sub

	Public Sub ValidateLogicalOperatorString()
		' Base string checks such as length run first. Each later check returns early once an
		' error exists, so only the first problem is reported.
		MyBase.ValidateStringProperty(LogicalOperatorStringDescriptor, Me.LogicalOperatorString)

		' Order matters: brackets are checked, then the overall format, then whether the numbers
		' match the items.
		ValidateLogicalOperatorString_BalancedParathensis()
		ValidateLogicalOperatorString_InvalidCharactersOrFormat()
		ValidateLogicalOperatorString_FilterItemAvailability()
	End Sub

	Private Sub ValidateLogicalOperatorString_FilterItemAvailability()
		If Not MyBase.HasError(LogicalOperatorStringDescriptor) Then
			' Every distinct run of digits in the string is collected and starts as "not matched
			' to an item". Leading zeros count, so "01" does not match Sequence 1.
			Dim filterItemFromLogicStringHashSet = Text.RegularExpressions.Regex.Matches(LogicalOperatorString, "\d+").OfType(Of System.Text.RegularExpressions.Match).[Select](Function(m) m.Value).Distinct().ToDictionary(Function(s) s, Function(s) False)

			' Example: with items 1, 2 and 3 and the string "1 and 2", this reports "Sequence Item
			' 3 not present".
			For Each filterItem In FilterItems.Select(Function(fi) fi.Sequence.ToString())
				If filterItemFromLogicStringHashSet.ContainsKey(filterItem) Then
					filterItemFromLogicStringHashSet(filterItem) = True
				Else
					SetError(LogicalOperatorStringDescriptor, "Sequence Item " & filterItem & " not present.")
					Exit Sub
				End If
			Next

			' Example: with items 1 and 2 and the string "1 and 4", item 2 is caught above first.
			' With only item 1, this reports "Unexpected value "4" present".
			For Each kvp In filterItemFromLogicStringHashSet
				If kvp.Value = False Then
					SetError(LogicalOperatorStringDescriptor, "Unexpected value """ & kvp.Key & """ present.")
					Exit Sub
				End If
			Next
		End If
	End Sub

	Private Sub ValidateLogicalOperatorString_BalancedParathensis()
		If Not MyBase.HasError(LogicalOperatorStringDescriptor) Then
			Dim openBracketCount = 0
			' Only the net count is checked, so ")1 and 2(" passes here and is left to the format
			' check.
			For Each stringCharacter As Char In Me.LogicalOperatorString
				If Object.Equals(stringCharacter, "("c) Then openBracketCount += 1
				If Object.Equals(stringCharacter, ")"c) Then openBracketCount -= 1
			Next

			' For "(1 and 2" the count ends at 1, and the message asks for ")". A negative count
			' asks for "(".
			If openBracketCount <> 0 Then
				Dim bracketString As String = "Unbalanced grouping, missing """ & If(openBracketCount > 0, ")", "(") & """."
				Me.SetError(LogicalOperatorStringDescriptor, bracketString)
			End If
		End If
	End Sub


	Private Sub ValidateLogicalOperatorString_InvalidCharactersOrFormat()
		' An operand is digits with optional surrounding brackets and spaces, and operands are
		' joined by "and" or "or" with at least one space on each side. "1 and (2 or 3)" matches,
		' while "1 & 2" and "1 and2" do not.
		Const stringMatcher As String = "^(( *\(*)* *\d+( *\))*)(( *\))* +(and|or) +( *\( *)*\d+( *\))*)*$"

		' A blank string is allowed, because the getter returns the default and blanks mean "match
		' everything".
		If Not MyBase.HasError(LogicalOperatorStringDescriptor) AndAlso (Not Text.RegularExpressions.Regex.IsMatch(Me.LogicalOperatorString, stringMatcher, Text.RegularExpressions.RegexOptions.IgnoreCase) And Not String.IsNullOrWhiteSpace(Me.LogicalOperatorString)) Then
			Me.SetError(LogicalOperatorStringDescriptor, "Invalid Characters/Format")
		End If
	End Sub


	Public Shared Function GetComparerByFilterID() As CustomisableEqualityComparer(Of ExecutiveReportFilter)
		' One shared instance that compares filters by ID only, so a loaded copy and an edited
		' copy of the same row are equal.
		Static instance As New CustomisableEqualityComparer(Of ExecutiveReportFilter) With {
			.ValueEqualsFunction = Function(x, y) x.ReportFilterID = y.ReportFilterID,
			.GetHashCodeFunction = Function(obj) obj.ReportFilterID.GetHashCode
		}
		Return instance
	End Function

#Region "Permissions"

	Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean
		If MyBase.IsBusinessRuleCompliant(permissionAssister) Then
			' Create, Modify and Delete requests pass as long as the base rules pass.
			If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Create) Then Return True
			If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Modify) Then Return True
			If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Delete) Then Return True

			' Every other request, such as a read, also requires Connectivity.IsOnline() to be
			' true.
			Return Connectivity.IsOnline()
		End If

		Return False
	End Function

#End Region

	Private Sub m_FilterItems_ListChanged(sender As Object, e As ComponentModel.ListChangedEventArgs) Handles m_FilterItems.ListChanged
		' Adding or removing an item outside loading renumbers the items and replaces the string
		' with the all-"and" default, discarding any custom "or" or grouping.
		If (e.ListChangedType = ComponentModel.ListChangedType.ItemAdded Or e.ListChangedType = ComponentModel.ListChangedType.ItemDeleted) And Not Me.IsLoading Then
			Me.FilterItems.Resequence()
			Me.LogicalOperatorString = Me.GetDefaultLogicalOperatorString()
		End If

		' Editing an item changes the description text. Raising the normal-text descriptor also
		' triggers an audit stamp through OnPropertyChanged.
		If e.ListChangedType = ComponentModel.ListChangedType.ItemChanged Then
			Me.OnPropertyChanged(LongLogicalOperatorNormalTextDescriptionDescriptor)
			Me.OnPropertyChanged(LongLogicalOperatorStringRichTextDescriptionDescriptor)
		End If
	End Sub

	''' <summary>
	''' The flow is string, then parsed element list, then operator-precedence tree, then a Func.
	''' The private constructor means instances come only from CreateCompilerFromString.
	''' </summary>
	Public Class LogicalStringCompiler(Of TInput)

		Private m_LogicalTree As LogicalTree

		Private Sub New()
		End Sub

		Public Function Compile() As Func(Of TInput, Boolean)
			' The returned delegate evaluates the tree fresh for each input.
			Return Function(input) Me.m_LogicalTree.Calculate(input)
		End Function

		Public Shared Function CreateCompilerFromString(stringToAssociate As String, valueMapping As List(Of Tuple(Of String, Func(Of TInput, Boolean)))) As LogicalStringCompiler(Of TInput)
			' Parsing fails with KeyNotFoundException if the string names a number that has no
			' entry in valueMapping.
			Dim parsedElements As ParsedLogicalElement.ParsedLogicalGroup = ParsedLogicalElement.ParseIntoLogicalElements(stringToAssociate, valueMapping)

			Return New LogicalStringCompiler(Of TInput) With {
				.m_LogicalTree = LogicalTree.ConvertParsedLogicalGroupToTree(parsedElements.Element)
			}
		End Function

		Public Enum LogicalOperation
			[Or] = 0
			[And] = 1
		End Enum

		''' <summary>
		''' Binary tree whose branches hold and/or and whose leaves hold the per-item predicates.
		''' </summary>
		Public Class LogicalTree

			Private m_HeadNode As LogicalTreeNode

			Private Sub New()
			End Sub

			Public Function Calculate(input As TInput) As Boolean
				Return Me.m_HeadNode.Calculate(input)
			End Function

			Public Shared Function ConvertParsedLogicalGroupToTree(parsedElements As List(Of ParsedLogicalElement)) As LogicalTree
				Return New LogicalTree() With {
					.m_HeadNode = LogicalTree.ConvertElementsToTreeNode(parsedElements)
				}
			End Function

			Private Shared Function ConvertElementsToTreeNode(parsedElements As List(Of ParsedLogicalElement)) As LogicalTreeNode
				Return LogicalTree.ConvertElementsToTreeNode(parsedElements, 0, parsedElements.Count - 1)
			End Function


			Private Shared Function ConvertElementsToTreeNode(parsedElements As List(Of ParsedLogicalElement), startIndex As Integer, endIndex As Integer) As LogicalTreeNode
				' An empty element list, for example from an empty string or "()", becomes a leaf
				' that is always true.
				If Not parsedElements.Any Then Return New LogicalTreeLeaf(Function(i) True)

				' The split point is the first "or" in the range, or else the first "and". With no
				' operator, the element at startIndex is used.
				Dim currentIndex As Integer = LogicalTree.GetIndexOfFirstCalculatableItem(parsedElements, startIndex, endIndex)
				Dim newNode As LogicalTreeNode = Nothing

				Select Case True
					Case TypeOf parsedElements(currentIndex) Is ParsedLogicalElement.ParsedLogicalGroup
						' A bracketed group is built as its own tree from its full element list,
						' which is why brackets override precedence.
						newNode = ConvertElementsToTreeNode(DirectCast(parsedElements(currentIndex), ParsedLogicalElement.ParsedLogicalGroup).Element)

					Case TypeOf parsedElements(currentIndex) Is ParsedLogicalElement.ParsedLogicalOperatorItem
						' For "1 and 2 or 3", the first "or" sits at index 3. This gives Or(And(1,
						' 2), 3), so "and" binds more tightly than "or".
						newNode = New LogicalTreeBranch(DirectCast(parsedElements(currentIndex), ParsedLogicalElement.ParsedLogicalOperatorItem).Element,
														LogicalTree.ConvertElementsToTreeNode(parsedElements, startIndex, currentIndex - 1),
														LogicalTree.ConvertElementsToTreeNode(parsedElements, currentIndex + 1, endIndex))

					Case TypeOf parsedElements(currentIndex) Is ParsedLogicalElement.ParsedLogicalBooleanValue
						' A single number becomes a leaf that calls its mapped predicate.
						newNode = New LogicalTreeLeaf(DirectCast(parsedElements(currentIndex), ParsedLogicalElement.ParsedLogicalBooleanValue).Element)

					Case Else
						Throw New NotImplementedException("Element Type " & parsedElements(currentIndex).GetType().Name & " has not been correctly implemented.")
				End Select

				Return newNode
			End Function

			Private Shared Function GetIndexOfFirstCalculatableItem(parsedElements As List(Of ParsedLogicalElement), startIndex As Integer, endIndex As Integer) As Integer
				' Records the first "and" while the loop keeps looking for an "or".
				Dim lowOrderedOperator As Integer? = Nothing

				For i As Integer = startIndex To endIndex
					Dim logicalOperator As ParsedLogicalElement.ParsedLogicalOperatorItem = TryCast(parsedElements(i), ParsedLogicalElement.ParsedLogicalOperatorItem)

					If logicalOperator IsNot Nothing Then
						' Splitting at the first "or" turns "1 or 2 or 3" into Or(1, Or(2, 3)),
						' which gives the same result because "or" is associative.
						If logicalOperator.Element = LogicalOperation.Or Then
							Return i
						ElseIf Not lowOrderedOperator.HasValue Then
							lowOrderedOperator = i
						End If
					End If
				Next

				' With no operator in the range, the element at startIndex is returned, which is a
				' lone value or a bracketed group.
				Return If(lowOrderedOperator.HasValue, lowOrderedOperator.Value, startIndex)
			End Function

			Private MustInherit Class LogicalTreeNode

				Public MustOverride Function Calculate(input As TInput) As Boolean

			End Class

			''' <summary>
			''' Generic base that stores the node's payload, either the operator or the predicate.
			''' </summary>
			Private MustInherit Class LogicalTreeNode(Of TType)
				Inherits LogicalTreeNode

				Protected Sub New(element As TType)
					Me.m_Element = element
				End Sub

				Private m_Element As TType
				Public ReadOnly Property Element As TType
					Get
						Return Me.m_Element
					End Get
				End Property

			End Class

			Private Class LogicalTreeBranch
				Inherits LogicalTreeNode(Of LogicalOperation)

				Public Sub New(logicalOperator As LogicalOperation, leftSide As LogicalTreeNode, rightSide As LogicalTreeNode)
					MyBase.New(logicalOperator)
					Me.LeftSide = leftSide
					Me.RightSide = rightSide
				End Sub

				Public Property LeftSide As LogicalTreeNode
				Public Property RightSide As LogicalTreeNode

				Public Overrides Function Calculate(input As TInput) As Boolean
					Select Case Me.Element
						' VB Or and And do not short-circuit, so both sides are always evaluated
						' and every predicate on both sides runs.
						Case LogicalOperation.Or : Return (Me.LeftSide.Calculate(input) Or Me.RightSide.Calculate(input))
						Case LogicalOperation.And : Return (Me.LeftSide.Calculate(input) And Me.RightSide.Calculate(input))
						Case Else
							Throw New NotImplementedException("Something was not implemented as expected.")
					End Select
				End Function

			End Class

			Private Class LogicalTreeLeaf
				Inherits LogicalTreeNode(Of Func(Of TInput, Boolean))

				Public Sub New(calculationFunction As Func(Of TInput, Boolean))
					MyBase.New(calculationFunction)
				End Sub

				Public Overrides Function Calculate(input As TInput) As Boolean
					Return Me.Element.Invoke(input)
				End Function

			End Class

		End Class

		Public MustInherit Class ParsedLogicalElement
			Protected Sub New()
			End Sub

			Public Shared Function ParseIntoLogicalElements(stringToParse As String, valueMapping As List(Of Tuple(Of String, Func(Of TInput, Boolean)))) As ParsedLogicalElement.ParsedLogicalGroup
				' Keys are lowercased to match the lowercased tokens. Duplicate sequence keys make
				' ToDictionary throw.
				Dim valueMappingDictionary As Dictionary(Of String, Func(Of TInput, Boolean)) = valueMapping.ToDictionary(Function(vm) vm.Item1.ToLower(), Function(vm) vm.Item2)

				' Cases:
				' 1 and 2 and 3
				' 1 or 2 and 3
				' 1 and 2 or 3
				' 1 or 2 or 3
				' 1 or (2 and 3)
				' 1 or ((2 or 3) and 4)
				' 1 or (2 or 3 and 4)
				' 1 or (2 and 3 or 4)
				' 1 and (2 or 3 and 4)
				Dim startingPosition As Integer = 0
				Return ParsedLogicalElement.ParseIntoLogicalElements(stringToParse, valueMappingDictionary, startingPosition)
			End Function

			Private Shared Function ParseIntoLogicalElements(stringToParse As String, valueMapping As Dictionary(Of String, Func(Of TInput, Boolean)), ByRef startingPosition As Integer) As ParsedLogicalElement.ParsedLogicalGroup
				' An empty string gives an empty group, which the tree turns into an always-true
				' leaf.
				If String.IsNullOrEmpty(stringToParse) Then Return New ParsedLogicalElement.ParsedLogicalGroup(Enumerable.Empty(Of ParsedLogicalElement))

				Dim groupListLogicalElement As New List(Of ParsedLogicalElement)

				' Add Spaces between brackets
				Dim stringArr As String() = stringToParse.ToLower().Replace("(", " ( ").Replace(")", " ) ").Trim().Split(" "c)
				Dim openGroups As Integer = 0

				' The loop counter is the ByRef startingPosition, so a nested call moves the
				' caller's position forward to the ")" that closed the group. The caller's Next
				' then steps past it.
				For startingPosition = startingPosition To stringArr.Count - 1
					Dim stringCommand As String = stringArr(startingPosition)
					Dim newLogicalElement As ParsedLogicalElement = Nothing

					Select Case stringCommand
						Case "("
							' Skips the "(" token and parses the bracket contents as a nested
							' group element.
							startingPosition += 1
							newLogicalElement = ParseIntoLogicalElements(stringToParse, valueMapping, startingPosition)
						Case ")"
							openGroups -= 1
							' openGroups is only ever decreased, so the first ")" ends the current
							' group. At the top level, any tokens after that ")" are ignored.
							If openGroups = -1 Then Exit For

						Case "or"
							newLogicalElement = New ParsedLogicalElement.ParsedLogicalOperatorItem(LogicalOperation.Or)

						Case "and"
							newLogicalElement = New ParsedLogicalElement.ParsedLogicalOperatorItem(LogicalOperation.And)
						' Empty tokens come from the extra spaces added around brackets.
						Case String.Empty
							' Empty String, do not add an item

						Case Else
							' Any other token is treated as a sequence key, and unknown keys throw
							' KeyNotFoundException.
							newLogicalElement = New ParsedLogicalElement.ParsedLogicalBooleanValue(valueMapping(stringCommand))

					End Select

					If newLogicalElement IsNot Nothing Then
						groupListLogicalElement.Add(newLogicalElement)
					End If

				Next

				Return New ParsedLogicalElement.ParsedLogicalGroup(groupListLogicalElement)
			End Function

			''' <summary>
			''' Shared holder that gives each parsed element kind a typed Element value.
			''' </summary>
			Public MustInherit Class ParsedElementBase(Of TType)
				Inherits ParsedLogicalElement
				Public Sub New(element As TType)
					Me.m_Elements = element
				End Sub
				Private m_Elements As TType
				Public ReadOnly Property Element As TType
					Get
						Return Me.m_Elements
					End Get
				End Property

			End Class

			''' <summary>
			''' The element list is copied with ToList when the group is created.
			''' </summary>
			Public Class ParsedLogicalGroup
				Inherits ParsedElementBase(Of List(Of ParsedLogicalElement))
				Public Sub New(logicalElements As IEnumerable(Of ParsedLogicalElement))
					MyBase.New(logicalElements.ToList())
				End Sub

			End Class

			''' <summary>
			''' Holds "and" or "or".
			''' </summary>
			Public Class ParsedLogicalOperatorItem
				Inherits ParsedElementBase(Of LogicalOperation)
				Public Sub New(logicalOperation As LogicalOperation)
					MyBase.New(logicalOperation)
				End Sub
			End Class

			''' <summary>
			''' Holds the predicate mapped from a sequence number.
			''' </summary>
			Public Class ParsedLogicalBooleanValue
				Inherits ParsedElementBase(Of Func(Of TInput, Boolean))
				Public Sub New(calculationFunction As Func(Of TInput, Boolean))
					MyBase.New(calculationFunction)
				End Sub

			End Class

		End Class

	End Class

End Class
