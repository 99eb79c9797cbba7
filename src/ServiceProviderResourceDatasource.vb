' Presents a service provider as a resource, using its identifying string as the name and its
' ServiceProviderID as the identifier.
Imports FenvoRix.Foundation

Public Class ServiceProviderResourceDatasource
    Implements IMsProjectResourceDataSource

    Public Sub New(ByVal serviceProvider As ServiceProvider)
        m_SourceServiceProvider = serviceProvider
    End Sub

    Private m_SourceServiceProvider As ServiceProvider

    Public ReadOnly Property Name As String Implements IDataSourceBase.Name
        Get
            Return m_SourceServiceProvider.IdentifyingString
        End Get
    End Property

    Public ReadOnly Property Identifier As Object Implements IMsProjectResourceDataSource.Identifier
        Get
            ' The identifier is typed as Object, so compare identifiers with Equals rather than by
            ' reference.
            Return m_SourceServiceProvider.ServiceProviderID
        End Get
    End Property

End Class
