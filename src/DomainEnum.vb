''' <summary>
''' Numbers the domains that the option-code enums belong to. Values follow declaration order except
''' where set explicitly: Options is 0 and Gateway is 2, so no domain has 1, and VariationReferences
''' is 10 after WorkRelease at 8, so none has 9.
''' </summary>
Public Enum DomainEnum
    Options
    Gateway = 2
    VariationStatus
    DataGridViewRowFormat
    VariationApprovals
    VariationReasons
    JobActivityDataGridViewRowFormat
    WorkRelease
    VariationReferences = 10
    VariationSummaries
    ServiceProviderEntityTypes
    ServiceProviderStatutoryRequirements
    ServiceProviderProblemStates
    ServiceProviderOptions
    Messages
    PersonRelationshipDescriptions
    MessageOptions
    OfflineSynchronisation
    JobOptions
    ReferralSources
    ContactProblems
    DatabuildAuthPercentages
    Honorifics
    ContactWorkflowNames
    JobVariationOptions
    Databuild
    Hia
    DocumentOptions
    OnSiteServiceOptions
    SMS
    ''' <summary>
    ''' Counting on from VariationReferences = 10, this member is 32 and Workbenches is 33, so
    ''' inserting a member anywhere above shifts every value below it.
    ''' </summary>
    DefectReportColumnStates
    ' Domains that Code's permission rules name but that this program keeps no codes in.
    Workbenches
    WebsitePositions
    WebsiteStylings
    WebsiteNavigation
    Background
    Significance
    Dimension
    Value
    Uncertainty
    Timeframe
    Underpinning
    Concern
    StoreScanResultStage
End Enum
