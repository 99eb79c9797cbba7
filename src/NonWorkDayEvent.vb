' Models a non-work-day event as a persisted entity: a start date, a repeat cycle with an
' interval, an end rule (never, after a count, or on a date), and weekday or monthly options. Each
' setter raises change notifications, re-runs the validation it affects and, outside loading,
' fills dependent fields with defaults. IsOccurring and HasElapsed test dates against the rule
' through CalculateEffectiveEndDate and IsMultipleOf, and RecurrenceSummary builds readable text
' from three helpers. GetSaveBuilder writes null to columns that do not apply to the chosen cycle
' or end type, and GetLoadBuilder infers EndType from which end column is non-null. The loader
' lambdas for RepeatEvery, the weekdays and MonthlyOption read RepeatCycle, so they rely on it
' being set first.
Imports System
Imports System.Collections.Generic
Imports FenvoRix.Foundation

''' <summary>
''' The class is MustInherit, so only derived types exist. The runtime type of Calendar decides the
''' permission and business-rule results further down. Property-level tokens use a third permission
''' code.
''' </summary>
<ClassPermissionToken(PermissionCodeEnum.NonWorkDayCalendarAdministration)>
<ClassPermissionToken(PermissionCodeEnum.EventsAdministration)>
Public MustInherit Class NonWorkDayEvent
  Inherits OnSiteBusinessEntityBaseWithSavePattern
  Implements OfflineSyncLog.IOfflineSynchronisable
  Implements IMsProjectExceptionDataSource

  ''' <summary>
  ''' Stored as an Int column through RepeatCycleDescriptor and read back as Integer, so these
  ''' numeric values must stay stable for existing rows.
  ''' </summary>
  Public Enum RepeatCycleEnum
    None = 0
    Daily = 1
    Weekly = 2
    Monthly = 3
    Yearly = 4
  End Enum
  ''' <summary>
  ''' Never stored in its own column. Save writes EndOccurences or EndDate only for the matching
  ''' type, and load picks the type from whichever of those columns is non-null. Never is what
  ''' remains when both are null.
  ''' </summary>
  Public Enum EndTypeEnum
    Never = 0
    AfterOccurences = 1
    OnDate = 2
  End Enum
  ''' <summary>
  ''' Starts at 1, not 0. A null column is loaded as DayOfMonth, and the value is saved as its
  ''' Integer form.
  ''' </summary>
  Public Enum MonthlyOptionEnum
    DayOfMonth = 1
    DayOfWeek = 2
  End Enum

#Region "Program Control"

  ''' <summary>
  ''' Protected, so only derived classes construct instances.
  ''' </summary>
  Protected Sub New()
    MyBase.New()
  End Sub

  ''' <summary>
  ''' Builds a one-element Guid key from PrimaryKey. Reading PrimaryKey here creates a new Guid when
  ''' the entity has none yet.
  ''' </summary>
  Protected Overrides Function GetNewDataKey() As DataKey
    Dim key As DataKey(Of Guid)
    key = New DataKey(Of Guid)()
    key.Element1 = key.GetNewElement(Of Guid)(EventIDDescriptor, Me.PrimaryKey)
    Return key
  End Function

#End Region

#Region "Business Entity Property Values"

  Public Shared ReadOnly EventIDDescriptor As BusinessEntityPropertyDescriptor
  ''' <summary>
  ''' Nullable so PrimaryKey can tell an undetermined id apart from a real one. The load column
  ''' writes this field directly.
  ''' </summary>
  Private m_EventID As Guid?
  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
  Public ReadOnly Property PrimaryKey As Guid Implements IPrimaryKey(Of Guid).PrimaryKey
    <DebuggerStepThrough()>
    Get
      ' Takes the id from an initialised data key, otherwise creates a fresh Guid. After the first
      ' read the cached value is returned each time.
      If m_EventID.HasValue = False Then
        m_EventID = If(IsDataKeyInitialised(), GetDataKey(Of Guid).Element1.Value, Guid.NewGuid())
      End If
      Return m_EventID.Value
    End Get
  End Property

  Public Shared ReadOnly NameDescriptor As BusinessEntityPropertyDescriptor
  Private m_Name As String
  <BusinessEntityPropertyDescriptor(SqlDbType.VarChar, MaxLength:=100)>
  <PropertyPermissionToken(PermissionCodeEnum.NonWorkDayEventAdministration)>
  Public Property Name() As String
    <DebuggerStepThrough()>
    Get
      Return m_Name
    End Get
    Set(ByVal value As String)
      ' Only non-empty values are trimmed, so " Easter " and "Easter" count as the same name.
      ' Nothing and "" pass through as they are.
      If String.IsNullOrEmpty(value) = False Then
        value = value.Trim()
      End If
      ' VB string comparison treats Nothing and "" as equal, so switching between them raises no
      ' change.
      If value <> m_Name Then
        OnPropertyChanging()
        m_Name = value
        ' Validates after the assignment so that the check sees the new value against MaxLength
        ' 100.
        ValidateStringProperty(NameDescriptor, Me.Name)
        OnPropertyChanged(NameDescriptor)
      End If
    End Set
  End Property

  Public Shared ReadOnly NonWorkDayDescriptor As BusinessEntityPropertyDescriptor
  ''' <summary>
  ''' New events default to being a non-work day.
  ''' </summary>
  Private m_NonWorkDay As Boolean = True
  <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
  <PropertyPermissionToken(PermissionCodeEnum.NonWorkDayEventAdministration)>
  Public Property NonWorkDay() As Boolean
    <DebuggerStepThrough()>
    Get
      Return m_NonWorkDay
    End Get
    Set(ByVal value As Boolean)
      If value <> m_NonWorkDay Then
        OnPropertyChanging()
        m_NonWorkDay = value
        OnPropertyChanged(NonWorkDayDescriptor)
      End If
    End Set
  End Property

  Public Shared ReadOnly StartDateDescriptor As BusinessEntityPropertyDescriptor
  ''' <summary>
  ''' Defaults to today with no time part, matching the date-only values the setter stores.
  ''' </summary>
  Private m_StartDate As Date = Date.Today
  <BusinessEntityPropertyDescriptor(SqlDbType.DateTime)>
  <PropertyPermissionToken(PermissionCodeEnum.NonWorkDayEventAdministration)>
  Public Property StartDate() As Date
    <DebuggerStepThrough()>
    Get
      Return m_StartDate
    End Get
    Set(ByVal value As Date)
      ' Compares only the date part, so assigning the same day with a different time is not a
      ' change.
      If value.Date <> m_StartDate Then
        OnPropertyChanging()
        m_StartDate = value.Date
        ValidateStartEndDates()
        OnPropertyChanged(StartDateDescriptor)
        ' RecurrenceSummary is computed, so every input to it raises its descriptor by hand.
        OnPropertyChanged(RecurrenceSummaryDescriptor)
      End If
    End Set
  End Property

  ''' <summary>
  ''' No change notification and no default. GetSaveBuilder reads Calendar.PrimaryKey, so it must be
  ''' set before saving, or a NullReferenceException follows.
  ''' </summary>
  <BusinessEntityPropertyDescriptor()>
  Public Overridable Property Calendar As NonWorkDayCalendar

  Public Shared ReadOnly RepeatCycleDescriptor As BusinessEntityPropertyDescriptor
  Private m_RepeatCycle As RepeatCycleEnum = RepeatCycleEnum.None
  <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
  <PropertyPermissionToken(PermissionCodeEnum.NonWorkDayEventAdministration)>
  Public Property RepeatCycle() As RepeatCycleEnum
    <DebuggerStepThrough()>
    Get
      Return m_RepeatCycle
    End Get
    Set(ByVal value As RepeatCycleEnum)
      If value <> m_RepeatCycle Then
        OnPropertyChanging()
        m_RepeatCycle = value
        ' The defaults below apply only to interactive edits. During load or reload the columns
        ' that follow must keep their stored values.
        If Not (Me.IsLoading Or Me.IsReloading) Then
          ' Switching to None forces EndType to Never. If EndType was something else, its setter
          ' runs and resets EndOccurences to 5 and EndDate to StartDate plus 5 days.
          If Me.RepeatCycle = RepeatCycleEnum.None Then
            Me.EndType = EndTypeEnum.Never
          End If
          ' Ticks only the weekday of StartDate. A Wednesday start leaves Wednesday True and the
          ' other six False. Each flag setter re-runs ValidateContiguous.
          If Me.RepeatCycle = RepeatCycleEnum.Weekly Then
            Me.Monday = (Me.StartDate.DayOfWeek = DayOfWeek.Monday)
            Me.Tuesday = (Me.StartDate.DayOfWeek = DayOfWeek.Tuesday)
            Me.Wednesday = (Me.StartDate.DayOfWeek = DayOfWeek.Wednesday)
            Me.Thursday = (Me.StartDate.DayOfWeek = DayOfWeek.Thursday)
            Me.Friday = (Me.StartDate.DayOfWeek = DayOfWeek.Friday)
            Me.Saturday = (Me.StartDate.DayOfWeek = DayOfWeek.Saturday)
            Me.Sunday = (Me.StartDate.DayOfWeek = DayOfWeek.Sunday)
          End If
          If Me.RepeatCycle = RepeatCycleEnum.Monthly Then
            Me.MonthlyOption = MonthlyOptionEnum.DayOfMonth
          End If
        End If
        ' Both checks depend on RepeatCycle: the start/end check applies only to repeating events,
        ' and contiguity only to Daily or Weekly.
        ValidateStartEndDates()
        ValidateContiguous()
        OnPropertyChanged(RepeatCycleDescriptor)
        OnPropertyChanged(RecurrenceSummaryDescriptor)
      End If
    End Set
  End Property

  Public Shared ReadOnly RepeatEveryDescriptor As BusinessEntityPropertyDescriptor
  ''' <summary>
  ''' Defaults to 1. The minimum of 1 is enforced by ValidateIntegerProperty in the non-contiguous
  ''' branch of ValidateContiguous.
  ''' </summary>
  Private m_RepeatEvery As Integer = 1
  <BusinessEntityPropertyDescriptor(SqlDbType.Int, MinInteger:=1, IsNullable:=True)>
  <PropertyPermissionToken(PermissionCodeEnum.NonWorkDayEventAdministration)>
  Public Property RepeatEvery() As Integer
    <DebuggerStepThrough()>
    Get
      Return m_RepeatEvery
    End Get
    Set(ByVal value As Integer)
      If value <> m_RepeatEvery Then
        OnPropertyChanging()
        m_RepeatEvery = value
        ' The interval affects contiguity. Daily, every 1, never ending is contiguous, while every
        ' 2 is not.
        ValidateContiguous()
        OnPropertyChanged(RepeatEveryDescriptor)
        OnPropertyChanged(RecurrenceSummaryDescriptor)
      End If
    End Set
  End Property

  Public Shared ReadOnly EndTypeDescriptor As BusinessEntityPropertyDescriptor
  ''' <summary>
  ''' The descriptor has no SqlDbType because EndType is not saved as a column. It is rebuilt from
  ''' EndOccurences and EndDate on load.
  ''' </summary>
  Private m_EndType As EndTypeEnum = EndTypeEnum.Never
  <BusinessEntityPropertyDescriptor()>
  <PropertyPermissionToken(PermissionCodeEnum.NonWorkDayEventAdministration)>
  Public Property EndType() As EndTypeEnum
    <DebuggerStepThrough()>
    Get
      Return m_EndType
    End Get
    Set(ByVal value As EndTypeEnum)
      If value <> m_EndType Then
        OnPropertyChanging()
        m_EndType = value
        ' Whichever end type is chosen, both EndOccurences and EndDate get cycle-based
        ' suggestions. Weekly gives 35 and StartDate plus 245 days, Monthly 35 and 35 months,
        ' Yearly 5 and 5 years, and None or Daily 5 and 5 days.
        If Not (Me.IsLoading Or Me.IsReloading) Then
          Select Case Me.RepeatCycle
            Case RepeatCycleEnum.None, RepeatCycleEnum.Daily
              Me.EndOccurences = 5
              Me.EndDate = Me.StartDate.AddDays(Me.EndOccurences)
            Case RepeatCycleEnum.Weekly
              Me.EndOccurences = 35
              Me.EndDate = Me.StartDate.AddDays(Me.EndOccurences * 7)
            Case RepeatCycleEnum.Monthly
              Me.EndOccurences = 35
              Me.EndDate = Me.StartDate.AddMonths(Me.EndOccurences)
            Case RepeatCycleEnum.Yearly
              Me.EndOccurences = 5
              Me.EndDate = Me.StartDate.AddYears(Me.EndOccurences)
          End Select
        End If
        ' A change of end type can start the OnDate ordering check or make a Never rule
        ' contiguous, so both checks run again.
        ValidateStartEndDates()
        ValidateContiguous()
        OnPropertyChanged(EndTypeDescriptor)
        OnPropertyChanged(RecurrenceSummaryDescriptor)
      End If
    End Set
  End Property

  Public Shared ReadOnly EndOccurencesDescriptor As BusinessEntityPropertyDescriptor
  ''' <summary>
  ''' Saved only when EndType is AfterOccurences, and null otherwise.
  ''' </summary>
  Private m_EndOccurences As Integer = 1
  <BusinessEntityPropertyDescriptor(SqlDbType.Int, MinInteger:=1, IsNullable:=True)>
  <PropertyPermissionToken(PermissionCodeEnum.NonWorkDayEventAdministration)>
  Public Property EndOccurences() As Integer
    <DebuggerStepThrough()>
    Get
      Return m_EndOccurences
    End Get
    Set(ByVal value As Integer)
      If value <> m_EndOccurences Then
        OnPropertyChanging()
        m_EndOccurences = value
        ' Sets m_EndOccurencesIsValid, which CalculateEffectiveEndDate reads before using the
        ' count.
        ValidateEndOccurences()
        OnPropertyChanged(EndOccurencesDescriptor)
        OnPropertyChanged(RecurrenceSummaryDescriptor)
      End If
    End Set
  End Property

  Public Shared ReadOnly EndDateDescriptor As BusinessEntityPropertyDescriptor
  ''' <summary>
  ''' Saved only when EndType is OnDate. Like StartDate it holds a date with no time part.
  ''' </summary>
  Private m_EndDate As Date = Date.Today
  <BusinessEntityPropertyDescriptor(SqlDbType.DateTime, IsNullable:=True)>
  <PropertyPermissionToken(PermissionCodeEnum.NonWorkDayEventAdministration)>
  Public Property EndDate() As Date
    <DebuggerStepThrough()>
    Get
      Return m_EndDate
    End Get
    Set(ByVal value As Date)
      If value.Date <> m_EndDate Then
        OnPropertyChanging()
        m_EndDate = value.Date
        ValidateStartEndDates()
        OnPropertyChanged(EndDateDescriptor)
        OnPropertyChanged(RecurrenceSummaryDescriptor)
      End If
    End Set
  End Property

  ''' <summary>
  ''' The seven weekday flags share one pattern. Each maps to a Weekly* column, is saved and loaded
  ''' only for a Weekly cycle, and re-runs ValidateContiguous, since all seven ticked with interval
  ''' 1 and no end makes the event contiguous.
  ''' </summary>
  Public Shared ReadOnly MondayDescriptor As BusinessEntityPropertyDescriptor
  Private m_Monday As Boolean
  <BusinessEntityPropertyDescriptor(SqlDbType.Bit, DatabaseColumnName:="WeeklyMonday", IsNullable:=True)>
  <PropertyPermissionToken(PermissionCodeEnum.NonWorkDayEventAdministration)>
  Public Property Monday() As Boolean
    <DebuggerStepThrough()>
    Get
      Return m_Monday
    End Get
    Set(ByVal value As Boolean)
      If value <> m_Monday Then
        OnPropertyChanging()
        m_Monday = value
        ValidateContiguous()
        OnPropertyChanged(MondayDescriptor)
        OnPropertyChanged(RecurrenceSummaryDescriptor)
      End If
    End Set
  End Property

  Public Shared ReadOnly TuesdayDescriptor As BusinessEntityPropertyDescriptor
  Private m_Tuesday As Boolean
  <BusinessEntityPropertyDescriptor(SqlDbType.Bit, DatabaseColumnName:="WeeklyTuesday", IsNullable:=True)>
  <PropertyPermissionToken(PermissionCodeEnum.NonWorkDayEventAdministration)>
  Public Property Tuesday() As Boolean
    <DebuggerStepThrough()>
    Get
      Return m_Tuesday
    End Get
    Set(ByVal value As Boolean)
      If value <> m_Tuesday Then
        OnPropertyChanging()
        m_Tuesday = value
        ValidateContiguous()
        OnPropertyChanged(TuesdayDescriptor)
        OnPropertyChanged(RecurrenceSummaryDescriptor)
      End If
    End Set
  End Property

  Public Shared ReadOnly WednesdayDescriptor As BusinessEntityPropertyDescriptor
  Private m_Wednesday As Boolean
  <BusinessEntityPropertyDescriptor(SqlDbType.Bit, DatabaseColumnName:="WeeklyWednesday", IsNullable:=True)>
  <PropertyPermissionToken(PermissionCodeEnum.NonWorkDayEventAdministration)>
  Public Property Wednesday() As Boolean
    <DebuggerStepThrough()>
    Get
      Return m_Wednesday
    End Get
    Set(ByVal value As Boolean)
      If value <> m_Wednesday Then
        OnPropertyChanging()
        m_Wednesday = value
        ValidateContiguous()
        OnPropertyChanged(WednesdayDescriptor)
        OnPropertyChanged(RecurrenceSummaryDescriptor)
      End If
    End Set
  End Property

  Public Shared ReadOnly ThursdayDescriptor As BusinessEntityPropertyDescriptor
  Private m_Thursday As Boolean
  <BusinessEntityPropertyDescriptor(SqlDbType.Bit, DatabaseColumnName:="WeeklyThursday", IsNullable:=True)>
  <PropertyPermissionToken(PermissionCodeEnum.NonWorkDayEventAdministration)>
  Public Property Thursday() As Boolean
    <DebuggerStepThrough()>
    Get
      Return m_Thursday
    End Get
    Set(ByVal value As Boolean)
      If value <> m_Thursday Then
        OnPropertyChanging()
        m_Thursday = value
        ValidateContiguous()
        OnPropertyChanged(ThursdayDescriptor)
        OnPropertyChanged(RecurrenceSummaryDescriptor)
      End If
    End Set
  End Property

  Public Shared ReadOnly FridayDescriptor As BusinessEntityPropertyDescriptor
  Private m_Friday As Boolean
  <BusinessEntityPropertyDescriptor(SqlDbType.Bit, DatabaseColumnName:="WeeklyFriday", IsNullable:=True)>
  <PropertyPermissionToken(PermissionCodeEnum.NonWorkDayEventAdministration)>
  Public Property Friday() As Boolean
    <DebuggerStepThrough()>
    Get
      Return m_Friday
    End Get
    Set(ByVal value As Boolean)
      If value <> m_Friday Then
        OnPropertyChanging()
        m_Friday = value
        ValidateContiguous()
        OnPropertyChanged(FridayDescriptor)
        OnPropertyChanged(RecurrenceSummaryDescriptor)
      End If
    End Set
  End Property

  Public Shared ReadOnly SaturdayDescriptor As BusinessEntityPropertyDescriptor
  Private m_Saturday As Boolean
  <BusinessEntityPropertyDescriptor(SqlDbType.Bit, DatabaseColumnName:="WeeklySaturday", IsNullable:=True)>
  <PropertyPermissionToken(PermissionCodeEnum.NonWorkDayEventAdministration)>
  Public Property Saturday() As Boolean
    <DebuggerStepThrough()>
    Get
      Return m_Saturday
    End Get
    Set(ByVal value As Boolean)
      If value <> m_Saturday Then
        OnPropertyChanging()
        m_Saturday = value
        ValidateContiguous()
        OnPropertyChanged(SaturdayDescriptor)
        OnPropertyChanged(RecurrenceSummaryDescriptor)
      End If
    End Set
  End Property

  Public Shared ReadOnly SundayDescriptor As BusinessEntityPropertyDescriptor
  Private m_Sunday As Boolean
  <BusinessEntityPropertyDescriptor(SqlDbType.Bit, DatabaseColumnName:="WeeklySunday", IsNullable:=True)>
  <PropertyPermissionToken(PermissionCodeEnum.NonWorkDayEventAdministration)>
  Public Property Sunday() As Boolean
    <DebuggerStepThrough()>
    Get
      Return m_Sunday
    End Get
    Set(ByVal value As Boolean)
      If value <> m_Sunday Then
        OnPropertyChanging()
        m_Sunday = value
        ValidateContiguous()
        OnPropertyChanged(SundayDescriptor)
        OnPropertyChanged(RecurrenceSummaryDescriptor)
      End If
    End Set
  End Property

  Public Shared ReadOnly MonthlyOptionDescriptor As BusinessEntityPropertyDescriptor
  ''' <summary>
  ''' No validation runs on change, because this option affects neither contiguity nor the start/end
  ''' dates.
  ''' </summary>
  Private m_MonthlyOption As MonthlyOptionEnum = MonthlyOptionEnum.DayOfMonth
  <BusinessEntityPropertyDescriptor(SqlDbType.Int, IsNullable:=True)>
  <PropertyPermissionToken(PermissionCodeEnum.NonWorkDayEventAdministration)>
  Public Property MonthlyOption() As MonthlyOptionEnum
    <DebuggerStepThrough()>
    Get
      Return m_MonthlyOption
    End Get
    Set(ByVal value As MonthlyOptionEnum)
      If value <> m_MonthlyOption Then
        OnPropertyChanging()
        m_MonthlyOption = value
        OnPropertyChanged(MonthlyOptionDescriptor)
        OnPropertyChanged(RecurrenceSummaryDescriptor)
      End If
    End Set
  End Property

  ''' <summary>
  ''' Has no backing field and is rebuilt on every read.
  ''' </summary>
  Public Shared ReadOnly RecurrenceSummaryDescriptor As BusinessEntityPropertyDescriptor
  <BusinessEntityPropertyDescriptor()>
  Public ReadOnly Property RecurrenceSummary() As String
    Get
      ' For Weekly, RepeatEvery 2, Monday and Friday ticked, and 10 occurrences, the three parts
      ' give "Every 2 weeks", " on Monday, Friday" and ", for 10 weeks".
      Dim workingSummary As Text.StringBuilder
      workingSummary = New Text.StringBuilder()
      Me.GetRecurrenceSummaryBegining(workingSummary)
      Me.GetRecurrenceSummaryMiddle(workingSummary)
      Me.GetRecurrenceSummaryEnding(workingSummary)
      Return workingSummary.ToString()
    End Get
  End Property
  ''' <summary>
  ''' Determines if this Event occurs on the specified day.
  ''' </summary>
  ''' <param name="eventDate">The day on which to check.</param>
  ''' <returns>True if this Event occurs, false otherwise.</returns>
  Public Function IsOccurring(ByVal eventDate As Date) As Boolean
    ' A contiguous rule (see IsContiguous) returns False for every date.
    If Me.IsContiguous() Then
      Return False
    Else
      ' Both bounds are inclusive. Callers should pass date-only values, because a time of day on
      ' the last day compares greater than the midnight end date.
      Dim effectiveEndDate As Date
      effectiveEndDate = Me.CalculateEffectiveEndDate()
      If eventDate >= Me.StartDate And eventDate <= effectiveEndDate Then
        ' The interval filter runs first, then the cycle-specific day match.
        If Me.IsMultipleOf(eventDate) Then
          Select Case Me.RepeatCycle
            Case RepeatCycleEnum.None
              Return True
            Case RepeatCycleEnum.Daily
              Return True
            ' Only the ticked weekday flags match. With no flag ticked, no date matches.
            Case RepeatCycleEnum.Weekly
              Select Case eventDate.DayOfWeek
                Case DayOfWeek.Monday
                  Return Me.Monday
                Case DayOfWeek.Tuesday
                  Return Me.Tuesday
                Case DayOfWeek.Wednesday
                  Return Me.Wednesday
                Case DayOfWeek.Thursday
                  Return Me.Thursday
                Case DayOfWeek.Friday
                  Return Me.Friday
                Case DayOfWeek.Saturday
                  Return Me.Saturday
                Case DayOfWeek.Sunday
                  Return Me.Sunday
              End Select
            ' DayOfMonth compares day numbers, so a start on the 31st matches only 31-day months.
            ' DayOfWeek needs the same weekday in the same seven-day bucket: a Tuesday on day 15
            ' is bucket 3, which matches Tuesdays on days 15 to 21.
            Case RepeatCycleEnum.Monthly
              If Me.MonthlyOption = MonthlyOptionEnum.DayOfMonth Then
                Return (eventDate.Day = Me.StartDate.Day)
              Else
                Return (eventDate.DayOfWeek = Me.StartDate.DayOfWeek) And (Me.WeekOfMonth(eventDate) = Me.WeekOfMonth(Me.StartDate))
              End If
            ' Needs the same day and month, so a start on 29 February matches only in leap years.
            Case RepeatCycleEnum.Yearly
              Return (eventDate.Day = Me.StartDate.Day) And (eventDate.Month = Me.StartDate.Month)
          End Select
        End If
      End If
      ' Reached when the date is out of range, is off the interval, or fails the day match.
      Return False
    End If
  End Function
  ''' <summary>
  ''' Determines if this Event has elapsed already.
  ''' </summary>
  ''' <returns>True if this Event has elapsed, false otherwise.</returns>
  Public Function HasElapsed() As Boolean
    ' A None event counts as elapsed from the day after StartDate. A Never end gives
    ' Date.MaxValue, which never elapses.
    Return (Me.CalculateEffectiveEndDate() < Date.Today)
  End Function
  ''' <summary>
  ''' Calculates the effective end date of this Event.
  ''' </summary>
  ''' <returns>The calculated effective end date.</returns>
  Private Function CalculateEffectiveEndDate() As Date
    ' A single-day event ends on its start date.
    If Me.RepeatCycle = RepeatCycleEnum.None Then
      Return Me.StartDate
    Else
      Select Case Me.EndType
        Case EndTypeEnum.Never
          Return Date.MaxValue
        Case EndTypeEnum.AfterOccurences
          ' An invalid count returns Date.MaxValue, treating the event as unbounded instead of
          ' letting the date arithmetic throw.
          If Me.m_EndOccurencesIsValid Then
            Select Case Me.RepeatCycle
              Case RepeatCycleEnum.Daily
                ' Subtracting one day makes the end the last day of the span. Daily with 5
                ' occurrences ends at start plus 4 days, and Weekly with 2 ends at start plus 13
                ' days, covering two whole weeks.
                Return Me.StartDate.AddDays(Me.EndOccurences).AddDays(-1)
              Case RepeatCycleEnum.Weekly
                Return Me.StartDate.AddDays(Me.EndOccurences * 7).AddDays(-1)
              Case RepeatCycleEnum.Monthly
                Return Me.StartDate.AddMonths(Me.EndOccurences).AddDays(-1)
              Case RepeatCycleEnum.Yearly
                Return Me.StartDate.AddYears(Me.EndOccurences).AddDays(-1)
            End Select
            ' Reached only for a RepeatCycle outside the four cases, since None returned earlier.
            Return Me.StartDate
          Else
            Return Date.MaxValue
          End If
        Case EndTypeEnum.OnDate
          Return Me.EndDate
      End Select
    End If
    ' Reached only for an EndType outside the three cases.
    Return Date.MaxValue
  End Function
  ''' <summary>
  ''' Makes the beginning section of the RecurrenceSummary String.
  ''' </summary>
  ''' <param name="summary">The StringBuilder to append the summary onto.</param>
  Private Sub GetRecurrenceSummaryBegining(ByVal summary As Text.StringBuilder)
    ' An interval of 1 gives a single word. Otherwise N0 formats the count with group separators,
    ' so 1500 daily reads "Every 1,500 days" in an English culture.
    Select Case Me.RepeatCycle
      Case RepeatCycleEnum.None
        summary.Append("Single day event")
      Case RepeatCycleEnum.Daily
        summary.Append(If(Me.RepeatEvery = 1, "Daily", String.Format("Every {0:N0} days", Me.RepeatEvery)))
      Case RepeatCycleEnum.Weekly
        summary.Append(If(Me.RepeatEvery = 1, "Weekly", String.Format("Every {0:N0} weeks", Me.RepeatEvery)))
      Case RepeatCycleEnum.Monthly
        summary.Append(If(Me.RepeatEvery = 1, "Monthly", String.Format("Every {0:N0} months", Me.RepeatEvery)))
      Case RepeatCycleEnum.Yearly
        summary.Append(If(Me.RepeatEvery = 1, "Yearly", String.Format("Every {0:N0} years", Me.RepeatEvery)))
    End Select
  End Sub
  ''' <summary>
  ''' Makes the middle section of the RecurrenceSummary String.
  ''' </summary>
  ''' <param name="summary">The StringBuilder to append the summary onto.</param>
  Private Sub GetRecurrenceSummaryMiddle(ByVal summary As Text.StringBuilder)
    ' Daily and None add nothing here.
    Select Case Me.RepeatCycle
      Case RepeatCycleEnum.Weekly
        Dim dayList As List(Of String)
        dayList = New List(Of String)
        If Me.Monday Then dayList.Add(DayOfWeek.Monday.ToString())
        If Me.Tuesday Then dayList.Add(DayOfWeek.Tuesday.ToString())
        If Me.Wednesday Then dayList.Add(DayOfWeek.Wednesday.ToString())
        If Me.Thursday Then dayList.Add(DayOfWeek.Thursday.ToString())
        If Me.Friday Then dayList.Add(DayOfWeek.Friday.ToString())
        If Me.Saturday Then dayList.Add(DayOfWeek.Saturday.ToString())
        If Me.Sunday Then dayList.Add(DayOfWeek.Sunday.ToString())
        ' With no day ticked, the text falls back to StartDate's weekday, so it never ends in a
        ' bare " on ".
        If dayList.Any = False Then dayList.Add(Me.StartDate.DayOfWeek.ToString())
        summary.Append(" on ")
        summary.Append(String.Join(", ", dayList.ToArray()))
      Case RepeatCycleEnum.Monthly
        Select Case Me.MonthlyOption
          Case MonthlyOptionEnum.DayOfMonth
            summary.Append(" on day ")
            summary.Append(Me.StartDate.Day.ToString())
          Case MonthlyOptionEnum.DayOfWeek
            summary.Append(" on the ")
            ' WeekOfMonth returns 1 to 5 for the start date.
            summary.Append(Me.WeekOfMonth(Me.StartDate).ToStringWithSuffix())
            summary.Append(" ")
            summary.Append(Me.StartDate.DayOfWeek.ToString())
        End Select
      Case RepeatCycleEnum.Yearly
        ' The month name comes from the MMMM format, so it follows the current culture.
        summary.Append(String.Format(
          " on {0} of {1:MMMM}", Me.StartDate.Day.ToStringWithSuffix(), Me.StartDate))
    End Select
  End Sub
  ''' <summary>
  ''' Makes the ending section of the RecurrenceSummary String.
  ''' </summary>
  ''' <param name="summary">The StringBuilder to append the summary onto.</param>
  Private Sub GetRecurrenceSummaryEnding(ByVal summary As Text.StringBuilder)
    ' Never adds nothing. With AfterOccurences and a None cycle, the count is added without a
    ' unit.
    Select Case Me.EndType
      Case EndTypeEnum.AfterOccurences
        summary.Append(", for ")
        summary.Append(Me.EndOccurences.ToString())
        Select Case Me.RepeatCycle
          Case RepeatCycleEnum.Daily
            summary.Append(" days")
          Case RepeatCycleEnum.Weekly
            summary.Append(" weeks")
          Case RepeatCycleEnum.Monthly
            summary.Append(" months")
          Case RepeatCycleEnum.Yearly
            summary.Append(" years")
        End Select
      Case EndTypeEnum.OnDate
        summary.Append(", until ")
        ' The short date format depends on the current culture.
        summary.Append(Me.EndDate.ToShortDateString())
    End Select
  End Sub
  ''' <summary>
  ''' Determines if a given day is a multiple of RepeatEvery away from 
  ''' the StartDate.
  ''' </summary>
  ''' <param name="eventDate">The day on which to check.</param>
  ''' <returns>True if eventDate is a multiple.</returns>
  Private Function IsMultipleOf(ByVal eventDate As Date) As Boolean
    ' An interval below 1 fails validation and matches no date. An interval of 1 matches every
    ' date, leaving the day-match checks to IsOccurring.
    If Me.RepeatEvery < 1 Then
      Return False
    ElseIf Me.RepeatEvery = 1 Then
      Return True
    Else
      Select Case Me.RepeatCycle
        Case RepeatCycleEnum.Daily
          ' Counts whole days from StartDate. Every 3 days: start plus 6 gives 6 Mod 3 = 0, a
          ' match, and start plus 7 does not.
          Return eventDate.Subtract(Me.StartDate).Days Mod Me.RepeatEvery = 0
        Case RepeatCycleEnum.Weekly
          ' Weeks are counted from StartDate, not from calendar weeks. With every 2 weeks, days 0
          ' to 6 are week 0 and match, days 7 to 13 are week 1 and do not, and days 14 to 20 match
          ' again.
          Return (eventDate.Subtract(Me.StartDate).Days \ 7) Mod Me.RepeatEvery = 0
        Case RepeatCycleEnum.Monthly
          ' The difference in calendar months, ignoring the day. A November start and a February
          ' event the next year give (12 + 2) - 11 = 3, which matches every 3 months.
          Return ((((eventDate.Year - Me.StartDate.Year) * 12) + eventDate.Month) - Me.StartDate.Month) Mod Me.RepeatEvery = 0
        Case RepeatCycleEnum.Yearly
          Return (eventDate.Year - Me.StartDate.Year) Mod Me.RepeatEvery = 0
        Case RepeatCycleEnum.None
          Return True
      End Select
      ' Reached only for a RepeatCycle outside the listed cases.
      Return False
    End If
  End Function
  ''' <summary>
  ''' Days 1 to 7 give 1, 8 to 14 give 2, 15 to 21 give 3, 22 to 28 give 4, and 29 to 31 give 5.
  ''' </summary>
  Private Function WeekOfMonth(ByVal theDate As Date) As Integer
    Return ((theDate.Day - 1) \ 7) + 1
  End Function

#End Region

#Region "Foundation Overrides"

  Public Overrides Function GetAlias() As String
    Return Me.Name
  End Function

  ''' <summary>
  ''' Returns False for any calendar that is not a NonWorkDayGlobalCalendar, including Nothing,
  ''' since TypeOf on Nothing is False.
  ''' </summary>
  Protected Overrides Function IsPermissionRelevant(ByVal permissionAssister As PermissionAssister) As Boolean
    If Not MyBase.IsPermissionRelevant(permissionAssister) Then
      Return False
    ElseIf Not TypeOf Me.Calendar Is NonWorkDayGlobalCalendar Then
      Return False
    Else
      Return True
    End If
  End Function

  ''' <summary>
  ''' Events on a global calendar also need Connectivity.IsOnline() to pass. Other events pass
  ''' whenever the base check does.
  ''' </summary>
  Protected Overrides Function IsBusinessRuleCompliant(ByVal permissionAssister As PermissionAssister) As Boolean
    If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then
      Return False
    ElseIf TypeOf Me.Calendar Is NonWorkDayGlobalCalendar Then
      Return Connectivity.IsOnline()
    Else
      Return True
    End If
  End Function

#End Region

#Region "IMsProjectExceptionDataSource"

  Private ReadOnly Property IMsProjectExceptionDataSource_RepeatsByCount As Boolean Implements IMsProjectExceptionDataSource.RepeatsByCount
    Get
      ' True only for a count-based end. Date-based and never-ending rules report False.
      Return (Me.EndType = EndTypeEnum.AfterOccurences)
    End Get
  End Property

  Private ReadOnly Property IMsProjectExceptionDataSource_StartDate As DateTime Implements IMsProjectExceptionDataSource.StartDate
    Get
      Return StartDate
    End Get
  End Property

  Private ReadOnly Property IMsProjectExceptionDataSource_EndDate As DateTime Implements IMsProjectExceptionDataSource.EndDate
    Get
      ' Reports StartDate unless the end type is OnDate.
      Return If(Me.EndType <> EndTypeEnum.OnDate, Me.StartDate, Me.EndDate)
    End Get
  End Property

  Private ReadOnly Property IMsProjectExceptionDataSource_RepeatCount As Integer Implements IMsProjectExceptionDataSource.RepeatCount
    Get
      ' Returns 0 for a never-ending or single-day event, and otherwise EndOccurences, even when
      ' EndType is OnDate.
      Return If(Me.EndType = EndTypeEnum.Never Or Me.RepeatCycle = RepeatCycleEnum.None, 0, Me.EndOccurences)
    End Get
  End Property

  Private ReadOnly Property IMsProjectExceptionDataSource_Name As String Implements IMsProjectExceptionDataSource.Name
    Get
      Return Me.Name
    End Get
  End Property

  Private ReadOnly Property IMsProjectExceptionDataSource_PeriodSkip As Integer Implements IMsProjectExceptionDataSource.PeriodSkip
    Get
      Return Me.RepeatEvery
    End Get
  End Property

  ''' <summary>
  ''' Combines the ticked weekdays as bit flags. If none are ticked, the result is 0.
  ''' </summary>
  Private ReadOnly Property IMsProjectExceptionDataSource_DaysOfWeek As MsProjectException.DaysOfWeekEnum Implements IMsProjectExceptionDataSource.DaysOfWeek
    Get
      Dim daysOfWeek As MsProjectException.DaysOfWeekEnum
      daysOfWeek = 0
      If Me.Sunday Then daysOfWeek = daysOfWeek Or MsProjectException.DaysOfWeekEnum.Sunday
      If Me.Monday Then daysOfWeek = daysOfWeek Or MsProjectException.DaysOfWeekEnum.Monday
      If Me.Tuesday Then daysOfWeek = daysOfWeek Or MsProjectException.DaysOfWeekEnum.Tuesday
      If Me.Wednesday Then daysOfWeek = daysOfWeek Or MsProjectException.DaysOfWeekEnum.Wednesday
      If Me.Thursday Then daysOfWeek = daysOfWeek Or MsProjectException.DaysOfWeekEnum.Thursday
      If Me.Friday Then daysOfWeek = daysOfWeek Or MsProjectException.DaysOfWeekEnum.Friday
      If Me.Saturday Then daysOfWeek = daysOfWeek Or MsProjectException.DaysOfWeekEnum.Saturday
      Return daysOfWeek
    End Get
  End Property

  Private ReadOnly Property IMsProjectExceptionDataSource_MonthItem As MsProjectException.MonthItemEnum Implements IMsProjectExceptionDataSource.MonthItem
    Get
      ' Uses the weekday of StartDate. Case Else cannot be reached for a valid DayOfWeek.
      Select Case Me.StartDate.DayOfWeek
        Case DayOfWeek.Sunday : Return MsProjectException.MonthItemEnum.Sunday
        Case DayOfWeek.Monday : Return MsProjectException.MonthItemEnum.Monday
        Case DayOfWeek.Tuesday : Return MsProjectException.MonthItemEnum.Tuesday
        Case DayOfWeek.Wednesday : Return MsProjectException.MonthItemEnum.Wednesday
        Case DayOfWeek.Thursday : Return MsProjectException.MonthItemEnum.Thursday
        Case DayOfWeek.Friday : Return MsProjectException.MonthItemEnum.Friday
        Case DayOfWeek.Saturday : Return MsProjectException.MonthItemEnum.Saturday
        Case Else : Throw New NotImplementedException(Me.StartDate.DayOfWeek.ToString() & " value is not implemented.")
      End Select
    End Get
  End Property

  Private ReadOnly Property IMsProjectExceptionDataSource_MonthPosition As MsProjectException.MonthPositionEnum Implements IMsProjectExceptionDataSource.MonthPosition
    Get
      ' Bucket 5 (days 29 to 31) maps to Last, so day 30 reports Last. Case Else cannot be
      ' reached, because WeekOfMonth never exceeds 5 for a valid day.
      Select Case Me.WeekOfMonth(Me.StartDate)
        Case 1 : Return MsProjectException.MonthPositionEnum.First
        Case 2 : Return MsProjectException.MonthPositionEnum.Second
        Case 3 : Return MsProjectException.MonthPositionEnum.Third
        Case 4 : Return MsProjectException.MonthPositionEnum.Fourth
        Case 5 : Return MsProjectException.MonthPositionEnum.Last
        Case Else : Throw New NotImplementedException(Me.WeekOfMonth(Me.StartDate) & " value is not implemented.")
      End Select
    End Get
  End Property

  Private ReadOnly Property IMsProjectExceptionDataSource_Month As MsProjectException.MonthEnum Implements IMsProjectExceptionDataSource.Month
    Get
      ' Month numbers 1 to 12 map in order. Case Else cannot be reached for a valid Date.
      Select Case Me.StartDate.Month
        Case 1 : Return MsProjectException.MonthEnum.January
        Case 2 : Return MsProjectException.MonthEnum.February
        Case 3 : Return MsProjectException.MonthEnum.March
        Case 4 : Return MsProjectException.MonthEnum.April
        Case 5 : Return MsProjectException.MonthEnum.May
        Case 6 : Return MsProjectException.MonthEnum.June
        Case 7 : Return MsProjectException.MonthEnum.July
        Case 8 : Return MsProjectException.MonthEnum.August
        Case 9 : Return MsProjectException.MonthEnum.September
        Case 10 : Return MsProjectException.MonthEnum.October
        Case 11 : Return MsProjectException.MonthEnum.November
        Case 12 : Return MsProjectException.MonthEnum.December
        Case Else : Throw New NotImplementedException(Me.StartDate.Month.ToString() & " value is not implemented.")
      End Select
    End Get
  End Property

  Private ReadOnly Property IMsProjectExceptionDataSource_MonthDay As Integer Implements IMsProjectExceptionDataSource.MonthDay
    Get
      Return Me.StartDate.Day
    End Get
  End Property

  Private ReadOnly Property IMsProjectExceptionDataSource_RepeatType As MsProjectException.RepeatType Implements IMsProjectExceptionDataSource.RepeatType
    Get
      ' None shares Daily. An unexpected MonthlyOption or RepeatCycle value throws
      ' NotImplementedException.
      Select Case Me.RepeatCycle
        Case RepeatCycleEnum.Daily, RepeatCycleEnum.None : Return MsProjectException.RepeatType.Daily
        Case RepeatCycleEnum.Weekly : Return MsProjectException.RepeatType.Weekly
        Case RepeatCycleEnum.Monthly
          Select Case Me.MonthlyOption
            Case MonthlyOptionEnum.DayOfMonth : Return MsProjectException.RepeatType.MonthlyByDay
            Case MonthlyOptionEnum.DayOfWeek : Return MsProjectException.RepeatType.MonthlyByWeekday
            Case Else : Throw New NotImplementedException(Me.MonthlyOption.ToString() & " value is not implemented.")
          End Select
        Case RepeatCycleEnum.Yearly : Return MsProjectException.RepeatType.Yearly
        Case Else : Throw New NotImplementedException(Me.RepeatCycle.ToString() & " value is not implemented.")
      End Select
    End Get
  End Property

#End Region

#Region "IOfflineSynchronisable"

  Public ReadOnly Property OfflineSyncTableName As String Implements OfflineSyncLog.IOfflineSynchronisable.OfflineSyncTableName
    Get
      ' The sync log uses the same table the entity is stored in.
      Return Me.DatabaseTableName
    End Get
  End Property

#End Region

#Region "SqlLoadBuilder"

  Public Const GLOBAL_NON_WORK_DAY_EVENT_DATABASE_TABLE As String = "GlobalNonWorkDayEvent"
  Public Const JOB_NON_WORK_DAY_EVENT_DATABASE_TABLE As String = "JobNonWorkDayEvent"

  ''' <summary>
  ''' Apart from EventID, each column goes through the public setters, which raise notifications and
  ''' validation. Those setters skip their default-filling branches only when IsLoading or
  ''' IsReloading is True.
  ''' </summary>
  Public Shared Function GetLoadBuilder() As NewSqlLoadBuilder(Of NonWorkDayEvent)
    Dim builder As NewOnSiteSqlLoadBuilder(Of NonWorkDayEvent)
    builder = OnSiteBusinessEntityBaseWithSavePattern.GetLoadBuilder(Of NonWorkDayEvent)()
    ' Writes the field directly, bypassing PrimaryKey's lazy generation. The id is applied only
    ' once.
    builder.AddColumn(Of NonWorkDayEvent, Guid)(EventIDDescriptor, Sub(e, ValueFromDatabase) e.m_EventID = ValueFromDatabase).OnlyLoadOnce = True
    builder.AddColumn(Of NonWorkDayEvent, String)(NameDescriptor, Sub(e, ValueFromDatabase) e.Name = ValueFromDatabase)
    builder.AddColumn(Of NonWorkDayEvent, Boolean)(NonWorkDayDescriptor, Sub(e, ValueFromDatabase) e.NonWorkDay = ValueFromDatabase)
    builder.AddColumn(Of NonWorkDayEvent, DateTime)(StartDateDescriptor, Sub(e, ValueFromDatabase) e.StartDate = ValueFromDatabase)
    builder.AddColumn(Of NonWorkDayEvent, Integer)(RepeatCycleDescriptor, Sub(e, ValueFromDatabase) e.RepeatCycle = ValueFromDatabase)
    ' Applied only to repeating events. A null column becomes 0, which fails the minimum of 1 and
    ' makes IsMultipleOf match nothing.
    builder.AddColumn(Of NonWorkDayEvent, Integer?)(RepeatEveryDescriptor, Sub(e, ValueFromDatabase)
                                                                             If e.RepeatCycle <> RepeatCycleEnum.None Then e.RepeatEvery = ValueFromDatabase.GetValueOrDefault()
                                                                           End Sub)
    ' Weekday columns are applied only for a Weekly cycle, and a null column reads as False.
    builder.AddColumn(Of NonWorkDayEvent, Boolean?)(MondayDescriptor, Sub(e, ValueFromDatabase)
                                                                        If e.RepeatCycle = RepeatCycleEnum.Weekly Then e.Monday = ValueFromDatabase.GetValueOrDefault()
                                                                      End Sub)
    builder.AddColumn(Of NonWorkDayEvent, Boolean?)(TuesdayDescriptor, Sub(e, ValueFromDatabase)
                                                                         If e.RepeatCycle = RepeatCycleEnum.Weekly Then e.Tuesday = ValueFromDatabase.GetValueOrDefault()
                                                                       End Sub)
    builder.AddColumn(Of NonWorkDayEvent, Boolean?)(WednesdayDescriptor, Sub(e, ValueFromDatabase)
                                                                           If e.RepeatCycle = RepeatCycleEnum.Weekly Then e.Wednesday = ValueFromDatabase.GetValueOrDefault()
                                                                         End Sub)
    builder.AddColumn(Of NonWorkDayEvent, Boolean?)(ThursdayDescriptor, Sub(e, ValueFromDatabase)
                                                                          If e.RepeatCycle = RepeatCycleEnum.Weekly Then e.Thursday = ValueFromDatabase.GetValueOrDefault()
                                                                        End Sub)
    builder.AddColumn(Of NonWorkDayEvent, Boolean?)(FridayDescriptor, Sub(e, ValueFromDatabase)
                                                                        If e.RepeatCycle = RepeatCycleEnum.Weekly Then e.Friday = ValueFromDatabase.GetValueOrDefault()
                                                                      End Sub)
    builder.AddColumn(Of NonWorkDayEvent, Boolean?)(SaturdayDescriptor, Sub(e, ValueFromDatabase)
                                                                          If e.RepeatCycle = RepeatCycleEnum.Weekly Then e.Saturday = ValueFromDatabase.GetValueOrDefault()
                                                                        End Sub)
    builder.AddColumn(Of NonWorkDayEvent, Boolean?)(SundayDescriptor, Sub(e, ValueFromDatabase)
                                                                        If e.RepeatCycle = RepeatCycleEnum.Weekly Then e.Sunday = ValueFromDatabase.GetValueOrDefault()
                                                                      End Sub)
    builder.AddColumn(Of NonWorkDayEvent, Integer?)(MonthlyOptionDescriptor, Sub(e, ValueFromDatabase)
                                                                               ' A null column falls back to DayOfMonth, the same
                                                                               ' default the RepeatCycle setter applies.
                                                                               If e.RepeatCycle = RepeatCycleEnum.Monthly Then e.MonthlyOption = If(ValueFromDatabase.HasValue, ValueFromDatabase.GetValueOrDefault(), MonthlyOptionEnum.DayOfMonth)
                                                                             End Sub)
    ' A non-null count sets the value first, then marks the end type as AfterOccurences. With both
    ' end columns null, EndType stays at its Never default.
    builder.AddColumn(Of NonWorkDayEvent, Integer?)(EndOccurencesDescriptor, Sub(e, ValueFromDatabase)
                                                                               If ValueFromDatabase.HasValue Then
                                                                                 e.EndOccurences = ValueFromDatabase.Value
                                                                                 e.EndType = EndTypeEnum.AfterOccurences
                                                                               End If
                                                                             End Sub)
    ' A non-null end date selects OnDate. Its EndType setter call skips the default-filling branch
    ' only while loading.
    builder.AddColumn(Of NonWorkDayEvent, Date?)(EndDateDescriptor, Sub(e, ValueFromDatabase)
                                                                      If ValueFromDatabase.HasValue Then
                                                                        e.EndDate = ValueFromDatabase.Value
                                                                        e.EndType = EndTypeEnum.OnDate
                                                                      End If
                                                                    End Sub)
    Return builder.GetSelf()
  End Function

  ''' <summary>
  ''' The nulls written here mirror the loader's inference, so saving and reloading restores the
  ''' same EndType and options.
  ''' </summary>
  Protected Overrides Function GetSaveBuilder() As SqlBuilder
    Dim builder As SqlBuilder
    builder = MyBase.GetSaveBuilder()
    builder.AddColumn(EventIDDescriptor, Me.PrimaryKey).IsPrimaryKeyColumn = True
    ' Finds the Calendar column's descriptor from the property expression and stores the
    ' calendar's key.
    builder.AddColumn(BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function() Me.Calendar), Me.Calendar.PrimaryKey)
    builder.AddColumn(NameDescriptor, Me.Name)
    builder.AddColumn(NonWorkDayDescriptor, Me.NonWorkDay)
    builder.AddColumn(StartDateDescriptor, Me.StartDate)
    builder.AddColumn(RepeatCycleDescriptor, Me.RepeatCycle)
    ' A single-day event stores no interval.
    builder.AddColumn(RepeatEveryDescriptor, If(Me.RepeatCycle = RepeatCycleEnum.None, CType(Nothing, Integer?), Me.RepeatEvery))
    builder.AddColumn(EndOccurencesDescriptor, If(Me.EndType <> EndTypeEnum.AfterOccurences, CType(Nothing, Integer?), Me.EndOccurences))
    builder.AddColumn(EndDateDescriptor, If(Me.EndType <> EndTypeEnum.OnDate, CType(Nothing, Date?), Me.EndDate))
    builder.AddColumn(MondayDescriptor, If(Me.RepeatCycle <> RepeatCycleEnum.Weekly, CType(Nothing, Boolean?), Me.Monday))
    builder.AddColumn(TuesdayDescriptor, If(Me.RepeatCycle <> RepeatCycleEnum.Weekly, CType(Nothing, Boolean?), Me.Tuesday))
    builder.AddColumn(WednesdayDescriptor, If(Me.RepeatCycle <> RepeatCycleEnum.Weekly, CType(Nothing, Boolean?), Me.Wednesday))
    builder.AddColumn(ThursdayDescriptor, If(Me.RepeatCycle <> RepeatCycleEnum.Weekly, CType(Nothing, Boolean?), Me.Thursday))
    builder.AddColumn(FridayDescriptor, If(Me.RepeatCycle <> RepeatCycleEnum.Weekly, CType(Nothing, Boolean?), Me.Friday))
    builder.AddColumn(SaturdayDescriptor, If(Me.RepeatCycle <> RepeatCycleEnum.Weekly, CType(Nothing, Boolean?), Me.Saturday))
    builder.AddColumn(SundayDescriptor, If(Me.RepeatCycle <> RepeatCycleEnum.Weekly, CType(Nothing, Boolean?), Me.Sunday))
    ' Stored as its Integer value, which the loader reads back as Integer?.
    builder.AddColumn(MonthlyOptionDescriptor, If(Me.RepeatCycle <> RepeatCycleEnum.Monthly, CType(Nothing, Integer?), CType(Me.MonthlyOption, Integer)))
    Return builder.GetSelf()
  End Function

#End Region

#Region "Data Validation"

  ''' <summary>
  ''' Read by CalculateEffectiveEndDate. While False, the count is ignored and the event is treated
  ''' as unbounded.
  ''' </summary>
  Private m_EndOccurencesIsValid As Boolean = True
  ''' <summary>
  ''' Runs every check in turn, each of which also runs from the setters on single edits.
  ''' </summary>
  Public Overrides Sub Validate()
    MyBase.Validate()
    ValidateStringProperty(NameDescriptor, Me.Name)
    ValidateEndOccurences()
    ValidateStartEndDates()
    ValidateContiguous()
  End Sub

  Private Sub ValidateEndOccurences()
    ' Resets to True first. Otherwise a stale False would make CalculateEffectiveEndDate return
    ' Date.MaxValue without throwing, and the overflow probe below would always pass.
    m_EndOccurencesIsValid = True
    ValidateIntegerProperty(EndOccurencesDescriptor, Me.EndOccurences)
    If Me.HasError(EndOccurencesDescriptor) Then
      m_EndOccurencesIsValid = False
    Else
      ' AddDays, AddMonths and AddYears throw past Date.MaxValue. A Yearly rule with thousands of
      ' occurrences would pass year 9999 and is caught here. Only the AfterOccurences path uses
      ' the count, so other end types never fail.
      Try
        Me.CalculateEffectiveEndDate()
      Catch ex As Exception
        SetError(EndOccurencesDescriptor, "The number of Occurences results in an End Date that is too large.")
        m_EndOccurencesIsValid = False
      End Try
    End If
  End Sub

  ''' <summary>
  ''' Checks ordering only for repeating events that end on a date, and equal dates are allowed.
  ''' Both errors are set or cleared together, so fixing either date clears both.
  ''' </summary>
  Private Sub ValidateStartEndDates()
    If Me.RepeatCycle <> RepeatCycleEnum.None AndAlso
      Me.EndType = EndTypeEnum.OnDate AndAlso Me.StartDate > Me.EndDate Then
      SetError(StartDateDescriptor, String.Format(
               "'{0}' cannot be greater than '{1}'.", StartDateDescriptor.FriendlyName, EndDateDescriptor.FriendlyName))
      SetError(EndDateDescriptor, String.Format(
               "'{1}' cannot be less than '{0}'.", StartDateDescriptor.FriendlyName, EndDateDescriptor.FriendlyName))
    Else
      SetError(StartDateDescriptor, Nothing)
      SetError(EndDateDescriptor, Nothing)
    End If
  End Sub

  ''' <summary>
  ''' The errors go on every field whose change could end the contiguous state. The clearing branch
  ''' re-runs integer validation for RepeatEvery instead of clearing it, so a value below 1 keeps
  ''' its error.
  ''' </summary>
  Private Sub ValidateContiguous()
    If Me.IsContiguous() Then
      Select Case Me.RepeatCycle
        Case RepeatCycleEnum.Daily
          Dim errorText As String = String.Format(
            "Setting '{0}' to '{1}' repeating every day results in this Event occuring continuously from {2:d} until the end of time.", EndTypeDescriptor.FriendlyName, Me.EndType.ToString().ToSpaceSeperatedPascalCaseString(), Me.StartDate)
          SetError(EndTypeDescriptor, errorText)
          SetError(RepeatEveryDescriptor, errorText)
        Case RepeatCycleEnum.Weekly
          Dim errorText As String = String.Format(
            "Setting all days on repating every week results in this Event occuring continuously from {0:d} until the end of time.", Me.StartDate)
          SetError(RepeatEveryDescriptor, errorText)
          SetError(MondayDescriptor, errorText)
          SetError(TuesdayDescriptor, errorText)
          SetError(WednesdayDescriptor, errorText)
          SetError(ThursdayDescriptor, errorText)
          SetError(FridayDescriptor, errorText)
          SetError(SaturdayDescriptor, errorText)
          SetError(SundayDescriptor, errorText)
      End Select
    Else
      SetError(EndTypeDescriptor, Nothing)
      ValidateIntegerProperty(RepeatEveryDescriptor, Me.RepeatEvery)
      SetError(MondayDescriptor, Nothing)
      SetError(TuesdayDescriptor, Nothing)
      SetError(WednesdayDescriptor, Nothing)
      SetError(ThursdayDescriptor, Nothing)
      SetError(FridayDescriptor, Nothing)
      SetError(SaturdayDescriptor, Nothing)
      SetError(SundayDescriptor, Nothing)
    End If
  End Sub

  ''' <summary>
  ''' True only for interval 1 with a Never end: Daily, or Weekly with all seven days ticked. Any
  ''' end type, a larger interval or a missing day makes it False.
  ''' </summary>
  Private Function IsContiguous() As Boolean
    If Me.RepeatEvery = 1 Then
      Select Case Me.RepeatCycle
        Case RepeatCycleEnum.Daily
          If Me.EndType = EndTypeEnum.Never Then
            Return True
          End If
        Case RepeatCycleEnum.Weekly
          If Me.EndType = EndTypeEnum.Never Then
            Return Me.Monday And Me.Tuesday And Me.Wednesday And Me.Thursday And Me.Friday And Me.Saturday And Me.Sunday
          End If
      End Select
    End If

    Return False
  End Function

#End Region

#Region "Comparers"

  Public Shared Function GetComparerByEventID() As CustomisableEqualityComparer(Of NonWorkDayEvent)
    ' The Static local is created on the first call and shared by all later callers. Equality and
    ' hashing use PrimaryKey, which gives an unsaved entity its Guid the first time it is
    ' compared.
    Static comparer As New CustomisableEqualityComparer(Of NonWorkDayEvent)() With {
      .ValueEqualsFunction = Function(x, y) x.PrimaryKey = y.PrimaryKey,
      .GetHashCodeFunction = Function(obj) obj.PrimaryKey.GetHashCode}
    Return comparer
  End Function

#End Region

End Class
