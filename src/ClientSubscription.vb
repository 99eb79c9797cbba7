' Links a client to an emailing list with a subscribed flag and a note, stored as one row per list
' and client in the ClientSubscription table, with the contact's ID in the ClientID column.
' Instances come from CreateNewClientSubscription, from wrapping a PersonSubscription, or from the
' two Load overloads. A wrapped subscription has no contact until AttachToClient fills it in. Each
' Load fetches the other side of the link into a dictionary keyed by ID. It then maps columns
' through a builder from GetLoadBuilder, filters on the passed object's ID and runs on the given
' connection and optional transaction.
Imports System.Linq.Expressions
Imports FenvoRix.Foundation

Public Class ClientSubscription
  Inherits Subscription(Of Client)

  Private Sub New()

  End Sub

  ''' <summary>
  ''' A client subscription that wraps a person's subscription (used when a person becomes a client):
  ''' the same emailing list, subscribed flag and note. The client is not known here; the client
  ''' that holds it in ClientSubscriptions becomes its contact when it saves (AttachToClient).
  ''' </summary>
  Public Sub New(personSubscription As PersonSubscription)
    ' m_Contact is left unset here; only AttachToClient later fills it.
    m_EmailingList = personSubscription.EmailingList
    IsSubscribed = personSubscription.IsSubscribed
    Note = personSubscription.Note
  End Sub

  ''' <summary>
  ''' Gives a subscription made without a client (see New(PersonSubscription)) the client that holds it.
  ''' A subscription that already has its client keeps it.
  ''' </summary>
  Friend Sub AttachToClient(client As Client)
    ' Only an empty contact is filled, so repeat calls, or a call with a different client, leave
    ' the first client in place.
    If m_Contact Is Nothing Then m_Contact = client
  End Sub

  ''' <summary>
  ''' The attribute on ContactID below maps this descriptor to the ClientID column, which the data
  ''' key and both Where filters use.
  ''' </summary>
  Public Shared ReadOnly ContactIDDescriptor As BusinessEntityPropertyDescriptor = _
    BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ClientSubscription, Guid)(Function(cs) cs.ContactID)

  Public Const CLIENT_SUBSCRIPTION_DATABASE_TABLE As String = "ClientSubscription"

#Region " Public Overridable Properties "

  ''' <summary>
  ''' Overridden only to attach the column mapping; the value is the base contact ID unchanged.
  ''' </summary>
  <BusinessEntityPropertyDescriptor(System.Data.SqlDbType.UniqueIdentifier, DatabaseColumnName:="ClientID")>
  Public Overrides ReadOnly Property ContactID As Guid
    Get
      Return MyBase.ContactID
    End Get
  End Property

#End Region

#Region " Public Shared Create New Subscription "

  Public Shared Function CreateNewClientSubscription(ByVal client As Client, ByVal emailingList As EmailingList) As ClientSubscription

    Dim newClientSubscription As New ClientSubscription()
    newClientSubscription.m_Contact = client
    newClientSubscription.m_EmailingList = emailingList

    Return newClientSubscription

  End Function

#End Region

#Region " Abstract Property Implementations "

  Protected Overrides ReadOnly Property DatabaseTableName As String
    Get
      Return CLIENT_SUBSCRIPTION_DATABASE_TABLE
    End Get
  End Property

#End Region

#Region " Sql Load Methods "

  Protected Overloads Shared Function GetLoadBuilder() As SqlLoadBuilderWithContext(Of ClientSubscription)

    ' Calls the generic base builder; Overloads keeps that method visible beside this
    ' parameterless one.
    Dim loadBuilder As SqlLoadBuilderWithContext(Of ClientSubscription) = GetLoadBuilder(Of ClientSubscription)()
    loadBuilder.DatabaseTable = CLIENT_SUBSCRIPTION_DATABASE_TABLE

    ' Each row is keyed by the pair (emailing list ID as Element1, client ID as Element2).
    loadBuilder.GetAndSetEntityFactory(Of Guid, Guid)(Function() New ClientSubscription,
                                                      False).
                AddDataKeyElement(Of Guid)(EmailingListIDDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element1 = valueFromDatabase).
                AddDataKeyElement(Of Guid)(ContactIDDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element2 = valueFromDatabase)

    Return loadBuilder.GetSelf()

  End Function

  Public Shared Function Load(ByVal clientToPopulate As Client, ByVal sqlConn As SqlClient.SqlConnection, Optional ByVal sqlTrans As SQLClient.SqlTransaction = Nothing) _
                             As List(Of ClientSubscription)

    ' Every emailing list is loaded, not just this client's, so any list ID in a row can be
    ' resolved; ToDictionary throws on a duplicate EmailingListID.
    Dim allEmailingLists = EmailingList.Load(sqlConn, sqlTrans)
    Dim emailingListDictionary = allEmailingLists.ToDictionary(Function(el) el.EmailingListID)

    Dim loadBuilder As SqlLoadBuilderWithContext(Of ClientSubscription) = GetLoadBuilder()
    ' The value is ignored because the Where filter limits rows to this client.
    loadBuilder.AddColumn(Of Guid)(ContactIDDescriptor, Sub(ce, valueFromDatabase) ce.m_Contact = clientToPopulate)
    ' The indexer throws KeyNotFoundException if a row names a list that was not loaded.
    loadBuilder.AddColumn(Of Guid)(EmailingListIDDescriptor, Sub(cs, valueFromDatabase) cs.m_EmailingList = emailingListDictionary(valueFromDatabase))
    loadBuilder.WhereBuilder.Where(ContactIDDescriptor, OpEquals, clientToPopulate.ClientID)

    Return loadBuilder.Load(sqlConn, sqlTrans)

  End Function

  ''' <summary>
  ''' The reverse of the client overload: only clients found for this list are loaded, and the
  ''' passed list is shared by every row.
  ''' </summary>
  Public Shared Function Load(ByVal emailingListToPopulate As EmailingList, ByVal sqlConn As SqlClient.SqlConnection, Optional ByVal sqlTrans As SQLClient.SqlTransaction = Nothing) _
                               As List(Of ClientSubscription)

    Dim clientLoadOptions As New ClientOldLoadOptions() With {.EmailingList = emailingListToPopulate}

    Dim allClients = Client.Load(clientLoadOptions, sqlConn, sqlTrans)
    Dim clientDictionary = allClients.ToDictionary(Function(c) c.ClientID)

    Dim loadBuilder As SqlLoadBuilderWithContext(Of ClientSubscription) = GetLoadBuilder()
    ' The indexer throws if a row's ClientID is not among the clients loaded for this list.
    loadBuilder.AddColumn(Of Guid)(ContactIDDescriptor, Sub(cs, valueFromDatabase) cs.m_Contact = clientDictionary(valueFromDatabase))
    loadBuilder.AddColumn(Of Guid)(EmailingListIDDescriptor, Sub(cs, valueFromDatabase) cs.m_EmailingList = emailingListToPopulate)
    loadBuilder.WhereBuilder.Where(Subscription(Of Person).EmailingListIDDescriptor, OpEquals, emailingListToPopulate.EmailingListID)

    Return loadBuilder.Load(sqlConn, sqlTrans)

  End Function

#End Region

End Class
