''' <summary>
''' There are gaps at 1, 7–14, 16–22, 24 and 26. The members after DatabaseUpgrade = 2 run 3 to
''' 6.
''' </summary>
Public Enum OptionsDomainCodesEnum
	''' <summary>
	''' ShowLateCompletion has no explicit value, so it takes 0, which is also the value of any
	''' OptionsDomainCodesEnum variable left unassigned.
	''' </summary>
	ShowLateCompletion
	DatabaseUpgrade = 2
	ExecutiveReporterKey
	VariationsKey
	GST
	ShowMessageArea
	''' <summary>
	''' Every member from here to the end has an explicit value, so its code stays the same if
	''' members above are added, removed or reordered.
	''' </summary>
	BookedStartDateInfluencesPreferredStartDate = 15
	EmailValidationRule = 23
	DefaultPreferredCommunication = 25
	AddContactsWithoutEditing = 27
	AllowNAClientPortalMilestones = 28
	UpdateAppointmentItemReferences = 29
	AllowUseOfBulkCompleteSelectedActivitiesFunctionality = 30
	DefaultChangeServiceProviderWhenChangingActivities = 31
       GenerateWorkflowName = 32
       AutoCompleteBookingActivities = 33
       LockConvertedContactWorkflow = 34
       ClientCodeEnabled = 35
       EnableDuplicateContactWorkflowNameWarning = 36
       MobleApiEnabled = 37
   End Enum
