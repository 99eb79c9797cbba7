' Persists one filter on a report column to the ReportWorkflowColumnFilter table. The filter type
' is stored as an int, and the filter state is stored as a serialised string in a single column.
' Both GetSaveBuilder and the load builder pick the concrete state class from FilterType, so the
' two switches must stay in step. Load fetches the filters of one column and attaches each of them
' to the column object the caller passed in. Changes made inside the attached state object come
' back through the WithEvents handler, which also keeps FilterType in line with the state.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports FenvoRix.Foundation

Public Class ExecutiveReportColumnFilter
	Inherits OnSiteBusinessEntityBaseWithSavePattern


#Region "Database Properties"
	Public Const EXECUTIVE_REPORT_COLUMN_FILTER_DATABASE_TABLE As String = "ReportWorkflowColumnFilter"
#End Region 'Database Properties

#Region "BusinessEntityPropertyDescriptor"

	''' <summary>
	''' Shared descriptors identify each mapped property to the data key, the load and save
	''' builders, the where clause and the change notifications.
	''' </summary>
	Public Shared ReadOnly ColumnFilterIDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExecutiveReportColumnFilter, Guid)(Function(cf) cf.ColumnFilterID)
	Public Shared ReadOnly ReportColumnDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExecutiveReportColumnFilter, ExecutiveReportColumn)(Function(cf) cf.ReportColumn)
	Public Shared ReadOnly FilterTypeDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExecutiveReportColumnFilter, ColumnFilterTypeEnum)(Function(cf) cf.FilterType)
	Public Shared ReadOnly FilterStateDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExecutiveReportColumnFilter, ExecutiveReportColumnFilterState)(Function(cf) cf.FilterState)

#End Region 'BusinessEntityPropertyDescriptor

#Region "Public Enums"

	''' <summary>
	''' Stored as its integer value in the FilterType column, so the existing members must keep
	''' their order. NoFilter is the default value and has no state class in load or save.
	''' </summary>
	Public Enum ColumnFilterTypeEnum
		NoFilter
		Text
		Number
		[Date]
		<Description("True/False")>
		[Boolean]
	End Enum

#End Region 'Public Enums

#Region "Data Key"

	''' <summary>
	''' Builds a single-element key from ColumnFilterID, so reading the key also fixes the ID on a
	''' new entity.
	''' </summary>
	Protected Overrides Function GetNewDataKey() As DataKey
		Dim ColumnFilterIDSingleElementKey As New DataKey(Of Guid)()

		ColumnFilterIDSingleElementKey.Element1 = ColumnFilterIDSingleElementKey.GetNewElement(ColumnFilterIDDescriptor, ColumnFilterID)

		Return ColumnFilterIDSingleElementKey
	End Function

#End Region 'Data Key

#Region "Database Columns"

	''' <summary>
	''' Nullable so the ID can be resolved lazily on first read and then cached.
	''' </summary>
	Private m_ColumnFilterID As Guid?

	<BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
	Public ReadOnly Property ColumnFilterID As Guid
		Get
			If Not m_ColumnFilterID.HasValue Then
				' A loaded entity takes its ID from the data key. A new one gets a fresh Guid on
				' first access, and that value is kept from then on.
				m_ColumnFilterID = If(IsDataKeyInitialised, GetDataKey(Of Guid)().Element1.Value, Guid.NewGuid())
			End If
			Return m_ColumnFilterID
		End Get
	End Property

	Private m_ReportColumn As ExecutiveReportColumn

	''' <summary>
	''' Saved as the column's ReportColumnID Guid under ReportWorkflowColumnID, not as the column
	''' object itself.
	''' </summary>
	<BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="ReportWorkflowColumnID")>
	Public Property ReportColumn As ExecutiveReportColumn
		Get
			Return m_ReportColumn
		End Get
		Set(value As ExecutiveReportColumn)
			' A reference comparison, so assigning the same column again raises no change events.
			If value IsNot m_ReportColumn Then
				OnPropertyChanging()
				m_ReportColumn = value
				OnPropertyChanged(ReportColumnDescriptor)
			End If
		End Set
	End Property

	Private m_FilterType As ColumnFilterTypeEnum

	<BusinessEntityPropertyDescriptor(SqlDbType.Int, DatabaseColumnName:="FilterType")>
	Public Property FilterType As ColumnFilterTypeEnum
		Get
			Return m_FilterType
		End Get
		Set(value As ColumnFilterTypeEnum)
			If value <> m_FilterType Then
				m_FilterType = value
				OnPropertyChanged(FilterTypeDescriptor)
			End If
		End Set
	End Property

	''' <summary>
	''' WithEvents, so whatever state object is currently assigned has its PropertyChanged handled
	''' below, including when load writes the field directly.
	''' </summary>
	Private WithEvents m_FilterState As ExecutiveReportColumnFilterState

	<BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=1073741823, DatabaseColumnName:="FilterState")>
	Public Property FilterState As ExecutiveReportColumnFilterState
		Get
			Return m_FilterState
		End Get
		Set(value As ExecutiveReportColumnFilterState)
			If value IsNot m_FilterState Then
				OnPropertyChanging()
				m_FilterState = value
				Call OnPropertyChanged(FilterStateDescriptor)
			End If
		End Set
	End Property

	''' <summary>
	''' Raised when a value inside the state object changes, as opposed to the state being replaced.
	''' It reports a Refresh on FilterState and copies the state's own FilterType, so the saved type
	''' matches the serialiser the state needs.
	''' </summary>
	Public Sub m_FilterState_PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs) Handles m_FilterState.PropertyChanged
		Call OnPropertyChanged(FilterStateDescriptor, PropertyChangeBehaviourEnum.Refresh)
		If FilterState IsNot Nothing Then
			FilterType = FilterState.FilterType
		End If
	End Sub

#End Region 'Database Columns

#Region "Custom Methods"
	''' <summary>
	''' Copies each source filter onto destinationColumn as a new entity with its own new ID. The
	''' copies take the same FilterState object by reference, so the source and the copy share one
	''' state instance and both hear its changes.
	''' </summary>
	Public Shared Sub CopyColumnFilters(sourceFilterCollection As BusinessEntityCollection(Of ExecutiveReportColumnFilter), destinationColumn As ExecutiveReportColumn)
		If sourceFilterCollection Is Nothing Then
			Throw New ArgumentNullException("sourceFilterCollection")
		End If
		If destinationColumn Is Nothing Then
			Throw New ArgumentNullException("destinationColumn")
		End If
		' Copying is only allowed into a column that has no filters yet, so existing filters are
		' never mixed with the copies.
		If Not destinationColumn.ColumnFilters.IsNullOrEmpty Then
			Throw New ArgumentException("The destination filter collection is not empty.", "destinationColumn")
		End If

		For Each SourceFilter As ExecutiveReportColumnFilter In sourceFilterCollection
			Dim DestinationFilter As New ExecutiveReportColumnFilter() With {
				.FilterType = SourceFilter.FilterType,
				.FilterState = SourceFilter.FilterState,
				.ReportColumn = destinationColumn
			}
			destinationColumn.ColumnFilters.Add(DestinationFilter)
		Next
	End Sub

	''' <summary>
	''' Maps the column's ReturnType to a filter type, accepting nullable forms too. For example,
	''' Integer? gives Number and Boolean gives Boolean. Any type not listed, such as Single, throws
	''' NotImplementedException.
	''' </summary>
	Public Shared Function GetDefaultColumnFilterType(executiveReportColumn As ExecutiveReportColumn) As ColumnFilterTypeEnum
		Dim ReturnType As Type = executiveReportColumn.ReturnType()
		If ReturnType = GetType(String) Then
			Return ColumnFilterTypeEnum.Text
		ElseIf ReturnType = GetType(Date) OrElse ReturnType = GetType(DateTime) OrElse ReturnType = GetType(Date?) OrElse ReturnType = GetType(DateTime?) Then
			Return ColumnFilterTypeEnum.Date
		ElseIf ReturnType = GetType(Integer) OrElse ReturnType = GetType(Double) OrElse ReturnType = GetType(Decimal) OrElse ReturnType = GetType(Long) OrElse ReturnType = GetType(Integer?) OrElse ReturnType = GetType(Double?) OrElse ReturnType = GetType(Decimal?) OrElse ReturnType = GetType(Long?) Then
			Return ColumnFilterTypeEnum.Number
		ElseIf ReturnType = GetType(Boolean) OrElse ReturnType = GetType(Boolean?) Then
			Return ColumnFilterTypeEnum.Boolean
		Else
			Throw New NotImplementedException("Return Type """ & executiveReportColumn.ReturnType().Name & """ not supported.")
		End If
	End Function

	Protected Overrides ReadOnly Property DatabaseTableName As String
		Get
			Return EXECUTIVE_REPORT_COLUMN_FILTER_DATABASE_TABLE
		End Get
	End Property

	''' <summary>
	''' The returned builder always assigns the given reportColumn to every loaded row, ignoring the
	''' stored Guid. It should therefore only be used with a where clause limited to that column, as
	''' Load does.
	''' </summary>
	Public Shared Function GetLoadBuilder(reportColumn As ExecutiveReportColumn) As SqlLoadBuilderWithContext(Of ExecutiveReportColumnFilter)
		' Define Builder
		Dim ExecutiveReportColumnFilterLoadBuilder As SqlLoadBuilderWithContext(Of ExecutiveReportColumnFilter) = GetLoadBuilder3G(Of ExecutiveReportColumnFilter)()

		' Map Database Table
		ExecutiveReportColumnFilterLoadBuilder.DatabaseTable = EXECUTIVE_REPORT_COLUMN_FILTER_DATABASE_TABLE

		' Set up Executive Report Column Filter Factory
		ExecutiveReportColumnFilterLoadBuilder.GetAndSetEntityFactory(Of Guid)(Function() New ExecutiveReportColumnFilter(), True) _
			.AddDataKeyElement(ColumnFilterIDDescriptor, Sub(dataKey As DataKey(Of Guid), valueFromDatabase As DataKeyElement(Of Guid))
															 ' The key element read from the database becomes the
															 ' entity's data key, which ColumnFilterID then
															 ' reads.
															 dataKey.Element1 = valueFromDatabase
														 End Sub)

		' Map Database Columns
		ExecutiveReportColumnFilterLoadBuilder.AddColumn(ReportColumnDescriptor, Sub(f As ExecutiveReportColumnFilter, valueFromDatabase As Guid?) f.m_ReportColumn = reportColumn)
		' Fields are set directly rather than through the setters, so loading raises no change
		' notifications.
		ExecutiveReportColumnFilterLoadBuilder.AddColumn(FilterTypeDescriptor, Sub(f As ExecutiveReportColumnFilter, valueFromDatabase As ColumnFilterTypeEnum) f.m_FilterType = valueFromDatabase)
		ExecutiveReportColumnFilterLoadBuilder.AddColumn(FilterStateDescriptor, Sub(f As ExecutiveReportColumnFilter, valueFromDatabase As String)
																					' Reads m_FilterType, already set for this row, to
																					' pick which state class deserialises the string. If
																					' the type is NoFilter, no case matches and
																					' m_FilterState stays Nothing.
																					Select Case f.m_FilterType
																						Case ColumnFilterTypeEnum.Text
																							f.m_FilterState = ExecutiveReportColumnStringFilterState.Deserialise(valueFromDatabase)
																						Case ColumnFilterTypeEnum.Number
																							f.m_FilterState = ExecutiveReportColumnNumberFilterState.Deserialise(valueFromDatabase)
																						Case ColumnFilterTypeEnum.Date
																							f.m_FilterState = ExecutiveReportColumnDateFilterState.Deserialise(valueFromDatabase)
																						Case ColumnFilterTypeEnum.Boolean
																							f.m_FilterState = ExecutiveReportColumnBooleanFilterState.Deserialise(valueFromDatabase)
																					End Select
																				End Sub)

		' Return Executive Report Column Filters
		Return ExecutiveReportColumnFilterLoadBuilder.GetSelf()
	End Function

	''' <summary>
	''' Returns every stored filter whose ReportWorkflowColumnID equals the column's ReportColumnID,
	''' each linked back to that same column object.
	''' </summary>
	Public Shared Function Load(reportColumn As ExecutiveReportColumn, sqlConn As SqlConnection, sqlTrans As SqlTransaction) As List(Of ExecutiveReportColumnFilter)
		Dim LoadBuilder As SqlLoadBuilderWithContext(Of ExecutiveReportColumnFilter) = GetLoadBuilder(reportColumn)

		LoadBuilder.WhereBuilder.Where(ReportColumnDescriptor, Op.Equals, reportColumn.ReportColumnID)

		Return LoadBuilder.Load(sqlConn, sqlTrans)
	End Function


	Protected Overrides Function GetSaveBuilder() As SqlBuilder
		Dim SaveBuilder As SqlBuilder = MyBase.GetSaveBuilder

		Dim FilterStateString As String = Nothing
		' Uses the same type-to-class switch as loading. For NoFilter the string stays Nothing, so
		' the state column is saved without a value.
		Select Case FilterType
			Case ColumnFilterTypeEnum.Text : FilterStateString = ExecutiveReportColumnStringFilterState.Serialise(FilterState)
			Case ColumnFilterTypeEnum.Number : FilterStateString = ExecutiveReportColumnNumberFilterState.Serialise(FilterState)
			Case ColumnFilterTypeEnum.Date : FilterStateString = ExecutiveReportColumnDateFilterState.Serialise(FilterState)
			Case ColumnFilterTypeEnum.Boolean : FilterStateString = ExecutiveReportColumnBooleanFilterState.Serialise(FilterState)
		End Select

		' Reading ColumnFilterID here creates and fixes the Guid for a new entity. That Guid
		' becomes the primary key for the insert or update.
		SaveBuilder.AddColumn(ColumnFilterIDDescriptor, ColumnFilterID).IsPrimaryKeyColumn = True
		' ReportColumn must be set before saving, because its ReportColumnID is read here.
		SaveBuilder.AddColumn(ReportColumnDescriptor, ReportColumn.ReportColumnID)
		SaveBuilder.AddColumn(FilterTypeDescriptor, FilterType)
		SaveBuilder.AddColumn(FilterStateDescriptor, FilterStateString)

		Return SaveBuilder.GetSelf()
	End Function

	''' <summary>
	''' Deletes the single row matching this filter's ID and returns the number of rows affected.
	''' The parameter is named after the ID column, as built by the format string.
	''' </summary>
	Protected Overrides Function SaveDeleted(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
		Using sqlCmd As New SqlCommand()
			sqlCmd.Connection = sqlConn
			sqlCmd.Transaction = sqlTrans

			' Set up Command Text
			sqlCmd.CommandText = String.Format("DELETE FROM {0} WHERE {1} = @{1}", DatabaseTableName, ColumnFilterIDDescriptor.DatabaseColumnName)

			' Set up Parameters
			sqlCmd.Parameters.AddDescriptor(ColumnFilterIDDescriptor).Value = ColumnFilterID

			' Execute SQL
			Return sqlCmd.ExecuteNonQuery()
		End Using
	End Function
#End Region

End Class
