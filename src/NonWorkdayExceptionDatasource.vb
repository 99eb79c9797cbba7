' Translates one NonWorkDayEvent into the fields of a recurring exception. These cover the start
' and end dates, how the repetition ends and its count, the interval and the selected weekdays.
' Month, week position, weekday and day number are all computed from the start date. RepeatType
' combines the event's repeat cycle and monthly option into a single value, and every property is
' recomputed from the wrapped event on each read.
Imports FenvoRix.Foundation

Public Class NonWorkdayExceptionDatasource
    Implements IMsProjectExceptionDataSource

    Private Sub New(ByVal nonWorkDayEvent As NonWorkDayEvent)
        m_NonWorkDayEvent = nonWorkDayEvent
    End Sub

    Private m_NonWorkDayEvent As NonWorkDayEvent

    Public ReadOnly Property RepeatsByCount As Boolean Implements IMsProjectExceptionDataSource.RepeatsByCount
        Get
            ' True only when the event ends after a fixed number of occurrences. Events that end
            ' on a date, or never end, report False.
            Return m_NonWorkDayEvent.EndType = NonWorkDayEvent.EndTypeEnum.AfterOccurences
        End Get
    End Property

    Public ReadOnly Property StartDate As Date Implements IMsProjectExceptionDataSource.StartDate
        Get
            Return m_NonWorkDayEvent.StartDate
        End Get
    End Property

    Public ReadOnly Property EndDate As Date Implements IMsProjectExceptionDataSource.EndDate
        Get
            ' Only an OnDate ending supplies its own end date. Any other ending returns the start
            ' date, which makes the range a single day.
            If m_NonWorkDayEvent.EndType = NonWorkDayEvent.EndTypeEnum.OnDate Then
                Return m_NonWorkDayEvent.EndDate
            Else
                Return m_NonWorkDayEvent.StartDate
            End If

        End Get
    End Property

    Public ReadOnly Property RepeatCount As Integer Implements IMsProjectExceptionDataSource.RepeatCount
        Get
            ' Zero is returned when the event never ends or does not repeat. Otherwise
            ' EndOccurences is returned even for date-ended events, so read it together with
            ' RepeatsByCount. Both operands of Or are always evaluated.
            If m_NonWorkDayEvent.EndType = NonWorkDayEvent.EndTypeEnum.Never Or m_NonWorkDayEvent.RepeatCycle = NonWorkDayEvent.RepeatCycleEnum.None Then
                Return 0
            Else
                Return m_NonWorkDayEvent.EndOccurences
            End If
        End Get
    End Property

    Public ReadOnly Property Name As String Implements IDataSourceBase.Name
        Get
            Return m_NonWorkDayEvent.Name
        End Get
    End Property

    Public ReadOnly Property PeriodSkip As Integer Implements IMsProjectExceptionDataSource.PeriodSkip
        Get
            Return m_NonWorkDayEvent.RepeatEvery
        End Get
    End Property

    Public ReadOnly Property DaysOfWeek As MsProjectException.DaysOfWeekEnum Implements IMsProjectExceptionDataSource.DaysOfWeek
        Get
            ' Starts with no flags and ORs in one flag per selected weekday. For example, Monday
            ' and Friday selected gives Monday Or Friday, while no selected days leaves zero.
            Dim allDaysSelected As MsProjectException.DaysOfWeekEnum = 0

            If m_NonWorkDayEvent.Sunday Then allDaysSelected = allDaysSelected Or MsProjectException.DaysOfWeekEnum.Sunday
            If m_NonWorkDayEvent.Monday Then allDaysSelected = allDaysSelected Or MsProjectException.DaysOfWeekEnum.Monday
            If m_NonWorkDayEvent.Tuesday Then allDaysSelected = allDaysSelected Or MsProjectException.DaysOfWeekEnum.Tuesday
            If m_NonWorkDayEvent.Wednesday Then allDaysSelected = allDaysSelected Or MsProjectException.DaysOfWeekEnum.Wednesday
            If m_NonWorkDayEvent.Thursday Then allDaysSelected = allDaysSelected Or MsProjectException.DaysOfWeekEnum.Thursday
            If m_NonWorkDayEvent.Friday Then allDaysSelected = allDaysSelected Or MsProjectException.DaysOfWeekEnum.Friday
            If m_NonWorkDayEvent.Saturday Then allDaysSelected = allDaysSelected Or MsProjectException.DaysOfWeekEnum.Saturday

            Return allDaysSelected
        End Get
    End Property

    Public ReadOnly Property MonthItem As FenvoRix.Foundation.MsProjectException.MonthItemEnum Implements IMsProjectExceptionDataSource.MonthItem
        Get
            ' Maps the start date's weekday one-to-one. DayOfWeek has exactly seven values, so a
            ' real date always matches one of the named cases.
            Select Case m_NonWorkDayEvent.StartDate.DayOfWeek
                Case DayOfWeek.Sunday
                    Return MsProjectException.MonthItemEnum.Sunday
                Case DayOfWeek.Monday
                    Return MsProjectException.MonthItemEnum.Monday
                Case DayOfWeek.Tuesday
                    Return MsProjectException.MonthItemEnum.Tuesday
                Case DayOfWeek.Wednesday
                    Return MsProjectException.MonthItemEnum.Wednesday
                Case DayOfWeek.Thursday
                    Return MsProjectException.MonthItemEnum.Thursday
                Case DayOfWeek.Friday
                    Return MsProjectException.MonthItemEnum.Friday
                Case DayOfWeek.Saturday
                    Return MsProjectException.MonthItemEnum.Saturday
                Case Else
                    Throw New NotImplementedException(m_NonWorkDayEvent.StartDate.DayOfWeek.ToString + " value is not implemented.")
            End Select
        End Get
    End Property

    Public ReadOnly Property MonthPosition As MsProjectException.MonthPositionEnum Implements IMsProjectExceptionDataSource.MonthPosition
        Get
            ' Finds which 7-day block of the month the start date falls in. Day 15 gives (15 - 1)
            ' \ 7 + 1 = 3, which is Third, and days 29 to 31 give 5. Because Day ranges from 1 to
            ' 31, the result is always between 1 and 5.
            Dim weekOfMonth As Integer = (m_NonWorkDayEvent.StartDate.Day - 1) \ 7 + 1
            Select Case weekOfMonth
                Case 1
                    Return MsProjectException.MonthPositionEnum.First
                Case 2
                    Return MsProjectException.MonthPositionEnum.Second
                Case 3
                    Return MsProjectException.MonthPositionEnum.Third
                Case 4
                    Return MsProjectException.MonthPositionEnum.Fourth
                Case 5
                    Return MsProjectException.MonthPositionEnum.Fifth
                Case Else
                    Throw New NotImplementedException(weekOfMonth & " value is not implemented.")
            End Select
        End Get
    End Property

    Public ReadOnly Property Month As MsProjectException.MonthEnum Implements IMsProjectExceptionDataSource.Month
        Get
            ' Month is always 1 to 12, so every real date maps to one named month.
            Select Case m_NonWorkDayEvent.StartDate.Month
                Case 1
                    Return MsProjectException.MonthEnum.January
                Case 2
                    Return MsProjectException.MonthEnum.February
                Case 3
                    Return MsProjectException.MonthEnum.March
                Case 4
                    Return MsProjectException.MonthEnum.April
                Case 5
                    Return MsProjectException.MonthEnum.May
                Case 6
                    Return MsProjectException.MonthEnum.June
                Case 7
                    Return MsProjectException.MonthEnum.July
                Case 8
                    Return MsProjectException.MonthEnum.August
                Case 9
                    Return MsProjectException.MonthEnum.September
                Case 10
                    Return MsProjectException.MonthEnum.October
                Case 11
                    Return MsProjectException.MonthEnum.November
                Case 12
                    Return MsProjectException.MonthEnum.December
                Case Else
                    Throw New NotImplementedException(m_NonWorkDayEvent.StartDate.Month.ToString + " value is not implemented.")
            End Select
        End Get
    End Property

    Public ReadOnly Property MonthDay As Integer Implements IMsProjectExceptionDataSource.MonthDay
        Get
            ' Returns the start date's day number, from 1 to 31.
            Return m_NonWorkDayEvent.StartDate.Day
        End Get

    End Property

    Public ReadOnly Property RepeatType As MsProjectException.RepeatType Implements IMsProjectExceptionDataSource.RepeatType
        Get
            ' Daily, weekly and yearly cycles map directly. A monthly cycle is split by
            ' MonthlyOption into a fixed date each month or a weekday position each month, and any
            ' other cycle or option value throws.
            Select Case m_NonWorkDayEvent.RepeatCycle
                Case NonWorkDayEvent.RepeatCycleEnum.Daily
                    Return MsProjectException.RepeatType.Daily
                Case NonWorkDayEvent.RepeatCycleEnum.None 'This case should not arise and should be evaluated during DAO
                    Return MsProjectException.RepeatType.Daily
                Case NonWorkDayEvent.RepeatCycleEnum.Weekly
                    Return MsProjectException.RepeatType.Weekly
                Case NonWorkDayEvent.RepeatCycleEnum.Monthly
                    Select Case m_NonWorkDayEvent.MonthlyOption
                        Case NonWorkDayEvent.MonthlyOptionEnum.DayOfMonth
                            Return MsProjectException.RepeatType.MonthlyDate
                        Case NonWorkDayEvent.MonthlyOptionEnum.DayOfWeek
                            Return MsProjectException.RepeatType.MonthlyDay
                        Case Else
                            Throw New NotImplementedException(m_NonWorkDayEvent.MonthlyOption.ToString + " value is not implemented.")
                    End Select
                Case NonWorkDayEvent.RepeatCycleEnum.Yearly
                    Return MsProjectException.RepeatType.Yearly
                Case Else
                    Throw New NotImplementedException(m_NonWorkDayEvent.RepeatCycle.ToString + " value is not implemented.")
            End Select
        End Get
    End Property
End Class
