' Models the link between a person and a client as a persisted relationship row whose key is the
' pair of person ID and client ID. It adds primary and secondary contact flags with business rules
' that keep those flags consistent across all of a client's relationships. The shared Load
' overloads first load the related people or clients into a dictionary, and then build
' relationship rows that resolve their Person and Client from those dictionaries. Saving writes
' the client first and then this row, and the end and cancel save and load calls are forwarded to
' the client.
Imports System.Data.SqlClient
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports FenvoRix.Foundation
Imports FenvoRix.Foundation.EnumExtensions
''' <summary>
''' A relationship row needs both a Person and a Client before GetNewDataKey, GetSaveBuilder or the
''' contact setters run, because each of them reads members of both objects.
''' </summary>
Public Class PersonClientRelationship
  Inherits PersonRelationship

  ''' <summary>
  ''' Used as the SQL table name by both builders and inside the hand-written join and EXISTS
  ''' clauses of the Load overloads.
  ''' </summary>
  Public Const PERSON_CLIENT_RELATIONSHIP_DATABASE_TABLE As String = "PersonClientRelationship"

#Region "public properties"

  ''' <summary>
  ''' The descriptors are built once from property lambdas and act as the shared handle for change
  ''' notification, data key elements, load columns and save columns.
  ''' </summary>
  Public Shared ReadOnly ClientDescriptor As BusinessEntityPropertyDescriptor = _
    BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of PersonClientRelationship, Client)(Function(r) r.Client)

  Public Shared ReadOnly IsPrimaryContactDescriptor As BusinessEntityPropertyDescriptor = _
    BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of PersonClientRelationship, Boolean)(Function(r) r.IsPrimaryContact)

  Public Shared ReadOnly IsSecondaryContactDescriptor As BusinessEntityPropertyDescriptor = _
    BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of PersonClientRelationship, Boolean)(Function(r) r.IsSecondaryContact)

#End Region

#Region "constructor"

  ''' <summary>
  ''' New relationships take their preferred communication group from the options singleton, while
  ''' rows built by the loader keep whatever the loader sets.
  ''' </summary>
  Public Sub New(ByVal person As Person, ByVal client As Client)
    MyBase.New(person)

    m_Client = client

    PreferredCommunicationGroup = Options.GetDefaultPreferredCommunicationGroup()

  End Sub

#End Region

#Region "private constructor"

  ''' <summary>
  ''' Used by the load builder's entity factory, which fills the fields directly from database
  ''' values instead of running the defaulting constructor.
  ''' </summary>
  Protected Sub New()
    MyBase.New()

  End Sub

#End Region

#Region "GetNewDataKey"

  ''' <summary>
  ''' Builds a two-part key of person primary key then client primary key, which matches the element
  ''' order that GetLoadBuilder assigns from the database.
  ''' </summary>
  Protected Overrides Function GetNewDataKey() As DataKey

    'the key is on a combo of personID and clientID -- nothing else
    Dim key As New DataKey(Of Guid, Guid)

    key.Element1 = key.GetNewElement(PersonDescriptor, Me.Person.PrimaryKey)

    key.Element2 = key.GetNewElement(ClientDescriptor, Me.Client.PrimaryKey)

    Return key

  End Function

#End Region

#Region "public properties"

  ''' <summary>
  ''' The client is fixed at construction or load time, so this property has no setter.
  ''' </summary>
  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="ClientID")> _
  Public ReadOnly Property Client As Client
    Get
      Return m_Client
    End Get
  End Property

  <BusinessEntityPropertyDescriptor(SqlDbType.Bit, EditableOffline:=True)>
  Public Property IsPrimaryContact As Boolean
    <DebuggerStepThrough()> Get
      Return m_IsPrimaryContact
    End Get
    Set(value As Boolean)
      ' The Equals guard stops recursion: when another relationship is cleared to False, its own
      ' setter exits here if that relationship was already False.
      If Not Equals(value, m_IsPrimaryContact) Then

        ' Turning the flag on first clears it on every relationship of the same client, so at most
        ' one relationship stays primary; turning it off leaves the others unchanged.
        If value Then
          Client.PersonRelationships.ForEachWithIndex(Sub(cr, index)
                                                        cr.IsPrimaryContact = False
                                                      End Sub)
        End If

        ' The changing notification is raised only after the other relationships are cleared, so
        ' their notifications come before this one.
        OnPropertyChanging()

        m_IsPrimaryContact = value

        OnPropertyChanged(IsPrimaryContactDescriptor)

      End If
    End Set
  End Property

  <BusinessEntityPropertyDescriptor(SqlDbType.Bit, EditableOffline:=True)>
  Public Property IsSecondaryContact As Boolean
    <DebuggerStepThrough()> Get
      Return m_IsSecondaryContact
    End Get
    Set(value As Boolean)
      ' Same pattern as IsPrimaryContact: setting the flag to True clears it on every other
      ' relationship of the client.
      If Not Equals(value, m_IsSecondaryContact) Then

        If value Then
          Client.PersonRelationships.ForEachWithIndex(Sub(cr, index)
                                                        cr.IsSecondaryContact = False
                                                      End Sub)
        End If

        OnPropertyChanging()

        m_IsSecondaryContact = value

        OnPropertyChanged(IsSecondaryContactDescriptor)

      End If
    End Set
  End Property

  ''' <summary>
  ''' Reads the alias from the client, so it fails if no client has been set.
  ''' </summary>
  Public Overrides ReadOnly Property RelationshipAlias As String
    Get
      Return Client.GetAlias
    End Get
  End Property

  Public Overrides ReadOnly Property RelationshipType As String
    Get
      Return "Client"
    End Get
  End Property

#End Region

#Region "private properties"

  Private m_Client As Client
  Private m_IsPrimaryContact As Boolean
  Private m_IsSecondaryContact As Boolean

#End Region

#Region "email"

  ''' <summary>
  ''' Adds contact flags to the base suffixes with a bitwise Or. For example, a primary contact
  ''' whose recipient email equals the preferred email gets the base flags plus Primary plus
  ''' Preferred.
  ''' </summary>
  Protected Overrides Function GetAssignedCategorySuffixes(emailRecipient As EmailRecipient) As EmailRecipientWithContainer.CategorySuffixType

    Dim suffixes As EmailRecipientWithContainer.CategorySuffixType = MyBase.GetAssignedCategorySuffixes(emailRecipient)

    If IsPrimaryContact Then
      suffixes = suffixes Or EmailRecipientWithContainer.CategorySuffixType.Primary
    End If

    If IsSecondaryContact Then
      suffixes = suffixes Or EmailRecipientWithContainer.CategorySuffixType.Secondary
    End If

    ' String.Equals compares ordinally and with case sensitivity, so emails that differ only in
    ' letter case do not get Preferred, while two Nothing values count as equal.
    If String.Equals(emailRecipient.Email, ContactPreferredEmail) Then
      suffixes = suffixes Or EmailRecipientWithContainer.CategorySuffixType.Preferred
    End If

    Return suffixes

  End Function

  Protected Overrides Function GetEmailRelationshipSpecialAdditions(emailRecipient As EmailRecipient) As String
    Return Me.Person.CalculateEmailRecipientRelationshipDescription(emailRecipient)
  End Function

  Protected Overrides Function GetEmailSourceType() As EmailRecipient.EmailSource
    Return EmailRecipient.EmailSource.ClientContact
  End Function

  Protected Overrides Function GetRelatedObjectAsContainer() As IEmailRecipientContainer
    Return Me.Client
  End Function

#End Region

#Region "description"

  Protected Overrides Function GetDefaultDescription() As String
    Return Options.GetDefaultRelationshipDescription()
  End Function

#End Region

#Region "save and load state"

  ''' <summary>
  ''' Acts only while a save is in progress, and then cancels the client's save as well, because
  ''' SaveAntecedences saved the client as part of this save.
  ''' </summary>
  Protected Overrides Sub CancelSaveEntityInternal()
    If IsSaving Then
      MyBase.CancelSaveEntityInternal()
      Me.Client.CancelSaveEntity()
    End If
  End Sub

  ''' <summary>
  ''' Ends the client's save together with this one, again only while IsSaving is set.
  ''' </summary>
  Protected Overrides Sub EndSaveEntityInternal()
    If IsSaving Then
      MyBase.EndSaveEntityInternal()
      Me.Client.EndSaveEntity()
    End If
  End Sub

  Protected Overrides Sub EndLoadEntityInternal()
    ' By De Morgan this is IsLoading Or IsReloading, so the client's load is ended after either a
    ' first load or a reload.
    If Not (Not IsLoading And Not IsReloading) Then
      MyBase.EndLoadEntityInternal()
      Me.Client.EndLoadEntity()
    End If
  End Sub

  Protected Overrides ReadOnly Property DatabaseTableName As String
    Get
      Return PERSON_CLIENT_RELATIONSHIP_DATABASE_TABLE
    End Get
  End Property

#End Region

#Region "GetLoadBuilder"

  ''' <summary>
  ''' The lookups must contain every person ID and client ID that the query returns, because the
  ''' column setters index them directly and a missing key makes the dictionary indexer throw.
  ''' </summary>
  Public Overloads Shared Function GetLoadBuilder(ByVal personLookup As IDictionary(Of Guid, Person), _
                                                  ByVal clientlookup As IDictionary(Of Guid, Client)) As SqlLoadBuilderWithContext(Of PersonClientRelationship)

    Dim loadBuilder = PersonRelationship.GetLoadBuilder(Of PersonClientRelationship)()

    loadBuilder.DatabaseTable = PERSON_CLIENT_RELATIONSHIP_DATABASE_TABLE

    ' Creates blank instances through the protected constructor and fills data key element 1 from
    ' the person column and element 2 from the client column, in the same order as GetNewDataKey.
    With loadBuilder.GetAndSetEntityFactory(Of Guid, Guid)(Function() New PersonClientRelationship)
      .AddDataKeyElement(Of Guid)(
        PersonDescriptor, _
        Sub(dataKey, valueFromDatabase)
          dataKey.Element1 = valueFromDatabase
        End Sub)
      .AddDataKeyElement(Of Guid)(
        ClientDescriptor, _
        Sub(dataKey, valueFromDatabase)
          dataKey.Element2 = valueFromDatabase
        End Sub)
    End With

    ' The person and client columns are read a second time under the aliases set here, and the
    ' values are resolved to shared objects from the lookups instead of being loaded again.
    loadBuilder.AddColumn(Of Guid, PersonClientRelationship)(PersonDescriptor,
                          Sub(r, valueFromDatabase)
                            r.m_Person = personLookup(valueFromDatabase)
                          End Sub).ColumnAlias = "ContactIDAlias"

    loadBuilder.AddColumn(Of Guid, PersonClientRelationship)(ClientDescriptor,
                          Sub(r, valueFromDatabase)
                            r.m_Client = clientlookup(valueFromDatabase)
                          End Sub).ColumnAlias = "ClientIDAlias"
    ' The contact flags are written to the backing fields directly, so loading does not run the
    ' setters that clear the flags on sibling relationships.
    loadBuilder.AddColumn(Of Boolean, PersonClientRelationship)(IsPrimaryContactDescriptor,
             Sub(r, valueFromDatabase)
               r.m_IsPrimaryContact = valueFromDatabase
             End Sub)
    loadBuilder.AddColumn(Of Boolean, PersonClientRelationship)(IsSecondaryContactDescriptor,
       Sub(r, valueFromDatabase)
         r.m_IsSecondaryContact = valueFromDatabase
       End Sub)
    Return loadBuilder.GetSelf

  End Function

#End Region

#Region "GetSaveBuilder"

  ''' <summary>
  ''' Extends the base save with the client ID as part of the primary key plus the two contact
  ''' flags.
  ''' </summary>
  Protected Overrides Function GetSaveBuilder() As SqlBuilder

    Dim sqlBuilder = MyBase.GetSaveBuilder()

    sqlBuilder.AddColumn(ClientDescriptor, Client.PrimaryKey).IsPrimaryKeyColumn = True
    ' Each flag column is passed to AddPostSaveFunctionToColumn together with its descriptor.
    AddPostSaveFunctionToColumn(sqlBuilder.AddColumn(IsPrimaryContactDescriptor, IsPrimaryContact), IsPrimaryContactDescriptor)
    AddPostSaveFunctionToColumn(sqlBuilder.AddColumn(IsSecondaryContactDescriptor, IsSecondaryContact), IsSecondaryContactDescriptor)

    Return sqlBuilder.GetSelf

  End Function

#End Region

#Region "Load"

  ''' <summary>
  ''' Makes two queries: first the clients linked to this person through an inner join on the
  ''' relationship table, then the relationship rows filtered by the person's ID.
  ''' </summary>
  Public Shared Overloads Function Load(ByVal person As Person, ByVal sqlConn As SqlConnection, Optional ByVal sqlTrans As SqlTransaction = Nothing) As List(Of PersonClientRelationship)

    Dim clientLoadBuilder = Client.GetLoadBuilder(sqlConn, sqlTrans)

    ' The join uses the alias r for the relationship table, and the Where clause that follows
    ' filters on the person column reached through that join.
    clientLoadBuilder.DatabaseTableJoinQuery = $"INNER JOIN {PERSON_CLIENT_RELATIONSHIP_DATABASE_TABLE} r ON r.{ClientDescriptor.DatabaseColumnName} = {clientLoadBuilder.DatabaseTableAlias}.{Client.ClientIDDescriptor.DatabaseColumnName}"

    clientLoadBuilder.WhereBuilder.Where(PersonDescriptor.DatabaseColumnName, Op.Equals, person.PersonID)

    Dim clientsForPerson = clientLoadBuilder.Load(sqlConn, sqlTrans)

    ' ToDictionary throws if two loaded clients share an ID, so the join must give each client
    ' once.
    Dim clientLookup = clientsForPerson.ToDictionary(Function(c) c.ClientID)

    clientLoadBuilder = Nothing

    ' Create the relationship load builder passing in dictionaries

    Dim relationshipLoadBuilder = GetLoadBuilder({person}.ToDictionary(Function(p) p.PersonID) _
                                                                         , clientLookup)

    relationshipLoadBuilder.WhereBuilder.Where(PersonDescriptor, Op.Equals, person.PersonID)

    Return relationshipLoadBuilder.Load(sqlConn, sqlTrans)

  End Function

  ''' <summary>
  ''' Loads every client that appears in any relationship row, not only the clients of the given
  ''' people, and then loads the relationships in batches.
  ''' </summary>
  Public Shared Overloads Function Load(ByVal peopleToLoadFor As IEnumerable(Of Person), ByVal sqlConn As SqlConnection, Optional ByVal sqlTrans As SqlTransaction = Nothing) As List(Of PersonClientRelationship)

    'first load all clients
    Dim clientLoadBuilder = Client.GetLoadBuilder(sqlConn, sqlTrans)

    ' The EXISTS filter keeps clients that have at least one relationship row, without returning
    ' duplicate clients the way a join could.
    clientLoadBuilder.WhereBuilder.Where($"EXISTS(SELECT NULL FROM {PERSON_CLIENT_RELATIONSHIP_DATABASE_TABLE} pcr " &
                                         $"WHERE {clientLoadBuilder.DatabaseTableAlias}.{Client.ClientIDDescriptor.DatabaseColumnName} = " &
                                         $"pcr.{ClientDescriptor.DatabaseColumnName})")

    Dim clientsForPeople = clientLoadBuilder.Load(sqlConn, sqlTrans)

    Dim clientLookup = clientsForPeople.ToDictionary(Function(c) c.ClientID)

    clientLoadBuilder = Nothing

    ' Batches are formed by integer division of each item's position by 1000. For example, 2,500
    ' people give groups 0, 1 and 2 of 1,000, 1,000 and 500 people, and each group runs its own
    ' query.
    Dim relationshipsToReturn As New List(Of PersonClientRelationship)

    ' Do em in groups of 1000 due to SQL limitations on number of parameters
    For Each personSubList In peopleToLoadFor.Select(Function(x, i) Tuple.Create(x, i)).GroupBy(Function(x) x.Item2 \ 1000).Select(Function(x) x.Select(Function(z) z.Item1).ToList).ToList

      Dim relationshipLoadBuilder = GetLoadBuilder(personSubList.ToDictionary(Function(p) p.PersonID) _
                                                                         , clientLookup)

      ' Parameter names are the person ID column name followed by the item's index within the
      ' batch, so the names start again from 0 in every batch; for example, the second batch of
      ' 1,000 uses indexes 0 to 999 again.
      Dim peopleParameters = personSubList.Select(Function(p, i) _
                                                New SqlParameter(String.Format("@{0}{1}", Person.PersonIDDescriptor.DatabaseColumnName, i.ToString()), p.PersonID))

      relationshipLoadBuilder.WhereBuilder.AddParameters(peopleParameters)

      ' The IN list is built from the same parameter names that were added to the WhereBuilder, so
      ' each placeholder binds to one person ID.
      Dim inList = String.Join(",", peopleParameters.Select(Function(x) x.ParameterName))

      relationshipLoadBuilder.WhereBuilder.Where($"{PersonDescriptor.DatabaseColumnName} IN ({inList})")

      relationshipsToReturn.AddRange(relationshipLoadBuilder.Load(sqlConn, sqlTrans))

      relationshipLoadBuilder = Nothing

    Next

    Return relationshipsToReturn

  End Function

  ''' <summary>
  ''' People are loaded using the client ID as a load option, and only the relationship query that
  ''' follows honours the cancellation token.
  ''' </summary>
  Public Shared Overloads Function Load(ByVal client As Client, ByVal sqlConn As SqlConnection, Optional ByVal sqlTrans As SqlTransaction = Nothing, Optional cancellationTokenSource As CancellationToken = Nothing) As List(Of PersonClientRelationship)

    ' First load all people

    Dim loadOptions As New PersonOldLoadOptions With {.ClientID = client.ClientID}

    'pls note no cancellation token passed, so no option to abort
    Dim peopleForClient = Person.Load(Of Person)(sqlConn, sqlTrans, loadOptions)

    Dim peopleLookup = peopleForClient.ToDictionary(Function(p) p.PersonID)

    ' Create the relationship load builder passing in dictionaries

    Dim relationshipLoadBuilder = GetLoadBuilder(peopleLookup _
                                                                         , {client}.ToDictionary(Function(c) c.PrimaryKey))

    ' Filters on the client's primary key, which is also the key used for the one-entry client
    ' lookup.
    relationshipLoadBuilder.WhereBuilder.Where(ClientDescriptor, Op.Equals, client.PrimaryKey)

    relationshipLoadBuilder.CancellationToken = cancellationTokenSource

    Return relationshipLoadBuilder.Load(sqlConn, sqlTrans)

  End Function

  ''' <summary>
  ''' The people lookup is built from a person load that uses default options, and the clients are
  ''' then processed in batches of up to 1,000, the same way as the person-list overload.
  ''' </summary>
  Public Shared Overloads Function Load(ByVal clientsToLoad As IEnumerable(Of Client), ByVal sqlConn As SqlConnection, Optional ByVal sqlTrans As SqlTransaction = Nothing) As List(Of PersonClientRelationship)

    ' First load all people

    Dim loadOptions As New PersonOldLoadOptions

    'pls note no cancellation token passed, so no option to abort
    Dim peopleForClients = Person.Load(Of Person)(sqlConn, sqlTrans, loadOptions)

    Dim peopleLookup = peopleForClients.ToDictionary(Function(p) p.PersonID)

    Dim relationshipsToReturn As New List(Of PersonClientRelationship)

    ' Do em in groups of 1000 due to SQL limitations on number of parameters
    For Each clientSubList In clientsToLoad.Select(Function(x, i) Tuple.Create(x, i)).GroupBy(Function(x) x.Item2 \ 1000).Select(Function(x) x.Select(Function(z) z.Item1).ToList).ToList

      ' Each batch gets its own client lookup of only its own clients, which matches the IN filter
      ' applied to that batch.
      Dim relationshipLoadBuilder = GetLoadBuilder(peopleLookup _
                                                                          , clientSubList.ToDictionary(Function(c) c.ClientID))

      Dim clientParameters = clientSubList.Select(Function(c, i) _
                                       New SqlParameter(String.Format("@{0}{1}", Client.ClientIDDescriptor.DatabaseColumnName, i.ToString()), c.ClientID))

      relationshipLoadBuilder.WhereBuilder.AddParameters(clientParameters)

      Dim inList = String.Join(",", clientParameters.Select(Function(x) x.ParameterName))

      relationshipLoadBuilder.WhereBuilder.Where($"{ClientDescriptor.DatabaseColumnName} IN ({inList})")

      relationshipsToReturn.AddRange(relationshipLoadBuilder.Load(sqlConn, sqlTrans))

      relationshipLoadBuilder = Nothing

    Next

    Return relationshipsToReturn

  End Function

#End Region

#Region "antecedences"

  ''' <summary>
  ''' Saves the client after the base antecedents and before this row, so the client ID the row
  ''' refers to is already written; the returned count adds up every save.
  ''' </summary>
  Protected Overrides Function SaveAntecedences(ByVal sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer

    Dim count = MyBase.SaveAntecedences(sqlConn, sqlTrans)

    count = count + Client.SaveEntity(sqlConn, sqlTrans)

    Return count

  End Function

#End Region

#Region "properties that are usable"

  ''' <summary>
  ''' This is a shared method, so it hides the base method instead of overriding it: the two listed
  ''' descriptors count as used for any intent, and every other descriptor is decided by the base.
  ''' </summary>
  Protected Shared Function IsPropertyUsedInClass(ByVal propertyDescriptor As BusinessEntityPropertyDescriptor, ByVal intent As IsPropertyUsedIntentEnum) As Boolean

    If propertyDescriptor Is PreferredCommunicationGroupDescriptor OrElse
       propertyDescriptor Is SynchronisedByGatewayDescriptor Then
      Return True
    End If

    Return PersonRelationship.IsPropertyUsedInClass(propertyDescriptor, intent)

  End Function

#End Region

#Region "SynchronisedByGateway Custom Properties"

  'A set of properties that EntityGateway users are not allowed to change through the api.
  Private Shared Function GetGatewayTribecaInfinityUnSettableProperties() As HashSet(Of String)
    ' A Static local inside a shared function is created once and the same set is returned on
    ' every call; each of these three sets holds only the description property name.
    Static unSettableProperties As New HashSet(Of String) From {PersonRelationship.DescriptionDescriptor.Name}
    Return unSettableProperties
  End Function

  Private Shared Function GetGatewayAchieveZohoUnSettableProperties() As HashSet(Of String)
    Static unSettableProperties As New HashSet(Of String) From {PersonRelationship.DescriptionDescriptor.Name}
    Return unSettableProperties
  End Function

  Private Shared Function GetGatewayHomecorpUnSettableProperties() As HashSet(Of String)
    Static unSettableProperties As New HashSet(Of String) From {PersonRelationship.DescriptionDescriptor.Name}
    Return unSettableProperties
  End Function

#End Region

#Region " IsBusinessRuleCompliant "

  ''' <summary>
  ''' The base rules run first, and any rejection there ends the check. The contact rules that
  ''' follow apply only to EntitySave requests, while the last gateway check also covers
  ''' PropertyChanged.
  ''' </summary>
  Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean

    If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then Return False

    ' For each gateway flag set in SynchronisedByGateway, a property named in that gateway's set
    ' is refused.
    If permissionAssister.PermissionRequest = PermissionRequestEnum.EntitySave Then

      'If this entity is synchronised by TribecaInfinity and the property is one of the unsettable ones then return false, else return true.
      If Contains(SynchronisedByGateway, GatewayApplicationEnum.TribecaInfinity) AndAlso GetGatewayTribecaInfinityUnSettableProperties().Contains(permissionAssister.Name) Then
        Return False
      End If

      'If this entity is synchronised by Achieve and the property is one of the unsettable ones then return false, else return true.
      If Contains(SynchronisedByGateway, GatewayApplicationEnum.AchieveZoho) AndAlso GetGatewayAchieveZohoUnSettableProperties().Contains(permissionAssister.Name) Then
        Return False
      End If

      'If this entity is synchronised by Homecorp and the property is one of the unsettable ones then return false, else return true.
      If Contains(SynchronisedByGateway, GatewayApplicationEnum.Homecorp) AndAlso GetGatewayHomecorpUnSettableProperties().Contains(permissionAssister.Name) Then
        Return False
      End If

      ' The contact rules below read the requested value, which is available only on the property
      ' form of the permission assister.
      Dim _propertyPermissionAssister As PropertyPermissionAssister = permissionAssister ' typecasting to propertyPermissionAssister instead of BusinessEntityBase.PermissionAssister

      ' Secondary is allowed only if some relationship of the client is already primary and this
      ' relationship is not primary itself.
      If permissionAssister.Name = IsSecondaryContactDescriptor.Name Then

        Dim requestedSecondaryContact As Boolean = _propertyPermissionAssister.Value

        If requestedSecondaryContact Then
          'The first client contact has to be primary.
          'Check if there are people relationships and if there is primary contact is true.
          If Not Client.PersonRelationships.Any(Function(c) c.IsPrimaryContact = True) Then
            Return False
          End If
        End If

        'No body can be Primary and secondary both 
        If requestedSecondaryContact AndAlso IsPrimaryContact Then
          Return False
        End If

      End If

      ' Refuses primary while this relationship is secondary. It also refuses to clear primary
      ' while any relationship of the client is secondary. For example, with A as primary and B as
      ' secondary, a request to set A's primary flag to False returns False.
      If permissionAssister.Name = IsPrimaryContactDescriptor.Name Then

        Dim requestedPrimaryContact As Boolean = _propertyPermissionAssister.Value

        'There must be one Primary contact , to satisfy this check second contact is not primary
        If IsSecondaryContact And requestedPrimaryContact Then
          Return False
        End If

        'There can't be more than 1 secondary and primary each
        Dim anySecondaryContact As Boolean = Not requestedPrimaryContact And Client.PersonRelationships.Any(Function(c) c.IsSecondaryContact = True)
        If anySecondaryContact Then
          Return False
        End If

      End If
    End If

    ' Unlike the three gateway checks above, this one applies to both EntitySave and
    ' PropertyChanged requests.
    If (permissionAssister.PermissionRequest = PermissionRequestEnum.EntitySave Or permissionAssister.PermissionRequest = PermissionRequestEnum.PropertyChanged) AndAlso Contains(SynchronisedByGateway, GatewayApplicationEnum.BusinessCraft) AndAlso GetGatewayBusinessCraftUnSettableProperties().Contains(permissionAssister.Name) Then
      Return False
    End If

    Return True

  End Function

  ''' <summary>
  ''' Built on the first call from three descriptor names and then reused through the Static local.
  ''' </summary>
  Private Shared Function GetGatewayBusinessCraftUnSettableProperties() As HashSet(Of String)
    Static businessCraftUnSettableProperties As HashSet(Of String)
    If businessCraftUnSettableProperties Is Nothing Then
      Dim newSet = New HashSet(Of String)
      Dim AddFunction = Sub(propertyDescriptor As BusinessEntityPropertyDescriptor)
                          newSet.Add(propertyDescriptor.Name)
                        End Sub
      'we dont want to allow Gateway PUT to  ever update the following fields  
      AddFunction(PersonRelationship.DescriptionDescriptor)
      AddFunction(PersonRelationship.Description2Descriptor)
      AddFunction(PersonRelationship.SameReturnRelationshipDescriptor)
      businessCraftUnSettableProperties = newSet
    End If
    Return businessCraftUnSettableProperties
  End Function

#End Region

#Region "options"


#Region "options nested class"

  ''' <summary>
  ''' Reads defaults from coded option tables; a single instance is shared through Options.
  ''' </summary>
  Public Class PersonClientRelationshipOptions
    Inherits PersonRelationship.PersonRelationshipOptions

    Protected Friend Sub New()
      MyBase.New()
    End Sub

    Public Function GetDefaultRelationshipDescription() As String
      Return GetDefaultRelationshipCode(PersonRelationship.PersonRelationshipOptions.PersonRelationshipTypesEnum.Client).Field1
    End Function

    Public Function GetDefaultPreferredCommunicationGroup() As PreferredCommunicationGroupEnum
      ' A missing integer gives 0 through GetValueOrDefault, which is then converted to the enum
      ' value 0.
      Return GetCode(DomainEnum.Options, OptionsDomainCodesEnum.DefaultPreferredCommunication).Integer1.GetValueOrDefault()
    End Function

  End Class

#End Region

  ''' <summary>
  ''' Returns the same options instance on every call, created the first time it is needed.
  ''' </summary>
  Public Shared Function Options() As PersonClientRelationshipOptions
    Static optionsInstance As New PersonClientRelationshipOptions
    Return optionsInstance
  End Function

#End Region

End Class
