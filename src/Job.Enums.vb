' Nested enumerations of the partial Job class. The first three start at 1 through an explicit
' &H1, so none of them has a member with the value zero, while the rest start at zero.
Imports FenvoRix.SharedEnums
Imports FenvoRix.OnSiteBusinessEntities.Inspections
Imports DocumentFormat.OpenXml
Imports System.Net.Http
Imports FenvoRix.SVG
Imports FenvoRix.Foundation
Imports DocumentFormat.OpenXml.Wordprocessing
Imports FenvoRix.OnSiteBusinessEntities.ActivityTreeHelpers
Imports FenvoRix.OnSiteBusinessEntities.Calculators
Imports System.Runtime.CompilerServices

Partial Public Class Job
	Inherits ProductionWorkflow(Of JobActivity)
	Implements OfflineSyncLog.IOfflineSynchronisable, IMessageContainer, ICustomControlValueContainer, IRootDocumentContainer

	Public Enum JobHeaderLightsEnum
		ContractOnTime = &H1 'start at 1
		BaselineOnTime
	End Enum

	Public Enum JobHeaderDatesEnum
		ContractDates = &H1 'start at 1
		JobDates
	End Enum

	Public Enum JobEarlyLateCalculationDatesEnum
		ContractEndDate = &H1
		BaselineEndDate
	End Enum

	''' <summary>
	''' Disabled is 0, so a field of this type that was never set reads as Disabled.
	''' </summary>
	Public Enum JobDatabuildContractGenerationStateEnum
		Disabled
		AutomaticGeneration
		CopyJobContract
	End Enum

	Public Enum TimelineProgressStatusEnum
		NotApplicable
		OnTime
		Late
		FinishedLate
		FinishedOnTime
	End Enum

	''' <summary>
	''' Stored as Short rather than the default Integer.
	''' </summary>
	Public Enum e_ExtrnallyTracked As Short
		NotTracked
		Tracked
	End Enum

End Class
