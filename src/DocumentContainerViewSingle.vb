Imports FenvoRix.Foundation

''' <summary>
''' Represents a single view on the referenced document. (The original actual document container you are viewing.)
''' </summary>
''' <remarks></remarks>
Public Class DocumentContainerViewSingle
    Inherits DocumentContainerView

    Private m_ReferencedContainer As IDocumentContainer

    ''' <summary>
    ''' Private, so instances come only from GetSingleContainerView.
    ''' </summary>
    Private Sub New(sourceDocumentContainer As IDocumentContainer, referencedContainer As IDocumentContainer)
        MyBase.New(sourceDocumentContainer)

        m_ReferencedContainer = referencedContainer
    End Sub

    Public Overrides ReadOnly Property Documents As DocumentCollection_Base

        Get
            Return m_ReferencedContainer.Documents()
        End Get

    End Property

    Public Overrides ReadOnly Property DocumentViews As IEnumerable(Of DocumentView)
        Get
            ' This Static local is built on the first read and kept for the life of this instance.
            ' Documents added later to the referenced container do not appear here. Each view is
            ' tied to the referenced container.
            Static dc As IEnumerable(Of DocumentView) = (From d As Document In Documents.ToList).Select(Function(d) New DocumentView(d, m_ReferencedContainer)).ToList()
            Return dc
        End Get
    End Property

#Region "View / Perspective Settings"
    ''' <summary>
    ''' As per the document container. Revert to it unless being viewed in a different context.
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property ReferencedContainer As IDocumentContainer
        Get
            Return Me.m_ReferencedContainer
        End Get
    End Property

#End Region

#Region "IDocumentContainer Members"
    ''' <summary>
    ''' As per the document container. Revet to it unless being viewed in a different context.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public Overrides ReadOnly Property DocumentContainerDescription() As String
        Get
            Return Me.m_ReferencedContainer.DocumentContainerDescription()
        End Get
    End Property

    ''' <summary>
    ''' As per the document container. Revet to it unless being viewed in a different context.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public Overrides ReadOnly Property DocumentContainerPrimaryKeyName() As String
        Get
            Return Me.m_ReferencedContainer.DocumentContainerPrimaryKeyName
        End Get
    End Property

    ''' <summary>
    ''' Do not want this to register any subnodes since it is a single to the documents viewed.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public Overrides ReadOnly Property SubNodes As IEnumerable(Of DocumentContainerView)
        Get
            Return Enumerable.Empty(Of DocumentContainerView)
        End Get
    End Property

    Public Overrides ReadOnly Property ContainsPrimaryContainersView() As Boolean
        Get
            ' True only when the view shows its own source container's documents.
            Return Me.ReferencedContainer Is Me.SourceDocumentContainer
        End Get
    End Property


#End Region

    Public Shared Function GetSingleContainerView(sourceDocumentContainer As IDocumentContainer, referencedDocumentContainer As IDocumentContainer) As DocumentContainerView
        Return New DocumentContainerViewSingle(sourceDocumentContainer, referencedDocumentContainer)
    End Function

    ''' <summary>
    ''' We need to deal with certain situations where documents lists are not expanded fully to improve performance. Particularly with deserialised containers.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub EnsureDocumentsAreLateLoaded(Optional sqlConn As SqlClient.SqlConnection = Nothing, Optional sqlTrans As SqlClient.SqlTransaction = Nothing)
        'Just call for the referenced container.
        m_ReferencedContainer.EnsureDocumentsAreLateLoaded(sqlConn, sqlTrans)
    End Sub

    ''' <summary>
    ''' Returns whether a document container has a document. This is called once and then should be used as a cached value since it does a database lookup.
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function DoesDocumentContainerHaveDocuments_Internal(Optional sqlConn As SqlClient.SqlConnection = Nothing, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Boolean
        'Check whether we already downloaded the documents. If so check if any exist.
        If m_ReferencedContainer.IsDocumentsInstantiated() Then
            ' When documents are already loaded, the answer comes from memory without a query. An
            ' empty collection gives False.
            Return m_ReferencedContainer.Documents.Any()
        End If

        'We did not download the documents yet. Check if any documents exist in the server.

        'Get SQL.
        If sqlConn Is Nothing Then
            ' With no caller connection, this opens one and recurses into the Else branch with it
            ' and no transaction. The connection is disposed after the result is read.
            Using conn As SqlClient.SqlConnection = OnSiteBusinessEntityBase.Connectivity.GetSqlConnection()
                conn.Open()
                Return DoesDocumentContainerHaveDocuments_Internal(conn)
            End Using
        Else
            ' Queries with the referenced container's key and reference table, not the source's.
            Return ReferencedContainer.CalculateContainerHasDocuments(sqlConn, sqlTrans)
        End If
    End Function

    Protected Overrides Function GetReferencedDocumentContainer() As IDocumentContainer
        Return m_ReferencedContainer
    End Function
End Class
