' Represents one order row in the JobOrder table that links a job to a service type, keyed by its
' own OrderID Guid. The Load overloads and GetOrCreateOrder read rows through a load builder that
' maps the three Guid columns onto properties. GetSaveBuilder and the overridden save hooks write
' the row back and carry the save on to the attached documents. Job, ServiceType and Documents are
' fetched lazily on first access, and each opens its own connection when none is supplied. The
' documents collection stays in step with the owning job's collection, so a document added to or
' removed from an order outside a database load is mirrored on the job.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Threading
Imports FenvoRix.Foundation

Public Class JobOrder : Inherits OnSiteBusinessEntityBaseWithSavePattern
    Implements IDocumentContainer

    ''' <summary>
    ''' Shared descriptors give the column name and SQL type for each key column; the load builder,
    ''' the save builder, the data key and the change notifications all reuse them.
    ''' </summary>
    Public Shared ReadOnly OrderIDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(x As JobOrder) x.OrderID)
    Public Shared ReadOnly JobIDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(x As JobOrder) x.JobID)
    Public Shared ReadOnly ServiceTypeIDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(x As JobOrder) x.ServiceTypeID)

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Assigns a fresh OrderID, so every order built this way is new and distinct even for a job
    ''' and service type pair that already has a row.
    ''' </summary>
    Public Sub New(jobID As Guid, serviceTypeID As Guid)
        Me.JobID = jobID
        Me.ServiceTypeID = serviceTypeID
        Me.OrderID = Guid.NewGuid
    End Sub

    ''' <summary>
    ''' The data key is built from OrderID alone, so entity identity ignores JobID and
    ''' ServiceTypeID.
    ''' </summary>
    Protected Overrides Function GetNewDataKey() As DataKey
        Dim newDataKey As New DataKey(Of Guid)
        newDataKey.Element1 = newDataKey.GetNewElement(OrderIDDescriptor, Me.OrderID)
        Return newDataKey
    End Function

    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="OrderID")>
    Public Property OrderID As Guid
        Get
            Return m_OrderID
        End Get
        Set(value As Guid)
            ' Notification fires only on a real change; assigning the Guid the property already
            ' holds does nothing.
            If Not Equals(value, m_OrderID) Then
                m_OrderID = value
                OnPropertyChanged(OrderIDDescriptor)
            End If
        End Set
    End Property
    Private m_OrderID As Guid

    Public Const ORDER_DATABASE_TABLE As String = "JobOrder"

    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="JobID")>
    Public Property JobID As Guid
        Get
            Return m_JobID
        End Get
        Set(value As Guid)
            If Not Equals(value, m_JobID) Then
                m_JobID = value
                OnPropertyChanged(JobIDDescriptor)
            End If
        End Set
    End Property
    Private m_JobID As Guid

    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="ServiceTypeID")>
    Public Property ServiceTypeID As Guid
        Get
            Return m_OnSiteServiceTypeID
        End Get
        Set(value As Guid)
            If Not Equals(value, m_OnSiteServiceTypeID) Then
                m_OnSiteServiceTypeID = value
                OnPropertyChanged(ServiceTypeIDDescriptor)
            End If
        End Set
    End Property
    Private m_OnSiteServiceTypeID As Guid

    ''' <summary>
    ''' Lazy: the first read loads the job shallowly over a new online connection. A value assigned
    ''' through the setter, as the filtered Load does, avoids that query. If the load yields
    ''' Nothing, the next read queries again.
    ''' </summary>
    Public Property Job As Job
        Get
            If m_Job Is Nothing Then
                Using sqlConn As SqlConnection = Connectivity.OnlineConnection.GetSqlConnection
                    sqlConn.Open()
                    m_Job = Job.Load(JobID, Workflow.LoadTypeEnum.Shallow, sqlConn, Nothing)
                    sqlConn.Close()
                End Using
            End If
            Return m_Job
        End Get
        Set(value As Job)
            m_Job = value
        End Set
    End Property
    Private m_Job As Job

    Public ReadOnly Property ServiceType As ServiceType
        Get
            If m_ServiceType Is Nothing Then
                Using sqlConn As SqlConnection = Connectivity.OnlineConnection.GetSqlConnection
                    sqlConn.Open()
                    ' Loads every service type and picks the one whose PrimaryKey matches
                    ' ServiceTypeID, giving Nothing when none matches; a Nothing result is retried
                    ' on the next read.
                    m_ServiceType = (From s As ServiceType In ServiceType.Load(sqlConn) Where s.PrimaryKey = Me.ServiceTypeID).FirstOrDefault
                    sqlConn.Close()
                End Using
            End If
            Return m_ServiceType
        End Get
    End Property
    Private m_ServiceType As ServiceType

    ''' <summary>
    ''' Reading Documents triggers the late load, so this check may query the database the first
    ''' time it runs.
    ''' </summary>
    Public ReadOnly Property HasDocuments As Boolean
        Get
            If Documents.Count >= 1 Then
                Return True
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Convenience overload that reduces both entities to their keys.
    ''' </summary>
    Public Shared Function GetOrCreateOrder(job As Job, serviceType As ServiceType, sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As JobOrder
        Return GetOrCreateOrder(job.JobID, serviceType.PrimaryKey, sqlConn, sqlTrans)
    End Function


    ''' <summary>
    ''' Reads all orders and filters in memory, taking the first match for the job and service pair.
    ''' When there is none, it builds a new order and saves it at once on the caller's connection
    ''' and transaction, so the returned order already has its row written.
    ''' </summary>
    Public Shared Function GetOrCreateOrder(jobID As Guid, serviceTypeID As Guid, sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As JobOrder
        Dim order As JobOrder = (From o In Load(sqlConn, sqlTrans) Where o.JobID = jobID And o.ServiceTypeID = serviceTypeID).FirstOrDefault
        If order Is Nothing Then
            Dim newJobBusinessEntites As New BusinessEntityCollection(Of JobOrder)
            order = New JobOrder(jobID, serviceTypeID)
            newJobBusinessEntites.Add(order)
            Save(newJobBusinessEntites, sqlConn, sqlTrans)
        End If
        Return order
    End Function

    Private m_CancelingSaveData As Boolean

    ''' <summary>
    ''' The flag makes a nested call during cancellation do nothing, so cancelling the documents
    ''' cannot recurse back into this order. Documents are cancelled before the base entity; they
    ''' are skipped if never loaded.
    ''' </summary>
    Protected Overrides Sub CancelSaveEntityInternal()
        If Me.IsSaving And Not m_CancelingSaveData Then
            m_CancelingSaveData = True
            If m_Documents IsNot Nothing Then Documents.CancelSaveEntities()
            MyBase.CancelSaveEntityInternal()
            m_CancelingSaveData = False
        End If
    End Sub

    Private m_EndingSaveData As Boolean

    ''' <summary>
    ''' Mirrors the cancel path with its own re-entry flag, but ends the base entity's save before
    ''' the documents'.
    ''' </summary>
    Protected Overrides Sub EndSaveEntityInternal()
        If Me.IsSaving And Not m_EndingSaveData Then
            m_EndingSaveData = True
            MyBase.EndSaveEntityInternal()
            If m_Documents IsNot Nothing Then Documents.EndSaveEntities()
            m_EndingSaveData = False
        End If
    End Sub

    ''' <summary>
    ''' Each AddColumn pairs a descriptor with a setter that copies the database Guid onto the new
    ''' JobOrder created by the constructor function.
    ''' </summary>
    Protected Overloads Shared Function GetLoadBuilder() As NewOnSiteSqlLoadBuilder(Of JobOrder)
        Dim loadBuilder = GetLoadBuilder(Of JobOrder)()
        With loadBuilder
            .BusinessEntityConstructorFunction = Function() New JobOrder
            .SqlTable = ORDER_DATABASE_TABLE
            .AddColumn(OrderIDDescriptor, Sub(jo As JobOrder, ValueFromDatabase As Guid) jo.OrderID = ValueFromDatabase)
            .AddColumn(JobIDDescriptor, Sub(jo As JobOrder, ValueFromDatabase As Guid) jo.JobID = ValueFromDatabase)
            .AddColumn(ServiceTypeIDDescriptor, Sub(jo As JobOrder, ValueFromDatabase As Guid) jo.ServiceTypeID = ValueFromDatabase)
        End With
        Return loadBuilder.GetSelf
    End Function

    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        Dim saveBuilder As SqlBuilder = MyBase.GetSaveBuilder
        ' OrderID is flagged as the primary key column, so it identifies which row the save
        ' affects.
        saveBuilder.AddColumn(OrderIDDescriptor, Me.OrderID).IsPrimaryKeyColumn = True
        saveBuilder.AddColumn(JobIDDescriptor, Me.JobID)
        saveBuilder.AddColumn(ServiceTypeIDDescriptor, Me.ServiceTypeID)
        Return saveBuilder.GetSelf
    End Function

    ''' <summary>
    ''' Unfiltered: returns every order in the table.
    ''' </summary>
    Public Shared Function Load(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As List(Of JobOrder)
        Dim loadBuilder As NewOnSiteSqlLoadBuilder(Of JobOrder) = GetLoadBuilder()
        loadBuilder.Load(sqlConn, sqlTrans)
        Return loadBuilder.LoadedItems
    End Function

    Public Shared Function Load(filterJob As Job, sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As List(Of JobOrder)
        Dim loadBuilder As NewOnSiteSqlLoadBuilder(Of JobOrder) = GetLoadBuilder()
        ' Filters on the JobID column through the where builder. Each loaded order then gets the
        ' supplied job assigned, so reading Job on the results needs no further query.
        loadBuilder.WhereBuilder.Where(loadBuilder.SqlTableAlias & "." & JobIDDescriptor.DatabaseColumnName, Op.Equals, filterJob.JobID)
        loadBuilder.Load(sqlConn, sqlTrans)
        For Each item As JobOrder In loadBuilder.LoadedItems
            item.Job = filterJob
        Next
        Return loadBuilder.LoadedItems
    End Function

    Public Shared Function Load(filterJob As Job, filterService As ServiceType, sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As List(Of JobOrder)
        Dim loadBuilder As NewOnSiteSqlLoadBuilder(Of JobOrder) = GetLoadBuilder()
        ' Filters on both JobID and ServiceTypeID, yielding the orders for one job and service
        ' pair. Unlike the job-only overload, it leaves Job unset.
        loadBuilder.WhereBuilder.Where(loadBuilder.SqlTableAlias & "." & JobIDDescriptor.DatabaseColumnName & " = '" & filterJob.JobID.ToString & "' AND " & loadBuilder.SqlTableAlias & "." & ServiceTypeIDDescriptor.DatabaseColumnName & " = '" & filterService.PrimaryKey.ToString & "'")
        loadBuilder.Load(sqlConn, sqlTrans)
        Return loadBuilder.LoadedItems
    End Function

    ''' <summary>
    ''' Requires a transaction and takes the connection from it, so callers pass only the
    ''' transaction.
    ''' </summary>
    Public Overloads Shared Function Save(businessEntities As BusinessEntityCollection(Of JobOrder), sqlTrans As SqlTransaction) As Integer
        If sqlTrans Is Nothing Then Throw New ArgumentNullException("sqlTrans", "Cannot save Entities while the transaction is nothing.")
        Return Save(businessEntities, sqlTrans.Connection, sqlTrans)
    End Function

    Protected Overrides ReadOnly Property DatabaseTableName As String
        Get
            Return ORDER_DATABASE_TABLE
        End Get
    End Property

    Private Function SaveCreated(sqlConn As SqlConnection, sqlTrans As SqlTransaction) As Integer
        Dim totalRecordsAffected As Integer = 0

        If PersistenceState = Foundation.IPersistenceState.PersistenceStateEnum.Created Then
            Dim SqlUpdater As SqlBuilder = New SaveCreatedSqlBuilder(Me)
            SqlUpdater.AddColumn(OrderIDDescriptor, Me.OrderID)
            SqlUpdater.AddColumn(JobIDDescriptor, Me.JobID)
            SqlUpdater.AddColumn(ServiceTypeIDDescriptor, Me.ServiceTypeID)

            totalRecordsAffected += SqlUpdater.UpdateDatabase(ORDER_DATABASE_TABLE, sqlConn, sqlTrans)

        End If

        Return totalRecordsAffected
    End Function

    ''' <summary>
    ''' Documents are saved only if the collection was instantiated; an order whose documents were
    ''' never read has no document changes to write.
    ''' </summary>
    Protected Overrides Function SaveDependencies(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
        Dim totalRecordsAffected As Integer = MyBase.SaveDependencies(sqlConn, sqlTrans)

        If m_Documents IsNot Nothing Then totalRecordsAffected += Document.Save(Me, sqlConn, sqlTrans)

        Return totalRecordsAffected
    End Function

    ''' <summary>
    ''' Loads the documents if needed, empties the collection and saves that removal before the base
    ''' class deletes the order row, so document references go first.
    ''' </summary>
    Protected Overrides Function SaveDeleted(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
        Dim totalRecordsAffected As Integer = 0

        If m_Documents Is Nothing Then EnsureDocumentsAreLateLoaded(sqlConn, sqlTrans)
        Documents.RemoveAll()
        totalRecordsAffected += Document.Save(Me, sqlConn, sqlTrans)

        totalRecordsAffected += MyBase.SaveDeleted(sqlConn, sqlTrans)
        Return totalRecordsAffected
    End Function


#Region " IDocumentContainer Implementation "

    ''' <summary>
    ''' Adds nothing of its own and defers to the job-and-variation document permission rules.
    ''' </summary>
    Private Class JobOrderDocumentPermissionAssister : Inherits Job.JobAndVariationDocumentPermissionAssister

        Public Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean
            If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then Return False

            Return True
        End Function

    End Class

    ''' <summary>
    ''' Every read goes through the late loader, so the first access may hit the database.
    ''' </summary>
    Public ReadOnly Property Documents As DocumentCollection_Base Implements IDocumentContainer.Documents
        Get
            EnsureDocumentsAreLateLoaded()
            Return m_Documents
        End Get
    End Property

    ''' <summary>
    ''' If LoadingFromDatabase is false, any new documents that are added are synchronised with the parent's documents.
    ''' </summary>
    Private Class JobOrderDocumentCollection : Inherits DocumentCollection

        Public Sub New(linkedJob As Job)
            MyBase.New(linkedJob)
        End Sub

        Public Property LoadingFromDatabase As Boolean

        ''' <summary>
        ''' Removing a document here also removes the instance with the same DocumentID from
        ''' FilePathCalculatableContainer's Documents, when that collection has it.
        ''' </summary>
        Protected Overrides Sub OnItemRemoved(item As Document)
            Dim parentReference As Document = Nothing
            If FilePathCalculatableContainer.Documents.GuidIndex.TryGetValue(item.DocumentID, parentReference) Then
                FilePathCalculatableContainer.Documents.Remove(parentReference)
            End If

            MyBase.OnItemRemoved(item)
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As Document)
            ' Either add the document to the parent, or if the parent already has it, replace the item with the parent's existing copy.
            Dim parentReference As Document = Nothing
            ' Looking up by DocumentID makes the order and its job share one Document object.
            ' While LoadingFromDatabase is true, documents not already present are kept out of the
            ' job's collection.
            If FilePathCalculatableContainer.Documents.GuidIndex.TryGetValue(item.DocumentID, parentReference) Then
                item = parentReference
            Else
                If Not LoadingFromDatabase Then FilePathCalculatableContainer.Documents.Add(item)
            End If

            MyBase.InsertItem(index, item)
        End Sub

    End Class

    Private m_Documents As JobOrderDocumentCollection

    ''' <summary>
    ''' The container key is the OrderID, which also supplies DocumentContainerId as text.
    ''' </summary>
    Public ReadOnly Property PrimaryKey As Guid Implements IDocumentContainer.PrimaryKey
        Get
            Return Me.OrderID
        End Get
    End Property

    Public ReadOnly Property DocumentContainerDescription As String Implements IDocumentContainer.DocumentContainerDescription
        Get
            ' Reads Job and ServiceType, so it may trigger both lazy loads and their connections.
            Return "Documents for Order: " + Me.Job.ContractNo + "  " + Me.ServiceType.Description
        End Get
    End Property

    Public ReadOnly Property DocumentContainerId As String Implements IDocumentContainer.DocumentContainerId
        Get
            Return Me.OrderID.ToString
        End Get
    End Property

    Public ReadOnly Property DocumentContainerPrimaryKeyName As String Implements IDocumentContainer.DocumentContainerPrimaryKeyName
        Get
            ' Names the OrderID column, which identifies this container in the document reference
            ' table.
            Return OrderIDDescriptor.DatabaseColumnName
        End Get
    End Property

    Public ReadOnly Property DocumentContainerPrefix As String Implements IDocumentContainer.DocumentContainerPrefix
        Get
            Return "J"
        End Get
    End Property

    Public ReadOnly Property DocumentReferenceTable As String Implements IDocumentContainer.DocumentReferenceTable
        Get
            Return "JobOrderDocument"
        End Get
    End Property


    ''' <param name="sqlConn">if left blank, the current online connection is used</param>
    ''' <param name="sqlTrans">if left blank, the current online connection is used and sqlConn must be Nothing</param>
    Public Sub EnsureDocumentsAreLateLoaded(Optional ByVal sqlConn As SqlConnection = Nothing, Optional ByVal sqlTrans As SqlTransaction = Nothing) Implements IDocumentContainer.EnsureDocumentsAreLateLoaded
        ' A collection is built only while none exists. For a Created order it stays empty,
        ' because no document rows can exist yet.
        If m_Documents Is Nothing Then
            Dim tempDocumentCollection As New JobOrderDocumentCollection(Me.Job)
            If Me.PersistenceState <> Foundation.IPersistenceState.PersistenceStateEnum.Created Then
                'no need to lateload for a new item as there are no records for a new item
                tempDocumentCollection.LoadingFromDatabase = True
                If sqlConn Is Nothing Then
                    Using newSqlConn As SqlConnection = Connectivity.GetSqlConnection
                        newSqlConn.Open()
                        tempDocumentCollection.AddRangeFromDatabase(Document.Load(Me, newSqlConn)) 'nothing can go wrong with a load so we don't need a transaction here
                    End Using
                Else
                    tempDocumentCollection.AddRangeFromDatabase(Document.Load(Me, sqlConn, sqlTrans))
                End If
                tempDocumentCollection.LoadingFromDatabase = False
            End If
            ' Stores the collection only if the field is still Nothing. If two callers race, the
            ' first stored collection wins and the other is discarded.
            Interlocked.CompareExchange(m_Documents, tempDocumentCollection, Nothing)
        End If
    End Sub

    Public Function GetDocumentDirectory() As String Implements IDocumentContainer.GetDocumentDirectory
        ' Orders have no directory of their own; their documents use the job's directory.
        Return Me.Job.GetDocumentDirectory
    End Function

    Public Function IsDocumentsInstantiated() As Boolean Implements IDocumentContainer.IsDocumentsInstantiated
        Return m_Documents IsNot Nothing
    End Function

    Public Function CanToggleIsSynchronisedWithClientPortal() As Boolean Implements IDocumentContainer.CanToggleIsSynchronisedWithClientPortal
        ' Orders never allow toggling client portal synchronisation.
        Return False
    End Function

    Public Function GetPermissionAssister() As IDocumentContainer.DocumentPermissionAssister Implements IDocumentContainer.GetPermissionAssister
        Return New JobOrderDocumentPermissionAssister
    End Function

#End Region

End Class
