''' <summary>
''' Service provider option codes 0 and 1, then AbnOptions fixed at 4.
''' </summary>
Public Enum ServiceProviderOptionsEnum
	ComplianceLeewayPeriod
	LeadUpPeriod
	AbnOptions = 4
End Enum
