' Part of Person that finishes or cancels load and save across the child objects the person owns,
' and that lazily fetches those children, its messages and its workflows on first use. The finish
' and cancel methods test each backing field directly, so only children that were already filled
' take part and nothing new is fetched during a persistence step. Each Ensure method takes an
' optional connection and transaction; when the caller gives one the query runs inside it,
' otherwise a connection is obtained for the call. The Ensure methods fill a field only while it
' is still Nothing, so repeated calls reuse the first result.
Imports System.Threading
Imports FenvoRix.Foundation

<ClassPermissionToken(PermissionCodeEnum.View_Persons)>
<ClassPermissionToken(PermissionCodeEnum.Modify_Persons)>
<ClassPermissionToken(PermissionCodeEnum.Create_Persons)>
<ClassPermissionToken(PermissionCodeEnum.View_Companies)>
<ClassPermissionToken(PermissionCodeEnum.Create_Companies)>
<ClassPermissionToken(PermissionCodeEnum.Modify_Companies)>
Partial Public Class Person

    Inherits Contact

    Implements IEmailRecipientContainer,
               IRootDocumentContainer

#Region " Persistence "

    ''' <summary>
    ''' Runs only while a load or reload is in progress and returns at once otherwise. The base
    ''' contact finishes first, then each person-owned child that has already been filled is told
    ''' its load is complete.
    ''' </summary>
    Protected Overrides Sub EndLoadEntityInternal()

        If Not IsLoading And Not IsReloading Then Exit Sub
        MyBase.EndLoadEntityInternal()
        If m_PersonalAddress IsNot Nothing Then PersonalAddress.EndLoadEntity()
        ' The cast exposes EndLoadEntities through BusinessEntityCollection(Of ContactCategory);
        ' the object held must be that type or derive from it, or an InvalidCastException is
        ' raised mid-load.
        If m_ContactCategories IsNot Nothing Then DirectCast(ContactCategories, BusinessEntityCollection(Of ContactCategory)).EndLoadEntities()
        If m_PersonClientRelationships IsNot Nothing Then PersonClientRelationships.EndLoadEntities
        If m_PersonJobRelationships IsNot Nothing Then PersonJobRelationships.EndLoadEntities
        If m_PersonPersonRelationships IsNot Nothing Then PersonPersonRelationships.EndLoadEntities
        If m_PersonOtherRelationships IsNot Nothing Then PersonOtherRelationships.EndLoadEntities
        If m_PersonServiceProviderRelationships IsNot Nothing Then PersonServiceProviderRelationships.EndLoadEntities
        If m_PersonSubscriptions IsNot Nothing Then PersonSubscriptions.EndLoadEntities
        If m_JobEnquiries IsNot Nothing Then JobEnquiries.EndLoadEntities()

    End Sub

    ''' <summary>
    ''' Only acts while IsSaving is set, so a stray call outside a save is a no-op. It commits the
    ''' base first and then every child that was filled, in the same order as the load path.
    ''' </summary>
    Protected Overrides Sub EndSaveEntityInternal()

        If Not IsSaving Then Exit Sub
        MyBase.EndSaveEntityInternal()
        If m_PersonalAddress IsNot Nothing Then PersonalAddress.EndSaveEntity()
        If m_ContactCategories IsNot Nothing Then ContactCategories.EndSaveEntities
        If m_PersonClientRelationships IsNot Nothing Then PersonClientRelationships.EndSaveEntities
        If m_PersonJobRelationships IsNot Nothing Then PersonJobRelationships.EndSaveEntities
        If m_PersonPersonRelationships IsNot Nothing Then PersonPersonRelationships.EndSaveEntities
        If m_PersonOtherRelationships IsNot Nothing Then PersonOtherRelationships.EndSaveEntities
        If m_PersonServiceProviderRelationships IsNot Nothing Then PersonServiceProviderRelationships.EndSaveEntities
        If m_PersonSubscriptions IsNot Nothing Then PersonSubscriptions.EndSaveEntities
        If m_JobEnquiries IsNot Nothing Then JobEnquiries.EndSaveEntities()

    End Sub

    ''' <summary>
    ''' Reverses a save that failed: the base contact rolls back first, then each filled child
    ''' cancels its pending save. Children never filled have nothing pending and are skipped by the
    ''' field checks.
    ''' </summary>
    Protected Overrides Sub CancelSaveEntityInternal()

        If Not IsSaving Then Exit Sub
        MyBase.CancelSaveEntityInternal()
        If m_PersonalAddress IsNot Nothing Then PersonalAddress.CancelSaveEntity()
        ' Same cast as in the load path, with the same requirement on the runtime type of the
        ' collection.
        If m_ContactCategories IsNot Nothing Then DirectCast(ContactCategories, BusinessEntityCollection(Of ContactCategory)).CancelSaveEntities()
        If m_PersonClientRelationships IsNot Nothing Then PersonClientRelationships.CancelSaveEntities
        If m_PersonJobRelationships IsNot Nothing Then PersonJobRelationships.CancelSaveEntities
        If m_PersonPersonRelationships IsNot Nothing Then PersonPersonRelationships.CancelSaveEntities
        If m_PersonOtherRelationships IsNot Nothing Then PersonOtherRelationships.CancelSaveEntities
        If m_PersonServiceProviderRelationships IsNot Nothing Then PersonServiceProviderRelationships.CancelSaveEntities
        If m_PersonSubscriptions IsNot Nothing Then PersonSubscriptions.CancelSaveEntities
        If m_JobEnquiries IsNot Nothing Then JobEnquiries.CancelSaveEntities()

    End Sub

    ''' <summary>
    ''' Names the table that person rows are read from and written to, in place of the contact
    ''' default.
    ''' </summary>
    Protected Overrides ReadOnly Property DatabaseTableName As String
        Get
            Return PERSON_DATABASE_TABLE
        End Get
    End Property

#End Region

#Region " Properties "

#Region " Address "

#Region " ReadWrite "

    ''' <summary>
    ''' Hands the shared address helper the backing field, the stored address ID and a descriptor.
    ''' GetNewPersonalAddress is passed as a delegate, not called, so the helper decides when or
    ''' whether to use it.
    ''' </summary>
    Public Sub EnsurePersonalAddressIsLateLoaded(Optional sqlConn As SqlClient.SqlConnection = Nothing, Optional sqlTrans As SqlClient.SqlTransaction = Nothing)
        EnsureAddressIsLateLoaded(Me,
                                  m_PersonalAddress,
                                  m_PersonalAddressID,
                                  AddressOf GetNewPersonalAddress,
                                  PersonalAddressDescriptor,
                                  sqlConn,
                                  sqlTrans)
    End Sub

#End Region

#End Region

#Region " Messages "

    ''' <summary>
    ''' Adds person-specific filtering only on the call that actually loads messages, which the base
    ''' signals by returning True, so the filter is attached once per load and not on every later
    ''' call.
    ''' </summary>
    Public Overrides Function EnsureMessagesAreLateLoaded(Optional sqlConn As SqlClient.SqlConnection = Nothing,
                                                 Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Boolean

        If MyBase.EnsureMessagesAreLateLoaded(sqlConn, sqlTrans) Then

            If Not Message.Options.ShowPersonReplies Then
                ' With ShowPersonReplies off, only top-level messages stay visible: a message
                ' whose ParentMessage is set is filtered out, while one with no parent passes.
                Messages.FilterCollection.Add(Function(m As Message) m.ParentMessage Is Nothing)
            End If

            Return True

        End If

        ' False means the base did no load on this call, so the existing filters are left as they
        ' are.
        Return False

    End Function

#End Region

#End Region

#Region " Methods "

#Region " Person-specific properties for late-loading "

    ''' <summary>
    ''' Categories are held as a reference collection and read from the person-to-category link
    ''' table, keyed by the person ID column. The token argument the helper supplies is ignored by
    ''' this loader.
    ''' </summary>
    Public Overrides Sub EnsureContactCategoriesAreLateLoaded(Optional sqlConn As SqlClient.SqlConnection = Nothing,
                                                 Optional sqlTrans As SqlClient.SqlTransaction = Nothing)

        LateLoadHelper.EnsureCollectionIsLateLoaded(Of ContactCategory,
                                                  BusinessEntityReferenceCollection(Of ContactCategory))(
            Me,
            Function(sqlCon, sqlTran, token) LoadContactCategoryReferences(PersonContactCategory_PersonID, PERSON_CONTACT_CATEGORY_DATABASE_TABLE, sqlCon, sqlTran),
            m_ContactCategories,
            ContactCategoriesDescriptor,
            Connectivity.GetConnection(),
            sqlConn,
            sqlTrans
        )

    End Sub

    ''' <summary>
    ''' Client relationships are read by PersonClientRelationship.Load for this person.
    ''' Connectivity.GetConnection() is the fallback source the helper can use when the caller
    ''' passes no connection.
    ''' </summary>
    Public Sub EnsurePersonClientRelationshipsAreLateLoaded(Optional sqlConn As SqlClient.SqlConnection = Nothing,
                                                            Optional sqlTrans As SqlClient.SqlTransaction = Nothing)
        LateLoadHelper.EnsureCollectionIsLateLoaded(Me,
                                                    Function(conn, trans, token) PersonClientRelationship.Load(Me, conn, trans),
                                                    m_PersonClientRelationships,
                                                    PersonClientRelationshipsDescriptor,
                                                    Connectivity.GetConnection(),
                                                    sqlConn, sqlTrans)
    End Sub

    ''' <summary>
    ''' Same pattern as above, for job relationships loaded through PersonJobRelationship.Load.
    ''' </summary>
    Public Sub EnsurePersonJobRelationshipsAreLateLoaded(Optional sqlConn As SqlClient.SqlConnection = Nothing,
                                                         Optional sqlTrans As SqlClient.SqlTransaction = Nothing)
        LateLoadHelper.EnsureCollectionIsLateLoaded(Me,
                                                    Function(conn, trans, token) PersonJobRelationship.Load(Me, conn, trans),
                                                    m_PersonJobRelationships,
                                                    PersonJobRelationshipsDescriptor,
                                                    Connectivity.GetConnection(),
                                                    sqlConn, sqlTrans)
    End Sub

    ''' <summary>
    ''' Relationships to other persons follow the same pattern, loaded by
    ''' PersonPersonRelationship.Load.
    ''' </summary>
    Public Sub EnsurePersonPersonRelationshipsAreLateLoaded(Optional sqlConn As SqlClient.SqlConnection = Nothing,
                                                            Optional sqlTrans As SqlClient.SqlTransaction = Nothing)
        LateLoadHelper.EnsureCollectionIsLateLoaded(Me,
                                                    Function(conn, trans, token) PersonPersonRelationship.Load(Me, conn, trans),
                                                    m_PersonPersonRelationships,
                                                    PersonPersonRelationshipsDescriptor,
                                                    Connectivity.GetConnection(),
                                                    sqlConn, sqlTrans)
    End Sub

    ''' <summary>
    ''' Relationships of the other kind, loaded by PersonOtherRelationship.Load.
    ''' </summary>
    Public Sub EnsurePersonOtherRelationshipsAreLateLoaded(Optional sqlConn As SqlClient.SqlConnection = Nothing,
                                                           Optional sqlTrans As SqlClient.SqlTransaction = Nothing)
        LateLoadHelper.EnsureCollectionIsLateLoaded(Me,
                                                    Function(conn, trans, token) PersonOtherRelationship.Load(Me, conn, trans),
                                                    m_PersonOtherRelationships,
                                                    PersonOtherRelationshipsDescriptor,
                                                    Connectivity.GetConnection(),
                                                    sqlConn, sqlTrans)
    End Sub

    ''' <summary>
    ''' Service-provider relationships, loaded by PersonServiceProviderRelationship.Load.
    ''' </summary>
    Public Sub EnsurePersonServiceProviderRelationshipsAreLateLoaded(Optional sqlConn As SqlClient.SqlConnection = Nothing,
                                                                     Optional sqlTrans As SqlClient.SqlTransaction = Nothing)
        LateLoadHelper.EnsureCollectionIsLateLoaded(Me,
                                                    Function(conn, trans, token) PersonServiceProviderRelationship.Load(Me, conn, trans),
                                                    m_PersonServiceProviderRelationships,
                                                    PersonServiceProviderRelationshipsDescriptor,
                                                    Connectivity.GetConnection(),
                                                    sqlConn, sqlTrans)
    End Sub

    ''' <summary>
    ''' Built by hand rather than through LateLoadHelper. An empty collection is always created, so
    ''' after this call m_PersonSubscriptions is never Nothing, even for a new person.
    ''' </summary>
    Public Sub EnsurePersonSubscriptionsAreLateLoaded(Optional sqlConn As SqlClient.SqlConnection = Nothing,
                                                      Optional sqlTrans As SqlClient.SqlTransaction = Nothing)
        If m_PersonSubscriptions Is Nothing Then
            Dim newPersonSubscriptions As New BusinessEntityCollection(Of PersonSubscription)

            ' No query is made while the person itself is loading or while it is New, since a
            ' person not yet saved has no stored subscriptions; the collection then stays empty.
            If Not IsLoading And PersistenceState <> PersistenceStateEnum.[New] Then
                If sqlConn Is Nothing Then
                    ' With no caller connection, a private connection is opened for the query and
                    ' disposed on exit, and the load runs without a transaction.
                    Using conn As SqlClient.SqlConnection = Connectivity.GetSqlConnection()
                        conn.Open()
                        newPersonSubscriptions.AddRangeFromDatabase(PersonSubscription.Load(Me, conn, Nothing))
                    End Using
                Else
                    newPersonSubscriptions.AddRangeFromDatabase(PersonSubscription.Load(Me, sqlConn, sqlTrans))
                End If
            End If

            ' Publishes the new collection only if the field is still Nothing. If two threads
            ' race, both may query, but the first to store wins and the other thread's collection
            ' is discarded.
            Interlocked.CompareExchange(Of BusinessEntityCollection(Of PersonSubscription))(m_PersonSubscriptions, newPersonSubscriptions, Nothing)
        End If
    End Sub

    Public Sub EnsureJobEnquiriesAreLateLoaded(Optional sqlConn As SqlClient.SqlConnection = Nothing,
                                                   Optional sqlTrans As SqlClient.SqlTransaction = Nothing)
        ' Job enquiries for this person are loaded by PersonJobEnquiry.Load, following the same
        ' helper pattern as the relationship loaders.
        LateLoadHelper.EnsureCollectionIsLateLoaded(Me,
                                                    Function(conn, trans, token) PersonJobEnquiry.Load(Me, conn, trans),
                                                    m_JobEnquiries,
                                                    JobEnquiriesDescriptor,
                                                    Connectivity.GetConnection(),
                                                    sqlConn, sqlTrans)
    End Sub

#End Region

#End Region

#Region " Workflows "

    ''' <summary>
    ''' The domain comes straight from Options.ContactProblemsDomain; no database access happens
    ''' here.
    ''' </summary>
    Protected Overrides Function GetProblemStateDomain(Optional sqlConn As SqlClient.SqlConnection = Nothing,
                                                       Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Domain
        Return Options.ContactProblemsDomain
    End Function

    ''' <summary>
    ''' Builds load options scoped to this single person, both as the contact in the list and by
    ''' person ID, and lets PersonWorkflow.Load read the workflows; loadActivities decides whether
    ''' activities come with them.
    ''' </summary>
    Protected Overrides Function GetLateLoadedWorkflows(
        loadActivities As Boolean,
        sqlConn As SqlClient.SqlConnection,
        Optional sqlTrans As SqlClient.SqlTransaction = Nothing
    ) As IEnumerable(Of ContactWorkflow)

        Dim workflowLoadOptions = New PersonWorkflowLoadOptions()
        workflowLoadOptions.Contacts.Add(Me)
        workflowLoadOptions.PersonLoadOptions = New PersonLoadOptions With {
            .PersonID = PersonID()
        }
        workflowLoadOptions.LoadActivities = loadActivities
        Return PersonWorkflow.Load(workflowLoadOptions, sqlConn, sqlTrans)

    End Function

    ''' <summary>
    ''' Loads workflows for many people in one batch by giving PersonWorkflow.Load to the generic
    ''' contact helper, instead of calling GetLateLoadedWorkflows once per person. The Boolean
    ''' returned is the helper's own result, passed on unchanged.
    ''' </summary>
    Public Overloads Shared Function BulkEnsureWorkflowsAreLateLoaded(peopleToLoad As IEnumerable(Of Person),
                                                                      loadActivities As Boolean,
                                                                      Optional sqlConn As SqlClient.SqlConnection = Nothing,
                                                                      Optional sqlTrans As SqlClient.SqlTransaction = Nothing
    ) As Boolean

        Return Contact.BulkEnsureWorkflowsAreLateLoaded(Of Person, PersonWorkflowLoadOptions)(peopleToLoad,
                                                                                              AddressOf PersonWorkflow.Load,
                                                                                              loadActivities,
                                                                                              sqlConn,
                                                                                              sqlTrans)

    End Function

#End Region

End Class
