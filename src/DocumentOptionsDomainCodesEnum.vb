''' <summary>
''' Document option codes numbered from zero, with a separate enum below that chooses whether a
''' document is moved (0) or copied (1).
''' </summary>
Public Enum DocumentOptionsDomainCodesEnum
    DocumentDefaultMove
    DocumentDirectoryPadding
    DefaultGeneratedDocumentDisplay
    ShowAllDocumentTypes
    DefaultDocumentTypeForDownloadedHiaContracts
    ExpandAllDocumentTypesOnOpen
End Enum

Public Enum DocumentMoveOptionsEnum
    Move
    Copy
End Enum
