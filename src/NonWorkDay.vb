''' <summary>
''' NonWorkDayCalendar used for Clients.
''' </summary>
Public Class NonWorkDayClientCalendar
    Inherits NonWorkDayWorkflowCalendar

    ''' <summary>
    ''' The table name is still supplied to the base class, even though these calendars are never
    ''' written.
    ''' </summary>
    Public Const CLIENT_NON_WORK_DAY_CALENDAR_DATABASE_TABLE As String = "ClientNonWorkDayCalendar"

    ''' <summary>
    ''' Provides a new NonWorkDayClientEvent to allow for the generic overriding of NonWorkDayEvent in CalendarController
    ''' </summary>
    Public Overrides Function GetNewEvent() As NonWorkDayEvent
        Return New NonWorkDayClientEvent()
    End Function

    Protected Overrides ReadOnly Property DatabaseTableName As String
        Get
            Return CLIENT_NON_WORK_DAY_CALENDAR_DATABASE_TABLE
        End Get
    End Property

    ''' <summary>
    ''' Client calendars exist only in memory and are never saved to the database.
    ''' </summary>
    Protected Overrides Function ShouldPersistEntityToDatabase() As Boolean
        Return False
    End Function

End Class

''' <summary>
''' NonWorkDayEvent used for Clients.
''' </summary>
Public Class NonWorkDayClientEvent
    Inherits NonWorkDayEvent
    Public Const CLIENT_NON_WORK_DAY_EVENT_DATABASE_TABLE As String = "ClientNonWorkDayEvent"

    Protected Overrides ReadOnly Property DatabaseTableName As String
        Get
            Return CLIENT_NON_WORK_DAY_EVENT_DATABASE_TABLE
        End Get
    End Property

    ''' <summary>
    ''' Client events are likewise never saved to the database.
    ''' </summary>
    Protected Overrides Function ShouldPersistEntityToDatabase() As Boolean
        Return False
    End Function
End Class
