' Adapts one Activity to the IMsProjectTaskDataSource task shape, reading each value from the
' wrapped activity every time it is asked for. JobProjectDatasource creates one wrapper per job
' activity. Predecessors creates further wrappers for linked activities, so the task graph is
' built only as callers enumerate it.
Imports FenvoRix.Foundation

Public Class ActivityTaskDatasource
    Implements IMsProjectTaskDataSource

    Private m_SourceActivity As Activity

    Public Sub New(ByVal activity As Activity)
        m_SourceActivity = activity
    End Sub

    Public ReadOnly Property Name As String Implements IDataSourceBase.Name
        Get
            Return m_SourceActivity.Description
        End Get
    End Property

    Public ReadOnly Property Start As Date Implements IMsProjectTaskDataSource.Start
        Get
            Return m_SourceActivity.PreferredStartDate
        End Get
    End Property

    Public ReadOnly Property Finish As Date Implements IMsProjectTaskDataSource.Finish
        Get
            Return m_SourceActivity.PreferredCompletionDate
        End Get
    End Property

    Public ReadOnly Property Predecessors As IEnumerable(Of IMsProjectTaskDataSource) Implements IMsProjectTaskDataSource.Predecessors
        Get
            ' Lazily wraps each predecessor link's DestinationActivity in a fresh wrapper. Every
            ' enumeration creates new instances, so two reads never return the same objects.
            Return m_SourceActivity.Predecessors.Select(Function(x) New ActivityTaskDatasource(x.DestinationActivity))
        End Get
    End Property

    Public ReadOnly Property AssignedResources As IEnumerable(Of IMsProjectResourceDataSource) Implements IMsProjectTaskDataSource.AssignedResources
        Get
            ' Always yields exactly one resource. When no provider is assigned,
            ' ServiceProvider.EmptyServiceProvider is wrapped instead, so consumers never receive
            ' an empty list.
            If m_SourceActivity.ServiceProvider Is Nothing Then
                Return {New ServiceProviderResourceDatasource(ServiceProvider.EmptyServiceProvider)}
            Else
                Return {New ServiceProviderResourceDatasource(m_SourceActivity.ServiceProvider)}
            End If
        End Get
    End Property

    Public ReadOnly Property PercentComplete As Integer Implements IMsProjectTaskDataSource.PercentComplete
        Get
            ' Completion is all-or-nothing: only 0 or 100 is ever reported.
            If m_SourceActivity.IsComplete Then
                Return 100
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property IsActive As Boolean Implements IMsProjectTaskDataSource.IsActive
        Get
            ' A task counts as active unless its activity is flagged NotApplicable.
            Return (Not m_SourceActivity.NotApplicable)
        End Get
    End Property

    Public Property Sequence As Integer Implements IMsProjectTaskDataSource.Sequence
        Get
            Return m_SourceActivity.Sequence
        End Get
        Set(ByVal value As Integer)
            'this is read only
            Throw New NotImplementedException
        End Set
    End Property

    Public Function ShouldResequenceAfterInsert() As Boolean Implements IMsProjectTaskDataSource.ShouldResequenceAfterInsert
        Return m_SourceActivity.ShouldResequenceAfterInsert
    End Function
End Class
