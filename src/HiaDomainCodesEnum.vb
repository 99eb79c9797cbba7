''' <summary>
''' Hia domain codes numbered from zero: HiaUserLoginRedirectUrl is 0 and HiaUserLoginHtmlElementIDs
''' is 1.
''' </summary>
Public Enum HiaDomainCodesEnum
	HiaUserLoginRedirectUrl
	HiaUserLoginHtmlElementIDs
End Enum
