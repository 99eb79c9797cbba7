' Stand-in for FenvoRix.Foundation (the maker's framework, which can't be had): the data sources a schedule export reads (project, tasks, resources, calendars, exceptions).

Namespace FenvoRix.Foundation

    ''' <summary>Anything a schedule shows under a name.</summary>
    Public Interface IDataSourceBase
        ReadOnly Property Name As String
    End Interface

    ''' <summary>A whole schedule: its start, calendars, tasks and resources.</summary>
    Public Interface IMicrosoftProjectDataSource
        Inherits IDataSourceBase
        ReadOnly Property StartDate As Date
        ReadOnly Property Calendars As IEnumerable(Of IMsProjectCalendarDatasource)
        ReadOnly Property Tasks As IEnumerable(Of IMsProjectTaskDataSource)
        ReadOnly Property Resources As IEnumerable(Of IMsProjectResourceDataSource)
    End Interface

    Public Interface IMsProjectTaskDataSource
        Inherits IDataSourceBase
        ReadOnly Property Start As Date
        ReadOnly Property Finish As Date
        ReadOnly Property Predecessors As IEnumerable(Of IMsProjectTaskDataSource)
        ReadOnly Property AssignedResources As IEnumerable(Of IMsProjectResourceDataSource)
        ReadOnly Property PercentComplete As Integer
        ReadOnly Property IsActive As Boolean
        Property Sequence As Integer
        Function ShouldResequenceAfterInsert() As Boolean
    End Interface

    Public Interface IMsProjectResourceDataSource
        Inherits IDataSourceBase
        ReadOnly Property Identifier As Object
    End Interface

    Public Interface IMsProjectCalendarDatasource
        Inherits IDataSourceBase
        ReadOnly Property Exceptions As IEnumerable(Of IMsProjectExceptionDataSource)
    End Interface

    ''' <summary>A calendar exception (non-working time), once or repeating.</summary>
    Public Interface IMsProjectExceptionDataSource
        Inherits IDataSourceBase
        ReadOnly Property RepeatsByCount As Boolean
        ReadOnly Property StartDate As Date
        ReadOnly Property EndDate As Date
        ReadOnly Property RepeatCount As Integer
        ReadOnly Property PeriodSkip As Integer
        ReadOnly Property DaysOfWeek As MsProjectException.DaysOfWeekEnum
        ReadOnly Property MonthItem As MsProjectException.MonthItemEnum
        ReadOnly Property MonthPosition As MsProjectException.MonthPositionEnum
        ReadOnly Property Month As MsProjectException.MonthEnum
        ReadOnly Property MonthDay As Integer
        ReadOnly Property RepeatType As MsProjectException.RepeatType
    End Interface

    ''' <summary>The enumerations of a calendar exception. Where the callers name one value two ways, both names stand.</summary>
    Public NotInheritable Class MsProjectException

        Private Sub New()
        End Sub

        Public Enum RepeatType
            Daily = 1
            Weekly = 2
            MonthlyDate = 3
            MonthlyByDay = MonthlyDate
            MonthlyDay = 4
            MonthlyByWeekday = MonthlyDay
            Yearly = 5
        End Enum

        <Flags()>
        Public Enum DaysOfWeekEnum
            Sunday = 1
            Monday = 2
            Tuesday = 4
            Wednesday = 8
            Thursday = 16
            Friday = 32
            Saturday = 64
        End Enum

        Public Enum MonthItemEnum
            Sunday = 1
            Monday = 2
            Tuesday = 3
            Wednesday = 4
            Thursday = 5
            Friday = 6
            Saturday = 7
        End Enum

        Public Enum MonthPositionEnum
            First = 1
            Second = 2
            Third = 3
            Fourth = 4
            Fifth = 5
            Last = Fifth
        End Enum

        Public Enum MonthEnum
            January = 1
            February = 2
            March = 3
            April = 4
            May = 5
            June = 6
            July = 7
            August = 8
            September = 9
            October = 10
            November = 11
            December = 12
        End Enum

    End Class

End Namespace
