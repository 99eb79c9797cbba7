Imports System.ComponentModel

''' <summary>
''' UploadDownload is 0 and is the only member with Description text.
''' </summary>
Public Enum DatabaseStateActionEnum
    <Description("Upload/Download")> UploadDownload 'Indication to be displayed if the client database is in upload/download mode
    GoOffline
    GoOnline
End Enum
