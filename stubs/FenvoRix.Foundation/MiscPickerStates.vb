' Stand-in for FenvoRix.Foundation (the maker's framework, which can't be had): DateRangePickerState and NumberRangePickerState, the saved state of a date/number range filter and the range it stands for.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.IO
Imports System.Threading
Imports System.Xml.Serialization

Namespace FenvoRix.Foundation

    ''' <summary>
    ''' The state of a date range picker: what kind of range (fixed dates, a period relative to today,
    ''' the financial year, no date at all), whether it is active, and the range that gives. Saved as
    ''' XML (root DateRangePickerStateXmlSerialiser). Ranges run from the start of the first day to
    ''' the end of the last; weeks start on Monday; the financial year starts on 1 July.
    ''' </summary>
    <XmlRoot("DateRangePickerStateXmlSerialiser")>
    Public Class DateRangePickerState
        Implements INotifyPropertyChanged

        Public Enum DateTypeEnum
            ''' <summary>The day of Date1.</summary>
            OnDate = 0
            ''' <summary>Before Date1.</summary>
            BeforeDate = 1
            ''' <summary>After Date1.</summary>
            AfterDate = 2
            ''' <summary>From Date1 to Date2.</summary>
            BetweenDates = 3
            ''' <summary>The period (PeriodType) that holds today.</summary>
            ThisPeriod = 4
            ''' <summary>From the start of the first period (PeriodInterval, PeriodDuration, PeriodType) to the end of the second (Second*).</summary>
            BetweenTwoPeriods = 5
            ''' <summary>Today.</summary>
            Today = 6
            ''' <summary>The week before this one.</summary>
            LastWeek = 7
            ''' <summary>As ThisPeriod: completed within the period (PeriodType) that holds today.</summary>
            ActualCompletionDate = 8
            CurrentFinancialYear = 9
            ''' <summary>Only a missing date.</summary>
            NullCompletionDate = 10
            ''' <summary>From today back (LastPeriod) or on (NextPeriod) PeriodDuration periods of PeriodType.</summary>
            Interval = 11
        End Enum

        Public Enum PeriodEnum
            Day = 0
            Week = 1
            Month = 2
            Year = 3
            ThisWeek = 4
            ThisMonth = 5
        End Enum

        Public Enum PeriodIntervalEnum
            LastPeriod = -1
            ThisPeriod = 0
            NextPeriod = 1
        End Enum

        Public Shared ReadOnly FriendlyDescriptionDescriptor As BusinessEntityPropertyDescriptor =
            BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DateRangePickerState, String)(Function(s) s.FriendlyDescription)

        Private Shared s_ParameterNumber As Integer

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Private m_DateType As DateTypeEnum
        Private m_Date1 As Date?
        Private m_Date2 As Date?
        Private m_IncludeTimeComponent As Boolean?
        Private m_PeriodInterval As PeriodIntervalEnum?
        Private m_PeriodDuration As Integer?
        Private m_PeriodType As PeriodEnum?
        Private m_Active As Boolean
        Private m_SecondPeriodDuration As Integer?
        Private m_SecondPeriodType As PeriodEnum?
        Private m_SecondPeriodInterval As PeriodIntervalEnum?

        Public Property DateType As DateTypeEnum
            Get
                Return m_DateType
            End Get
            Set(value As DateTypeEnum)
                SetValue(m_DateType, value, NameOf(DateType))
            End Set
        End Property

        Public Property Date1 As Date?
            Get
                Return m_Date1
            End Get
            Set(value As Date?)
                SetValue(m_Date1, value, NameOf(Date1))
            End Set
        End Property

        Public Property Date2 As Date?
            Get
                Return m_Date2
            End Get
            Set(value As Date?)
                SetValue(m_Date2, value, NameOf(Date2))
            End Set
        End Property

        ''' <summary>When True, Date1 and Date2 bound the range at their time of day; otherwise at whole days.</summary>
        Public Property IncludeTimeComponent As Boolean?
            Get
                Return m_IncludeTimeComponent
            End Get
            Set(value As Boolean?)
                SetValue(m_IncludeTimeComponent, value, NameOf(IncludeTimeComponent))
            End Set
        End Property

        Public Property PeriodInterval As PeriodIntervalEnum?
            Get
                Return m_PeriodInterval
            End Get
            Set(value As PeriodIntervalEnum?)
                SetValue(m_PeriodInterval, value, NameOf(PeriodInterval))
            End Set
        End Property

        Public Property PeriodDuration As Integer?
            Get
                Return m_PeriodDuration
            End Get
            Set(value As Integer?)
                SetValue(m_PeriodDuration, value, NameOf(PeriodDuration))
            End Set
        End Property

        Public Property PeriodType As PeriodEnum?
            Get
                Return m_PeriodType
            End Get
            Set(value As PeriodEnum?)
                SetValue(m_PeriodType, value, NameOf(PeriodType))
            End Set
        End Property

        ''' <summary>An inactive state sets no limit.</summary>
        Public Property Active As Boolean
            Get
                Return m_Active
            End Get
            Set(value As Boolean)
                SetValue(m_Active, value, NameOf(Active))
            End Set
        End Property

        Public Property SecondPeriodDuration As Integer?
            Get
                Return m_SecondPeriodDuration
            End Get
            Set(value As Integer?)
                SetValue(m_SecondPeriodDuration, value, NameOf(SecondPeriodDuration))
            End Set
        End Property

        Public Property SecondPeriodType As PeriodEnum?
            Get
                Return m_SecondPeriodType
            End Get
            Set(value As PeriodEnum?)
                SetValue(m_SecondPeriodType, value, NameOf(SecondPeriodType))
            End Set
        End Property

        Public Property SecondPeriodInterval As PeriodIntervalEnum?
            Get
                Return m_SecondPeriodInterval
            End Get
            Set(value As PeriodIntervalEnum?)
                SetValue(m_SecondPeriodInterval, value, NameOf(SecondPeriodInterval))
            End Set
        End Property

        ''' <summary>When True the dates compared (and the SQL column) hold UTC: the range's local bounds are turned to UTC.</summary>
        <XmlIgnore()>
        Public Property IsUTCDate As Boolean

        ''' <summary>The range in words, e.g. "between 01/07/2026 and 30/06/2027"; "any date" when inactive.</summary>
        <XmlIgnore()>
        Public ReadOnly Property FriendlyDescription As String
            Get
                If Not Active Then Return "any date"
                If DateType = DateTypeEnum.NullCompletionDate Then Return "with no date"
                Dim range = GetDateRange()
                Dim fmt = If(IncludeTimeComponent.GetValueOrDefault, "g", "d")
                Dim lastIncluded As Date? = If(range.Item2.HasValue, If(IncludeTimeComponent.GetValueOrDefault, range.Item2.Value, range.Item2.Value.AddDays(-1)), CType(Nothing, Date?))
                If range.Item1.HasValue AndAlso lastIncluded.HasValue Then
                    If Not IncludeTimeComponent.GetValueOrDefault AndAlso range.Item1.Value = lastIncluded.Value Then Return "on " & range.Item1.Value.ToString(fmt)
                    Return "between " & range.Item1.Value.ToString(fmt) & " and " & lastIncluded.Value.ToString(fmt)
                ElseIf range.Item1.HasValue Then
                    Return "on or after " & range.Item1.Value.ToString(fmt)
                ElseIf lastIncluded.HasValue Then
                    Return "on or before " & lastIncluded.Value.ToString(fmt)
                End If
                Return "any date"
            End Get
        End Property

        ''' <summary>
        ''' The range as (first moment included, end): the end is the first moment after the range,
        ''' except with IncludeTimeComponent where it is the last moment included. Nothing on a side
        ''' means no limit there.
        ''' </summary>
        Public Function GetDateRange() As Tuple(Of Date?, Date?)
            Dim today = Date.Today
            Dim withTime = IncludeTimeComponent.GetValueOrDefault
            Select Case DateType
                Case DateTypeEnum.OnDate
                    If Not Date1.HasValue Then Return Range(Nothing, Nothing)
                    Return Range(Date1.Value.Date, Date1.Value.Date.AddDays(1))
                Case DateTypeEnum.BeforeDate
                    If Not Date1.HasValue Then Return Range(Nothing, Nothing)
                    Return Range(Nothing, If(withTime, Date1.Value.AddTicks(-1), Date1.Value.Date))
                Case DateTypeEnum.AfterDate
                    If Not Date1.HasValue Then Return Range(Nothing, Nothing)
                    Return Range(If(withTime, Date1.Value.AddTicks(1), Date1.Value.Date.AddDays(1)), Nothing)
                Case DateTypeEnum.BetweenDates
                    Dim first As Date? = If(withTime, Date1, If(Date1.HasValue, Date1.Value.Date, CType(Nothing, Date?)))
                    Dim last As Date? = If(withTime, Date2, If(Date2.HasValue, Date2.Value.Date.AddDays(1), CType(Nothing, Date?)))
                    Return Range(first, last)
                Case DateTypeEnum.ThisPeriod, DateTypeEnum.ActualCompletionDate
                    Dim period = If(PeriodType, PeriodEnum.Day)
                    Dim start = PeriodStart(today, period)
                    Return Range(start, AddPeriods(start, period, 1))
                Case DateTypeEnum.BetweenTwoPeriods
                    Dim firstType = If(PeriodType, PeriodEnum.Day)
                    Dim secondType = If(SecondPeriodType, firstType)
                    Dim start = AddPeriods(PeriodStart(today, firstType), firstType, Offset(PeriodInterval, PeriodDuration))
                    Dim secondStart = AddPeriods(PeriodStart(today, secondType), secondType, Offset(SecondPeriodInterval, SecondPeriodDuration))
                    Return Range(start, AddPeriods(secondStart, secondType, 1))
                Case DateTypeEnum.Today
                    Return Range(today, today.AddDays(1))
                Case DateTypeEnum.LastWeek
                    Dim thisWeek = PeriodStart(today, PeriodEnum.Week)
                    Return Range(thisWeek.AddDays(-7), thisWeek)
                Case DateTypeEnum.Interval
                    Dim period = If(PeriodType, PeriodEnum.Day)
                    Dim other = AddPeriods(today, period, Offset(PeriodInterval, PeriodDuration))
                    Return If(other < today, Range(other, today.AddDays(1)), Range(today, other.AddDays(1)))
                Case DateTypeEnum.CurrentFinancialYear
                    Dim start = New Date(If(today.Month >= 7, today.Year, today.Year - 1), 7, 1)
                    Return Range(start, start.AddYears(1))
                Case Else
                    Return Range(Nothing, Nothing)
            End Select
        End Function

        ''' <summary>
        ''' Whether <paramref name="value"/> lies in the range. An inactive state gives
        ''' <paramref name="validWhenInactive"/>. A missing date is in range only for NullCompletionDate.
        ''' </summary>
        Public Function IsValidDate(value As Date?, validWhenInactive As Boolean) As Boolean
            If Not Active Then Return validWhenInactive
            If DateType = DateTypeEnum.NullCompletionDate Then Return Not value.HasValue
            If Not value.HasValue Then Return False
            Dim range = GetComparedRange()
            If range.Item1.HasValue AndAlso value.Value < range.Item1.Value Then Return False
            If range.Item2.HasValue Then
                If IsEndIncluded() Then Return value.Value <= range.Item2.Value
                Return value.Value < range.Item2.Value
            End If
            Return True
        End Function

        ''' <summary>The T-SQL condition on <paramref name="columnName"/> for the range, with its parameters (named uniquely, so conditions can be combined).</summary>
        Public Function GetSqlDateQuery(columnName As String) As SqlStringWithParameters
            Dim result As New SqlStringWithParameters
            If DateType = DateTypeEnum.NullCompletionDate Then
                result.SqlString = columnName & " IS NULL"
                Return result
            End If
            Dim range = GetComparedRange()
            Dim conditions As New List(Of String)
            If range.Item1.HasValue Then conditions.Add(columnName & " >= " & AddParameter(result, range.Item1.Value))
            If range.Item2.HasValue Then conditions.Add(columnName & If(IsEndIncluded(), " <= ", " < ") & AddParameter(result, range.Item2.Value))
            If Not conditions.Any Then conditions.Add(columnName & " IS NOT NULL")
            result.SqlString = String.Join(" AND ", conditions)
            Return result
        End Function

        Public Shared Function Serialise(state As DateRangePickerState) As String
            If state Is Nothing Then Return Nothing
            Using writer As New StringWriter
                Call New XmlSerializer(GetType(DateRangePickerState)).Serialize(writer, state)
                Return writer.ToString()
            End Using
        End Function

        ''' <summary>The state saved by <see cref="Serialise"/>; a new (inactive) state for empty text.</summary>
        Public Shared Function Deserialise(xml As String) As DateRangePickerState
            If String.IsNullOrWhiteSpace(xml) Then Return New DateRangePickerState
            Using reader As New StringReader(xml)
                Return DirectCast(New XmlSerializer(GetType(DateRangePickerState)).Deserialize(reader), DateRangePickerState)
            End Using
        End Function

        Public Shared Function Clone(state As DateRangePickerState) As DateRangePickerState
            Return If(state Is Nothing, Nothing, Deserialise(Serialise(state)))
        End Function

        Private Function GetComparedRange() As Tuple(Of Date?, Date?)
            Dim bounds = GetDateRange()
            If Not IsUTCDate Then Return bounds
            Return Range(If(bounds.Item1.HasValue, bounds.Item1.Value.ToUniversalTime(), CType(Nothing, Date?)), If(bounds.Item2.HasValue, bounds.Item2.Value.ToUniversalTime(), CType(Nothing, Date?)))
        End Function

        Private Function IsEndIncluded() As Boolean
            Return IncludeTimeComponent.GetValueOrDefault AndAlso (DateType = DateTypeEnum.BetweenDates OrElse DateType = DateTypeEnum.BeforeDate)
        End Function

        Private Shared Function AddParameter(result As SqlStringWithParameters, value As Date) As String
            Dim name = "@DateRange" & Interlocked.Increment(s_ParameterNumber)
            result.SqlParameters.Add(New SqlParameter(name, SqlDbType.DateTime) With {.Value = value})
            Return name
        End Function

        Private Shared Function Range(first As Date?, last As Date?) As Tuple(Of Date?, Date?)
            Return Tuple.Create(first, last)
        End Function

        Private Shared Function Offset(interval As PeriodIntervalEnum?, duration As Integer?) As Integer
            Return CInt(If(interval, PeriodIntervalEnum.ThisPeriod)) * If(duration, 1)
        End Function

        Private Shared Function PeriodStart(day As Date, period As PeriodEnum) As Date
            Select Case period
                Case PeriodEnum.Week, PeriodEnum.ThisWeek
                    Return day.AddDays(-((CInt(day.DayOfWeek) + 6) Mod 7))
                Case PeriodEnum.Month, PeriodEnum.ThisMonth
                    Return New Date(day.Year, day.Month, 1)
                Case PeriodEnum.Year
                    Return New Date(day.Year, 1, 1)
                Case Else
                    Return day
            End Select
        End Function

        Private Shared Function AddPeriods(day As Date, period As PeriodEnum, count As Integer) As Date
            Select Case period
                Case PeriodEnum.Week, PeriodEnum.ThisWeek : Return day.AddDays(7 * count)
                Case PeriodEnum.Month, PeriodEnum.ThisMonth : Return day.AddMonths(count)
                Case PeriodEnum.Year : Return day.AddYears(count)
                Case Else : Return day.AddDays(count)
            End Select
        End Function

        Private Sub SetValue(Of T)(ByRef field As T, value As T, propertyName As String)
            If Object.Equals(field, value) Then Return
            field = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(FriendlyDescriptionDescriptor.Name))
        End Sub

    End Class

    ''' <summary>The state of a number range picker: the comparison, its one or two numbers and whether it is active.</summary>
    Public Class NumberRangePickerState

        Public Enum RangeTypeEnum
            EqualTo = 0
            GreaterThan = 1
            LessThan = 2
            Between = 3
        End Enum

        Private Shared s_ParameterNumber As Integer

        Public Property Active As Boolean
        Public Property RangeType As RangeTypeEnum
        Public Property Number1 As Decimal?
        ''' <summary>The upper bound of Between (included).</summary>
        Public Property Number2 As Decimal?

        ''' <summary>The T-SQL condition on <paramref name="columnName"/>, with its parameters.</summary>
        Public Function GetSqlNumberQuery(columnName As String) As SqlStringWithParameters
            Dim result As New SqlStringWithParameters
            If Not Number1.HasValue Then
                result.SqlString = "1 = 0"
                Return result
            End If
            Dim first = AddParameter(result, Number1.Value)
            Select Case RangeType
                Case RangeTypeEnum.GreaterThan : result.SqlString = columnName & " > " & first
                Case RangeTypeEnum.LessThan : result.SqlString = columnName & " < " & first
                Case RangeTypeEnum.Between
                    result.SqlString = columnName & " >= " & first & If(Number2.HasValue, " AND " & columnName & " <= " & AddParameter(result, Number2.Value), "")
                Case Else : result.SqlString = columnName & " = " & first
            End Select
            Return result
        End Function

        Private Shared Function AddParameter(result As SqlStringWithParameters, value As Decimal) As String
            Dim name = "@NumberRange" & Interlocked.Increment(s_ParameterNumber)
            result.SqlParameters.Add(New SqlParameter(name, SqlDbType.Decimal) With {.Value = value})
            Return name
        End Function

    End Class

End Namespace
