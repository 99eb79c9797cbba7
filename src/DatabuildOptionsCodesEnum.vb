''' <summary>
''' Databuild option codes run from 1 to 4, and then WarnWhenClientWorkflowNamesAreTooLong is set to
''' 6, so no member has 5.
''' </summary>
Public Enum DatabuildOptionsCodesEnum
	GenerateDatabuildNo = 1
	PushJobsDBCodeToClient
	DatabuildOrdersOverviewPollingInterval
	AutoOkToPay
	WarnWhenClientWorkflowNamesAreTooLong = 6
End Enum
