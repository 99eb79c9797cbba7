' Defines the three enumerations the sync group entity type settings use: data-sync filters,
' file-sync filters (the same values plus None), and the entity types a sync group configures.
Partial Public Class SyncGroupEntityType

    Public Enum DataSyncFilterEnum As Integer

        My
        Active
        All
        MyStaffGroups

    End Enum

    Public Enum FileSyncFilterEnum As Integer

        None
        My
        Active
        All
        MyStaffGroups

    End Enum

    Public Enum SyncActionEntityTypeEnum As Integer

        Job
        Client
        Person
        ServiceProvider
        Service

    End Enum

End Class
