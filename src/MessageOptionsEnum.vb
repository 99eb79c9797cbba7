''' <summary>
''' Message option codes numbered from zero in declaration order.
''' </summary>
Public Enum MessageOptionsEnum
	ShowJobReplies
	ShowActivityReplies
	AlertControlPollingInterval
	ShowPersonReplies
	ShowClientReplies
	BringAlertControlToFront
End Enum
