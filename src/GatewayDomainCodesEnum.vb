''' <summary>
''' Gateway codes start at 4, so DocumentImporterGateway is 5 and SyncDatabuildJobContractValues is
''' 6.
''' </summary>
Public Enum GatewayDomainCodesEnum
    EnabledGateways = 4
    DocumentImporterGateway
    SyncDatabuildJobContractValues
End Enum
