''' <summary>
''' A non-work-day calendar for contacts, stored under its own table name and creating
''' contact-specific events.
''' </summary>
Public Class NonWorkDayContactCalendar
	Inherits NonWorkDayWorkflowCalendar

	Public Const CONTACT_NON_WORK_DAY_CALENDAR_DATABASE_TABLE As String = "ContactNonWorkDayCalendar"

	Protected Overrides ReadOnly Property DatabaseTableName As String
		Get
			Return CONTACT_NON_WORK_DAY_CALENDAR_DATABASE_TABLE
		End Get
	End Property

	''' <summary>
	''' Returns False, so this calendar reports that it is not to be persisted itself.
	''' </summary>
	Protected Overrides Function ShouldPersistEntityToDatabase() As Boolean
		Return False
	End Function

	''' <summary>
	''' Events created from this calendar are contact events, which use their own table.
	''' </summary>
	Public Overrides Function GetNewEvent() As NonWorkDayEvent
		Return New NonWorkDayContactEvent()
	End Function

End Class
