''' <summary>
''' Offline synchronisation codes set explicitly to 1 and 3, so no member has 2.
''' </summary>
Public Enum OfflineSynchronisationDomainCodesEnum
	SyncReminder = 1
	MinimumNetworkSpeed = 3
End Enum
