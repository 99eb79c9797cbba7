' Stores one formatting rule for a report column and persists it in its own table. A rule holds
' font and cell colours, a text value, two decimal bounds with a comparison condition, a type, an
' expected boolean value, an outcome-reversal flag and a serialised date-range picker state. Each
' stored property has a shared descriptor that names its column, and the load builder, the save
' builder and the Load filter all use these descriptors. Setters raise change notifications
' through the base class, mostly only on a real change. The ID is created lazily and kept, so
' loading, copying and saving all see the same primary key.
Imports System.ComponentModel
Imports System.Drawing
Imports FenvoRix.Foundation

Public Class ExecutiveReportColumnFormatter
  Inherits OnSiteBusinessEntityBaseWithSavePattern


  '-----------------------------------------------------------------------------------------------------------------
  ' Standard constructors for a new object.
  '-----------------------------------------------------------------------------------------------------------------
  Public Sub New(owningColumn As ExecutiveReportColumn)
    ' Chains to the private constructor first, then records the owner, which has no public setter
    ' and cannot be changed afterwards from outside the class.
    Me.New
    m_OwningColumn = owningColumn
  End Sub

  ''' <summary>
  ''' Used by the load builder's entity factory and by CopyColumnFormatters. An instance made this
  ''' way has no owner until m_OwningColumn is assigned, and GetSaveBuilder needs an owner.
  ''' </summary>
  Private Sub New()
    ' no code - required for interior table saving code
  End Sub

#Region "Keys (Artificial and Natural) and Public Identifier"
  ''' <summary>
  ''' Shared by DatabaseTableName and GetLoadBuilder so reads and writes target the same table,
  ''' whose name differs from the class name.
  ''' </summary>
  Public Const EXECUTIVE_REPORT_COLUMN_FORMATTER_DATABASE_TABLE As String = "ReportWorkflowColumnFormatter"

  ''' <summary>
  ''' Builds a one-element Guid key from the ID property, so reading it here fixes the lazily
  ''' created Guid if nothing has read it yet.
  ''' </summary>
  Protected Overrides Function GetNewDataKey() As DataKey
    Dim newKey As New DataKey(Of Guid)
    newKey.Element1 = newKey.GetNewElement(Of Guid)(ExecutiveReportColumnFormatterIDDescriptor, ExecutiveReportColumnFormatterID)
    Return newKey
  End Function

  ''' <summary>
  ''' The lambda identifies the property, so one descriptor serves the load mapping, the save
  ''' mapping and the Load where clause.
  ''' </summary>
  Public Shared ReadOnly ExecutiveReportColumnFormatterIDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExecutiveReportColumnFormatter, Guid)(Function(cf) cf.ExecutiveReportColumnFormatterID)
  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
  Public ReadOnly Property ExecutiveReportColumnFormatterID() As Guid
    Get
      ' On first read, takes the Guid from the data key when one has been set (for example by the
      ' load mapping), otherwise generates a new one. The result is cached, so every later read
      ' and the saved primary key agree.
      If Not m_ExecutiveReportColumnFormatterID.HasValue Then
        ' Use the data key if set. Used for special cases when clone/copying a ReportComponent.
        m_ExecutiveReportColumnFormatterID = If(IsDataKeyInitialised, GetDataKey(Of Guid).Element1.Value, Guid.NewGuid)
      End If
      Return m_ExecutiveReportColumnFormatterID.Value
    End Get
  End Property
  ''' <summary>
  ''' Nullable so that "not yet assigned" is distinct from Guid.Empty.
  ''' </summary>
  Private m_ExecutiveReportColumnFormatterID As Guid?

#End Region


#Region "Properties"

  ''' <summary>
  ''' The database column ExecutiveReportColumnID holds the owner's ReportColumnID Guid, not the
  ''' object itself.
  ''' </summary>
  Public Shared ReadOnly OwningColumnDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExecutiveReportColumnFormatter, ExecutiveReportColumn)(Function(cf) cf.OwningColumn)
  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="ExecutiveReportColumnID")>
  Public ReadOnly Property OwningColumn() As ExecutiveReportColumn
    Get
      Return m_OwningColumn
    End Get
  End Property
  Private m_OwningColumn As ExecutiveReportColumn

  Public Shared ReadOnly SequenceDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExecutiveReportColumnFormatter, Integer)(Function(cf) cf.Sequence)
  <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
  Public Property Sequence() As Integer
    Get
      Return m_Sequence
    End Get
    Set(ByVal value As Integer)
      ' Unchanged values raise no notification; Object.Equals boxes both integers and compares by
      ' value.
      If Not Object.Equals(value, m_Sequence) Then
        m_Sequence = value
        OnPropertyChanged(SequenceDescriptor)
      End If
    End Set
  End Property
  Private m_Sequence As Integer

  Public Shared ReadOnly FontColourDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExecutiveReportColumnFormatter, Color)(Function(cf) cf.FontColour)
  ''' <summary>
  ''' Stored as a nullable ARGB integer; a database null loads as Nothing, which is Color.Empty.
  ''' </summary>
  <BusinessEntityPropertyDescriptor(SqlDbType.Int, IsNullable:=True)>
  Public Property FontColour() As Color
    Get
      Return m_FontColour
    End Get
    Set(ByVal value As Color)
      ' Color equality also compares names, so assigning Color.Red to a colour loaded through
      ' FromArgb with the same ARGB still counts as a change.
      If Not Object.Equals(value, m_FontColour) Then
        m_FontColour = value
        OnPropertyChanged(FontColourDescriptor)
      End If
    End Set
  End Property
  Private m_FontColour As Color

  Public Shared ReadOnly CellColourDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExecutiveReportColumnFormatter, Color)(Function(cf) cf.CellColour)
  <BusinessEntityPropertyDescriptor(SqlDbType.Int, IsNullable:=True)>
  Public Property CellColour() As Color
    Get
      Return m_CellColour
    End Get
    Set(ByVal value As Color)
      If Not Object.Equals(value, m_CellColour) Then
        m_CellColour = value
        OnPropertyChanged(CellColourDescriptor)
      End If
    End Set
  End Property
  Private m_CellColour As Color

  Public Shared ReadOnly StringValueDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExecutiveReportColumnFormatter, String)(Function(cf) cf.StringValue)
  ''' <summary>
  ''' The 200-character limit is declared for the column only; the setter does not enforce it.
  ''' </summary>
  <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, IsNullable:=True, MaxLength:=200)>
  Public Property StringValue() As String
    Get
      Return m_StringValue
    End Get
    Set(ByVal value As String)
      ' Non-empty values are trimmed before the comparison, so " Total " and "Total" count as
      ' equal. Whitespace-only input becomes an empty string, while null stays null, and the two
      ' count as different values.
      If Not String.IsNullOrEmpty(value) Then value = value.Trim
      If String.Equals(value, m_StringValue) = False Then
        m_StringValue = value
        OnPropertyChanged(StringValueDescriptor)
      End If
    End Set
  End Property
  Private m_StringValue As String

  ''' <summary>
  ''' Private, and reached only through GetDateRangePickerState, StoreDateRangePickerState, the load
  ''' mapping and the copy code; its column is named DateRangePickerState.
  ''' </summary>
  Public Shared ReadOnly DateRangePickerStateDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExecutiveReportColumnFormatter, String)(Function(cf) cf.DateRangePickerStateXml)
  <BusinessEntityPropertyDescriptor(SqlDbType.Xml, IsNullable:=True, DatabaseColumnName:="DateRangePickerState")>
  Private Property DateRangePickerStateXml() As String
    Get
      Return m_DateRangePickerStateXml
    End Get
    Set(ByVal value As String)
      ' No trimming here, unlike StringValue, so the serialised XML is stored exactly as given.
      If String.Equals(value, m_DateRangePickerStateXml) = False Then
        m_DateRangePickerStateXml = value
        OnPropertyChanged(DateRangePickerStateDescriptor)
      End If
    End Set
  End Property
  Private m_DateRangePickerStateXml As String

  Public Shared ReadOnly DecimalValue1Descriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExecutiveReportColumnFormatter, Decimal?)(Function(cf) cf.DecimalValue1)
  ''' <summary>
  ''' Precision 18 and scale 4 allow four decimal places in the database.
  ''' </summary>
  <BusinessEntityPropertyDescriptor(SqlDbType.Decimal, IsNullable:=True, Precision:=18, Scale:=4)>
  Public Property DecimalValue1() As Decimal?
    Get
      Return m_DecimalValue1
    End Get
    Set(ByVal value As Decimal?)
      ' Nothing and 0 are different values here, so changing from one to the other raises a
      ' notification.
      If Not Object.Equals(value, m_DecimalValue1) Then
        m_DecimalValue1 = value
        OnPropertyChanged(DecimalValue1Descriptor)
      End If
    End Set
  End Property
  Private m_DecimalValue1 As Decimal?

  Public Shared ReadOnly DecimalValue2Descriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExecutiveReportColumnFormatter, Decimal?)(Function(cf) cf.DecimalValue2)
  <BusinessEntityPropertyDescriptor(SqlDbType.Decimal, IsNullable:=True, Precision:=18, Scale:=4)>
  Public Property DecimalValue2() As Decimal?
    Get
      Return m_DecimalValue2
    End Get
    Set(ByVal value As Decimal?)
      If Not Object.Equals(value, m_DecimalValue2) Then
        m_DecimalValue2 = value
        OnPropertyChanged(DecimalValue2Descriptor)
      End If
    End Set
  End Property
  Private m_DecimalValue2 As Decimal?

  ''' <summary>
  ''' A null condition loads from a database null and is distinct from NotSet, which is stored as 0.
  ''' </summary>
  Public Shared ReadOnly DecimalConditionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExecutiveReportColumnFormatter, DecimalCalculationCondition?)(Function(cf) cf.DecimalCondition)
  <BusinessEntityPropertyDescriptor(SqlDbType.Int, IsNullable:=True)>
  Public Property DecimalCondition() As DecimalCalculationCondition?
    Get
      Return m_DecimalCondition
    End Get
    Set(ByVal value As DecimalCalculationCondition?)
      If Not Object.Equals(value, m_DecimalCondition) Then
        m_DecimalCondition = value
        OnPropertyChanged(DecimalConditionDescriptor)
      End If
    End Set
  End Property
  Private m_DecimalCondition As DecimalCalculationCondition?

  ''' <summary>
  ''' Uses the filter class's type enum, so formatters and filters share one set of type values in
  ''' their int columns.
  ''' </summary>
  Public Shared ReadOnly ColumnFormatterTypeDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExecutiveReportColumnFormatter, ExecutiveReportColumnFilter.ColumnFilterTypeEnum)(Function(cf) cf.ColumnFormatterType)
  <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
  Public Property ColumnFormatterType() As ExecutiveReportColumnFilter.ColumnFilterTypeEnum
    Get
      Return m_ColumnFormatterType
    End Get
    Set(ByVal value As ExecutiveReportColumnFilter.ColumnFilterTypeEnum)
      If Not Object.Equals(m_ColumnFormatterType, value) Then
        m_ColumnFormatterType = value
        OnPropertyChanged(ColumnFormatterTypeDescriptor)
      End If
    End Set
  End Property
  Private m_ColumnFormatterType As ExecutiveReportColumnFilter.ColumnFilterTypeEnum

  Public Shared ReadOnly ReverseOutcomeDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExecutiveReportColumnFormatter, Boolean)(Function(cf) cf.ReverseOutcome)
  <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
  Public Property ReverseOutcome() As Boolean
    Get
      Return m_ReverseOutcome
    End Get
    Set(ByVal value As Boolean)
      If Not Object.Equals(value, m_ReverseOutcome) Then
        m_ReverseOutcome = value
        OnPropertyChanged(ReverseOutcomeDescriptor)
      End If
    End Set
  End Property
  Private m_ReverseOutcome As Boolean

  ''' <summary>
  ''' The enum name is used exactly as declared in BooleanColumnFormatterFilter.
  ''' </summary>
  Public Shared ReadOnly ExpectedBooleanValueDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExecutiveReportColumnFormatter, BooleanColumnFormatterFilter.ExepectedBooleanValueEnum)(Function(cf) cf.ExpectedBooleanValue)
  <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
  Public Property ExpectedBooleanValue() As BooleanColumnFormatterFilter.ExepectedBooleanValueEnum
    Get
      Return m_ExpectedBooleanValue
    End Get
    Set(ByVal value As BooleanColumnFormatterFilter.ExepectedBooleanValueEnum)
      ' Unlike the other setters there is no equality check, so every assignment raises a
      ' notification, including during load and copy.
      m_ExpectedBooleanValue = value
      OnPropertyChanged(ExpectedBooleanValueDescriptor)
    End Set
  End Property
  Private m_ExpectedBooleanValue As BooleanColumnFormatterFilter.ExepectedBooleanValueEnum

#End Region


#Region "Business Methods: Copy Column Filters"

  ''' <summary>
  ''' Creates a new formatter in the destination column for each source formatter. No ID or data key
  ''' is copied, so each copy gets a fresh Guid on first read and saves as a new row.
  ''' </summary>
  Public Shared Sub CopyColumnFormatters(sourceColumnFormatterCollection As BusinessEntityCollection(Of ExecutiveReportColumnFormatter), destinationColumn As ExecutiveReportColumn)
    ' Check params
    If sourceColumnFormatterCollection Is Nothing Then Throw New ArgumentNullException(NameOf(sourceColumnFormatterCollection))
    If destinationColumn Is Nothing Then Throw New ArgumentNullException(NameOf(destinationColumn))
    ' Refuses a destination that already has formatters, so after the copy the collection holds
    ' only the copies.
    If destinationColumn.ColumnFormatters.IsNullOrEmpty = False Then Throw New ArgumentException("The destination filter collection is not empty.", NameOf(destinationColumn))

    ' Copy the column filters
    For Each sourceFormatter In (From scf In sourceColumnFormatterCollection Order By scf.Sequence)
      ' The initialiser runs the private constructor and then each setter in listed order, raising
      ' notifications on the new object. Because this code is inside the class, it can set the
      ' private XML property and the owner field.
      Dim newFormatter As New ExecutiveReportColumnFormatter With
            {
                .Sequence = sourceFormatter.Sequence,
                .CellColour = sourceFormatter.CellColour,
                .FontColour = sourceFormatter.FontColour,
                .StringValue = sourceFormatter.StringValue,
                .DateRangePickerStateXml = sourceFormatter.DateRangePickerStateXml,
                .DecimalValue1 = sourceFormatter.DecimalValue1,
                .DecimalValue2 = sourceFormatter.DecimalValue2,
                .DecimalCondition = sourceFormatter.DecimalCondition,
                .ExpectedBooleanValue = sourceFormatter.ExpectedBooleanValue,
                .ReverseOutcome = sourceFormatter.ReverseOutcome,
                .m_OwningColumn = destinationColumn,
                .ColumnFormatterType = sourceFormatter.ColumnFormatterType
            }
      destinationColumn.ColumnFormatters.Add(newFormatter)
    Next
  End Sub

#End Region


#Region "Enums"

  ''' <summary>
  ''' Values are saved as integers in the DecimalCondition column and cast back on load, so existing
  ''' numbers must keep their meaning.
  ''' </summary>
  Public Enum DecimalCalculationCondition

    NotSet = 0

    Between = 1

    NotBetween = 2

    GreaterThan = 3

    LessThan = 4

    GreaterThanOrEqualTo = 5

    LessThanOrEqualTo = 6

    EqualTo = 7

    NotEqualTo = 8

    AboveAverage = 9

    BelowAverage = 10

    AboveMedian = 11

    BelowMedian = 12

    ''' <summary>
    ''' Description attributes supply display text for members whose names read poorly as labels.
    ''' </summary>
    <Description("Units above Std. Dev.")>
    UnitsAboveStandardDeviation = 13

    <Description("Units below Std. Dev.")>
    UnitsBelowStandardDeviation = 14

    Duplicate = 15

    Unique = 16

    HeatMap = 17

    <Description("Heat Map - Pivot on Avg")>
    HeatMapPivotOnAverage = 18


  End Enum

#End Region


#Region "Business Methods"

  ''' <summary>
  ''' Null, empty or whitespace XML yields a new default state instead of a deserialisation attempt.
  ''' </summary>
  Public Function GetDateRangePickerState() As DateRangePickerState
    If Not String.IsNullOrWhiteSpace(DateRangePickerStateXml) Then
      Return DateRangePickerState.Deserialise(DateRangePickerStateXml)
    Else
      Return New DateRangePickerState
    End If
  End Function

  ''' <summary>
  ''' Goes through the private setter, so a notification is raised only when the serialised text
  ''' differs from what is held.
  ''' </summary>
  Public Sub StoreDateRangePickerState(dateRangePickerState As DateRangePickerState)
    DateRangePickerStateXml = DateRangePickerState.Serialise(dateRangePickerState)
  End Sub

#End Region


#Region "Database Operations"

  Protected Overrides ReadOnly Property DatabaseTableName As String
    Get
      Return ExecutiveReportColumnFormatter.EXECUTIVE_REPORT_COLUMN_FORMATTER_DATABASE_TABLE
    End Get
  End Property

  ''' <summary>
  ''' Registers a factory using the private constructor and maps the ID column into data-key
  ''' Element1, which the ID getter later reads. Every other column then gets a mapping, and the
  ''' caller adds the where clause, as Load does.
  ''' </summary>
  Public Shared Function GetLoadBuilder(reportColumn As ExecutiveReportColumn) As SqlLoadBuilderWithContext(Of ExecutiveReportColumnFormatter)

    Dim builder As SqlLoadBuilderWithContext(Of ExecutiveReportColumnFormatter) = OnSiteBusinessEntityBaseWithSavePattern.GetLoadBuilder3G(Of ExecutiveReportColumnFormatter)()
    builder.DatabaseTable = ExecutiveReportColumnFormatter.EXECUTIVE_REPORT_COLUMN_FORMATTER_DATABASE_TABLE
    builder.GetAndSetEntityFactory(Of Guid)(Function() New ExecutiveReportColumnFormatter, False).AddDataKeyElement(Of Guid)(ExecutiveReportColumnFormatter.ExecutiveReportColumnFormatterIDDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element1 = valueFromDatabase)

    ' Most columns load through public setters, which raise notifications. ColumnFormatterType and
    ' ReverseOutcome are written to their fields directly, which raises none.
    builder.AddColumn(Of String, ExecutiveReportColumnFormatter)(ExecutiveReportColumnFormatter.DateRangePickerStateDescriptor,
                                                                 Sub(cf, valueFromDatabase) cf.DateRangePickerStateXml = valueFromDatabase)
    builder.AddColumn(Of Integer, ExecutiveReportColumnFormatter)(ExecutiveReportColumnFormatter.SequenceDescriptor,
                                                                  Sub(cf, valueFromDatabase) cf.Sequence = valueFromDatabase)

    ' A stored -65536 (hex FFFF0000) becomes FromArgb alpha 255, red 255, green 0, blue 0. A
    ' database null becomes Nothing, which is Color.Empty.
    builder.AddColumn(Of Integer?, ExecutiveReportColumnFormatter)(ExecutiveReportColumnFormatter.CellColourDescriptor,
                                               Sub(cf, valueFromDatabase) If valueFromDatabase.HasValue Then cf.CellColour = Color.FromArgb(valueFromDatabase.Value) Else cf.CellColour = Nothing)
    builder.AddColumn(Of Integer?, ExecutiveReportColumnFormatter)(ExecutiveReportColumnFormatter.FontColourDescriptor,
                                               Sub(cf, valueFromDatabase) If valueFromDatabase.HasValue Then cf.FontColour = Color.FromArgb(valueFromDatabase.Value) Else cf.FontColour = Nothing)

    builder.AddColumn(Of String, ExecutiveReportColumnFormatter)(ExecutiveReportColumnFormatter.StringValueDescriptor,
                                               Sub(cf, valueFromDatabase) cf.StringValue = valueFromDatabase)
    builder.AddColumn(Of Decimal?, ExecutiveReportColumnFormatter)(ExecutiveReportColumnFormatter.DecimalValue1Descriptor,
                                               Sub(cf, valueFromDatabase) cf.DecimalValue1 = valueFromDatabase)
    builder.AddColumn(Of Decimal?, ExecutiveReportColumnFormatter)(ExecutiveReportColumnFormatter.DecimalValue2Descriptor,
                                               Sub(cf, valueFromDatabase) cf.DecimalValue2 = valueFromDatabase)

    ' The stored Guid is ignored: every loaded formatter gets the reportColumn passed to
    ' GetLoadBuilder as its owner.
    builder.AddColumn(Of Guid, ExecutiveReportColumnFormatter)(ExecutiveReportColumnFormatter.OwningColumnDescriptor,
                                               Sub(cf, valueFromDatabase) cf.m_OwningColumn = reportColumn)
    ' The integer is cast to the enum without a range check, so an unknown number is kept as an
    ' undefined enum value.
    builder.AddColumn(Of Integer?, ExecutiveReportColumnFormatter)(ExecutiveReportColumnFormatter.DecimalConditionDescriptor,
                                               Sub(cf, valueFromDatabase)
                                                 If valueFromDatabase.HasValue Then
                                                   cf.DecimalCondition = CType(valueFromDatabase.Value, DecimalCalculationCondition)
                                                 Else
                                                   cf.DecimalCondition = Nothing
                                                 End If
                                               End Sub)
    builder.AddColumn(Of BooleanColumnFormatterFilter.ExepectedBooleanValueEnum, ExecutiveReportColumnFormatter)(ExecutiveReportColumnFormatter.ExpectedBooleanValueDescriptor,
                                               Sub(cf, valueFromDatabase) cf.ExpectedBooleanValue = valueFromDatabase)
    ' Direct field assignment skips the setter and its change notification.
    builder.AddColumn(Of Integer, ExecutiveReportColumnFormatter)(ExecutiveReportColumnFormatter.ColumnFormatterTypeDescriptor,
                                               Sub(cf, valueFromDatabase) cf.m_ColumnFormatterType = CType(valueFromDatabase, ExecutiveReportColumnFilter.ColumnFilterTypeEnum))
    builder.AddColumn(Of Boolean, ExecutiveReportColumnFormatter)(ReverseOutcomeDescriptor,
                                               Sub(cf, valueFromDatabase) cf.m_ReverseOutcome = valueFromDatabase)

    Return builder.GetSelf
  End Function

  ''' <summary>
  ''' Extends the base save builder with every mapped column. It adds the ID last, marked as primary
  ''' key, and reading the ID fixes it if still unset.
  ''' </summary>
  Protected Overrides Function GetSaveBuilder() As SqlBuilder
    Dim builder As SqlBuilder = MyBase.GetSaveBuilder
    builder.AddColumn(DateRangePickerStateDescriptor, Me.DateRangePickerStateXml)
    builder.AddColumn(SequenceDescriptor, Me.Sequence)
    ' The helper converts the colour to an int or a database null, the reverse of the FromArgb
    ' mapping in GetLoadBuilder.
    builder.AddColumn(CellColourDescriptor, DataHelperModule.DBNullColourAsInt32(Me.CellColour))
    builder.AddColumn(FontColourDescriptor, DataHelperModule.DBNullColourAsInt32(Me.FontColour))

    builder.AddColumn(StringValueDescriptor, Me.StringValue)
    builder.AddColumn(DecimalValue1Descriptor, Me.DecimalValue1)
    builder.AddColumn(DecimalValue2Descriptor, Me.DecimalValue2)
    builder.AddColumn(DecimalConditionDescriptor, Me.DecimalCondition)
    builder.AddColumn(ExpectedBooleanValueDescriptor, Me.ExpectedBooleanValue)

    ' Requires OwningColumn to be set; the stored value is the owner's ReportColumnID, matching
    ' the column that Load filters on.
    builder.AddColumn(OwningColumnDescriptor, Me.OwningColumn.ReportColumnID)
    builder.AddColumn(ReverseOutcomeDescriptor, Me.ReverseOutcome)
    builder.AddColumn(ColumnFormatterTypeDescriptor, Me.ColumnFormatterType)

    ' Reading the property here creates and caches the Guid if no earlier read did, so later saves
    ' reuse the same key.
    builder.AddColumn(ExecutiveReportColumnFormatterIDDescriptor, Me.ExecutiveReportColumnFormatterID).IsPrimaryKeyColumn = True
    Return builder.GetSelf
  End Function

  ''' <summary>
  ''' Restricts the load to rows whose ExecutiveReportColumnID equals the column's ReportColumnID,
  ''' and every result is owned by reportColumn. No ordering is applied here, so callers needing
  ''' Sequence order must sort.
  ''' </summary>
  Public Overloads Shared Function Load(reportColumn As ExecutiveReportColumn, sqlConn As SqlClient.SqlConnection, sqlTrans As SqlClient.SqlTransaction) As IEnumerable(Of ExecutiveReportColumnFormatter)

    Dim builder As SqlLoadBuilderWithContext(Of ExecutiveReportColumnFormatter) = GetLoadBuilder(reportColumn)
    builder.WhereBuilder.Where(OwningColumnDescriptor, Op.Equals, reportColumn.ReportColumnID)

    Return builder.Load(sqlConn, sqlTrans)

  End Function

  ''' <summary>
  ''' Adds nothing to the base behaviour; it only forwards the connection and optional transaction.
  ''' </summary>
  Protected Overrides Function SaveAntecedences(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer

    Return MyBase.SaveAntecedences(sqlConn, sqlTrans)

  End Function

#End Region


End Class
