''' <summary>
''' SMS domain codes numbered from zero, from SMSEnabled to WorkReleaseSMS.
''' </summary>
Public Enum SMSDomainCodesEnum
	SMSEnabled
	SMSTestMode
	MessageMediaAuthentication
	WorkReleaseSMS
End Enum
