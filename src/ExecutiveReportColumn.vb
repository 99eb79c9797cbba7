' Abstract business entity for one column of a workflow report, stored in a single database table,
' with subclasses supplying the function name, return type, value computation and type-specific
' cloning. Setters compare with the current value, raise change notifications and, for title and
' width, validate. The statistic flags are masked by ReturnsAsNumber whenever they are read.
' GetLoadBuilder builds one loader that creates custom or system columns per row and mostly writes
' private fields directly, while GetSaveBuilder maps the properties back. Filter and formatter
' child collections load on first access and are saved, cancelled, ended or deleted together with
' the column.
Imports System.Collections.Generic
Imports System.Collections.Concurrent
Imports System.Linq
Imports FenvoRix.Foundation
Imports System.Data.SqlClient
Imports System.Threading
Imports System.Runtime.Serialization
Imports FenvoRix.OnSiteBusinessEntities.DashboardSchemaInformation

''' <summary>
''' This is the parent class to all report columns.  This business layer class hierarchy represents the types of columns that can be
''' added to a report.  All functions that can be added to a report form the concrete class implementations of report columns.
''' </summary>
''' <remarks></remarks>
Public MustInherit Class ExecutiveReportColumn
  Inherits OnSiteBusinessEntityBaseWithSavePattern
  Implements System.ICloneable, IFunctionOutputFormat

  ''' <summary>
  ''' Returned by DatabaseTableName and assigned to the load builder, so loading and saving both
  ''' address the same table.
  ''' </summary>
  Public Const REPORT_COLUMN_DATABASE_TABLE As String = "ReportWorkflowColumn"

  Public MustOverride ReadOnly Property FunctionName As String

  ''' <summary>
  ''' Each subclass returns a new instance of its own type with its type-specific state; Clone then
  ''' copies the settings shared by all columns onto that instance.
  ''' </summary>
  Protected MustOverride Function CloneInternal() As ExecutiveReportColumn

  <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
  Public MustOverride Property NumberOutputFormat As IFunctionOutputFormat.NumberOutputFormatEnum Implements IFunctionOutputFormat.NumberOutputFormat

  Public MustOverride Function GetNumberPrecisionError() As String Implements IFunctionOutputFormat.GetNumberPrecisionError

  Public MustOverride Function GetReturnType() As System.Type Implements IFunctionOutputFormat.GetReturnType

  Public MustOverride Function ReturnType() As System.Type

  ''' <summary>
  ''' Produces this column's cell value for one workflow; how the value is computed is up to the
  ''' concrete subclass.
  ''' </summary>
  Public MustOverride Function GetValue(workflow As Workflow) As Object

  ''' <summary>
  ''' The key holds a single Guid taken from ReportColumnID. Reading that property here can itself
  ''' generate the Guid if the entity has no initialised key yet.
  ''' </summary>
  Protected Overrides Function GetNewDataKey() As DataKey
    Dim dataKey As New DataKey(Of Guid)
    dataKey.Element1 = dataKey.GetNewElement(Of Guid)(ReportColumnIDDescriptor, ReportColumnID)
    Return dataKey
  End Function

#Region "Properties"

#Region "ReportColumnID Property"

  Public Shared ReadOnly ReportColumnIDDescriptor As FenvoRix.Foundation.BusinessEntityPropertyDescriptor

  Private m_ReportColumnID As Guid?

  <FenvoRix.Foundation.BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
  Public ReadOnly Property ReportColumnID As Guid
    <DebuggerStepThrough>
    Get
      ' Fixes the ID on first read: a loaded entity takes it from its initialised data key, and a
      ' new entity gets a fresh Guid. Because it is cached afterwards, the key, clones of the key
      ' and the saved primary key all see the same value.
      If Not m_ReportColumnID.HasValue Then m_ReportColumnID = If(IsDataKeyInitialised(), GetDataKey(Of Guid)().Element1.Value, Guid.NewGuid())
      Return m_ReportColumnID.Value
    End Get

  End Property
#End Region ' ReportColumnID Property

#Region "Parent Report Property"

  Public Shared ReadOnly ParentReportDescriptor As FenvoRix.Foundation.BusinessEntityPropertyDescriptor

  Private m_ParentReport As ExecutiveWorkflowReport

  <FenvoRix.Foundation.BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="ReportID")>
  Public Property ParentReport As ExecutiveWorkflowReport
    Get
      Return m_ParentReport
    End Get
    Set
      ' Reparenting is allowed only while the entity is still in the Created state; any other
      ' state throws. The loader writes m_ParentReport directly, so loading never reaches this
      ' check.
      If Not PersistenceState = IPersistenceState.PersistenceStateEnum.Created Then
        Throw New Exception("Can only set ParentReport when PersistenceState = Created.")
      End If
      ' This is a reference comparison, so assigning the report that is already set raises no
      ' change events.
      If Value IsNot m_ParentReport Then
        OnPropertyChanging()
        m_ParentReport = Value
        OnPropertyChanged(ParentReportDescriptor)
      End If
    End Set
  End Property

#End Region ' Parent Report Property

#Region " Title Property "
  Public Shared ReadOnly TitleDescriptor As Foundation.BusinessEntityPropertyDescriptor

  Private m_Title As String
  <BusinessEntityPropertyDescriptor(SqlDbType.VarChar, DatabaseColumnName:="ColumnTitle", MaxLength:=100)>
  Public Property Title As String
    <DebuggerStepThrough>
    Get
      Return m_Title
    End Get
    Set
      ' Trimming happens before the comparison. For example, setting "  Sales " stores "Sales".
      ' Setting "   " becomes "", which VB string comparison treats as equal to a Nothing title,
      ' so no change is raised in that case.
      If Not String.IsNullOrEmpty(Value) Then
        Value = Value.Trim()
      End If
      If Value <> m_Title Then
        OnPropertyChanging()
        m_Title = Value
        ' This runs after the assignment so that the uniqueness check in ValidateTitleProperty
        ' compares against the new title.
        ValidateTitleProperty()
        OnPropertyChanged(TitleDescriptor)
      End If
    End Set
  End Property
#End Region ' Title Property 

#Region "Sequence Property"

  Public Shared ReadOnly SequenceDescriptor As BusinessEntityPropertyDescriptor

  Private m_Sequence As Integer

  <BusinessEntityPropertyDescriptor(SqlDbType.[Int])>
  Public Property Sequence As Integer
    <DebuggerStepThrough>
    Get
      Return m_Sequence
    End Get
    Set
      If Value <> m_Sequence Then
        OnPropertyChanging()
        m_Sequence = Value
        OnPropertyChanged(SequenceDescriptor)
      End If
    End Set
  End Property
#End Region ' Sequence Property () 

#Region "DefaultWidth Property"

  Public Shared ReadOnly DefaultWidthDescriptor As BusinessEntityPropertyDescriptor

  ''' <summary>
  ''' New columns start 100 wide. The descriptor bounds of 20 to 65536 are checked by the setter's
  ''' validation, not enforced on the field itself.
  ''' </summary>
  Private m_DefaultWidth As Integer = 100

  ''' <summary>
  ''' Could specify the default initial width in pixels for this column (10 chars would be 80 pixels)
  ''' </summary>
  <BusinessEntityPropertyDescriptor(SqlDbType.Int, MinInteger:=20, MaxInteger:=65536)>
  Public Property DefaultWidth As Integer
    Get
      Return m_DefaultWidth
    End Get
    Set
      ' The new width is stored first and validated afterwards, so validation always sees the
      ' value that is now held.
      If Not m_DefaultWidth.Equals(Value) Then
        m_DefaultWidth = Value
        ValidateIntegerProperty(DefaultWidthDescriptor, DefaultWidth)
        OnPropertyChanged(DefaultWidthDescriptor)
      End If
    End Set
  End Property

#End Region ' DefaultWidth () 

#Region "DefaultSort Property"

  Public Enum DefaultSortEnum
    None
    Ascending
    Descending
  End Enum

  Public Shared ReadOnly DefaultSortDescriptor As BusinessEntityPropertyDescriptor

  Private m_DefaultSort As DefaultSortEnum

  ''' <summary>
  ''' Could specify the default initial sorting choice for this column (ascending or descending)
  ''' This should be relevant on a Dashboard side as in report you cannot add columns that allow sorting but we may be able to 
  ''' filter (i.e. Can give warning then decide)
  ''' </summary>
  <BusinessEntityPropertyDescriptor(SqlDbType.Int, IsNullable:=True)>
  Public Property DefaultSort As DefaultSortEnum
    <DebuggerStepThrough>
    Get
      Return m_DefaultSort
    End Get
    Set
      If Value <> m_DefaultSort Then
        OnPropertyChanging()
        m_DefaultSort = Value
        OnPropertyChanged(DefaultSortDescriptor)
        ' If we are setting a Column's default sort order, we should not allow another column to have a default sort as well
        If Not m_DefaultSort = DefaultSortEnum.None And ParentReport IsNot Nothing Then
          For Each column As ExecutiveReportColumn In ParentReport.Columns
            If column IsNot Me Then column.DefaultSort = DefaultSortEnum.None
          Next
        End If
      End If

    End Set
  End Property

#End Region ' DefaultSort () 

#Region "ShowMedian Property"


  Public Shared ReadOnly ShowMedianDescriptor As BusinessEntityPropertyDescriptor

  Private m_ShowMedian As Boolean

  ''' <summary>
  ''' If a column was defined as being numeric, then we should expose to the client that this value can be shown the
  ''' median for.  i.e. Store in the database - which function call this is aggregatable over a range of summarise/workflow objects
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
  Public Property ShowMedian As Boolean
    Get
      ' The stored flag is masked by ReturnsAsNumber, so a non-numeric column always reads False
      ' here. The same masking applies to ShowSubTotal, ShowAverage and ShowStandardDeviation.
      ' Since the save builder and Clone read through these getters, a flag stored for a
      ' non-numeric column is saved and cloned as False.
      Return Me.ReturnsAsNumber() And m_ShowMedian
    End Get
    Set
      If Not Value.Equals(m_ShowMedian) Then
        m_ShowMedian = Value
        OnPropertyChanged(ShowMedianDescriptor)
      End If
    End Set
  End Property

#End Region ' ShowMedian () 

#Region "ShowSubTotal Property"
  Public Shared ReadOnly ShowSubTotalDescriptor As BusinessEntityPropertyDescriptor

  Private m_ShowSubTotal As Boolean

  ''' <summary>
  ''' If a column was defined as being numeric, then we should expose to the client that this value can be shown the
  ''' SubTotal for.  i.e. Store in the database - which function call this is aggregatable over a range of summarise/workflow objects
  ''' </summary>
  <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
  Public Property ShowSubTotal As Boolean
    Get
      Return Me.ReturnsAsNumber() And m_ShowSubTotal
    End Get
    Set
      If Not Value.Equals(m_ShowSubTotal) Then
        m_ShowSubTotal = Value
        OnPropertyChanged(ShowSubTotalDescriptor)
      End If
    End Set
  End Property

#End Region ' ShowSubTotal Property 

#Region "ShowAverage Property"

  Public Shared ReadOnly ShowAverageDescriptor As BusinessEntityPropertyDescriptor
  Private m_ShowAverage As Boolean

  ''' <summary>
  ''' If a column was defined as being numeric, then we should expose to the client that this value can be shown the
  ''' average for.  i.e. Store in the database - which function call this is aggregatable over a range of summarise/workflow objects
  ''' </summary>
  <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
  Public Property ShowAverage As Boolean
    Get
      Return Me.ReturnsAsNumber() And m_ShowAverage
    End Get
    Set
      If Not Value.Equals(m_ShowAverage) Then
        m_ShowAverage = Value
        OnPropertyChanged(ShowAverageDescriptor)
      End If
    End Set
  End Property
#End Region ' ShowAverage Property

#Region "ShowStandardDeviation Property"

  Public Shared ReadOnly ShowStandardDeviationDescriptor As BusinessEntityPropertyDescriptor
  Private m_ShowStandardDeviation As Boolean

  ''' <summary>
  ''' If a column was defined as being numeric, then we should expose to the client that this value can be shown the
  ''' standard deviation for.  i.e. Store in the database - which function call this is aggregatable over a range of summarise/workflow objects
  ''' </summary>
  <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
  Public Property ShowStandardDeviation As Boolean
    Get
      Return Me.ReturnsAsNumber() And m_ShowStandardDeviation
    End Get
    Set
      If Not Value.Equals(m_ShowStandardDeviation) Then
        m_ShowStandardDeviation = Value
        OnPropertyChanged(ShowStandardDeviationDescriptor)
      End If
    End Set
  End Property
#End Region ' ShowStandardDeviation Property

#Region "CellAlignment Property"
  Public Shared ReadOnly CellAlignmentDescriptor As BusinessEntityPropertyDescriptor

  Public Enum CellAlignmentEnum
    Left
    Center
    Right
  End Enum

  Private m_CellAlignment As CellAlignmentEnum

  <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
  Public Property CellAlignment As CellAlignmentEnum
    Get
      Return m_CellAlignment
    End Get
    Set
      If Not Value.Equals(m_CellAlignment) Then
        m_CellAlignment = Value
        OnPropertyChanged(CellAlignmentDescriptor)
      End If
    End Set
  End Property
#End Region ' CellAlignment property

#Region "MessageSubject Property"

  ''' <summary>
  ''' This auto-property keeps its own hidden backing field. The loader fills m_MessageSubject
  ''' instead, so any override decides how the two relate.
  ''' </summary>
  Public Overridable Property MessageSubject() As String
  Protected m_MessageSubject As String

#End Region ' MessageSubject Property

#Region "Hierarchy of Column Filter objects"

  Public Shared ReadOnly ColumnFiltersDescriptor As FenvoRix.Foundation.BusinessEntityPropertyDescriptor
  Private m_ColumnFilters As FenvoRix.Foundation.BusinessEntityCollection(Of ExecutiveReportColumnFilter)

  <BusinessEntityPropertyDescriptor()>
  Public ReadOnly Property ColumnFilters As FenvoRix.Foundation.BusinessEntityCollection(Of ExecutiveReportColumnFilter)
    Get
      ' The first read loads filters from the database through EnsureColumnFiltersAreLateLoaded.
      ' Save and cancel code tests the field rather than this property, so it can skip collections
      ' that were never loaded.
      If (m_ColumnFilters Is Nothing) Then EnsureColumnFiltersAreLateLoaded()
      Return m_ColumnFilters
    End Get
  End Property

#End Region ' Hierarchy of Column Filter objects

#Region "Hierarchy of Column Formatter objects"

  Public Shared ReadOnly ColumnFormattersDescriptor As FenvoRix.Foundation.BusinessEntityPropertyDescriptor
  Private m_ColumnFormatters As FenvoRix.Foundation.BusinessEntityCollection(Of ExecutiveReportColumnFormatter)

  <BusinessEntityPropertyDescriptor()>
  Public ReadOnly Property ColumnFormatters As FenvoRix.Foundation.BusinessEntityCollection(Of ExecutiveReportColumnFormatter)
    Get
      If (m_ColumnFormatters Is Nothing) Then EnsureColumnFormattersAreLateLoaded()
      ' Loads lazily in the same way as ColumnFilters, through
      ' EnsureColumnFormattersAreLateLoaded.
      Return m_ColumnFormatters
    End Get
  End Property

#End Region ' Hierarchy of Column Formatter objects

  ''' <summary>
  ''' Based on the height value, we need to switch from showing the slim aggregation to showing the full info for each workflow
  ''' </summary>
  Public ReadOnly Property DoesColumnShowStatisticalInformation As Boolean
    Get
      ' This is True when any of the four statistic flags reads True. Because each getter is
      ' masked by ReturnsAsNumber, it is always False for columns that do not return numbers.
      Return Me.ShowAverage Or Me.ShowMedian Or Me.ShowStandardDeviation Or Me.ShowSubTotal
    End Get
  End Property

  ''' <summary>
  ''' Held weakly so the shared placeholder column can be collected when no list refers to it; it is
  ''' then rebuilt on the next read.
  ''' </summary>
  Private Shared s_NoColumnColumn As WeakReference

  ''' <summary>
  ''' A shared column for quick and handy lists and representing the first record saying 'No Column'.
  ''' This is for Executive Report Column - its columns must still bind with the grid
  ''' </summary>
  Public Shared ReadOnly Property NoColumnColumn() As ExecutiveReportColumn
    Get
      If s_NoColumnColumn Is Nothing Then
        ' CompareExchange installs the holder only if the field is still Nothing, so concurrent
        ' first callers end up sharing one WeakReference.
        Interlocked.CompareExchange(Of WeakReference)(s_NoColumnColumn, New WeakReference(Nothing), Nothing)
      End If
      Dim column As ExecutiveReportColumn = CType(s_NoColumnColumn.Target, ExecutiveReportColumn)
      ' A collected or never-created target is replaced by a custom column titled "No Column". Its
      ' Sequence of Integer.MinValue sorts it before every real column.
      If column Is Nothing Then
        column = New ExecutiveReportColumnCustom With {.Title = "No Column", .Sequence = Integer.MinValue}
        column = StoreUnlessCached(s_NoColumnColumn, column)
      End If
      Return column
    End Get
  End Property

#End Region ' Properties

  ''' <summary>
  ''' Copies the shared settings through the public setters, so the clone raises change events and
  ''' applies title trimming and validation. Filters and formatters are copied onto the clone by
  ''' their own helpers. ReportColumnID, ParentReport, Sequence, CellAlignment, NumberOutputFormat
  ''' and NumberPrecision are not set here and are left to CloneInternal or to defaults.
  ''' </summary>
  Public Function Clone As Object Implements System.ICloneable.Clone

    Dim clonedColumn As ExecutiveReportColumn = CloneInternal()
    ' If the clone has no parent report yet, setting DefaultSort here does not clear siblings in
    ' any report.
    clonedColumn.DefaultSort = Me.DefaultSort
    clonedColumn.Title = Me.Title
    clonedColumn.ShowAverage = Me.ShowAverage
    clonedColumn.ShowMedian = Me.ShowMedian
    clonedColumn.ShowStandardDeviation = Me.ShowStandardDeviation
    clonedColumn.ShowSubTotal = Me.ShowSubTotal
    clonedColumn.DateTimeFormat = Me.DateTimeFormat
    clonedColumn.DefaultWidth = Me.DefaultWidth
    ExecutiveReportColumnFilter.CopyColumnFilters(Me.ColumnFilters, clonedColumn)
    ExecutiveReportColumnFormatter.CopyColumnFormatters(Me.ColumnFormatters, clonedColumn)
    Return clonedColumn
  End Function

#Region " DateTimeFormat Property "

  ''' <summary>
  ''' The descriptor lives in the base class even though NumberOutputFormat is abstract, because
  ''' both the loader and the save builder refer to it here.
  ''' </summary>
  Public Shared ReadOnly NumberOutputFormatDescriptor As BusinessEntityPropertyDescriptor

  Public Shared ReadOnly DateTimeFormatDescriptor As BusinessEntityPropertyDescriptor

  Private m_DateTimeFormat As IFunctionOutputFormat.DateFormatPatternEnum

  <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
  Public Property DateTimeFormat As IFunctionOutputFormat.DateFormatPatternEnum Implements IFunctionOutputFormat.DateTimeFormat
    Get
      Return m_DateTimeFormat
    End Get
    Set
      If Not Value.Equals(m_DateTimeFormat) Then
        m_DateTimeFormat = Value
        OnPropertyChanged(DateTimeFormatDescriptor)
      End If
    End Set
  End Property

#End Region ' DateTimeFormat Property


#Region "NumberPrecision Property"
  Public Shared ReadOnly NumberPrecisionDescriptor As BusinessEntityPropertyDescriptor

  Private m_NumberPrecision As Integer
  ''' <summary>
  ''' Stores the number of digits to the right of the decimal place.  A value of non-zero does not imply saving as a decimal value.
  ''' </summary>
  Public Property NumberPrecision As Integer? Implements IFunctionOutputFormat.NumberPrecision
    Get
      ' The backing field is a plain Integer, so this getter never returns Nothing; an unset
      ' precision reads as 0.
      Return m_NumberPrecision
    End Get
    Set
      ' Object.Equals compares a boxed Integer with the nullable. For example, assigning Nothing
      ' while the field is 0 counts as a change: 0 is stored again and a change event is still
      ' raised.
      If Not Object.Equals(m_NumberPrecision, Value) Then
        m_NumberPrecision = Value.GetValueOrDefault()
        ValidateIntegerProperty(NumberPrecisionDescriptor, m_NumberPrecision)
        OnPropertyChanged(NumberPrecisionDescriptor)
      End If
    End Set
  End Property
#End Region ' NumberPrecision Property Definition


#Region "LoadBuilder Methods"


#Region "ExecutiveSummarise to Workflow"

  Public Shared Sub CopyColumns(sourceColumnCollection As ExecutiveReportColumnCollection, destinationReport As ExecutiveWorkflowReport)
    ' Columns are visited in Sequence order, so the destination collection receives them in that
    ' order. Each clone must still be in the Created state, because the ParentReport setter throws
    ' otherwise.
    For Each summariseColumn As ExecutiveReportColumn In sourceColumnCollection.OrderBy(Function(sc) sc.Sequence)
      Dim column As ExecutiveReportColumn = CType(summariseColumn.Clone(), ExecutiveReportColumn)
      column.ParentReport = destinationReport
      destinationReport.Columns.Add(column)
    Next
  End Sub

#End Region ' ExecutiveSummarise to Workflow

  ''' <summary>
  ''' Determines the column formatting based on whether it returns as a date, a numeric or not at all.
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function GetColumnFormatting() As String
    ' The date check comes before the number check. A column that reports neither returns Nothing,
    ' meaning it has no format string.
    If Me.ReturnsAsDate Then
      Return CType(Me, IFunctionOutputFormat).GetDateTimeFormatting()
    ElseIf Me.ReturnsAsNumber Then
      Return CType(Me, IFunctionOutputFormat).GetNumberFormatting()
    Else
      Return Nothing
    End If
  End Function


#End Region ' LoadBuilder Methods

#Region "SaveBuilder Methods"

  Protected Overrides ReadOnly Property DatabaseTableName As String
    Get
      Return REPORT_COLUMN_DATABASE_TABLE
    End Get
  End Property

  Public Sub EnsureColumnFiltersAreLateLoaded(Optional sqlConn As SqlConnection = Nothing, Optional sqlTrans As SqlTransaction = Nothing)
    ' Loads the filter collection into m_ColumnFilters. When a connection and transaction are
    ' supplied, they are passed to the load so it can run inside the caller's transaction; the
    ' token argument of the lambda is not used.
    LateLoadHelper.EnsureCollectionIsLateLoaded(Me, Function(conn, trans, token) ExecutiveReportColumnFilter.Load(Me, conn, trans), m_ColumnFilters, ColumnFiltersDescriptor, OnSiteBusinessEntityBase.Connectivity.GetConnection, sqlConn, sqlTrans)
  End Sub
  Public Sub EnsureColumnFormattersAreLateLoaded(Optional sqlConn As SqlConnection = Nothing, Optional sqlTrans As SqlTransaction = Nothing)
    ' Same late-loading pattern as filters, filling m_ColumnFormatters.
    LateLoadHelper.EnsureCollectionIsLateLoaded(Me, Function(conn, trans, token) ExecutiveReportColumnFormatter.Load(Me, conn, trans), m_ColumnFormatters, ColumnFormattersDescriptor, OnSiteBusinessEntityBase.Connectivity.GetConnection, sqlConn, sqlTrans)
  End Sub

  ''' <summary>
  ''' First check to see whether the provided column is used by any workflow charts.  Remembering
  ''' they are secondary columns and context columns.
  ''' </summary>
  ''' <param name="sqlConn"></param>
  ''' <param name="sqlTrans"></param>
  Public Function IsUsed(Optional sqlConn As SqlConnection = Nothing, Optional sqlTrans As SqlTransaction = Nothing) As Boolean
    ' With no connection supplied, this opens one, calls itself with it and returns from inside
    ' the Using block, so the connection is disposed afterwards. Any sqlTrans passed without a
    ' connection is not used on that path.
    If (sqlConn Is Nothing) Then
      Using sqlConnection = OnSiteBusinessEntityBase.Connectivity.GetSqlConnection
        sqlConnection.Open()
        Return Me.IsUsed(sqlConnection)
      End Using
    End If
    ' The column counts as used if its ID appears in either the context-column or the
    ' secondary-column field of the Chart table. The first match returns True.
    Dim fieldValues As IEnumerable(Of ValueTuple(Of String, Object)) = {
      (Chart_WorkflowReportContextColumnIDColumn.DatabaseColumnName, Me.ReportColumnID),
      (Chart_WorkflowReportSecondaryColumnID.DatabaseColumnName, Me.ReportColumnID)}
    For Each t In fieldValues
      If OnSiteBusinessEntityBase.DoesValueOccurInTable("Chart", t.Item1, t.Item2, sqlConn, sqlTrans, "oscdash") Then Return True
    Next
    Return False
  End Function

  Public Shared Function GetLoadBuilder(reportDict As IDictionary(Of Guid, ExecutiveWorkflowReport),
                                        functionDict As IDictionary(Of Object, [Function]),
                                        serviceDict As IDictionary(Of Guid, Service)) As SqlLoadBuilderWithContext(Of ExecutiveReportColumn)
    ' A single load builder produces both custom and system columns from the same table.
    Dim lb As FenvoRix.Foundation.SqlLoadBuilderWithContext(Of ExecutiveReportColumn) = GetLoadBuilder3G(Of ExecutiveReportColumn)()

    ' Custom columns are collected by ID while rows load, so the nested service-reference loader
    ' below can attach each reference row to its parent column.
    Dim customServiceReferences = New ConcurrentDictionary(Of Guid, IServiceFunction)

    lb.DatabaseTable = REPORT_COLUMN_DATABASE_TABLE
    ' The concrete type is chosen from the nullable system-column domain value. A NULL domain
    ' gives an ExecutiveReportColumnCustom; any value gives an ExecutiveReportColumnSystem for
    ' that domain.
    Dim customReportColumnFactory As New LoadBuilderColumnEntityFactory(Of DataKey(Of Guid), Integer?, ExecutiveReportColumn)(
      Function(valueFromDatabase) If(valueFromDatabase Is Nothing, New ExecutiveReportColumnCustom, New ExecutiveReportColumnSystem(CType(valueFromDatabase.Value, ExecutiveReportColumnSystem.SystemColumnDomainEnum))),
      ExecutiveReportColumnSystem.SystemColumnDomainDescriptor, False)
    ' Puts the loaded ID into the data key, which the ReportColumnID getter later reads instead of
    ' generating a new Guid.
    customReportColumnFactory.AddDataKeyElement(Of Guid)(ReportColumnIDDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element1 = valueFromDatabase)
    lb.SetEntityFactory(customReportColumnFactory)

    ' Fields are written directly, so loading skips the Created-state check, validation and change
    ' events. The dictionary indexer throws if the row's report is not in reportDict; the same
    ' applies to functionDict further down.
    lb.AddColumn(Of Guid, ExecutiveReportColumn)(ParentReportDescriptor, Sub(c, ValueFromDatabase) c.m_ParentReport = reportDict(ValueFromDatabase))
    lb.AddColumn(Of String, ExecutiveReportColumn)(TitleDescriptor, Sub(c, ValueFromDatabase) c.m_Title = ValueFromDatabase)
    lb.AddColumn(Of Integer, ExecutiveReportColumn)(SequenceDescriptor, Sub(c, ValueFromDatabase) c.m_Sequence = ValueFromDatabase)
    ' A NULL stored sort becomes None (0). This pairs with the save builder, which writes None as
    ' NULL.
    lb.AddColumn(Of Integer?, ExecutiveReportColumn)(DefaultSortDescriptor, Sub(c, ValueFromDatabase) c.m_DefaultSort = ValueFromDatabase.GetValueOrDefault)
    lb.AddColumn(Of Boolean, ExecutiveReportColumn)(ShowAverageDescriptor, Sub(c, ValueFromDatabase) c.m_ShowAverage = ValueFromDatabase)
    lb.AddColumn(Of Boolean, ExecutiveReportColumn)(ShowMedianDescriptor, Sub(c, ValueFromDatabase) c.m_ShowMedian = ValueFromDatabase)
    lb.AddColumn(Of Boolean, ExecutiveReportColumn)(ShowStandardDeviationDescriptor, Sub(c, ValueFromDatabase) c.m_ShowStandardDeviation = ValueFromDatabase)
    lb.AddColumn(Of Boolean, ExecutiveReportColumn)(ShowSubTotalDescriptor, Sub(c, ValueFromDatabase) c.m_ShowSubTotal = ValueFromDatabase)
    lb.AddColumn(Of Integer, ExecutiveReportColumn)(DefaultWidthDescriptor, Sub(c, ValueFromDatabase) c.m_DefaultWidth = ValueFromDatabase)
    lb.AddColumn(Of Integer, ExecutiveReportColumnCustom)(DateTimeFormatDescriptor, Sub(c, ValueFromDatabase) c.DateTimeFormat = ValueFromDatabase)
    lb.AddColumn(Of Integer, ExecutiveReportColumnSystem)(ExecutiveReportColumnSystem.SystemColumnCodeDescriptor, Sub(c, ValueFromDatabase) c.SystemColumnCode = ValueFromDatabase)
    ' An empty or whitespace-only state string leaves m_DateRangePickerState unset instead of
    ' being deserialised.
    lb.AddColumn(Of String, ExecutiveReportColumnSystem)(ExecutiveReportColumnSystem.DateRangePickerStateDescriptor, Sub(c, valueFromDatabase)
                                                                                                                       If Not String.IsNullOrWhiteSpace(valueFromDatabase) Then
                                                                                                                         c.m_DateRangePickerState = DateRangePickerState.Deserialise(valueFromDatabase)
                                                                                                                       End If
                                                                                                                     End Sub)
    lb.AddColumn(Of Object, ExecutiveReportColumnCustom)(ExecutiveReportColumnCustom.FunctionDescriptor, Sub(c, ValueFromDatabase) c.Function = functionDict(ValueFromDatabase))
    ' The ID column is mapped a second time, only to record each custom column in
    ' customServiceReferences. TryAdd keeps the first column if an ID repeats.
    lb.AddColumn(Of Guid, ExecutiveReportColumnCustom)(ReportColumnIDDescriptor, Sub(c As ExecutiveReportColumnCustom, valueFromDatabase As Guid) customServiceReferences.TryAdd(valueFromDatabase, c))

    ' IFunctionOutputFormat
    lb.AddColumn(Of Integer, ExecutiveReportColumnCustom)(NumberOutputFormatDescriptor, Sub(c, valueFromDatabase) c.NumberOutputFormat = CType(valueFromDatabase, IFunctionOutputFormat.NumberOutputFormatEnum))
    ' A NULL precision is loaded as 0, matching the non-nullable backing field.
    lb.AddColumn(Of Integer?, ExecutiveReportColumn)(NumberPrecisionDescriptor, Sub(c, valueFromDatabase) c.m_NumberPrecision = If(valueFromDatabase.HasValue, valueFromDatabase.Value, 0))

    ' Alignment
    lb.AddColumn(Of Integer, ExecutiveReportColumn)(CellAlignmentDescriptor, Sub(c, valueFromDatabase) c.m_CellAlignment = CType(valueFromDatabase, CellAlignmentEnum))

    lb.AddColumn(Of String, ExecutiveReportColumnCustom)(ExecutiveReportColumnCustom.MessageSubjectDescriptor, Sub(c, valueFromDatabase) c.m_MessageSubject = valueFromDatabase)

    ' The nested loader reads service-reference rows and appends each one to the service
    ' references of the custom column whose ID matches the row's parent-object column. The indexer
    ' throws if that parent column was not captured earlier in this load.
    lb.AddLoadBuilder(FunctionServiceReference.GetLoadBuilder(customServiceReferences, serviceDict, "ReportWorkflowColumnService", ExecutiveReportColumnCustom.ServiceReferenceTablePrimaryKeyColumnDescriptor, ExecutiveReportColumnCustom.ServicesDescriptor, ExecutiveReportColumnCustom.ServiceReferenceDatabaseTableParentObjectIdDescriptor)).AddColumn(Of Guid, FunctionServiceReference)(ExecutiveReportColumnCustom.ServiceReferenceDatabaseTableParentObjectIdDescriptor, Sub(fs, ValueFromDatabase) customServiceReferences(ValueFromDatabase).ServiceReferenceCollection.AddFromDataBase(fs))

    Return lb.GetSelf
  End Function

  Protected Overrides Function GetSaveBuilder() As SqlBuilder
    Dim sb = MyBase.GetSaveBuilder()

    ' ParentReport must be set before saving, because its ReportID is read directly here.
    sb.AddColumn(ParentReportDescriptor, ParentReport.ReportID)
    sb.AddColumn(ReportColumnIDDescriptor, ReportColumnID).IsPrimaryKeyColumn = True

    sb.AddColumn(TitleDescriptor, Title)
    sb.AddColumn(SequenceDescriptor, Sequence)
    ' None (0) is written as Integer.MinValue with SaveIntegerMinValueAsNull, so the database
    ' holds NULL. For example, None saves as NULL, and the loader maps NULL back to None.
    sb.AddColumn(DefaultSortDescriptor, If(CType(DefaultSort, Integer) = 0, Integer.MinValue, DefaultSort)).SaveIntegerMinValueAsNull = True
    sb.AddColumn(ShowAverageDescriptor, ShowAverage)
    sb.AddColumn(ShowMedianDescriptor, ShowMedian)
    sb.AddColumn(ShowStandardDeviationDescriptor, ShowStandardDeviation)
    sb.AddColumn(ShowSubTotalDescriptor, ShowSubTotal)
    sb.AddColumn(DateTimeFormatDescriptor, DateTimeFormat)
    sb.AddColumn(DefaultWidthDescriptor, DefaultWidth)

    sb.AddColumn(NumberOutputFormatDescriptor, NumberOutputFormat)
    ' NumberPrecision never yields Nothing, so a number is always written, 0 when precision is
    ' unset.
    sb.AddColumn(NumberPrecisionDescriptor, Me.NumberPrecision)

    ' Alignment
    sb.AddColumn(CellAlignmentDescriptor, CellAlignment)

    Return sb
  End Function

  ''' <summary>
  ''' Before the column row is deleted, both child collections are loaded on the same connection and
  ''' transaction, marked removed and saved, so their rows go first. The returned count adds the
  ''' child deletions to the base deletion.
  ''' </summary>
  Protected Overrides Function SaveDeleted(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
    Dim savedCount As Integer = 0
    EnsureColumnFiltersAreLateLoaded(sqlConn, sqlTrans)
    Me.ColumnFilters.RemoveAll()
    savedCount += OnSiteBusinessEntityBaseWithSavePattern.Save(Me.ColumnFilters, sqlConn, sqlTrans)
    EnsureColumnFormattersAreLateLoaded(sqlConn, sqlTrans)
    Me.ColumnFormatters.RemoveAll()
    savedCount += OnSiteBusinessEntityBaseWithSavePattern.Save(Me.ColumnFormatters, sqlConn, sqlTrans)
    Return savedCount + MyBase.SaveDeleted(sqlConn, sqlTrans)
  End Function


  ''' <summary>
  ''' Only collections that have already been loaded are saved, which avoids a database load just to
  ''' save nothing.
  ''' </summary>
  Protected Overrides Function SaveDependencies(sqlConn As SqlConnection, Optional transaction As SqlTransaction = Nothing) As Integer
    Dim savedCount As Integer = 0
    If (m_ColumnFilters IsNot Nothing) Then savedCount += OnSiteBusinessEntityBaseWithSavePattern.Save(Me.ColumnFilters, sqlConn, transaction)
    If (m_ColumnFormatters IsNot Nothing) Then savedCount += OnSiteBusinessEntityBaseWithSavePattern.Save(Me.ColumnFormatters, sqlConn, transaction)

    Return savedCount
  End Function

  ''' <summary>
  ''' Child collections are cancelled before the base entity, while EndSaveEntityInternal ends the
  ''' base entity before its children.
  ''' </summary>
  Protected Overrides Sub CancelSaveEntityInternal()
    If (m_ColumnFilters IsNot Nothing) Then Me.ColumnFilters.CancelSaveEntities()
    If (m_ColumnFormatters IsNot Nothing) Then Me.ColumnFormatters.CancelSaveEntities()

    MyBase.CancelSaveEntityInternal()
  End Sub

  ''' <summary>
  ''' Ends the column's own save before telling any loaded child collections that their save has
  ''' finished.
  ''' </summary>
  Protected Overrides Sub EndSaveEntityInternal()
    MyBase.EndSaveEntityInternal()
    If (m_ColumnFilters IsNot Nothing) Then Me.ColumnFilters.EndSaveEntities()
    If (m_ColumnFormatters IsNot Nothing) Then Me.ColumnFormatters.EndSaveEntities()
  End Sub
  ''' <summary>
  ''' Completes loading of the column itself, then of any child collections that were loaded with
  ''' it.
  ''' </summary>
  Protected Overrides Sub EndLoadEntityInternal()
    MyBase.EndLoadEntityInternal()

    If (m_ColumnFilters IsNot Nothing) Then Me.ColumnFilters.EndLoadEntities()
    If (m_ColumnFormatters IsNot Nothing) Then Me.ColumnFormatters.EndLoadEntities()
  End Sub
#End Region ' SaveBuilder Methods

  ''' <summary>
  ''' Re-runs the precision range check and the title checks on top of base validation, so errors
  ''' appear even if the setters were never called, for example after loading.
  ''' </summary>
  Public Overrides Sub Validate()
    MyBase.Validate()
    ValidateIntegerProperty(NumberPrecisionDescriptor, Me.NumberPrecision)
    ValidateTitleProperty()
  End Sub

  ''' <summary>
  ''' Runs the descriptor's string checks first, then the uniqueness rule.
  ''' </summary>
  Private Sub ValidateTitleProperty()
    ValidateStringProperty(TitleDescriptor, Title)

    ' Must be unique in the parent schedule
    If Not HasError(TitleDescriptor) Then SetError(TitleDescriptor, If(ParentReport IsNot Nothing AndAlso ParentReport.Columns.Any(Function(c As ExecutiveReportColumn) (c.Title = Title And Not c Is Me)), "Title must be unique.", Nothing))
  End Sub

  ''' <summary>
  ''' Any failure in the base rules, or being offline, denies every request.
  ''' </summary>
  Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean
    If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then Return False
    ' if we are offline, then we should not show on the screen certain fields.
    If Connectivity.IsOffline Then Return False

    ' Show requests hide fields that do not fit the return type. DateTimeFormat needs DateTime
    ' once any Nullable wrapper is removed, so a Nullable(Of DateTime) return type still shows it.
    ' The statistic flags and NumberOutputFormat need a numeric return.
    If permissionAssister.PermissionRequest = PermissionRequestEnum.Show Then
      If String.Equals(permissionAssister.Name, ShowSubTotalDescriptor.Name) Or String.Equals(permissionAssister.Name, ShowStandardDeviationDescriptor.Name) Or String.Equals(permissionAssister.Name, ShowMedianDescriptor.Name) Or String.Equals(permissionAssister.Name, ShowAverageDescriptor.Name) Then
        If Not Me.ReturnsAsNumber Then Return False
      ElseIf String.Equals(permissionAssister.Name, DateTimeFormatDescriptor.Name) Then
        ' Must be a date time format function output for IsBusinessRuleCompliant
        If Not If(Nullable.GetUnderlyingType(Me.GetReturnType), Me.GetReturnType) Is GetType(DateTime) Then Return False
      ElseIf String.Equals(permissionAssister.Name, NumberOutputFormatDescriptor.Name) Then
        If Not Me.ReturnsAsNumber() Then Return False
      ElseIf String.Equals(permissionAssister.Name, NumberOutputFormatDescriptor.Name) Then
        If Not Me.ReturnsAsNumber() Then Return False
      End If
    End If
    ' Every other property, and every request other than Show, is allowed once the checks above
    ' have passed.
    Return True
  End Function


End Class ' Class ExecutiveReportColumn
