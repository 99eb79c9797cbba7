''' <summary>
''' The ten offline synchronisation steps, numbered 1 to 10 so each value matches its step number,
''' followed by the statuses a step can report, from Skipped (0) to Exception (5).
''' </summary>
Public Enum OfflineSyncStepEnum
    Step01_PreparingOfflineDataForSynchronization = 1
    Step02_SendingDataToServer
    Step03_ExaminingFolderStructure_GettingOfflineFilesAndDirectories
    Step04_ExaminingFolderStructure_GettingOnlineFilesAndDirectories
    Step05_SendingFilesToServer
    Step06_RetrievingDataFromServer
    ''' <summary>
    ''' The online folder structure is examined a second time here, after data has been retrieved
    ''' and before files are fetched.
    ''' </summary>
    Step07_ExaminingFolderStructure_GettingOnlineFilesAndDirectories
    Step08_RetrievingFilesFromServer
    Step09_CleaningUpLocalFiles
    Step10_GoingOnlineOffline
End Enum

Public Enum OfflineSyncStatusEnum
    Skipped
    Waiting
    Running
    Success
    Warning
    Exception
End Enum
