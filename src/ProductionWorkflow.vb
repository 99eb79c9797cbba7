' Defines an abstract workflow base that adds a lazily loaded postal address, a lazily loaded
' document collection, e-mail recipient gathering and a document-container view tree built from
' the workflow's activities, plus a load-options class that filters workflows by address text. The
' address is loaded by id on demand and its single-line text change is re-raised on the workflow.
' Saving is split so that the address is written before the workflow row (antecedent) and the
' documents after it (dependent), while deletion removes the documents first and the address last.
' Cancel and end-save steps only touch children that have already been loaded.
Imports FenvoRix.Foundation
Imports System.ComponentModel
Imports System.Data.SqlClient

Public MustInherit Class ProductionWorkflow(Of TWorkflowActivity As Activity)
    Inherits Workflow(Of TWorkflowActivity)

    Implements IEmailRecipientContainer, IDocumentContainer, IDocumentContainerView

#Region " ctor() "

    Protected Sub New()
        MyBase.New()
    End Sub

#End Region ' ctor()

#Region " EnsureAddressIsLateLoaded() "

#Region " Address Descriptors "

    Public Shared ReadOnly AddressDescriptor As _
            BusinessEntityPropertyDescriptor

    ''' <summary>
    ''' Builds the two address descriptors once per closed generic type; AddressDescriptor maps the
    ''' AddressID foreign-key column and is what the save, load and late-load code key on.
    ''' </summary>
    Shared Sub New()

        AddressDescriptor = New BusinessEntityPropertyDescriptor With {
            .Name = "Address",
            .CommonName = "Address",
            .DataType = GetType(Guid?),
            .ColumnName = "AddressID",
            .FriendlySQLStatement =
"IF MyBase.Address IS NULL " &
    "GET Address.* WHERE Address.AddressID = PhysicalFileSite.AddressID " &
    "WITH SELECT SITE.*, AddressID",
            .EditableOffline = True}

        SingleLineAddressDescriptor = New BusinessEntityPropertyDescriptor With {
            .Name = "SingleLineAddress",
            .CommonName = "Address",
            .DataType = GetType(String),
            .FriendlySQLStatement = "[Address.SingleLineAddress]"}

    End Sub

#End Region ' Address Descriptors

    ''' <summary>
    ''' Holds the loaded address; it stays Nothing until EnsureAddressIsLateLoaded fills it, and the
    ''' save-pattern code tests this field to avoid forcing a load.
    ''' </summary>
    Protected m_Address As Address
    ''' <summary>
    ''' Address id read from the database by GetLoadBuilder; it is the key the late loader uses to
    ''' fetch m_Address.
    ''' </summary>
    Dim m_AddressID As Guid?

    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier,
            DatabaseColumnName:="AddressID",
            IsForeignKey:=True,
            EditableOffline:=True)>
    Public ReadOnly Property Address() As Address
        <DebuggerStepThrough()>
        Get

            ' Every read goes through the late loader, so the first access may hit the database
            ' and later ones reuse m_Address.
            EnsureAddressIsLateLoaded()

            Return m_Address

        End Get
    End Property

    Public Shared ReadOnly SingleLineAddressDescriptor As _
            BusinessEntityPropertyDescriptor

    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property SingleLineAddress() As String
        Get
            ' Reading Me.Address here can trigger the late load, so this property is not a pure
            ' in-memory read on first use.
            Return Me.Address.SingleLineAddress
        End Get
    End Property

    Public ReadOnly Property AddressGoogleMapsUrl As String
        Get
            Return Me.Address.GetGoogleMapsUrl()
        End Get
    End Property

    ''' <summary>
    ''' The optional connection and transaction let save and delete code load the address inside
    ''' their own transaction.
    ''' </summary>
    Public Sub EnsureAddressIsLateLoaded(Optional ByVal sqlConn As SqlClient.SqlConnection = Nothing,
                                         Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing)

        ' The shared helper receives the address field, its id, a factory for new Address
        ' instances and the descriptor; the factory passes IsAddressEditableOffline so subclasses
        ' can change that flag.
        If OnSiteBusinessEntityBase.EnsureAddressIsLateLoaded(
                Me, m_Address, m_AddressID,
                Function()
                    Return New Address(IsAddressEditableOffline())
                End Function,
                AddressDescriptor,
                sqlConn, sqlTrans) Then

            ' The change handler is attached only when the helper returns True, and it is what
            ' keeps SingleLineAddress notifications in step with the address.
            AddHandler m_Address.PropertyChanged, AddressOf m_Address_PropertyChanged

        End If

    End Sub

    ''' <summary>
    ''' Subclasses can override this; by default it follows the flag set on AddressDescriptor in the
    ''' shared constructor.
    ''' </summary>
    Protected Overridable Function IsAddressEditableOffline() As Boolean
        Return AddressDescriptor.EditableOffline
    End Function

    ''' <summary>
    ''' Forwards only the address's single-line text change, raised as NotifyOnly so the workflow
    ''' reports the new SingleLineAddress value through its own descriptor.
    ''' </summary>
    Protected Overridable Sub m_Address_PropertyChanged _
                              (ByVal sender As Object, ByVal e As PropertyChangedEventArgs)

        If e.PropertyName = Address.SingleLineAdddressDescriptor.Name Then

            OnPropertyChanged(SingleLineAddressDescriptor, BusinessEntityBase.PropertyChangeBehaviourEnum.NotifyOnly)

        End If

    End Sub

#End Region ' EnsureAddressIsLateLoaded()

#Region " IIdentifyingString "

    Public ReadOnly Property IdentifyingString As String Implements IEmailRecipientContainer.IdentifyingString
        Get
            Return Me.Label
        End Get
    End Property

#End Region ' IIdentifyingString

#Region " EmailRecipientsWithContacts "

#Region " FindRecipientsForEmailing() "

    ''' <summary>
    ''' Flattens the recipients of every activity into one sequence and drops duplicates by data
    ''' key, so a contact on several activities appears once.
    ''' </summary>
    Public Overridable Function GenerateEmailRecipientsWithContainer() As IEnumerable(Of EmailRecipientWithContainer) Implements IEmailRecipientContainer.GenerateEmailRecipientsWithContainer

        Return _
            Me.Activities.SelectMany(
                  Function(a As TWorkflowActivity)
                      Return a.GetEmailRecipients()
                  End Function).Distinct(IDataKeySupport.GetComparerByDataKey())

    End Function

    ''' <summary>
    ''' Base implementation supplies no relationship text; subclasses override it to describe one.
    ''' </summary>
    Public Overridable Function CalculateEmailRecipientRelationshipDescription(emailRecipient As EmailRecipientWithContainer) As String Implements IEmailRecipientContainer.CalculateEmailRecipientRelationshipDescription

        Return Nothing

    End Function

    ''' <summary>
    ''' Activities are asked in collection order and the first answer other than NoContactType wins;
    ''' with no activities, or none that recognise the recipient, NoContactType is returned.
    ''' </summary>
    Public Overridable Function CalculateEmailRecipientRelationshipType(emailRecipientContainer As EmailRecipientWithContainer) As EmailRecipient.EmailSource Implements IEmailRecipientContainer.CalculateEmailRecipientRelationshipType

        For Each activity As TWorkflowActivity In Me.Activities

            Dim relationshipType As EmailRecipient.EmailSource
            relationshipType = activity.CalculateEmailRecipientRelationshipType(emailRecipientContainer)
            If relationshipType <> EmailRecipient.EmailSource.NoContactType Then

                Return relationshipType

            End If

        Next activity

        Return EmailRecipient.EmailSource.NoContactType

    End Function

    ''' <summary>
    ''' No category suffixes are assigned at this level.
    ''' </summary>
    Public Overridable Function CalculateAssignedCategorySuffixes(ByVal emailRecipientWithContainer As EmailRecipientWithContainer) As EmailRecipientWithContainer.CategorySuffixType Implements IEmailRecipientContainer.CalculateAssignedCategorySuffixes

        Return EmailRecipientWithContainer.CategorySuffixType.None

    End Function

#End Region ' FindRecipientsForEmailing()

#End Region ' EmailRecipientsWithContacts

#Region " Documents "

#Region " Documents Property "

    Public Shared ReadOnly DocumentsDescriptor As BusinessEntityPropertyDescriptor

    ''' <summary>
    ''' WithEvents lets m_Documents_ItemAddedOrRemoved react to inserts and removals in whichever
    ''' collection is assigned here.
    ''' </summary>
    Private WithEvents m_Documents As DocumentCollection

    Public ReadOnly Property Documents As DocumentCollection_Base Implements IDocumentContainer.Documents
        Get

            ' Only the first access loads; after that the cached collection is returned unchanged.
            If m_Documents Is Nothing Then

                EnsureDocumentsAreLateLoaded()

            End If

            Return m_Documents

        End Get
    End Property

    Public Function IsDocumentsInstantiated() As Boolean Implements IDocumentContainer.IsDocumentsInstantiated

        Return (Me.m_Documents IsNot Nothing)

    End Function

#Region " EnsureDocumentsPropertyIsInstantiated() "

    ''' <summary>
    ''' Delegates to LateLoadHelper, passing a loader that first runs the preparatory hook and then
    ''' loads the documents, plus GetNewDocumentCollection as the factory and the field to fill.
    ''' </summary>
    Public Shadows Sub EnsureDocumentsAreLateLoaded(
            Optional ByVal sqlConn As SqlConnection = Nothing,
            Optional ByVal sqlTrans As SqlTransaction = Nothing) Implements IDocumentContainer.EnsureDocumentsAreLateLoaded

        LateLoadHelper.EnsureCollectionIsLateLoaded(
            Me, Function(sqlCon, sqlTran, token)
                    EnsureDocumentsAreLateLoaded_PrepatoryWork(sqlCon, sqlTrans)
                    Return Document.Load(Me, sqlCon, sqlTrans, Nothing)
                End Function,
            m_Documents, AddressOf GetNewDocumentCollection, DocumentsDescriptor,
            Connectivity.GetConnection(), sqlConn, sqlTrans, Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' Empty hook that subclasses override to do work before the documents are loaded, on the same
    ''' connection.
    ''' </summary>
    Protected Overridable Sub EnsureDocumentsAreLateLoaded_PrepatoryWork(
            ByVal sqlConn As SQLClient.SqlConnection,
            ByVal sqlTrans As SqlClient.SqlTransaction)

    End Sub

#End Region ' EnsureDocumentsPropertyIsInstantiated()

    ''' <summary>
    ''' Overridable so subclasses can supply their own collection type for the late loader.
    ''' </summary>
    Public Overridable Function GetNewDocumentCollection() As DocumentCollection

        Return New DocumentCollection(Me)

    End Function

    Public MustOverride Function GetDocumentDirectory() As String Implements IDocumentContainer.GetDocumentDirectory

    Public MustOverride ReadOnly Property DocumentContainerDescription As String Implements IDocumentContainer.DocumentContainerDescription
    Public MustOverride ReadOnly Property DocumentContainerId As String Implements IDocumentContainer.DocumentContainerId
    Public MustOverride ReadOnly Property DocumentContainerPrimaryKeyName As String Implements IDocumentContainer.DocumentContainerPrimaryKeyName
    Public MustOverride ReadOnly Property DocumentContainerPrefix As String Implements IDocumentContainer.DocumentContainerPrefix
    Public MustOverride ReadOnly Property DocumentReferenceTable As String Implements IDocumentContainer.DocumentReferenceTable

    Public MustOverride Function GetPermissionAssister() As IDocumentContainer.DocumentPermissionAssister Implements IDocumentContainer.GetPermissionAssister

#End Region ' Documents Property

#Region " IDocumentContainerView "

    Public MustOverride ReadOnly Property WorkflowContainer As IDocumentContainer

    ''' <summary>
    ''' With no parent container the view is rooted at this workflow alone; otherwise the parent's
    ''' single view is placed first, followed by the service-provider and message nodes.
    ''' </summary>
    Public Function GetDocumentContainerView() As DocumentContainerView Implements IDocumentContainerView.GetDocumentContainerView

        If Me.WorkflowContainer Is Nothing Then

            Return GetDocumentContainerView_WithoutParent()

        Else

            Return DocumentContainerViewNodes.GetDocumentContainerNode(
                Me, Me,
                {DocumentContainerViewSingle.GetSingleContainerView(Me, Me.WorkflowContainer)}.
                    Union(GetSubDocumentContainerViews()))

        End If

    End Function

    ''' <summary>
    ''' Lets a caller root the view on another container while this workflow still supplies the
    ''' sub-containers; with no argument the workflow itself is the root.
    ''' </summary>
    Public Function GetDocumentContainerView_WithoutParent(
                        Optional primaryDocumentContainer As IDocumentContainer = Nothing) As DocumentContainerView

        Dim documentContainer As IDocumentContainer
        documentContainer = If(primaryDocumentContainer, Me)

        Return _
            DocumentContainerViewNodes.GetDocumentContainerNode(
                documentContainer, Me, GetSubDocumentContainerViews(documentContainer))

    End Function

    ''' <summary>
    ''' Always returns exactly two identifier nodes, one for service providers and one for messages,
    ''' each of which may hold no children.
    ''' </summary>
    Public Overridable Function GetSubDocumentContainerViews(Optional sourceDocumentContainer As IDocumentContainer = Nothing) As IEnumerable(Of DocumentContainerView)

        Dim primaryDocumentContainer As IDocumentContainer
        primaryDocumentContainer = If(sourceDocumentContainer, Me)

        ' Get the subordinate containers for each service provider.

        Dim subDocumentContainerView As DocumentContainerView
        ' Activities without a service provider are skipped and the rest are de-duplicated by data
        ' key, so a provider shared by several activities yields one view.
        subDocumentContainerView =
            DocumentContainerViewNodes.GetIdenfitierNode(
                Me,
                (From sp In (From a In Me.Activities
                            Where a.ServiceProvider IsNot Nothing
                            Select a.ServiceProvider).Distinct(IDataKeySupport.GetComparerByDataKey)
                Select DocumentContainerViewSingle.GetSingleContainerView(primaryDocumentContainer, sp)),
                {GetType(TWorkflowActivity), GetType(ServiceProvider)},
                Nothing)

        ' Get the subordinate containers for each message.

        Dim messageDocumentContainerView As DocumentContainerView
        ' Messages of all activities are flattened into one list in activity order; no
        ' de-duplication is done here.
        messageDocumentContainerView =
            DocumentContainerViewNodes.GetIdenfitierNode(
                Me,
                (From m In (From a In Me.Activities
                           Select a.Messages).SelectMany(Function(m As IEnumerable(Of Message))
                                                             Return m
                                                         End Function)
                Select m.GetSingleContainerView(primaryDocumentContainer)),
                {GetType(TWorkflowActivity), GetType(Message)},
                Nothing)

        Return {subDocumentContainerView, messageDocumentContainerView}

    End Function

#End Region ' IDocumentContainerView 

#Region " Has Documents "

    Public Overridable Function CanToggleIsSynchronisedWithClientPortal() As Boolean Implements IDocumentContainer.CanToggleIsSynchronisedWithClientPortal
        Return False
    End Function

    Public Shared ReadOnly HasDocumentsDescriptor As BusinessEntityPropertyDescriptor

    ''' <summary>
    ''' Cached answer used while the document collection is not loaded; Nothing means the database
    ''' has not been asked yet.
    ''' </summary>
    Dim m_HasDocuments As Boolean?

    <BusinessEntityPropertyDescriptor()>
    Public Property HasDocuments As Boolean
        Get

            ' A loaded collection is the authority, so the count reflects unsaved inserts and
            ' removals rather than the cached value.
            If IsDocumentsInstantiated() Then

                Return Me.Documents.Any

            Else

                ' Determine if odc exists where not persisted with a container.

                If Not m_HasDocuments.HasValue Then

                    ' Asks the database once through a single-container view on itself and stores
                    ' the answer via the setter, which also raises the change notification.
                    HasDocuments = DocumentContainerViewSingle.GetSingleContainerView(Me, Me).DoesDocumentContainerHaveDocuments(Nothing, Nothing)

                End If

                Return m_HasDocuments.Value

            End If

        End Get
        Private Set(value As Boolean)

            ' Comparing the boxed nullable with the new value makes the first assignment always
            ' count as a change, since an empty cache never equals True or False.
            If Not Object.Equals(m_HasDocuments, value) Then

                OnPropertyChanging()
                m_HasDocuments = value
                OnPropertyChanged(HasDocumentsDescriptor, BusinessEntityBase.PropertyChangeBehaviourEnum.Normal)

            End If

        End Set
    End Property

    ''' <summary>
    ''' Re-reading the getter recomputes the value from the loaded collection and the setter
    ''' notifies only on a real change; for example a first document inserted turns a cached False
    ''' into True and raises one notification.
    ''' </summary>
    Protected Sub m_Documents_ItemAddedOrRemoved(item As Document) Handles m_Documents.ItemInserted, m_Documents.ItemRemoved

        HasDocuments = Me.HasDocuments

    End Sub

#End Region ' Has Documents

#Region " Documents Save/Delete "

#Region " Save Pattern "

    Protected NotOverridable Overrides Function UseBaseline() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Cancels the base entity first, then only the documents and address that were actually
    ''' loaded; checking the fields rather than the properties avoids triggering a late load.
    ''' </summary>
    Protected Overrides Sub CancelSaveEntityInternal()

        MyBase.CancelSaveEntityInternal()

        ' Documents.
        If Me.m_Documents IsNot Nothing Then

            Me.Documents.CancelSaveEntities()

        End If

        ' Address.
        If Me.m_Address IsNot Nothing Then

            Me.Address.CancelSaveEntity()

        End If

    End Sub

    ''' <summary>
    ''' Mirrors the cancel path: base first, then only the loaded documents and address.
    ''' </summary>
    Protected Overrides Sub EndSaveEntityInternal()

        MyBase.EndSaveEntityInternal()

        ' Documents.
        If Me.m_Documents IsNot Nothing Then

            Me.Documents.EndSaveEntities()

        End If

        ' Address.
        If Me.m_Address IsNot Nothing Then

            Me.m_Address.EndSaveEntity()

        End If

    End Sub

#End Region ' Save Pattern

#Region " Save Antecedents/Dependents - Address, Documents, IsHazardous "

#Region " Save() "

#Region " GetSaveBuilder() "

    ''' <summary>
    ''' The AddressID column is written only on insert; reading Me.Address late-loads it so its
    ''' primary key is available for the new row.
    ''' </summary>
    Protected Overrides Function GetSaveBuilder() As SqlBuilder

        Dim sqlBuilder As SqlBuilder
        sqlBuilder = MyBase.GetSaveBuilder()

        ' Address
        If Me.PersistenceState = IPersistenceState.PersistenceStateEnum.NotYetPersisted Then

            sqlBuilder.AddColumn(AddressDescriptor, Me.Address.PrimaryKey)

        End If

        Return sqlBuilder.GetSelf

    End Function

#End Region ' GetSaveBuilder()

#Region " GetLoadBuilder() "

    ''' <summary>
    ''' Loading stores only the address id on the workflow, leaving the Address object to be fetched
    ''' on first access.
    ''' </summary>
    Protected Shared Function GetLoadBuilder(Of TWorkflow As ProductionWorkflow(Of TWorkflowActivity))() As SqlLoadBuilderWithContext(Of TWorkflow)

        Dim sqlBuilder As SqlLoadBuilderWithContext(Of TWorkflow)
        sqlBuilder = Workflow.GetLoadBuilder(Of TWorkflow)()

        ' Address.
        sqlBuilder.AddColumn(Of Guid)(AddressDescriptor,
                             Sub(w As ProductionWorkflow(Of TWorkflowActivity), valueFromDatabase As Guid)

                                 w.m_AddressID = valueFromDatabase

                             End Sub)

        Return sqlBuilder.GetSelf

    End Function

#End Region ' GetLoadBuilder()

#End Region ' Save()

#Region " SaveAntecedences() "

    ''' <summary>
    ''' The address is saved before the workflow row, which refers to it by AddressID, and only when
    ''' that property is persisted and the address has been loaded.
    ''' </summary>
    Protected Overrides Function SaveAntecedences(
            ByVal sqlConn As SqlConnection,
            Optional ByVal sqlTrans As SqlTransaction = Nothing) As Integer

        Dim totalRowsAffected As Integer = MyBase.SaveAntecedences(sqlConn, sqlTrans)

        ' Address.
        If MyBase.IsPropertyPersisted(AddressDescriptor) And
                Me.m_Address IsNot Nothing Then

            totalRowsAffected += Me.Address.SaveEntity(sqlConn, sqlTrans)

        End If

        Return totalRowsAffected

    End Function

#End Region ' SaveAntecedences()

#Region " SaveDeleted() "

    ''' <summary>
    ''' Order matters: documents are loaded, removed and saved as deletions before the workflow row
    ''' is deleted, and the address is deleted last because the workflow row refers to it.
    ''' </summary>
    Protected Overrides Function SaveDeleted(
            ByVal sqlConn As SqlConnection,
            Optional ByVal sqlTrans As SqlTransaction = Nothing) As Integer

        Dim totalRowsAffected As Integer = 0

        ' Odcs deleted.

        EnsureDocumentsAreLateLoaded(sqlConn, sqlTrans)
        Me.Documents.RemoveAll()
        totalRowsAffected += Document.Save(Me, sqlConn, sqlTrans)
        totalRowsAffected += MyBase.SaveDeleted(sqlConn, sqlTrans)

        ' Address
        EnsureAddressIsLateLoaded(sqlConn, sqlTrans)
        OnSiteBusinessEntityBaseWithSavePattern.SaveDeleted(Me.m_Address, sqlConn, sqlTrans)

        Return totalRowsAffected

    End Function

#End Region ' SaveDeleteing()

#Region " SaveDependents() "

    ''' <summary>
    ''' Documents are saved after the base entity so that the workflow row they belong to already
    ''' exists, and only when the collection was loaded.
    ''' </summary>
    Protected Overrides Function SaveDependencies(
            ByVal sqlConn As SqlConnection,
            Optional ByVal sqlTrans As SqlTransaction = Nothing) As Integer

        Dim totalRowsAffected As Integer = MyBase.SaveDependencies(sqlConn, sqlTrans)

        ' ODCs.
        If Me.m_Documents IsNot Nothing Then

            totalRowsAffected += Document.Save(Me, sqlConn, sqlTrans)

        End If

        Return totalRowsAffected

    End Function

#End Region ' SaveDependents()

#End Region ' Save Antecedences/Dependents

#End Region ' Documents Save/Delete

#End Region ' Documents

#Region " GetLabels() "

    ''' <summary>
    ''' Runs a plain SELECT of one column from the given table on a new connection and returns every
    ''' value as a string in reader order; a NULL value makes GetString throw.
    ''' </summary>
    Protected Shared Function GetLabels(ByVal columnName As String,
                                        ByVal tableName As String,
                                        ByVal descriptor As BusinessEntityPropertyDescriptor) As List(Of String)

        Dim perticipantList As New List(Of String)

        Using sqlConn As SqlClient.SqlConnection = Connectivity.GetSqlConnection()

            Using sqlComm As New SqlCommand(
                    String.Format("SELECT {0} FROM {1} j", columnName, tableName),
                    sqlConn)

                sqlConn.Open()

                Using sqlReader As SqlClient.SqlDataReader = sqlComm.ExecuteReader()

                    ' The column position is resolved once through the descriptor before the loop,
                    ' so each row is read by ordinal.
                    Dim ordinal As Integer = sqlReader.GetOrdinal(descriptor)

                    Do While sqlReader.Read()

                        perticipantList.Add(sqlReader.GetString(ordinal))

                    Loop

                End Using

            End Using

        End Using

        Return perticipantList

    End Function

#End Region ' GetLabels()

End Class
''' <summary>
''' Load options that add an optional address-text filter on top of the general workflow filters.
''' </summary>
Public MustInherit Class ProductionWorkflowLoadOptions
    Inherits WorkflowLoadOptions

#Region " ctor() "

    Protected Sub New()

        MyBase.New()

    End Sub

#End Region ' ctor()

#Region " Interface "

    Public Property Address As String

#End Region ' Interface

#Region " Implementation "

    Protected MustOverride Function GetAddressDescriptor() As BusinessEntityPropertyDescriptor

    ''' <summary>
    ''' Adds the address filter and its join only when Address text is given; null or empty text
    ''' leaves the base query unchanged.
    ''' </summary>
    Protected Overrides Function GetPopulatedQueryBuilder() As LoadOptionsQueryBuilder

        Dim queryBuilder As LoadOptionsQueryBuilder
        queryBuilder = MyBase.GetPopulatedQueryBuilder()

        ' Address.
        If Not String.IsNullOrEmpty(Me.Address) Then

            Dim addressSql As String
            ' Commas become spaces around trimmed parts and the whole is wrapped in wildcards,
            ' e.g. "12 High St, Springfield" gives "%12 High St Springfield%".
            addressSql = "%" & String.Join(" ", Me.Address.Split(","c).Select(Function(s) s.Trim)) & "%"

            Dim sb As New Text.StringBuilder(128)

            ' The placeholders are swapped for the single-line address expression over alias a and
            ' for the name of a new SQL parameter, so the user's text is passed as a parameter
            ' value.
            sb.AppendLine("<SingleLineAddress> LIKE <SingleLineAddressParameter>")
            sb.Replace("<SingleLineAddress>", OnSiteBusinessEntities.Address.GetSingleLineAddressQuery("a"))
            sb.Replace("<SingleLineAddressParameter>", queryBuilder.AddSqlParameter(addressSql).ParameterName)

            queryBuilder.AddFilter(sb.ToString)

            ' Joins Address under alias a, matching the alias used by the filter; the
            ' angle-bracket tokens are left in the string for the query builder to resolve.
            Const addressJoinQuery As String = " INNER JOIN Address a <WITH NOLOCK> ON <PrimaryTableAlias>.AddressID = a.AddressID"
            queryBuilder.JoinTables.Add(
                New LoadOptionsQueryBuilderTable With {.TableJoinQuery = addressJoinQuery})

        End If

        Return queryBuilder

    End Function

#End Region ' Implementation

End Class
