''' <summary>
''' Job option codes run from 0 to 4 and then from 7 to 10, so no member has 5 or 6.
''' </summary>
Public Enum JobOptionsDomainCodesEnum
	JobHeaderCalculations
	JobHeaderLights
	JobHeaderDates
	GenerateContractNo
	SubJobContractNoOptions
	WarnOverlappingStoppage = 7
	ClaimableStoppagesAffectContract
       UserChangeMasterSubDefault
       DefectLocationSource
   End Enum
