''' <summary>
''' Work release codes for activity and defect dates, booking behaviour and email attachments. The
''' members count from 0 to 10, and BookingGenerateAndSend is set to 12, so 11 has no member; the
''' members after it run from 13 to 23.
''' </summary>
Public Enum WorkReleaseDomainCodesEnum
	ActivityBooked
	ActivityForecastedStart
	ActivityStart
	ActivityForecastedCompletion
	ActivityCompletion
	ActivityContactNameAndContactInfo
	DefectBooked
	DefectForecastedStart
	DefectStart
	DefectForecastedCompletion
	DefectCompletion
	BookingGenerateAndSend = 12
	BookingDuplicateMessage
	BookingBookMasterSubJobActivities
	EmailAttachWorkRelease
	EmailAttachDefectWorkRelease
	ActivityBookedCompletion
	DefectBookedCompletion
	AutomaticallySelectOrders
	ActivityDefectDetail
	ActivityDefectAction
	ActivityDefectLocation
	AllowNonCompliantServiceProviders
End Enum
