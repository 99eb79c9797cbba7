''' <summary>
''' On-site service option codes numbered 1 to 3.
''' </summary>
Public Enum OnSiteServiceOptionsEnum
    OnSiteServiceConnection = 1
    OnSiteServiceEnabledComponents
    OnSiteServiceCachedMetaDataLastRunTime
End Enum

''' <summary>
''' The Flags attribute lets components combine as bits; ReportEmailer Or ServiceProviderOverride
''' gives 3, meaning both are enabled.
''' </summary>
<Flags()>
Public Enum OnSiteServiceComponentsEnum
    ReportEmailer = 1
    ServiceProviderOverride = 2
End Enum
