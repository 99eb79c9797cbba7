''' <summary>
''' Exposes offline synchronisation settings read from configured codes in the
''' OfflineSynchronisation domain. Each property falls back to a built-in default when the code's
''' field is empty, and Options hands out one shared instance created on its first call.
''' </summary>
Public Class OfflineSynchronisation : Inherits OnSiteBusinessEntityBase

    Public Shared Function Options() As OfflineSynchronisationOptions
        ' A Static local is initialised once and then returned on every later call.
        Static value As New OfflineSynchronisationOptions
        Return value
    End Function

    Public Class OfflineSynchronisationOptions
        Inherits OnSiteBusinessEntityBaseOptions

        Protected Friend Sub New()
        End Sub

        Public ReadOnly Property AllowSyncReminder As Boolean
            Get
                Return Me.GetCode(DomainEnum.OfflineSynchronisation, OfflineSynchronisationDomainCodesEnum.SyncReminder).Boolean2.GetValueOrDefault
            End Get
        End Property

        ''' <summary>
        ''' With unit "m" the default is 2880 minutes, and with any other unit it is 48 hours.
        ''' </summary>
        Public ReadOnly Property AcceptableNonSyncInterval As Integer
            Get
                ' An empty Integer1 gives 2 days in the unit of AcceptableNonSyncIntervalType.
                Return Me.GetCode(DomainEnum.OfflineSynchronisation, OfflineSynchronisationDomainCodesEnum.SyncReminder).Integer1 _
                    .GetValueOrDefault(If(Me.AcceptableNonSyncIntervalType = INTERVAL_TYPE_MINUTES, 2 * 24 * 60, 2 * 24)) ' 2 days
            End Get
        End Property

        Public Const INTERVAL_TYPE_HOURS As String = "h"
        Public Const INTERVAL_TYPE_MINUTES As String = "m"

        Public ReadOnly Property AcceptableNonSyncIntervalType As String
            Get
                ' Only Nothing falls back to hours, and any stored value other than "m" is also
                ' treated as hours by AcceptableNonSyncInterval.
                Return If(Me.GetCode(DomainEnum.OfflineSynchronisation, OfflineSynchronisationDomainCodesEnum.SyncReminder).Field2, INTERVAL_TYPE_HOURS)
            End Get
        End Property

        ''' <summary>
        ''' With unit "m" the default is 60 minutes, and with any other unit it is 1 hour.
        ''' </summary>
        Public ReadOnly Property SyncReminderSnoozeInterval As Integer
            Get
                ' An empty Integer2 gives 1 hour in the unit of SyncReminderSnoozeIntervalType.
                Return Me.GetCode(DomainEnum.OfflineSynchronisation, OfflineSynchronisationDomainCodesEnum.SyncReminder).Integer2 _
                    .GetValueOrDefault(If(Me.SyncReminderSnoozeIntervalType = INTERVAL_TYPE_MINUTES, 1 * 60, 1)) ' 1 hour
            End Get
        End Property

        Public ReadOnly Property SyncReminderSnoozeIntervalType As String
            Get
                ' Uses Field3 of the same SyncReminder code, falling back to hours only when it is
                ' Nothing.
                Return If(Me.GetCode(DomainEnum.OfflineSynchronisation, OfflineSynchronisationDomainCodesEnum.SyncReminder).Field3, INTERVAL_TYPE_HOURS)
            End Get
        End Property

        Public ReadOnly Property MinimumNetworkSpeed As Integer
            Get
                '' The integer value will default to 30 in case the Code is incorrectly setup (has no value)
                Return Me.GetCode(DomainEnum.OfflineSynchronisation, OfflineSynchronisationDomainCodesEnum.MinimumNetworkSpeed).Integer1.GetValueOrDefault(30)
            End Get
        End Property

    End Class

End Class
