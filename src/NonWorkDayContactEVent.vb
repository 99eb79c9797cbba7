''' <summary>
''' A non-work-day event for contacts with its own table name, and it reports that it is not to be
''' persisted.
''' </summary>
Public Class NonWorkDayContactEvent
	Inherits NonWorkDayEvent

	Public Const CONTACT_NON_WORK_DAY_EVENT_DATABASE_TABLE As String = "ContactNonWorkDayEvent"

	Protected Overrides ReadOnly Property DatabaseTableName As String
		Get
			Return CONTACT_NON_WORK_DAY_EVENT_DATABASE_TABLE
		End Get
	End Property

	Protected Overrides Function ShouldPersistEntityToDatabase() As Boolean
		Return False
	End Function
End Class
