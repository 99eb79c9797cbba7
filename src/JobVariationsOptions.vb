''' <summary>
''' Job variation option codes, plus a choice of showing variation activities by reference or by
''' summary.
''' </summary>
Public Enum JobVariationOptionsCodeNumbersEnum
	DefaultMarkUpPercentage
	VariationAcceptanceStoppage
	VariationActivityDescriptionDisplay
	VariationReferenceGeneration
End Enum

Public Enum VariationActivityDescriptionDisplay
	Reference
	Summary
End Enum
