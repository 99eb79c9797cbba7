''' <summary>
''' Job activity row-format codes, from Completed at 0 to ShouldColourClientPortalMilestones at 4.
''' </summary>
Public Enum JobActivityDataGridViewRowFormatDomainCodesEnum
    Completed
    Late
    Stoppage
    BoldMilestones
    ShouldColourClientPortalMilestones
End Enum
