Imports FenvoRix.Foundation

''' <summary>
''' Pairs a document with the container it is shown under, so one document can appear once per
''' container.
''' </summary>
Public Class DocumentView
    Implements IDataKey

#Region "Statics"
    ''' <summary>
    ''' These fixed descriptors only label the key elements. They are shared so every view's key
    ''' is built the same way.
    ''' </summary>
    Private Shared DummyProperty1 As New BusinessEntityPropertyDescriptor("Dummy1")
    Private Shared DummyProperty2 As New BusinessEntityPropertyDescriptor("Dummy2")
#End Region

#Region "Private and public variables"
    ''' <summary>
    ''' The container that actually owns the document being viewed here.
    ''' For example on the Task Steps level this might be a Product with the Task Step having sidebar items implemented.
    ''' Otherwise without sidebar documents it should be the edit Actvity similar to the ReferencedDocument.OwningContainer
    ''' </summary>
    ''' <remarks></remarks>
    Private m_OwningContainer As IDocumentContainer

    ''' <summary>
    ''' The document that has actually been added to the App.
    ''' </summary>
    ''' <remarks></remarks>
    Private m_RefernecedDocument As Document

#End Region

#Region "Constructors"
    Public Sub New(document As Document, owningDocumentContainer As IDocumentContainer)
        m_RefernecedDocument = document
        m_OwningContainer = owningDocumentContainer
    End Sub
#End Region

    Public ReadOnly Property ReferencedContainer As IDocumentContainer
        Get
            Return m_OwningContainer
        End Get
    End Property

    Public ReadOnly Property ReferencedDocument As Document
        Get
            Return m_RefernecedDocument
        End Get
    End Property

    ''' <summary>
    ''' The key is the document key, plus the owning container's key when that container
    ''' implements IDataKey. The same document under two such containers gives two distinct
    ''' keys, so both survive de-duplication by DataKey.
    ''' </summary>
    Public Property DataKey As DataKey Implements IDataKey.DataKey
        Get
            'If the container (owner) is not a data key itself then just return the document using a dummy tuple.
            Dim dk As IDataKey = TryCast(m_OwningContainer, IDataKey)
            If (dk Is Nothing) Then
                Return New DataKey(Of DataKey) With {.Element1 = .GetNewElement(DummyProperty1, m_RefernecedDocument.DataKey)}
            Else
                Return New DataKey(Of DataKey, DataKey) With {.Element1 = .GetNewElement(DummyProperty1, m_RefernecedDocument.DataKey), .Element2 = .GetNewElement(DummyProperty2, dk.DataKey)}
            End If
        End Get
        Set(ByVal value As DataKey)
            ' Any assignment throws.
            Throw New NotImplementedException("DocumentView does not implement the setting of IDataKey")
        End Set
    End Property

End Class
