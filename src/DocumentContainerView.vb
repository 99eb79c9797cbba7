Imports FenvoRix.Foundation

''' <summary>
''' Represents a collection of containers. Can be recursive when using nodes.
''' </summary>
''' <remarks></remarks>
Public MustInherit Class DocumentContainerView
    Implements IDocumentContainer


    ''' <summary>
    ''' Shared document container view permissions.
    ''' </summary>
    Private Class DocumentContainerViewPermissionAssistor
        Inherits IDocumentContainer.DocumentPermissionAssister

        ''' <summary>
        ''' As per the document container. Revert to it unless being viewed in a different context.
        ''' </summary>
        ''' <remarks></remarks>
        Private m_sourceDocumentContainer As IDocumentContainer

        ''' <summary>
        ''' If the document is being viewd in the context of a different document container to it's source then we must inhibit adding, linking unlink and any permissions to do with that.
        ''' </summary>
        ''' <remarks></remarks>
        Private m_ReferencedDocumentContainer As IDocumentContainer

        ''' <summary>
        ''' referencedDocumentContainer is Nothing for node views.
        ''' </summary>
        Public Sub New(sourceDocumentContainer As IDocumentContainer, referencedDocumentContainer As IDocumentContainer)
            Me.m_sourceDocumentContainer = sourceDocumentContainer
            Me.m_ReferencedDocumentContainer = referencedDocumentContainer
        End Sub

        ''' <summary>
        ''' Gets the permission type that we should use based on the permission assister.
        ''' </summary>
        ''' <param name="permissionAssister"></param>
        ''' <returns></returns>
        Public Overrides Function GetPermissionCode(ByVal permissionAssister As PermissionAssister) As Nullable(Of PermissionCodeEnum)
            'We know the referened document, simply revert to it.
            Return m_sourceDocumentContainer.GetPermissionAssister().GetPermissionCode(permissionAssister)
        End Function


        ''' <summary>
        ''' This class is used to assist with ALL permissions for documents from a specific document container viewpoint. It reverts back to the permissions set by the referenced container but also permissions set in the container that originates (owns) the document view.
        ''' This is a failsafe mechanism in the event the referenced container is a collection of nodes - in the case of a DocumentContainerNodes (created by showing user documents in the My Home window).
        ''' </summary>
        ''' <param name="permissionAssister"></param>
        ''' <returns></returns>
        Public Overrides Function IsBusinessRuleCompliant(ByVal permissionAssister As PermissionAssister) As Boolean

            'If the base business rule is not adhered to simply fail.
            If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then
                Return False
            End If

            'We only care if the referenced document is owner by the containers for all permissions but the actual add a non-document to the container. We do not need to get document container permissions when doing CRUD on a contextually different container.
            If m_sourceDocumentContainer.GetPermissionAssister().IsBusinessRuleCompliant(permissionAssister) = False Then
                ' The source container's own rules are checked for every request, so the view can
                ' only narrow what the source allows, never widen it.
                Return False
            ElseIf m_sourceDocumentContainer IsNot m_ReferencedDocumentContainer Then

                '(We do not care if it adhered to link compliance.)

                'Do not allow adding of attachemnts in another container context.
                If permissionAssister.PermissionRequest = PermissionRequestEnum.Create Then
                    ' This is a reference comparison. A node view passes Nothing as the referenced
                    ' container, so it always counts as a different context, and attaching (Create) and Delete
                    ' are always refused there.
                    Return False

                    'Do not allow unlinking attachemnts in another container context.
                ElseIf permissionAssister.PermissionRequest = PermissionRequestEnum.Delete Then
                    Return False

                ElseIf permissionAssister.PermissionRequest = PermissionRequestEnum.Link And permissionAssister.Name = s_DocumentHistoricFileName Then
                    ' Only a Link request for the historic file name is refused here. Other Link
                    ' requests pass. Both sides of And are evaluated.
                    Return False
                End If
            End If

            ' Reached when the source allows the request and either the contexts match or the
            ' request is not one of the three refused above.
            Return True
        End Function

    End Class

    ''' <summary>
    ''' Identity properties (key, id, prefix, reference table, directory) all come from this
    ''' container.
    ''' </summary>
    Private m_SourceDocumentContainer As IDocumentContainer

#Region "MustInherit"
    Public MustOverride ReadOnly Property SubNodes As IEnumerable(Of DocumentContainerView)
    Public MustOverride ReadOnly Property DocumentViews As IEnumerable(Of DocumentView)
    Public MustOverride ReadOnly Property Documents As DocumentCollection_Base Implements IDocumentContainer.Documents
    Public MustOverride ReadOnly Property DocumentContainerDescription As String Implements IDocumentContainer.DocumentContainerDescription
    Public MustOverride ReadOnly Property DocumentContainerPrimaryKeyName As String Implements IDocumentContainer.DocumentContainerPrimaryKeyName

    Protected MustOverride Function GetReferencedDocumentContainer() As IDocumentContainer

    ''' <summary>
    ''' We need to deal with certain situations where documents lists are not expanded fully to improve performance. Particularly with deserialised containers.
    ''' </summary>
    ''' <remarks></remarks>
    Public MustOverride Sub EnsureDocumentsAreLateLoaded(Optional sqlConn As SqlClient.SqlConnection = Nothing, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) Implements IDocumentContainer.EnsureDocumentsAreLateLoaded

#End Region

    ''' <summary>
    ''' Nothing until the first has-documents call. Once set, the shown code never clears it.
    ''' </summary>
    Private m_DoesDocumentContainerHaveDocuments As Nullable(Of Boolean)
    ''' <summary>
    ''' A safe way to get the documents.
    ''' </summary>
    ''' <remarks></remarks>
    Protected MustOverride Function DoesDocumentContainerHaveDocuments_Internal(Optional sqlConn As SqlClient.SqlConnection = Nothing, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Boolean

    ''' <summary>
    ''' Protected sub as it creates a bunch of document container views.
    ''' </summary>
    ''' <param name="sourceDocumentContainer"></param>
    ''' <remarks></remarks>
    Protected Sub New(sourceDocumentContainer As IDocumentContainer)
        Me.m_SourceDocumentContainer = sourceDocumentContainer
    End Sub

#Region "View / Perspective Settings"
    ''' <summary>
    ''' As per the document container. Revert to it unless being viewed in a different context.
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property SourceDocumentContainer As IDocumentContainer
        Get
            Return Me.m_SourceDocumentContainer
        End Get
    End Property
#End Region

#Region "IDocumentContainer Members"
    ''' <summary>
    ''' As per the document container. Revet to it unless being viewed in a different context.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public ReadOnly Property PrimaryKey() As Guid Implements IPrimaryKey(Of Guid).PrimaryKey
        Get
            ' A view reports the source's key even when it shows another container's documents.
            Return Me.m_SourceDocumentContainer.PrimaryKey
        End Get
    End Property

    ''' <summary>
    ''' As per the document container. Revet to it unless being viewed in a different context.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public ReadOnly Property DocumentContainerId() As String Implements IDocumentContainer.DocumentContainerId
        Get
            Return Me.m_SourceDocumentContainer.DocumentContainerId
        End Get
    End Property

    ''' <summary>
    ''' As per the document container. Revet to it unless being viewed in a different context.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public ReadOnly Property DocumentContainerPrefix() As String Implements IDocumentContainer.DocumentContainerPrefix
        Get
            Return Me.m_SourceDocumentContainer.DocumentContainerPrefix
        End Get
    End Property

    ''' <summary>
    ''' If the current view is a document container or only nodes.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public Overridable ReadOnly Property ContainsPrimaryContainersView() As Boolean
        Get
            ' True if any descendant is a single view whose referenced container is its source. A
            ' node with no sub nodes gives False.
            Return SubNodes.Any(Function(sn) sn.ContainsPrimaryContainersView)
        End Get
    End Property

    ''' <summary>
    ''' As per the document container. Revet to it unless being viewed in a different context.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public ReadOnly Property DocumentReferenceTable() As String Implements IDocumentContainer.DocumentReferenceTable
        Get
            Return Me.m_SourceDocumentContainer.DocumentReferenceTable
        End Get
    End Property

    ''' <summary>
    ''' Fills the cached flag for this view first, then recursively for each sub node, all on the
    ''' caller's connection.
    ''' </summary>
    Public Sub EnsureDocumentContainerHasDocumentsIsLoaded(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing)
        'Get the documents first.
        DoesDocumentContainerHaveDocuments(sqlConn, sqlTrans)

        'Do the same to all the sub nodes.
        SubNodes.ToList.ForEach(Sub(sn) sn.EnsureDocumentContainerHasDocumentsIsLoaded(sqlConn, sqlTrans))
    End Sub

    Public Function GetAlias() As String Implements IAlias.GetAlias
        Return Me.DocumentContainerId
    End Function

    ''' <summary>
    ''' Returns whether a document container has a document. This is called once and then should be used as a cached value since it does a database lookup.
    ''' </summary>
    ''' <returns></returns>
    Public Function DoesDocumentContainerHaveDocuments(Optional sqlConn As SqlClient.SqlConnection = Nothing, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Boolean

        'Use the cached value if availabe.
        If m_DoesDocumentContainerHaveDocuments.HasValue Then
            ' Later calls ignore the connection and transaction passed in and return the first
            ' answer, even if documents were added since.
            Return m_DoesDocumentContainerHaveDocuments.Value
        End If

        m_DoesDocumentContainerHaveDocuments = DoesDocumentContainerHaveDocuments_Internal(sqlConn, sqlTrans)

        Return m_DoesDocumentContainerHaveDocuments.Value
    End Function

    ''' <summary>
    ''' As per the document container. Revet to it unless being viewed in a different context.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public Function GetDocumentDirectory() As String Implements IDocumentContainer.GetDocumentDirectory
        Return Me.m_SourceDocumentContainer.GetDocumentDirectory()
    End Function

    ''' <summary>
    ''' As per the document container. Revet to it unless being viewed in a different context.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public Function GetPermissionAssister() As IDocumentContainer.DocumentPermissionAssister Implements IDocumentContainer.GetPermissionAssister
        ' A new assistor is built on every call.
        Return New DocumentContainerViewPermissionAssistor(Me.m_SourceDocumentContainer, GetReferencedDocumentContainer)
    End Function

    Public Function IsDocumentsInstantiated() As Boolean Implements IDocumentContainer.IsDocumentsInstantiated
        ' Always True, so a view used as another view's referenced container answers from its
        ' Documents instead of querying.
        Return True
    End Function

    ''' <summary>
    ''' Some collections of DocumentContainerViews can toggle synchronisation with the client portal. 
    ''' </summary>
    ''' <returns></returns>
    Public Function CanToggleIsSynchronisedWithClientPortal() As Boolean Implements IDocumentContainer.CanToggleIsSynchronisedWithClientPortal
        Return Me.m_SourceDocumentContainer.CanToggleIsSynchronisedWithClientPortal
    End Function

#End Region

End Class
