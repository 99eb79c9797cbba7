Imports FenvoRix.Foundation

''' <summary>
''' Represents multiple views on different documents containers. (used for showing all different tasks in the My Home window).
''' </summary>
''' <remarks></remarks>
Public Class DocumentContainerViewNodes
    Inherits DocumentContainerView

    Private m_ContainerName As String
    Private m_SubNodes As List(Of DocumentContainerView)

    Private Sub New(sourceDocumentContainer As IDocumentContainer, containerName As String, subNodes As IEnumerable(Of DocumentContainerView))
        MyBase.New(sourceDocumentContainer)
        Me.m_SubNodes = subNodes.ToList
        ' containerName must not be Nothing. Trim also removes the leading space GetIdenfitierNode
        ' produces when no prefix is given.
        Me.m_ContainerName = containerName.Trim
    End Sub

#Region "IDocumentContainer Members"
    ''' <summary>
    ''' No documents, just return the document container name.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public Overrides ReadOnly Property DocumentContainerDescription() As String
        Get
            Return m_ContainerName
        End Get
    End Property


    ''' <summary>
    ''' No documents, just return the document container name.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public Overrides ReadOnly Property DocumentContainerPrimaryKeyName() As String
        Get
            Return m_ContainerName
        End Get
    End Property


    Public Overrides ReadOnly Property Documents As DocumentCollection_Base
        Get
            ' Built fresh on every read. A failure while adding is swallowed, and whatever was
            ' added so far is returned, possibly an empty collection.
            Dim dc As New DocumentCollection(SourceDocumentContainer)
            Try
                ' Views are distinct per document and container. This second Distinct keeps each
                ' document once even when several sub nodes show it.
                dc.AddRangeFromDatabase((From dv As DocumentView In DocumentViews Select dv.ReferencedDocument).Distinct(IDataKeySupport.GetComparerByDataKey()))
            Catch
                'Squash NoneData errors since we don't want them to break .Documents collection.
            End Try
            Return dc
        End Get
    End Property


    Public Overrides ReadOnly Property DocumentViews As IEnumerable(Of DocumentView)
        Get
            ' Flattens all sub nodes recursively. Views of the same document under different
            ' containers both survive, because DocumentView keys include the container.
            Return Me.SubNodes.SelectMany(Function(sn) sn.DocumentViews).Distinct(IDataKeySupport.GetComparerByDataKey).ToList()
        End Get
    End Property

    ''' <summary>
    ''' Gets the sub nodes for this node.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public Overrides ReadOnly Property SubNodes As IEnumerable(Of DocumentContainerView)
        Get
            ' Read-only wrapper over the list captured at construction.
            Return m_SubNodes.AsReadOnly()
        End Get
    End Property


#End Region

    Public Shared Function GetDocumentContainerNode(sourceDocumentContainer As IDocumentContainer, referencedDocumentContainer As IDocumentContainer, linkedNodes As IEnumerable(Of DocumentContainerView)) As DocumentContainerView
        ' The single view of the referenced container comes first. Union then appends the linked
        ' nodes, dropping any repeat of the same instance. Example: DocumentContainerId "T-12"
        ' gives the name "All T-12 Documents".
        Dim referecedContainerView As DocumentContainerView = DocumentContainerViewSingle.GetSingleContainerView(sourceDocumentContainer, referencedDocumentContainer)

        'Create the nodes. This is the view referencing the document and then the links.
        Return New DocumentContainerViewNodes(sourceDocumentContainer, $"All {referencedDocumentContainer.DocumentContainerId} Documents", New DocumentContainerView() {referecedContainerView}.Union(linkedNodes))
    End Function

    Public Shared Function GetIdenfitierNode(sourceDocumentContainer As IDocumentContainer, linkedNodes As IEnumerable(Of DocumentContainerView), nodeEpithetes As IEnumerable(Of System.Type), Optional nodePrefix As String = Nothing) As DocumentContainerView
        ' Joins the prefix with the converted type names. Union drops repeated names, and a
        ' Nothing prefix joins as empty.
        Return New DocumentContainerViewNodes(sourceDocumentContainer, String.Join(" ", New String() {nodePrefix}.Union(nodeEpithetes.Select(Function(cn) cn.Name.ToSpaceSeperatedPascalCaseString))), linkedNodes)
    End Function

    ''' <summary>
    ''' Passes the call onto each of the sub node items.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub EnsureDocumentsAreLateLoaded(Optional sqlConn As SqlClient.SqlConnection = Nothing, Optional sqlTrans As SqlClient.SqlTransaction = Nothing)
        If sqlConn Is Nothing Then
            Using conn As SqlClient.SqlConnection = OnSiteBusinessEntityBase.Connectivity.GetSqlConnection
                conn.Open()
                ' One connection is opened, shared by every sub node, and closed after all have
                ' finished.
                m_SubNodes.ForEach(Sub(n) n.EnsureDocumentsAreLateLoaded(conn, sqlTrans))
            End Using
        Else
            'So to save on both load calls and transactions we only need to do this once.
            m_SubNodes.ForEach(Sub(n) n.EnsureDocumentsAreLateLoaded(sqlConn, sqlTrans))
        End If
    End Sub

    ''' <summary>
    ''' Passes the call onto each of the sub node items and if any say they have documents the main collection returns true.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Function DoesDocumentContainerHaveDocuments_Internal(Optional sqlConn As SqlClient.SqlConnection = Nothing, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Boolean
        If sqlConn Is Nothing Then
            Using conn As SqlClient.SqlConnection = OnSiteBusinessEntityBase.Connectivity.GetSqlConnection
                conn.Open()
                ' Any stops at the first sub node that has documents, so later sub nodes are not
                ' queried and their cached flag stays unset.
                Return m_SubNodes.Any(Function(n) n.DoesDocumentContainerHaveDocuments(conn))
            End Using
        Else
            'So to save on both load calls and transactions we only need to do this once.
            Return m_SubNodes.Any(Function(n) n.DoesDocumentContainerHaveDocuments(sqlConn, sqlTrans))
        End If
    End Function


    ''' <summary>
    ''' There is no specific referenced document for a nodes. Although you could argue that the href the source itself is.
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function GetReferencedDocumentContainer() As IDocumentContainer
        ' Nothing makes the permission assistor treat every node as a different context, so Add
        ' and Delete are refused.
        Return Nothing
    End Function


End Class
