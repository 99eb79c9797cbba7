' Defines the Client business entity, an Organisation subclass stored in the Client table, with
' its own codes, gateway problem fields and late-loaded child collections for subscriptions,
' person relationships, job enquiries and contact categories. Child collections stay Nothing until
' first read, so load, save, cancel and validation steps check the backing fields to avoid
' triggering database reads. Loading goes through SqlLoadBuilder instances that join the Client
' table to a filter table, attach work and postal addresses by ClientID, then resolve salespeople
' and optionally workflows before each entity's loading is closed. Saving writes the client's
' columns, then any loaded child collections, and deletion loads and removes every child before
' the base row. The class also builds clients from CSV files, finds duplicate clients by name and
' work contact fields, and implements email-recipient, document and message container contracts
' plus gateway-driven permission rules.
Imports System.Text
Imports System.Threading
Imports System.Collections.Concurrent
Imports FenvoRix.Foundation
Imports System.Data.SqlClient
Imports FenvoRix.Foundation.DataHelperModule

''' <summary>
''' A Client is a non-Service Provider Organisation to which we may send workers to perform work.  
''' </summary>
''' <remarks></remarks>
<DebuggerDisplay("OrganisationName = {OrganisationName}")> _
<ClassPermissionToken(PermissionCodeEnum.ClientRead)> _
<ClassPermissionToken(PermissionCodeEnum.ClientCreateAndUpdate)> _
<ClassPermissionToken(PermissionCodeEnum.ClientDelete)> _
<ClassPermissionToken(PermissionCodeEnum.ClientDocumentRead)> _
<ClassPermissionToken(PermissionCodeEnum.ClientDocumentCreateAndUpdate)> _
<ClassPermissionToken(PermissionCodeEnum.ClientWorkflowRead)> _
Public Class Client
  Inherits Organisation
  Implements IEmailRecipientContainer
  Implements IRootDocumentContainer

  ''' <summary>
  ''' Descriptor for the ClientID column, used as the primary key column, the message-container key
  ''' name and the column read back from duplicate and address queries.
  ''' </summary>
  Public Shared ReadOnly ClientIDDescriptor As BusinessEntityPropertyDescriptor

  ''' <summary>
  ''' The getter returns the base value unchanged; the override carries the attribute that maps the
  ''' key to the ClientID uniqueidentifier column.
  ''' </summary>
  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="ClientID")>
  Public Overrides ReadOnly Property PrimaryKey As Guid
    Get
      Return MyBase.PrimaryKey
    End Get
  End Property

  ''' <summary>
  ''' Alias of PrimaryKey used as the dictionary key in the loaders, bulk relationship loading and
  ''' duplicate searches.
  ''' </summary>
  Public ReadOnly Property ClientID As Guid
    <DebuggerStepThrough()>
    Get
      Return PrimaryKey
    End Get
  End Property

  Public Shared ReadOnly EntityCodeDescriptor As BusinessEntityPropertyDescriptor
  ''' <summary>
  ''' Backing field for EntityCode; writes go through the setter so trimming, validation and change
  ''' notification stay together.
  ''' </summary>
  Private m_EntityCode As String
  ''' <summary>
  ''' Custom Client (and perhaps Databuild) identifier.
  ''' </summary>
  ''' <remarks>
  ''' If using Datatrak, available from the JDE Address table as alpha name.
  ''' If present will be unique to eliminate duplicates. It is possible that this data will not arrive immediatly and for Datatrak and Achieve may by the user divulged via trade accounts and not added to the database upon physical receipt of the documents.  The user may be asked for it when trade doucments are lodged to ensure that the required data is aquired and synchronisation operates correctly.
  ''' </remarks>
  <BusinessEntityPropertyDescriptor(SqlDbType.VarChar, MaxLength:=10, IsNullable:=True, EditableOffline:=True)>
  <PropertyPermissionToken(PermissionCodeEnum.ClientEntityCodeRead)>
  <PropertyPermissionToken(PermissionCodeEnum.ClientEntityCodeCreateAndUpdate)>
  Public Property EntityCode As String
    <DebuggerStepThrough()>
    Get
      Return m_EntityCode
    End Get
    Set(value As String)
      ' Only non-empty values are trimmed, so Nothing stays Nothing and "  AB12 " becomes "AB12";
      ' a whitespace-only value trims to an empty string, not Nothing.
      If Not String.IsNullOrEmpty(value) Then value = value.Trim
      ' The comparison runs on the trimmed value, so assigning " AB12" over a stored "AB12" raises
      ' no events; Nothing and an empty string compare unequal, so switching between them counts
      ' as a change.
      If Not String.Equals(value, m_EntityCode) Then
        ' Raised before the field is overwritten so listeners can still observe the previous
        ' value.
        OnPropertyChanging()
        m_EntityCode = value
        ' Validation runs after assignment and before PropertyChanged, so any length error against
        ' the descriptor (MaxLength 10, nullable) is already recorded when listeners react.
        ValidateStringProperty(EntityCodeDescriptor, m_EntityCode)
        ' Notification is raised only when the trimmed value actually differed.
        OnPropertyChanged(EntityCodeDescriptor)
      End If
    End Set
  End Property

  Public Shared ReadOnly DatabuildCodeDescriptor As BusinessEntityPropertyDescriptor
  ''' <summary>
  ''' Backing field for DatabuildCode; the setter enforces the same trim, compare, validate, notify
  ''' order as EntityCode.
  ''' </summary>
  Private m_DatabuildCode As String
  ''' <summary>
  ''' Client code in terms of the client as a buyer of building materials
  ''' </summary>
  ''' <remarks>
  ''' As for 'EntityCode' except to do with building materials
  ''' </remarks>
  <BusinessEntityPropertyDescriptor(SqlDbType.VarChar, MaxLength:=8, IsNullable:=True, EditableOffline:=True)>
  <PropertyPermissionToken(PermissionCodeEnum.ClientEntityCodeRead)>
  <PropertyPermissionToken(PermissionCodeEnum.ClientEntityCodeCreateAndUpdate)>
  Public Property DatabuildCode As String
    <DebuggerStepThrough()>
    Get
      Return m_DatabuildCode
    End Get
    Set(value As String)
      ' Same trimming rule as EntityCode: non-empty values are trimmed, Nothing passes through
      ' untouched.
      If Not String.IsNullOrEmpty(value) Then value = value.Trim
      ' Comparison after trimming, so re-assigning an equal padded value causes no change events.
      If Not String.Equals(value, m_DatabuildCode) Then
        OnPropertyChanging()
        m_DatabuildCode = value
        ' Validates through the getter, which returns the field just set, against the 8-character
        ' limit of the descriptor.
        ValidateStringProperty(DatabuildCodeDescriptor, DatabuildCode)
        OnPropertyChanged(DatabuildCodeDescriptor)
      End If
    End Set
  End Property

  Public Shared ReadOnly GatewayProblemDescriptor As BusinessEntityPropertyDescriptor
  ''' <summary>
  ''' Backing field for GatewayProblem, a nullable NVARCHAR(1000) text column with no property-level
  ''' permission tokens.
  ''' </summary>
  Private m_GatewayProblem As String
  <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=1000, IsNullable:=True)>
  Public Property GatewayProblem As String
    <DebuggerStepThrough()>
    Get
      Return m_GatewayProblem
    End Get
    Set(value As String)
      ' Same trim-before-compare rule as the other string properties.
      If Not String.IsNullOrEmpty(value) Then value = value.Trim
      If Not String.Equals(value, m_GatewayProblem) Then
        OnPropertyChanging()
        m_GatewayProblem = value
        ' Validation checks the trimmed text against the 1000-character limit before listeners are
        ' notified.
        ValidateStringProperty(GatewayProblemDescriptor, GatewayProblem)
        OnPropertyChanged(GatewayProblemDescriptor)
      End If
    End Set
  End Property

  Public Shared ReadOnly GatewayWithProblemDescriptor As BusinessEntityPropertyDescriptor
  ''' <summary>
  ''' Initialised to Nothing, which for an enum is its zero value, so a new client starts with the
  ''' zero gateway value.
  ''' </summary>
  Private m_GatewayWithProblem As GatewayApplicationEnum = Nothing
  <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
  Public Property GatewayWithProblem As GatewayApplicationEnum
    <DebuggerStepThrough()>
    Get
      Return m_GatewayWithProblem
    End Get
    Set(value As GatewayApplicationEnum)
      ' Equals compares the boxed enum values; only a real change raises the changing and changed
      ' events.
      If Not Equals(value, m_GatewayWithProblem) Then
        OnPropertyChanging()
        m_GatewayWithProblem = value
        OnPropertyChanged(GatewayWithProblemDescriptor)
      End If
    End Set
  End Property

  Public Shared ReadOnly ClientSubscriptionsDescriptor As BusinessEntityPropertyDescriptor
  ''' <summary>
  ''' Nothing means not yet loaded, which is distinct from a loaded empty collection; the save and
  ''' end-load steps rely on that difference.
  ''' </summary>
  Private m_ClientSubscriptions As BusinessEntityCollection(Of ClientSubscription)
  <BusinessEntityPropertyDescriptor()>
  <PropertyPermissionToken(PermissionCodeEnum.ClientSubscriptionRead)>
  <PropertyPermissionToken(PermissionCodeEnum.ClientSubscriptionCreateAndUpdate)>
  Public ReadOnly Property ClientSubscriptions() As BusinessEntityCollection(Of ClientSubscription)
    Get
      ' First read triggers EnsureClientSubscriptionsAreLateLoaded with no connection, so it may
      ' open its own connection outside any caller's transaction.
      If m_ClientSubscriptions Is Nothing Then EnsureClientSubscriptionsAreLateLoaded()
      Return m_ClientSubscriptions
    End Get
  End Property

  'Person
  Public Shared ReadOnly PersonRelationshipsDescriptor As BusinessEntityPropertyDescriptor
  ''' <summary>
  ''' Stays Nothing until loaded; whichever path assigns it also attaches the ListChanged handler
  ''' that revalidates and promotes a secondary contact.
  ''' </summary>
  Private m_PersonRelationships As BusinessEntityCollection(Of PersonClientRelationship) = Nothing
  <BusinessEntityPropertyDescriptor()>
  <PropertyPermissionToken(PermissionCodeEnum.ClientPersonRelationshipRead)>
  <PropertyPermissionToken(PermissionCodeEnum.ClientPersonRelationshipCreateAndUpdate)>
  Public ReadOnly Property PersonRelationships As BusinessEntityCollection(Of PersonClientRelationship)
    Get
      ' First read loads through LateLoadHelper using the default connection.
      If m_PersonRelationships Is Nothing Then EnsurePersonRelationshipsAreLateLoaded()
      Return m_PersonRelationships
    End Get
  End Property

  Public Shared ReadOnly JobEnquiriesDescriptor As BusinessEntityPropertyDescriptor
  ''' <summary>
  ''' Nothing until loaded; EnsureJobEnquiriesAreLateLoaded fills it and the permission check for
  ''' adds reads it to reject duplicate jobs.
  ''' </summary>
  Private m_JobEnquiries As BusinessEntityCollection(Of ClientJobEnquiry)
  <BusinessEntityPropertyDescriptor()>
  <PropertyPermissionToken(PermissionCodeEnum.ClientJobEnquiryRead)>
  <PropertyPermissionToken(PermissionCodeEnum.ClientJobEnquiryCreateAndUpdate)>
  Public ReadOnly Property JobEnquiries As BusinessEntityCollection(Of ClientJobEnquiry)
    Get
      ' First read loads enquiries, using a new connection because none is passed.
      If m_JobEnquiries Is Nothing Then EnsureJobEnquiriesAreLateLoaded()
      Return m_JobEnquiries
    End Get
  End Property

  ''' <summary>
  ''' Recomputed on every read with no caching, so callers that read it twice run the selection
  ''' twice.
  ''' </summary>
  Public ReadOnly Property PrimaryContact As PersonClientRelationship
    Get
      ' Only relationships not flagged as secondary are candidates; reading PersonRelationships
      ' here can trigger its late load.
      Dim nonSecondaryContacts = PersonRelationships.Where(Function(c) Not c.IsSecondaryContact)
      ' Returns Nothing when there are no relationships or every one is flagged secondary.
      If nonSecondaryContacts.IsNullOrEmpty Then Return Nothing
      'There should be only one Primary Contact but it is possible to have more.  In the event that there is, we will order the contacts and take the 1st in order of:
      '1.  PersonRelationship explicitly flagged as Primary Contact
      '2.  Is the Contact Person has a Name.
      '3.  Is the Contact Person has a Personal Email Address.
      '4.  Dumb luck by lowest key, ie, first in, first served.
      PrimaryContact = nonSecondaryContacts.FirstOrDefault(Function(r) r.IsPrimaryContact)
      ' Assigning to the property name sets the getter's return value. Example: unflagged contacts
      ' named "Zed" and "Amy" give "Amy", the first by ordinal name order.
      If PrimaryContact Is Nothing Then PrimaryContact = nonSecondaryContacts.Where(Function(c) Not c.ContactFullName.IsNullOrEmpty).OrderBy(Function(c) c.ContactFullName).FirstOrDefault
      ' Reached only when no candidate has a full name; picks the lowest personal email in sort
      ' order among those that have one.
      If PrimaryContact Is Nothing Then PrimaryContact = nonSecondaryContacts.Where(Function(c) Not c.Person.PersonalEmail.IsNullOrEmpty).OrderBy(Function(c) c.Person.PersonalEmail).FirstOrDefault
      ' First cannot fail here because the empty case returned earlier, so at least one candidate
      ' exists; ordering is by PersonID.
      If PrimaryContact Is Nothing Then PrimaryContact = nonSecondaryContacts.OrderBy(Function(c) c.Person.PersonID).First
    End Get
  End Property

  Public ReadOnly Property PrimaryContactName As String
    Get
      ' Each reference to PrimaryContact reruns the selection, so this getter evaluates it twice.
      If PrimaryContact Is Nothing Then Return Nothing
      ' Returns the Person's FullName, which may differ from the relationship's ContactFullName
      ' used for ordering above.
      Return PrimaryContact.Person.FullName
    End Get
  End Property

  Public ReadOnly Property PrimaryContactPreferredCommunication As String
    Get
      If PrimaryContact Is Nothing Then Return Nothing
      ' Returns the relationship's preferred primary communication value, not a value from the
      ' Person.
      Return PrimaryContact.ContactPreferredPrimaryCommunicationValue
    End Get
  End Property

  Public ReadOnly Property SecondaryContact As PersonClientRelationship
    Get
      ' The first flagged secondary in collection order; no ordering rule is applied when several
      ' are flagged.
      Return PersonRelationships.FirstOrDefault(Function(r) r.IsSecondaryContact)
    End Get
  End Property


  Public ReadOnly Property SecondaryContactName As String
    Get
      ' SecondaryContact is evaluated again on the next line, so the search runs twice per read.
      If SecondaryContact Is Nothing Then Return Nothing
      Return SecondaryContact.Person.FullName
    End Get
  End Property

  Public ReadOnly Property SecondaryContactPreferredCommunication As String
    Get
      If SecondaryContact Is Nothing Then Return Nothing
      ' Same communication value as the primary variant, taken from the secondary relationship.
      Return SecondaryContact.ContactPreferredPrimaryCommunicationValue
    End Get
  End Property

  Public ReadOnly Property ClientSubscriptionsCommaDelimited As String
    Get
      ' Only subscriptions marked subscribed are listed, each shown by its emailing list
      ' description, e.g. "News, Offers".
      Return ClientSubscriptions.Where(Function(ps) ps.IsSubscribed).ToCommaSeperatedString(Function(ps) ps.EmailingList.Description)
    End Get
  End Property

  Public ReadOnly Property RelatedPeopleFullNamesCommaDelimited As String
    Get
      ' Lists every relationship, primary and secondary alike, by ContactFullName in collection
      ' order.
      Return PersonRelationships.ToCommaSeperatedString(Function(x) x.ContactFullName)
    End Get
  End Property

#Region "ICustomControlValueContainer"

  ''' <summary>
  ''' Table holding this client's custom control values, exposed through the overridden table
  ''' property below.
  ''' </summary>
  Public Const CLIENT_CUSTOM_CONTROL_VALUE_DATABASE_TABLE As String = "ClientCustomControlValue"

  Public Overrides ReadOnly Property CustomControlValueDatabaseTable As String
    Get
      Return CLIENT_CUSTOM_CONTROL_VALUE_DATABASE_TABLE
    End Get
  End Property

#End Region

#Region "IDocumentContainer"
  ''' <summary>
  ''' Short prefix returned as DocumentContainerPrefix for client document containers.
  ''' </summary>
  Public Const DOCUMENT_CONTAINER_PREFIX As String = "CL"

  Public Shared ReadOnly DocumentDirectoryNumberDescriptor As BusinessEntityPropertyDescriptor
  ''' <summary>
  ''' Set at most once, either from the database during load or by the first read of
  ''' DocumentDirectoryNumber.
  ''' </summary>
  Private m_DocumentDirectoryNumber As New WriteOnce(Of Int32)

#End Region


  ''' <summary>
  ''' Prefix passed to the CSV importer so Work address columns are told apart from Postal ones that
  ''' share the same descriptors.
  ''' </summary>
  Private Const WORK_ADDRESS_PREFIX As String = "Work"
  ''' <summary>
  ''' Prefix for the postal address column group in CSV import.
  ''' </summary>
  Private Const POSTAL_ADDRESS_PREFIX As String = "Postal"
  ''' <summary>
  ''' Prefix for primary-contact CSV columns; the value also begins each line those columns append
  ''' to Comment.
  ''' </summary>
  Private Const PRIMARY_CONTACT_PREFIX As String = "PrimaryContact"
  ''' <summary>
  ''' Prefix for secondary-contact CSV columns, used the same way as the primary prefix.
  ''' </summary>
  Private Const SECONDARY_CONTACT_PREFIX As String = "SecondaryContact"

  ''' <summary>
  ''' Client table name, used by both loaders, the save path, duplicate search and the audit update.
  ''' </summary>
  Public Const CLIENT_DATABASE_TABLE As String = "Client"
  ''' <summary>
  ''' Link table between clients and contact categories, read by the category late load and written
  ''' by the save overloads.
  ''' </summary>
  Public Const CLIENT_CATEGORY_TABLE As String = "ClientContactCategory"
  ''' <summary>
  ''' Descriptor for the ClientID column in the category link table, passed to both the category
  ''' load and the reference save helpers.
  ''' </summary>
  Public Shared ReadOnly ClientCategory_ClientID As BusinessEntityPropertyDescriptor

#Region "IDocumentContainer"

  ''' <summary>
  ''' Returns the "CL" prefix declared above.
  ''' </summary>
  Public Overrides ReadOnly Property DocumentContainerPrefix As String
    Get
      Return DOCUMENT_CONTAINER_PREFIX
    End Get
  End Property

  ''' <summary>
  ''' Table linking clients to their documents.
  ''' </summary>
  Public Overrides ReadOnly Property DocumentReferenceTable As String
    Get
      Return "ClientDocument"
    End Get
  End Property

  ''' <summary>
  ''' Lazily resolved: a value loaded from the database is returned as is; otherwise it is
  ''' calculated once and cached.
  ''' </summary>
  Public ReadOnly Property DocumentDirectoryNumber As Integer Implements IRootDocumentContainer.DocumentDirectoryNumber
    Get
      ' Skips the database entirely once the WriteOnce holds a value.
      If Not m_DocumentDirectoryNumber.IsSet Then
        ' Opens its own connection, so the calculation runs outside any transaction the caller may
        ' hold.
        Using conn = Connectivity.GetSqlConnection
          conn.Open()
          ' The offline flag is passed so the calculation can behave differently when
          ' disconnected; the result is stored and reused by every later read.
          m_DocumentDirectoryNumber.Value = Me.CalculateDocumentDirectoryNumber(Connectivity.IsOffline, conn)
        End Using
      End If
      Return m_DocumentDirectoryNumber.Value
    End Get
  End Property

  ''' <summary>
  ''' Each call returns a new assister bound to this client.
  ''' </summary>
  Public Overrides Function GetPermissionAssister() As IDocumentContainer.DocumentPermissionAssister
    Return New ClientDocumentPermissionAssister(Me)
  End Function

  ''' <summary>
  ''' Adds client-specific document permission codes and the client's lock rule on top of the base
  ''' document assister.
  ''' </summary>
  Private Class ClientDocumentPermissionAssister
    Inherits IDocumentContainer.DocumentPermissionAssister
    ''' <summary>
    ''' Owning client whose gateway synchronisation state decides whether document changes are
    ''' allowed.
    ''' </summary>
    Private m_OwningClient As Client

    Public Sub New(owningClient As Client)
      m_OwningClient = owningClient
    End Sub

    ''' <summary>
    ''' Maps two specific document requests to client permission codes; every other request yields
    ''' Nothing so the base rules apply.
    ''' </summary>
    Public Overrides Function GetPermissionCode(permissionAssister As PermissionAssister) As PermissionCodeEnum?
      ' An update aimed at the document's Description property is treated as a rename or
      ' reclassify.
      If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Update) AndAlso String.Equals(permissionAssister.Name, Document.DescriptionDescriptor.Name) Then
        Return PermissionCodeEnum.ClientDocumentRenameReclassify
      ElseIf permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Other) AndAlso String.Equals(permissionAssister.Name, IDocumentContainer.DocumentPermissionAssister.s_Unversion) Then
        Return PermissionCodeEnum.ClientDocumentUnversion
      End If
      Return Nothing
    End Function

    Public Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean
      ' Base rules run first; a base refusal stands regardless of the client's state.
      If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then Return False
      If m_OwningClient.SynchronisedByGateway.Contains(GatewayApplicationEnum.BusinessCraft) Then Return False 'Client records are locked from editing - including documents
      Return True
    End Function


  End Class

#End Region

  ''' <summary>
  ''' Column that stores the document directory number on the client row.
  ''' </summary>
  Public Function GetDocumentDirectoryNumberDatabaseColumnName() As String Implements IRootDocumentContainer.GetDocumentDirectoryNumberDatabaseColumnName
    Return DocumentDirectoryNumberDescriptor.DatabaseColumnName
  End Function

  ''' <summary>
  ''' Returns the ClientID column name from the descriptor.
  ''' </summary>
  Public Function GetPrimaryKeyDatabaseTableName() As String Implements IRootDocumentContainer.GetPrimaryKeyDatabaseTableName
    Return ClientIDDescriptor.DatabaseColumnName
  End Function

  ''' <summary>
  ''' Name of the database sequence used when a new document directory number has to be issued.
  ''' </summary>
  Public Function GetDocumentDirectoryNumberDatabaseSequence() As String Implements IRootDocumentContainer.GetDocumentDirectoryNumberDatabaseSequence
    Return "ClientDocumentDirectoryNumber"
  End Function

  ''' <summary>
  ''' Primary key value the document root uses to find this client's row.
  ''' </summary>
  Public Function GetPrimaryKeyValue() As Guid Implements IRootDocumentContainer.GetPrimaryKeyValue
    Return ClientID
  End Function

  Public Overrides Function GetDocumentDirectory() As String
    ' Delegates to the shared root-container calculation, which can use the number from
    ' DocumentDirectoryNumber.
    Return Me.CalculateDocumentDirectory()
  End Function

  ''' <summary>
  ''' Private, so it is reachable only through the IRootDocumentContainer interface.
  ''' </summary>
  Private Function GetDatabaseTableName() As String Implements IRootDocumentContainer.GetDatabaseTableName
    Return CLIENT_DATABASE_TABLE
  End Function

  ''' <summary>
  ''' Supports IRootDocumentContainer containers so we can have different levels of roots.
  ''' </summary>
  ''' <returns></returns>
  Public ReadOnly Property IdentifyingString As String Implements IEmailRecipientContainer.IdentifyingString
    Get
      ' The preferred organisation name identifies this client as an email recipient container.
      Return OrganisationPreferredName
    End Get
  End Property

  Public Function GenerateEmailRecipientsWithContainer() As IEnumerable(Of EmailRecipientWithContainer) Implements IEmailRecipientContainer.GenerateEmailRecipientsWithContainer
    ' Combines three sources: recipients from every person relationship, this client's own email
    ' containers wrapped with the client, and custom-control email containers; Union drops entries
    ' that compare equal.
    Return PersonRelationships.SelectMany(Function(r) r.GetEmailRecipientObjects).Union(GetEmailContainers.Select(Function(ec) New EmailRecipientWithContainer(Me, ec))).Union(Me.GetCustomControlEmailContainers)
  End Function

  Public Function CalculateEmailRecipientRelationshipDescription(emailRecipient As EmailRecipientWithContainer) As String Implements IEmailRecipientContainer.CalculateEmailRecipientRelationshipDescription
    ' Relationships are asked in collection order and the first non-empty description wins.
    For Each pr In PersonRelationships
      Dim desc = pr.CalculateEmailRecipientRelationshipDescription(emailRecipient)
      If Not String.IsNullOrEmpty(desc) Then Return desc
    Next
    ' Nothing when no relationship recognises the recipient.
    Return Nothing
  End Function

  Public Function CalculateEmailRecipientRelationshipType(emailRecipientContainer As EmailRecipientWithContainer) As EmailRecipient.EmailSource Implements IEmailRecipientContainer.CalculateEmailRecipientRelationshipType
    ' Select is lazy, so FirstOrDefault stops at the first relationship returning a value; later
    ' relationships are not asked.
    Dim result = PersonRelationships.Select(Function(pr) pr.CalculateEmailRecipientRelationshipType(emailRecipientContainer.EmailRecipient)).FirstOrDefault(Function(rr) rr.HasValue)
    ' Recipients no relationship claims are reported as NoContactType.
    If Not result.HasValue Then Return EmailRecipient.EmailSource.NoContactType
    Return result.Value
  End Function

  Public Function CalculateAssignedCategorySuffixes(emailRecipientWithContainer As EmailRecipientWithContainer) As EmailRecipientWithContainer.CategorySuffixType Implements IEmailRecipientContainer.CalculateAssignedCategorySuffixes
    ' Same first-match rule as the relationship type, applied to category suffixes.
    Dim result = PersonRelationships.Select(Function(pr) pr.CalculateAssignedCategorySuffixes(emailRecipientWithContainer.EmailRecipient)).FirstOrDefault(Function(ac) ac.HasValue)
    ' No matching relationship means no suffix.
    If Not result.HasValue Then Return EmailRecipientWithContainer.CategorySuffixType.None
    Return result.Value
  End Function

  Public Overrides Function CalculateEmailRecipientEmailSource(emailRecipient As EmailRecipient) As EmailRecipient.EmailSource
    ' A recipient whose parent object has this client's DataKey is the client's own contact detail
    ' and is classified as ClientContact before relationships are checked.
    If Equals(emailRecipient.ParentObject.DataKey, Me.DataKey) Then Return EmailRecipient.EmailSource.ClientContact
    Dim result = PersonRelationships.Select(Function(pr) pr.CalculateEmailRecipientRelationshipType(emailRecipient)).FirstOrDefault(Function(rrt) rrt.HasValue)
    ' When no relationship claims the recipient, Integer.MaxValue converted to EmailSource is
    ' returned instead of a relationship type.
    Return CType(If(result.HasValue, result.Value, Integer.MaxValue), EmailRecipient.EmailSource)
  End Function

#Region "Message Container"

  Public Overrides ReadOnly Property MessageContainerPrimaryKeyName As String
    Get
      ' Messages are keyed by the ClientID column.
      Return ClientIDDescriptor.DatabaseColumnName
    End Get
  End Property

  Public Overrides ReadOnly Property MessageReferenceTable As String
    Get
      ' Table linking clients to their messages.
      Return "ClientMessage"
    End Get
  End Property

  Public Overrides ReadOnly Property IsMessageContainerActive As Boolean
    Get
      ' Clients always accept messages, whatever their state.
      Return True
    End Get
  End Property

#End Region

  ''' <summary>
  ''' Copies client data onto another client: base Organisation fields first, then client fields and
  ''' new child records that point at the destination.
  ''' </summary>
  Public Shared Sub Copy(sourceClient As Client, destinationClient As Client)
    Organisation.Copy(sourceClient, destinationClient)
    With sourceClient
      ' Custom control values are copied before the codes, straight from the source client.
      destinationClient.GetCustomControlValuesFrom(sourceClient)
      ' Assigned through the setters, so the destination applies trimming, validation and change
      ' events.
      destinationClient.EntityCode = .EntityCode
      destinationClient.DatabuildCode = .DatabuildCode
      ' Creates new enquiry records for the same jobs rather than sharing the source's enquiry
      ' objects; reading both collections can trigger late loads.
      destinationClient.JobEnquiries.AddRange(.JobEnquiries.Select(Function(je) ClientJobEnquiry.CreateNewClientJobEnquiry(destinationClient, je.Job)))
      destinationClient.ClientSubscriptions.AddRange(.ClientSubscriptions.Select(Function(cs)
                                                                                    ' A new subscription for the same emailing list is
                                                                                    ' bound to the destination before its settings are
                                                                                    ' copied across.
                                                                                    Dim newSubscription = ClientSubscription.CreateNewClientSubscription(destinationClient, cs.EmailingList)
                                                                                    Subscription(Of Client).Copy(cs, newSubscription)
                                                                                    Return newSubscription
                                                                                  End Function))
      ' New relationships reference the same Person objects; only PreferredCommunicationGroup,
      ' Description and IsPrimaryContact are set in the initializer.
      destinationClient.PersonRelationships.AddRange(.PersonRelationships.Select(Function(r) New PersonClientRelationship(r.Person, destinationClient) With {
                                                                                     .PreferredCommunicationGroup = r.PreferredCommunicationGroup,
                                                                                     .Description = r.Description,
                                                                                     .IsPrimaryContact = r.IsPrimaryContact}))
    End With
  End Sub

  ''' <summary>
  ''' Returns Nothing for a blank path or a missing file; otherwise the importer's list, with any
  ''' import error text placed in errorString.
  ''' </summary>
  Public Shared Function GenerateClientsFromCsvFile(csvFileLocation As String, Optional ByRef errorString As String = Nothing) As List(Of Client)
    If String.IsNullOrWhiteSpace(csvFileLocation) OrElse Not FileIO.FileSystem.FileExists(csvFileLocation) Then Return Nothing
    ' Each CSV row starts from a fresh Client built by this factory.
    Dim fileLoader As New CsvImporter(Of Client) With {.ConstructorFunction = Function() New Client}
    ' Maps the entity code column; this action alone passes "ClientCode" as its last argument,
    ' where the others pass Nothing.
    fileLoader.AddLoadAction(EntityCodeDescriptor, Sub(c, s) c.EntityCode = s, Nothing, "ClientCode")
    fileLoader.AddLoadAction(DatabuildCodeDescriptor, Sub(c, s) c.DatabuildCode = s, Nothing, Nothing)
    fileLoader.AddLoadAction(OrganisationNameDescriptor, Sub(c, s) c.OrganisationName = s, Nothing, Nothing)
    ' Salesperson is matched by exact full name against User.Users; no match sets Salesperson to
    ' Nothing, and a connection is opened for each row processed.
    fileLoader.AddLoadAction(SalespersonDescriptor, Sub(c, s)
                                                       Using sqlConn = Connectivity.GetSqlConnection
                                                         sqlConn.Open()
                                                         c.Salesperson = User.Users.FirstOrDefault(Function(u) String.Equals(u.CalculateFullName, s))
                                                       End Using
                                                     End Sub, Nothing, Nothing)
    ' Category list captured by the closure so it is loaded once, on the first row with a category
    ' value, and reused for later rows.
    Dim categories As IEnumerable(Of ContactCategory) = Nothing
    fileLoader.AddLoadAction(ContactCategoriesDescriptor, Sub(c, s)
                                                             If categories Is Nothing Then
                                                               Using sqlConn = Connectivity.GetSqlConnection
                                                                 sqlConn.Open()
                                                                 categories = ContactCategory.Load(sqlConn, Nothing)
                                                               End Using
                                                             End If
                                                             ' Values are split on semicolons and lower-cased,
                                                             ' e.g. "Builder;VIP" gives {"builder","vip"};
                                                             ' duplicates collapse in the set.
                                                             Dim categoryNames = New HashSet(Of String)(s.ToLower.Split(";"c))
                                                             ' Matching is case-insensitive by lower-casing
                                                             ' descriptions; names with no category are ignored,
                                                             ' and only categories that CanAddItemToList accepts
                                                             ' are added.
                                                             Dim matchingCategories = categories.Where(Function(cc) categoryNames.Contains(cc.Description.ToLower) AndAlso CanAddItemToList(Sub() c.ContactCategories.Add(cc)))
                                                             c.ContactCategories.AddRange(matchingCategories)
                                                           End Sub, Nothing, Nothing)
    ' Emailing lists are loaded once on first use and shared by later rows through the closure.
    Dim categoryEmailingList As IEnumerable(Of EmailingList) = Nothing
    fileLoader.AddLoadAction(ClientSubscriptionsDescriptor, Sub(c, s)
                                                               If categoryEmailingList Is Nothing Then
                                                                 Using sqlConn = Connectivity.GetSqlConnection
                                                                   sqlConn.Open()
                                                                   categoryEmailingList = EmailingList.Load(sqlConn, Nothing)
                                                                 End Using
                                                               End If
                                                               ' Same semicolon split and lower-casing as
                                                               ' categories, so list names match regardless of
                                                               ' case.
                                                               Dim listNames = New HashSet(Of String)(s.ToLower.Split(";"c))
                                                               Dim matchingLists = categoryEmailingList.Where(Function(el) listNames.Contains(el.Description.ToLower))
                                                               For Each list In matchingLists
                                                                 ' A new subscription is created for every matching
                                                                 ' list; existing subscriptions on the client are not
                                                                 ' checked.
                                                                 c.ClientSubscriptions.Add(ClientSubscription.CreateNewClientSubscription(c, list))
                                                               Next
                                                             End Sub, Nothing, Nothing)
    fileLoader.AddLoadAction(ReferralSourceDescriptor, Sub(c, s)
                                                          ' Referral source is found by its Field1 value; an
                                                          ' unmatched value leaves the client's referral
                                                          ' source unchanged.
                                                          Dim foundReferralSource As Code = Organisation.Options.FindReferralSourceWithField1(s)
                                                          If foundReferralSource IsNot Nothing Then c.ReferralSource = foundReferralSource
                                                        End Sub, Nothing, Nothing)
    ' Each tuple pairs an address getter with its column prefix, so the same address descriptors
    ' are registered once for Work and once for Postal.
    For Each activeAddress In {
        Tuple.Create(Function(c As Client) c.WorkAddress, WORK_ADDRESS_PREFIX),
        Tuple.Create(Function(c As Client) c.PostalAddress, POSTAL_ADDRESS_PREFIX)}
      ' The lambdas capture this local so each one invokes the getter from its own pass of the
      ' loop.
      Dim indexedActiveAddress = activeAddress
      ' The getter runs on every write, so each value lands on the address object the client
      ' currently returns for that prefix.
      fileLoader.AddLoadAction(Address.Address1Descriptor, Sub(c, s) indexedActiveAddress.Item1.Invoke(c).Address1 = s, activeAddress.Item2, Nothing)
      fileLoader.AddLoadAction(Address.Address2Descriptor, Sub(c, s) indexedActiveAddress.Item1.Invoke(c).Address2 = s, activeAddress.Item2, Nothing)
      fileLoader.AddLoadAction(Address.SuburbDescriptor, Sub(c, s) indexedActiveAddress.Item1.Invoke(c).Suburb = s, activeAddress.Item2, Nothing)
      fileLoader.AddLoadAction(Address.StateDescriptor, Sub(c, s) indexedActiveAddress.Item1.Invoke(c).State = s, activeAddress.Item2, Nothing)
      fileLoader.AddLoadAction(Address.PostCodeDescriptor, Sub(c, s) indexedActiveAddress.Item1.Invoke(c).PostCode = s, activeAddress.Item2, Nothing)
      fileLoader.AddLoadAction(Address.CountryDescriptor, Sub(c, s) indexedActiveAddress.Item1.Invoke(c).Country = s, activeAddress.Item2, Nothing)
      fileLoader.AddLoadAction(Address.LotNumberDescriptor, Sub(c, s) indexedActiveAddress.Item1.Invoke(c).LotNumber = s, activeAddress.Item2, Nothing)
      fileLoader.AddLoadAction(Address.DpLotNumberDescriptor, Sub(c, s) indexedActiveAddress.Item1.Invoke(c).DpLotNumber = s, activeAddress.Item2, Nothing)
      fileLoader.AddLoadAction(Address.BlockNumberDescriptor, Sub(c, s) indexedActiveAddress.Item1.Invoke(c).BlockNumber = s, activeAddress.Item2, Nothing)
      fileLoader.AddLoadAction(Address.SectionNumberDescriptor, Sub(c, s) indexedActiveAddress.Item1.Invoke(c).SectionNumber = s, activeAddress.Item2, Nothing)
      fileLoader.AddLoadAction(Address.PoBoxNumberDescriptor, Sub(c, s) indexedActiveAddress.Item1.Invoke(c).PoBoxNumber = s, activeAddress.Item2, Nothing)
      fileLoader.AddLoadAction(Address.PropertyNameDescriptor, Sub(c, s) indexedActiveAddress.Item1.Invoke(c).PropertyName = s, activeAddress.Item2, Nothing)
    Next
    ' Contact columns are not applied to Person objects; each value is appended to the client's
    ' Comment, and the tuple's getter is never invoked.
    For Each activePerson In {
        Tuple.Create(Function(c As Client) c.GetPrimaryContact, PRIMARY_CONTACT_PREFIX),
        Tuple.Create(Function(c As Client) c.GetSecondaryContact, SECONDARY_CONTACT_PREFIX)}
      ' Each value adds a line such as "PrimaryContact:<descriptor name>:Mr" to Comment, so the
      ' contact data is kept as text for later handling.
      fileLoader.AddLoadAction(Person.HonorificDescriptor, Sub(c, s) c.Comment &= vbNewLine & activePerson.Item2 & ":" & Person.HonorificDescriptor.Name & ":" & s, activePerson.Item2, Nothing)
      fileLoader.AddLoadAction(Person.FirstNameDescriptor, Sub(c, s) c.Comment &= vbNewLine & activePerson.Item2 & ":" & Person.FirstNameDescriptor.Name & ":" & s, activePerson.Item2, Nothing)
      fileLoader.AddLoadAction(Person.MiddleNamesDescriptor, Sub(c, s) c.Comment &= vbNewLine & activePerson.Item2 & ":" & Person.MiddleNamesDescriptor.Name & ":" & s, activePerson.Item2, Nothing)
      fileLoader.AddLoadAction(Person.LastNameDescriptor, Sub(c, s) c.Comment &= vbNewLine & activePerson.Item2 & ":" & Person.LastNameDescriptor.Name & ":" & s, activePerson.Item2, Nothing)
      ' Work communication columns inside a contact prefix also go to Comment, unlike the
      ' unprefixed work columns below.
      fileLoader.AddLoadAction(WorkPrimaryCommunicationValueDescriptor, Sub(c, s) c.Comment &= vbNewLine & activePerson.Item2 & ":" & WorkPrimaryCommunicationValueDescriptor.Name & ":" & s, activePerson.Item2, Nothing)
      fileLoader.AddLoadAction(Person.PersonalPhoneDescriptor, Sub(c, s) c.Comment &= vbNewLine & activePerson.Item2 & ":" & Person.PersonalPhoneDescriptor.Name & ":" & s, activePerson.Item2, Nothing)
      fileLoader.AddLoadAction(Person.PersonalMobileDescriptor, Sub(c, s) c.Comment &= vbNewLine & activePerson.Item2 & ":" & Person.PersonalMobileDescriptor.Name & ":" & s, activePerson.Item2, Nothing)
      fileLoader.AddLoadAction(Person.PersonalEmailDescriptor, Sub(c, s) c.Comment &= vbNewLine & activePerson.Item2 & ":" & Person.PersonalEmailDescriptor.Name & ":" & s, activePerson.Item2, Nothing)
      fileLoader.AddLoadAction(Person.PersonalFaxDescriptor, Sub(c, s) c.Comment &= vbNewLine & activePerson.Item2 & ":" & Person.PersonalFaxDescriptor.Name & ":" & s, activePerson.Item2, Nothing)
      fileLoader.AddLoadAction(WorkPhoneDescriptor, Sub(c, s) c.Comment &= vbNewLine & activePerson.Item2 & ":" & WorkPhoneDescriptor.Name & ":" & s, activePerson.Item2, Nothing)
      fileLoader.AddLoadAction(WorkMobileDescriptor, Sub(c, s) c.Comment &= vbNewLine & activePerson.Item2 & ":" & WorkMobileDescriptor.Name & ":" & s, activePerson.Item2, Nothing)
      fileLoader.AddLoadAction(WorkEmailDescriptor, Sub(c, s) c.Comment &= vbNewLine & activePerson.Item2 & ":" & WorkEmailDescriptor.Name & ":" & s, activePerson.Item2, Nothing)
      fileLoader.AddLoadAction(WorkFaxDescriptor, Sub(c, s) c.Comment &= vbNewLine & activePerson.Item2 & ":" & WorkFaxDescriptor.Name & ":" & s, activePerson.Item2, Nothing)
    Next
    ' Unprefixed work contact columns are applied directly to the client's own work email, mobile,
    ' phone and fax.
    fileLoader.AddLoadAction(WorkEmailDescriptor, Sub(c, s) c.WorkEmail = s, Nothing, Nothing)
    fileLoader.AddLoadAction(WorkMobileDescriptor, Sub(c, s) c.WorkMobile = s, Nothing, Nothing)
    fileLoader.AddLoadAction(WorkPhoneDescriptor, Sub(c, s) c.WorkPhone = s, Nothing, Nothing)
    fileLoader.AddLoadAction(WorkFaxDescriptor, Sub(c, s) c.WorkFax = s, Nothing, Nothing)
    ' Parses the file with every action registered above and hands errors back through the ByRef
    ' string.
    Return fileLoader.ReadCsvFile(csvFileLocation, errorString)
  End Function

  ''' <summary>
  ''' Returns the Person behind the selected primary relationship, or Nothing when there is none.
  ''' </summary>
  Public Function GetPrimaryContact() As Person
    If PrimaryContact Is Nothing Then Return Nothing
    Return PrimaryContact.Person
  End Function

  ''' <summary>
  ''' Person behind the first relationship flagged secondary, or Nothing.
  ''' </summary>
  Public Function GetSecondaryContact() As Person
    If SecondaryContact Is Nothing Then Return Nothing
    Return SecondaryContact.Person
  End Function

  ''' <summary>
  ''' Marks the whole class as editable offline; address editability also depends on this.
  ''' </summary>
  Protected Overrides Function IsClassEditableOffline() As Boolean
    Return True 'Generally CSV files are used when offline
  End Function

  Protected Overrides Function GetNewWorkAddress() As Address
    ' Offline editability is the logical And of the descriptor flag and the class flag; the Client
    ' back-reference is needed by ClientAddress permission checks.
    Return New ClientAddress(WorkAddressDescriptor.EditableOffline And IsClassEditableOffline) With {.Client = Me}
  End Function

  Protected Overrides Function GetNewPostalAddress() As Address
    ' Same rule as the work address, using the postal descriptor.
    Return New ClientAddress(PostalAddressDescriptor.EditableOffline And IsClassEditableOffline) With {.Client = Me}
  End Function

  Protected Overrides Function GetNewWorkflow() As ContactWorkflow
    ' New workflows are created through ClientWorkflow so they belong to this client.
    Return ClientWorkflow.GetNewClientWorkflow(Me)
  End Function

  ''' <summary>
  ''' Runs only while loading or reloading; the base is finished first, then each child collection
  ''' that already exists.
  ''' </summary>
  Protected Overrides Sub EndLoadEntityInternal()
    If Not IsLoading And Not IsReloading Then Exit Sub
    MyBase.EndLoadEntityInternal()
    ' Backing fields are tested instead of the properties so finishing a load never triggers a
    ' late load; ContactCategories needs a cast to reach EndLoadEntities.
    If m_ContactCategories IsNot Nothing Then CType(ContactCategories, BusinessEntityCollection(Of ContactCategory)).EndLoadEntities()
    If m_ClientSubscriptions IsNot Nothing Then ClientSubscriptions.EndLoadEntities()
    If m_PersonRelationships IsNot Nothing Then PersonRelationships.EndLoadEntities()
    If m_JobEnquiries IsNot Nothing Then JobEnquiries.EndLoadEntities()
  End Sub

  Protected Overrides Sub EndSaveEntityInternal()
    ' Acts only while a save is in progress; the base save is closed before the child collections.
    If Not IsSaving Then Exit Sub
    MyBase.EndSaveEntityInternal()
    ' Only collections that were loaded, and could therefore have been saved, are told the save
    ' has ended.
    If m_ContactCategories IsNot Nothing Then ContactCategories.EndSaveEntities()
    If m_ClientSubscriptions IsNot Nothing Then ClientSubscriptions.EndSaveEntities()
    If m_PersonRelationships IsNot Nothing Then PersonRelationships.EndSaveEntities()
    If m_JobEnquiries IsNot Nothing Then JobEnquiries.EndSaveEntities()
  End Sub

  Protected Overrides Sub CancelSaveEntityInternal()
    ' Mirrors EndSaveEntityInternal, cancelling the save on the base and on each loaded
    ' collection.
    If Not IsSaving Then Exit Sub
    MyBase.CancelSaveEntityInternal()
    ' The cast is required because EndSave is called on ContactCategories directly while
    ' CancelSave needs the concrete collection type.
    If m_ContactCategories IsNot Nothing Then CType(ContactCategories, BusinessEntityCollection(Of ContactCategory)).CancelSaveEntities()
    If m_ClientSubscriptions IsNot Nothing Then ClientSubscriptions.CancelSaveEntities()
    If m_PersonRelationships IsNot Nothing Then PersonRelationships.CancelSaveEntities()
    If m_JobEnquiries IsNot Nothing Then JobEnquiries.CancelSaveEntities()
  End Sub

  Public Overrides ReadOnly Property HasErrors As Boolean
    Get
      ' Errors in loaded relationships make the client report errors; an unloaded collection is
      ' not loaded just to check.
      If m_PersonRelationships IsNot Nothing AndAlso PersonRelationships.HasErrors Then Return True
      Return MyBase.HasErrors
    End Get
  End Property

  ''' <summary>
  ''' Runs base validation, then relationship state, then the three string properties.
  ''' </summary>
  Public Overrides Sub Validate()
    MyBase.Validate()
    ' Copies the relationship collection's error and warning state onto the PersonRelationships
    ' property.
    ValidatePersonRelationships()
    ' Re-checks each code against its descriptor, as the setters do on each change.
    ValidateStringProperty(EntityCodeDescriptor, m_EntityCode)
    ValidateStringProperty(DatabuildCodeDescriptor, DatabuildCode)
    ValidateStringProperty(GatewayProblemDescriptor, GatewayProblem)
  End Sub

  Private Sub ValidatePersonRelationships()
    ' Passing Nothing clears a previous message, so a collection that is unloaded or free of
    ' errors removes the error.
    SetError(PersonRelationshipsDescriptor, If(m_PersonRelationships IsNot Nothing AndAlso PersonRelationships.HasErrors, "Person Relationships contains errors.", Nothing))
    ' Warnings follow the same set-or-clear rule as errors.
    SetWarning(PersonRelationshipsDescriptor, If(m_PersonRelationships IsNot Nothing AndAlso PersonRelationships.HasWarnings, "Person Relationships contains warnings.", Nothing))
  End Sub

  Public Function PeopleHaveErrors() As Boolean
    ' Looks at the related Person objects, not the relationship records; an unloaded collection
    ' reports False.
    If m_PersonRelationships IsNot Nothing Then Return PersonRelationships.Any(Function(cr) cr.Person.HasErrors)
    Return False
  End Function

  Public Function PeopleHaveWarnings() As Boolean
    ' Same rule as PeopleHaveErrors, for warnings.
    If m_PersonRelationships IsNot Nothing Then Return PersonRelationships.Any(Function(cr) cr.Person.HasWarnings())
    Return False
  End Function

  ''' <summary>
  ''' Shadows the Organisation version: the listed descriptors are reported as used by Client, the
  ''' trading-as name as unused, and anything else is decided by Organisation.
  ''' </summary>
  Protected Shared Shadows Function IsPropertyUsedInClass(propertyDescriptor As BusinessEntityPropertyDescriptor, intent As IsPropertyUsedIntentEnum) As Boolean
    If propertyDescriptor Is CreatedByDescriptor Then
      Return True
    ElseIf propertyDescriptor Is CreatedOnDescriptor Then
      Return True
    ElseIf propertyDescriptor Is CommentDescriptor Then
      Return True
    ElseIf propertyDescriptor Is PostalAddressDescriptor Then 'Client does not have a formal MailTo Address
      Return True
    ElseIf propertyDescriptor Is ReferralSourceDescriptor Then
      Return True
    ElseIf propertyDescriptor Is SalespersonDescriptor Then
      Return True
    ElseIf propertyDescriptor Is WorkDirectDescriptor Then
      Return True
    ElseIf propertyDescriptor Is WorkEmailDescriptor Then
      Return True
    ElseIf propertyDescriptor Is WorkMobileDescriptor Then
      Return True
    ElseIf propertyDescriptor Is WorkPrimaryCommunicationMethodDescriptor Then
      Return True
    ElseIf propertyDescriptor Is OrganisationTradingAsNameDescriptor Then
      ' Trading-as name is reported as unused, although the duplicate search below still compares
      ' it.
      Return False
    End If
    ' Descriptors not listed above fall through to the Organisation rules with the same intent.
    Return Organisation.IsPropertyUsedInClass(propertyDescriptor, intent)
  End Function

  ''' <summary>
  ''' Every list change revalidates the relationships and raises PersonRelationships as changed.
  ''' </summary>
  Private Sub m_PersonRelationships_ListChanged(sender As Object, e As System.ComponentModel.ListChangedEventArgs)
    ValidatePersonRelationships()
    OnPropertyChanged(PersonRelationshipsDescriptor)
    ' After a deletion, a Nothing PrimaryContact means every remaining relationship is flagged
    ' secondary. Example: primary A and secondary B; deleting A leaves only B, so B is promoted.
    If e.ListChangedType = System.ComponentModel.ListChangedType.ItemDeleted AndAlso PrimaryContact Is Nothing AndAlso SecondaryContact IsNot Nothing Then
      With SecondaryContact
        ' Secondary is cleared before primary is set, so the relationship never carries both flags
        ' at once.
        .IsSecondaryContact = False
        .IsPrimaryContact = True
      End With
    End If
  End Sub

  ''' <summary>
  ''' Static locals initialise once and the same set is returned on every call; these are the
  ''' property names locked for clients synchronised by this gateway.
  ''' </summary>
  Private Shared Function GetGatewayBusinessCraftUnSettableProperties() As HashSet(Of String)
    Static result As HashSet(Of String) = New HashSet(Of String) From {EntityCodeDescriptor.Name, OrganisationNameDescriptor.Name}
    Return result
  End Function

  Private Shared Function GetGatewaySapEcmZaldatecUnSettableProperties() As HashSet(Of String)
    ' Same static-set pattern, locking the entity code and organisation name.
    Static result As HashSet(Of String) = New HashSet(Of String) From {EntityCodeDescriptor.Name, OrganisationNameDescriptor.Name}
    Return result
  End Function

  Private Shared Function GetGatewayTribecaInfinityUnSettableProperties() As HashSet(Of String)
    ' Same two locked property names for this gateway.
    Static result As HashSet(Of String) = New HashSet(Of String) From {EntityCodeDescriptor.Name, OrganisationNameDescriptor.Name}
    Return result
  End Function

  Private Shared Function GetGatewayAchieveZohoUnSettableProperties() As HashSet(Of String)
    ' This gateway also locks the salesperson.
    Static result As HashSet(Of String) = New HashSet(Of String) From {EntityCodeDescriptor.Name, OrganisationNameDescriptor.Name, SalespersonDescriptor.Name}
    Return result
  End Function

  Private Shared Function GetGatewayJalretorUnSettableProperties() As HashSet(Of String)
    ' This gateway also locks the comment and ABN.
    Static result As HashSet(Of String) = New HashSet(Of String) From {EntityCodeDescriptor.Name, OrganisationNameDescriptor.Name, CommentDescriptor.Name, ABNDescriptor.Name}
    Return result
  End Function

  ''' <summary>
  ''' Relevant only if the base agrees and the permission ID equals the name of the client-specific
  ''' code chosen by ContactPermissions; no code means not relevant.
  ''' </summary>
  Protected Overrides Function IsPermissionRelevant(permissionAssister As PermissionAssister) As Boolean
    If Not MyBase.IsPermissionRelevant(permissionAssister) Then Return False
    Dim clientRelevantPermission = ContactPermissions.GetRelevantPermission_Client(Me, permissionAssister)
    ' ToString of the enum gives the member name, which is what PermissionId is compared against.
    Return clientRelevantPermission.HasValue AndAlso String.Equals(permissionAssister.Permission.PermissionId, clientRelevantPermission.ToString)
  End Function

  ''' <summary>
  ''' Applies client rules per request flag: locked properties on update, duplicate contacts and
  ''' jobs on add, hidden codes on read, and offline or used clients on delete.
  ''' </summary>
  Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean
    If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then Return False
    ' A property is refused if any gateway the client is synchronised by lists its name; later
    ' branches run when an earlier gateway matches but does not list the name.
    If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Update) Then
      If SynchronisedByGateway.Contains(GatewayApplicationEnum.BusinessCraft) AndAlso GetGatewayBusinessCraftUnSettableProperties.Contains(permissionAssister.Name) Then
        Return False
      ElseIf SynchronisedByGateway.Contains(GatewayApplicationEnum.SapEcm) AndAlso GetGatewaySapEcmZaldatecUnSettableProperties.Contains(permissionAssister.Name) Then
        Return False
      ElseIf SynchronisedByGateway.Contains(GatewayApplicationEnum.TribecaInfinity) AndAlso GetGatewayTribecaInfinityUnSettableProperties.Contains(permissionAssister.Name) Then
        Return False
      ElseIf SynchronisedByGateway.Contains(GatewayApplicationEnum.Zoho) AndAlso GetGatewayAchieveZohoUnSettableProperties.Contains(permissionAssister.Name) Then
        Return False
      ElseIf SynchronisedByGateway.Contains(GatewayApplicationEnum.Jalretor) AndAlso GetGatewayJalretorUnSettableProperties.Contains(permissionAssister.Name) Then
        Return False
      ElseIf String.Equals(permissionAssister.Name, DatabuildCodeDescriptor.Name) AndAlso (Connectivity.IsOffline Or Not Organisation.Options.EnabledGateways.Contains(GatewayApplicationEnum.Databuild) Or SynchronisedByGateway.Contains(GatewayApplicationEnum.Databuild)) Then
        Return False
      End If
    End If
    If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Add) Then
      ' Clients synchronised by this gateway accept no additions at all.
      If SynchronisedByGateway.Contains(GatewayApplicationEnum.BusinessCraft) Then Return False
      ' Add requests are expected to carry a PropertyPermissionAssister; DirectCast throws
      ' InvalidCastException otherwise.
      Dim valueAssister = DirectCast(permissionAssister, PropertyPermissionAssister)
      ' Looks up the descriptor by property name; unknown names yield Nothing, so neither
      ' duplicate check runs.
      Dim valueAssisterDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptors(Me.GetType).GetValueOrDefault(permissionAssister.Name)
      If valueAssisterDescriptor Is PersonRelationshipsDescriptor AndAlso valueAssister.IsValueSet Then 'Do not allow the adding of a contact more than once
        ' The value may be a Person or a PersonClientRelationship; any other value is refused
        ' below.
        Dim contactPerson As Person = TryCast(valueAssister.Value, Person)
        If contactPerson Is Nothing Then
          Dim relationship = TryCast(valueAssister.Value, PersonClientRelationship)
          If relationship Is Nothing Then Return False
          contactPerson = relationship.Person
        End If
        If contactPerson Is Nothing Then Return False
        ' Example: adding a Person whose PersonID already appears in the relationships returns
        ' False; reading the list may trigger its late load.
        If PersonRelationships.Any(Function(cr) Equals(cr.Person.PersonID, contactPerson.PersonID)) Then Return False 'This contact is already in the list
      End If
      ' Uses And, so IsValueSet is evaluated even when the descriptor differs.
      If valueAssisterDescriptor Is JobEnquiriesDescriptor And valueAssister.IsValueSet Then
        ' The value may be a Job or a ClientJobEnquiry; anything else is refused.
        Dim enquiryJob As Job = TryCast(valueAssister.Value, Job)
        If enquiryJob Is Nothing Then
          Dim jobEnquiry = TryCast(valueAssister.Value, ClientJobEnquiry)
          If jobEnquiry Is Nothing Then Return False
          enquiryJob = jobEnquiry.Job
        End If
        ' A missing job, or a job whose JobID already has an enquiry, blocks the add.
        If enquiryJob Is Nothing OrElse JobEnquiries.Any(Function(je) Equals(je.JobID, enquiryJob.JobID)) Then Return False 'Job is already in the list
      End If
    End If
    If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Read) Then
      ' DatabuildCode is hidden unless its gateway is enabled.
      If String.Equals(permissionAssister.Name, DatabuildCodeDescriptor.Name) AndAlso Not Organisation.Options.EnabledGateways.Contains(GatewayApplicationEnum.Databuild) Then Return False
      ' The entity code is hidden when the DisplayClientCode option is off.
      If String.Equals(permissionAssister.Name, EntityCodeDescriptor.Name) AndAlso Not OnSiteBusinessEntityBase.Options.DisplayClientCode Then Return False
    End If
    If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Delete) Then
      ' Deletion needs a live connection to the database.
      If Connectivity.IsOffline Then Return False
      ' A client referenced by any job cannot be deleted; IsUsed opens its own connection for the
      ' check.
      If IsUsed() Then Return False
    End If
    Return True
  End Function

#Region "Business Workflows"

  ''' <summary>
  ''' Address subclass that keeps a back-reference to its client so permissions can depend on the
  ''' client's state.
  ''' </summary>
  Private Class ClientAddress
    Inherits Address

    ''' <summary>
    ''' Must be set before update permissions are checked, because the check dereferences it; every
    ''' creation path in this class sets it.
    ''' </summary>
    Public Property Client As Client

    Public Sub New(isEditableOffline As Boolean)
      MyBase.New(isEditableOffline)
    End Sub

    ''' <summary>
    ''' Only the two entity code permissions are ever relevant; updates are further limited for
    ''' unsaved clients and by the salesperson rules.
    ''' </summary>
    Protected Overrides Function IsPermissionRelevant(permissionAssister As PermissionAssister) As Boolean
      'Databuild Address is contained in Client record but is editable by salesperson on a Tender Workflow hence the associated permission
      If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Update) Then
        ' An address on a client still in the Add state has no relevant update permission.
        If Client.PersistenceState = IPersistenceState.PersistenceStateEnum.Add Then Return False
        ' Salesperson-specific permission rules from Contact can rule the update out before the
        ' permission code test.
        If Not Contact.AreSalespersonPermissionsRelevent(Client, permissionAssister, PermissionCodeEnum.ClientEntityCodeCreateAndUpdate, PermissionCodeEnum.ClientEntityCodeRead, Nothing) Then Return False
      End If
      ' Requires a permission that is one of the two entity code codes; the Or evaluates both
      ' tests.
      Return permissionAssister.Permission IsNot Nothing AndAlso (permissionAssister.PermissionIs(PermissionCodeEnum.ClientEntityCodeCreateAndUpdate) Or permissionAssister.PermissionIs(PermissionCodeEnum.ClientEntityCodeRead))
    End Function

  End Class

  Protected Overrides ReadOnly Property DatabaseTableName As String
    Get
      ' Table used by the base save and load machinery.
      Return CLIENT_DATABASE_TABLE
    End Get
  End Property

#End Region

#Region "Cross-Entity Query Properties"

  Public Function GetAssociatedJobs(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As JobCollection
    ' Loads only shallow job data for jobs whose client is this one, using the caller's connection
    ' and transaction.
    Return Job.Load(New JobLoadOptions With {.Client = Me}, Workflow.LoadTypeEnum.Shallow, sqlConn, sqlTrans, Nothing)
  End Function

#End Region

#Region "Late Loaded"

  Public Overrides Function EnsureMessagesAreLateLoaded(Optional sqlConn As SqlConnection = Nothing, Optional sqlTrans As SqlTransaction = Nothing) As Boolean
    ' Base loads the messages and reports whether it did.
    Dim isLoaded = MyBase.EnsureMessagesAreLateLoaded(sqlConn, sqlTrans)
    If isLoaded Then
      ' The filter is added only when the base returns True; with client replies hidden, only
      ' messages without a parent message are shown.
      If Not Message.Options.ShowClientReplies Then Messages.FilterCollection.Add(Function(m) m.ParentMessage Is Nothing)
    End If
    Return isLoaded
  End Function

  Public Sub EnsureClientSubscriptionsAreLateLoaded(Optional sqlConn As SqlConnection = Nothing, Optional ByVal sqlTrans As SqlTransaction = Nothing)
    ' Already loaded means nothing to do, even if the collection is empty.
    If m_ClientSubscriptions IsNot Nothing Then Exit Sub
    ' New or currently loading clients get this empty collection without any database read.
    Dim temp As New BusinessEntityCollection(Of ClientSubscription)
    ' And evaluates both tests; the database is read only for a saved client that is not mid-load.
    If Not Me.IsLoading And PersistenceState <> IPersistenceState.PersistenceStateEnum.Add Then
      If sqlConn Is Nothing Then
        Using conn = Connectivity.GetSqlConnection
          conn.Open()
          ' Without a caller connection, a private one is opened and closed around this single
          ' load.
          temp.AddRangeFromDatabase(ClientSubscription.Load(Me, conn, Nothing))
        End Using
      Else
        ' Reuses the caller's connection and transaction so the read joins the caller's unit of
        ' work.
        temp.AddRangeFromDatabase(ClientSubscription.Load(Me, sqlConn, sqlTrans))
      End If
    End If
    ' Stores the collection only if the field is still Nothing, so with concurrent callers the
    ' first stored collection wins and the other load is discarded.
    Interlocked.CompareExchange(m_ClientSubscriptions, temp, Nothing)
  End Sub

  Public Sub EnsurePersonRelationshipsAreLateLoaded(Optional sqlConn As SqlConnection = Nothing, Optional ByVal sqlTrans As SqlTransaction = Nothing, Optional cancellationToken As CancellationToken = Nothing)
    ' LateLoadHelper fills the field; it returns True when this call did the load.
    If LateLoadHelper.EnsureCollectionIsLateLoaded(Me, Function(conn, trans, token) PersonClientRelationship.Load(Me, conn, trans, token), m_PersonRelationships, PersonRelationshipsDescriptor, Connectivity.GetConnection, sqlConn, sqlTrans, cancellationToken, Nothing) Then
      ' Attaching the handler only on a True result keeps it from being attached twice.
      AddHandler m_PersonRelationships.ListChanged, AddressOf m_PersonRelationships_ListChanged
    End If
  End Sub

  Public Shared Sub BulkLoadPersonRelationships(clientsToLoad As IEnumerable(Of Client), sqlconn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing)
    ' ToDictionary throws ArgumentException if two clients share a ClientID.
    Dim clientsToBeUpdated = clientsToLoad.ToDictionary(Function(c) c.ClientID)
    ' Snapshot taken before any assignment, so it still lists the clients this call is about to
    ' fill.
    Dim clientsNotYetLoaded = clientsToLoad.Where(Function(c) c.m_PersonRelationships Is Nothing).ToList
    ' One query loads relationships for every unloaded client, and the results are grouped by
    ' their client's ID.
    For Each result In PersonClientRelationship.Load(clientsToLoad.Where(Function(c) c.m_PersonRelationships Is Nothing), sqlconn, sqlTrans).GroupBy(Function(c) c.Client.ClientID)
      Dim clientToUpdate = clientsToBeUpdated(result.Key)
      ' Each group gets a fresh collection holding only that client's relationships.
      clientToUpdate.m_PersonRelationships = New BusinessEntityCollection(Of PersonClientRelationship)
      clientToUpdate.m_PersonRelationships.AddRange(result)
    Next
    ' Clients that returned no rows still get an empty collection, so they count as loaded and are
    ' not queried again.
    clientsToLoad.Where(Function(c) c.m_PersonRelationships Is Nothing).ToList.ForEach(Sub(c) c.m_PersonRelationships = New BusinessEntityCollection(Of PersonClientRelationship))
    ' Only clients whose relationships were loaded by this call get the ListChanged handler.
    clientsNotYetLoaded.ForEach(Sub(x) AddHandler x.m_PersonRelationships.ListChanged, AddressOf x.m_PersonRelationships_ListChanged)
  End Sub

  Public Sub EnsureJobEnquiriesAreLateLoaded(Optional sqlConn As SqlConnection = Nothing, Optional ByVal sqlTrans As SqlTransaction = Nothing)
    ' Already loaded, even if empty, means no database work.
    If m_JobEnquiries IsNot Nothing Then Exit Sub
    Dim temp As New BusinessEntityCollection(Of ClientJobEnquiry)
    ' New or loading clients get an empty collection; And evaluates both tests.
    If Not Me.IsLoading And PersistenceState <> IPersistenceState.PersistenceStateEnum.Add Then
      If sqlConn Is Nothing Then
        Using conn = Connectivity.GetSqlConnection
          conn.Open()
          ' Opens a private connection when none is supplied.
          temp.AddRangeFromDatabase(ClientJobEnquiry.Load(Me, conn, Nothing))
        End Using
      Else
        temp.AddRangeFromDatabase(ClientJobEnquiry.Load(Me, sqlConn, sqlTrans))
      End If
    End If
    ' First stored collection wins; a concurrent load that loses is discarded.
    Interlocked.CompareExchange(m_JobEnquiries, temp, Nothing)
  End Sub

  Protected Overrides Function GetLateLoadedWorkflows(loadActivities As Boolean, sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As IEnumerable(Of ContactWorkflow)
    ' Activities are loaded only when the caller asks for them.
    Dim workflowOptions = New ClientWorkflowLoadOptions With {.LoadActivities = loadActivities}
    ' The options target only this client.
    workflowOptions.Contacts.Add(Me)
    Return ClientWorkflow.Load(workflowOptions, sqlConn, sqlTrans)
  End Function

  Public Overrides Sub EnsureContactCategoriesAreLateLoaded(Optional sqlConn As SqlConnection = Nothing, Optional sqlTrans As SqlTransaction = Nothing)
    ' Reads the category link table by the client ID column; the cancellation token is not passed
    ' on.
    Dim loadFunction = Function(sqlCon As SqlConnection, sqlTran As SqlTransaction, token As CancellationToken) LoadContactCategoryReferences(ClientCategory_ClientID, CLIENT_CATEGORY_TABLE, sqlCon, sqlTran)
    ' The collection is filled only if it is still unloaded.
    LateLoadHelper.EnsureCollectionIsLateLoaded(Me, loadFunction, m_ContactCategories, Contact.ContactCategoriesDescriptor, Connectivity.GetConnection, sqlConn, sqlTrans, Nothing, Nothing)
  End Sub

  Public Shared Function BulkEnsureWorkflowsAreLateLoaded(clientsToLoad As IEnumerable(Of Client), loadActivities As Boolean, Optional ByVal sqlConn As SqlConnection = Nothing, Optional ByVal sqlTrans As SqlTransaction = Nothing) As Boolean
    ' Loads workflows for many clients through one shared helper rather than one query per client.
    Return Contact.BulkEnsureWorkflowsAreLateLoaded(Of Client, ClientWorkflowLoadOptions)(clientsToLoad, Function(opt, sqlCon, sqlTran) ClientWorkflow.Load(opt, sqlCon, sqlTran), loadActivities, sqlConn, sqlTrans)
  End Function

#End Region

#Region "Load"

  Public Shared Function GetLoadBuilder(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As SqlLoadBuilderWithContext(Of Client)
    ' Entry point for plain Client loading; subclasses use the generic internal method.
    Return GetLoadBuilderInternal(Of Client)(sqlConn, sqlTrans)
  End Function

  ''' <summary>
  ''' Generic so subclasses of Client can reuse the same columns with their own constructor.
  ''' </summary>
  Protected Shared Function GetLoadBuilderInternal(Of TClient As {New, Client})(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As SqlLoadBuilderWithContext(Of TClient)
    ' Starts from the Organisation builder so the inherited columns are read as well.
    Dim builder As SqlLoadBuilderWithContext(Of TClient) = Organisation.GetLoadBuilder3G(Of TClient)(sqlConn, sqlTrans)
    builder.DatabaseTable = CLIENT_DATABASE_TABLE
    ' Entities are created with New TClient and keyed by the ClientID value.
    builder.GetAndSetEntityFactory(Of Guid)(Function() New TClient, False).AddDataKeyElement(Of Guid)(ClientIDDescriptor, Sub(datakey, valueFromDatabase) datakey.Element1 = valueFromDatabase)
    ' Column values go through the property setters, so loaded codes are trimmed and validated
    ' like user input.
    builder.AddColumn(EntityCodeDescriptor, Sub(c As TClient, valueFromDatabase As String) CType(c, Client).EntityCode = valueFromDatabase)
    builder.AddColumn(DatabuildCodeDescriptor, Sub(c As TClient, valueFromDatabase As String) CType(c, Client).DatabuildCode = valueFromDatabase)
    builder.AddColumn(GatewayProblemDescriptor, Sub(c As TClient, valueFromDatabase As String) CType(c, Client).GatewayProblem = valueFromDatabase)
    ' The gateway value is read as an int column into the enum.
    builder.AddColumn(GatewayWithProblemDescriptor, Sub(c As TClient, valueFromDatabase As GatewayApplicationEnum) CType(c, Client).GatewayWithProblem = valueFromDatabase)
    builder.AddColumn(DocumentDirectoryNumberDescriptor, Sub(c As TClient, valueFromDatabase As Integer?)
                                                            ' A database Nothing leaves the WriteOnce unset, so
                                                            ' the number is calculated on first read; a value
                                                            ' fixes it for the client's lifetime.
                                                            If valueFromDatabase.HasValue Then CType(c, Client).m_DocumentDirectoryNumber.Value = valueFromDatabase.Value
                                                          End Sub)
    Return builder.GetSelf
  End Function

  Protected Overrides Function GetSaveBuilder() As SqlBuilder
    ' Builds on the base save builder and adds the client's own columns.
    GetSaveBuilder = MyBase.GetSaveBuilder()
    ' ClientID is flagged as the primary key column for the write.
    GetSaveBuilder.AddColumn(ClientIDDescriptor, ClientID).IsPrimaryKeyColumn = True
    GetSaveBuilder.AddColumn(EntityCodeDescriptor, EntityCode)
    GetSaveBuilder.AddColumn(DatabuildCodeDescriptor, DatabuildCode)
    GetSaveBuilder.AddColumn(GatewayProblemDescriptor, GatewayProblem)
    GetSaveBuilder.AddColumn(GatewayWithProblemDescriptor, GatewayWithProblem)
    ' The directory number is written only when already set and PersistenceState equals the enum's
    ' zero value; because IsSet is true, reading the property triggers no calculation.
    If m_DocumentDirectoryNumber.IsSet And PersistenceState = Nothing Then GetSaveBuilder.AddColumn(DocumentDirectoryNumberDescriptor, DocumentDirectoryNumber)
    Return GetSaveBuilder.GetSelf
  End Function

  Public Shared Function Load(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing, Optional cancellationToken As CancellationToken = Nothing) As ClientCollection
    ' Loads every client allowed by default ClientOldLoadOptions into a ClientCollection.
    Load = New ClientCollection
    Load.AddRangeFromDatabase(Load(New ClientOldLoadOptions, sqlConn, sqlTrans, cancellationToken))
  End Function

  Public Shared Function Load(loadOptions As ClientOldLoadOptions, sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing, Optional cancellationToken As CancellationToken = Nothing) As List(Of Client)
    ' The old load path builds its own joins and address loaders on top of the shared builder.
    Dim sqlBuilder = GetLoadBuilder(sqlConn, sqlTrans)
    Dim customControlContainerLookup = New ConcurrentDictionary(Of DataKey, ICustomControlValueContainer)
    ' Maps ClientID to the loaded client so address rows can find their owner.
    Dim clientIds = New ConcurrentDictionary(Of Guid, Client)
    ' The options' pre-load query fills the @FilteredClients table variable that every join below
    ' reads.
    sqlBuilder.PreLoadQueryBuilder.AddQuery(loadOptions.GetClientFilterTable)
    sqlBuilder.AddColumn(ClientIDDescriptor, Sub(c As Client, valueFromDatabase As Guid)
                                                ' TryAdd ignores repeats, so the first entity seen
                                                ' for an ID is kept.
                                                clientIds.TryAdd(valueFromDatabase, c)
                                                customControlContainerLookup.TryAdd(c.DataKey, c)
                                              End Sub)
    ' <PostalAddress>
    Dim addressBuilder = sqlBuilder.AddLoadBuilder(Address.GetLoadBuilder3g)
    addressBuilder.GetAndSetEntityFactory(Of Guid)(Function() New ClientAddress(PostalAddressDescriptor.EditableOffline), True).AddDataKeyElement(Of Guid)(Address.AddressIDDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element1 = valueFromDatabase)
    addressBuilder.AddColumn(ClientIDDescriptor, Sub(a As Address, valueFromDatabase As Guid)
                                                    ' Item throws KeyNotFoundException when the client
                                                    ' is not yet recorded, so client rows must be
                                                    ' processed before address rows.
                                                    Dim c = clientIds.Item(valueFromDatabase)
                                                    ' Stores the address in the client's postal slot,
                                                    ' then sets the back-reference that ClientAddress
                                                    ' permission checks need.
                                                    AssignAddress(c, c.m_PostalAddress, a, PostalAddressDescriptor)
                                                    CType(c.m_PostalAddress, ClientAddress).Client = c
                                                  End Sub).TableAlias = "c"
    Dim sqlTextBuilder_PostalAddress As New StringBuilder(64)
    ' Joins each address to the client that points at it as postal address, then limits to
    ' filtered clients.
    sqlTextBuilder_PostalAddress.AppendLine("INNER JOIN <ClientTable> <ClientTableAlias> ON <ClientTableAlias>.<PostalAddress> = <AddressTableAlias>.<AddressID>")
    sqlTextBuilder_PostalAddress.AppendLine("INNER JOIN <FilteredClientTable> fc ON fc.<ClientID> = c.<ClientID>")
    sqlTextBuilder_PostalAddress.Replace("<ClientTable>", CLIENT_DATABASE_TABLE)
    sqlTextBuilder_PostalAddress.Replace("<ClientTableAlias>", "c")
    ' After replacement the first line reads like "INNER JOIN Client c ON c.<postal column> =
    ' <alias>.<address id column>".
    sqlTextBuilder_PostalAddress.Replace("<PostalAddress>", PostalAddressDescriptor.DatabaseColumnName)
    sqlTextBuilder_PostalAddress.Replace("<AddressTableAlias>", addressBuilder.DatabaseTableAlias)
    sqlTextBuilder_PostalAddress.Replace("<AddressID>", Address.AddressIDDescriptor.DatabaseColumnName)
    sqlTextBuilder_PostalAddress.Replace("<FilteredClientTable>", "@FilteredClients")
    sqlTextBuilder_PostalAddress.Replace("<ClientID>", ClientIDDescriptor.DatabaseColumnName)
    addressBuilder.DatabaseTableJoinQuery = sqlTextBuilder_PostalAddress.ToString
    ' When explicit IDs are given, an extra IN list is added, e.g. two IDs give "c.ClientID IN
    ' (<id1>,<id2>)".
    If loadOptions.ClientIds.Any Then addressBuilder.WhereBuilder.Where("c.ClientID IN (" & String.Join(",", loadOptions.ClientIds.Select(Function(id) GetSqlValueAsString(id))) & ")")
    ' Cleared so the next section builds a separate loader.
    addressBuilder = Nothing
    ' <WorkAddress>
    addressBuilder = sqlBuilder.AddLoadBuilder(Address.GetLoadBuilder3g)
    addressBuilder.GetAndSetEntityFactory(Of Guid)(Function() New ClientAddress(WorkAddressDescriptor.EditableOffline), True).AddDataKeyElement(Of Guid)(Address.AddressIDDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element1 = valueFromDatabase)
    ' Same ownership lookup as the postal loader, stored in the work address slot.
    addressBuilder.AddColumn(ClientIDDescriptor, Sub(a As Address, valueFromDatabase As Guid)
                                                    Dim c = clientIds.Item(valueFromDatabase)
                                                    AssignAddress(c, c.m_WorkAddress, a, WorkAddressDescriptor)
                                                    CType(c.m_WorkAddress, ClientAddress).Client = c
                                                  End Sub).TableAlias = "c"
    Dim sqlTextBuilder_WorkAddress As New StringBuilder(64)
    ' Joins by the client's work address column instead of the postal one.
    sqlTextBuilder_WorkAddress.AppendLine("INNER JOIN <ClientTable> <ClientTableAlias> ON <ClientTableAlias>.<WorkAddress> = <AddressTableAlias>.<AddressID>")
    sqlTextBuilder_WorkAddress.AppendLine("INNER JOIN <FilteredClientTable> fc ON fc.<ClientID> = c.<ClientID>")
    sqlTextBuilder_WorkAddress.Replace("<ClientTable>", CLIENT_DATABASE_TABLE)
    sqlTextBuilder_WorkAddress.Replace("<ClientTableAlias>", "c")
    sqlTextBuilder_WorkAddress.Replace("<WorkAddress>", WorkAddressDescriptor.DatabaseColumnName)
    sqlTextBuilder_WorkAddress.Replace("<AddressTableAlias>", addressBuilder.DatabaseTableAlias)
    sqlTextBuilder_WorkAddress.Replace("<AddressID>", Address.AddressIDDescriptor.DatabaseColumnName)
    sqlTextBuilder_WorkAddress.Replace("<FilteredClientTable>", "@FilteredClients")
    sqlTextBuilder_WorkAddress.Replace("<ClientID>", ClientIDDescriptor.DatabaseColumnName)
    addressBuilder.DatabaseTableJoinQuery = sqlTextBuilder_WorkAddress.ToString
    ' Same explicit ID filter as the postal loader.
    If loadOptions.ClientIds.Any Then addressBuilder.WhereBuilder.Where("c.ClientID IN (" & String.Join(",", loadOptions.ClientIds.Select(Function(id) GetSqlValueAsString(id))) & ")")
    addressBuilder = Nothing
    Dim sqlTextBuilder_Client As New StringBuilder(64)
    ' Restricts the main client rows to the filtered set.
    sqlTextBuilder_Client.AppendLine("INNER JOIN <FilteredClientTable> fc ON fc.<ClientID> = <DatabaseTableAlias>.<ClientID>")
    sqlTextBuilder_Client.Replace("<FilteredClientTable>", "@FilteredClients")
    sqlTextBuilder_Client.Replace("<DatabaseTableAlias>", sqlBuilder.DatabaseTableAlias)
    sqlTextBuilder_Client.Replace("<ClientID>", ClientIDDescriptor.DatabaseColumnName)
    sqlBuilder.DatabaseTableJoinQuery = sqlTextBuilder_Client.ToString
    ' Cancellation is passed to the builder and checked again after the load.
    sqlBuilder.CancellationToken = cancellationToken
    Dim clients = sqlBuilder.Load(sqlConn, sqlTrans)
    ' A cancelled load returns an empty list rather than partial results.
    If cancellationToken.IsCancellationRequested Then Return Enumerable.Empty(Of Client).ToList
    ' ToDictionary throws if two users share a UserID.
    Dim users = User.AllUsers.ToDictionary(Function(u) u.UserID)
    For Each loadedClient In clients.Where(Function(c) c.m_SalespersonID.HasValue)
      Dim salesperson As User = Nothing
      ' An unknown salesperson ID leaves Salesperson as Nothing.
      users.TryGetValue(loadedClient.m_SalespersonID.Value, salesperson)
      loadedClient.m_Salesperson = salesperson
    Next
    Return clients
  End Function

  Public Shared Function Load(loadOptions As ClientLoadOptions, sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing, Optional cancellationToken As CancellationToken = Nothing) As List(Of Client)
    ' Public typed entry point over the generic loader.
    Return LoadInternal(Of Client)(loadOptions, sqlConn, sqlTrans, cancellationToken)
  End Function

  Protected Shared Function LoadInternal(Of TClient As {New, Client})(loadOptions As ClientLoadOptions, sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing, Optional cancellationToken As CancellationToken = Nothing) As List(Of TClient)
    ' Users are indexed once so each client's salesperson is found without a query.
    Dim users = User.AllUsers.ToDictionary(Function(u) u.UserID)
    Dim clients = New ConcurrentDictionary(Of Guid, TClient)
    ' The filter table lives only inside this Using block, so every query that joins it runs here.
    Using clientFilterTable = loadOptions.CreateAndPopulateFilterTable(sqlConn, sqlTrans)
      Dim sqlTextBuilder_Address = New StringBuilder(128)
      ' Shared address join template; the alias and client address column are filled separately
      ' for each address loader.
      sqlTextBuilder_Address.AppendLine("INNER JOIN <ClientTable> c ON <AddressTableAlias>.<AddressID> = c.<ClientAddress>")
      ' The filter join is added only when the options actually created a filter table; otherwise
      ' no filtering join is applied here.
      If loadOptions.WasFilterTableCreated Then sqlTextBuilder_Address.AppendLine("INNER JOIN <FilteredClientTable> fc ON c.<ClientID> = fc.<ClientID>")
      sqlTextBuilder_Address.Replace("<ClientTable>", CLIENT_DATABASE_TABLE)
      sqlTextBuilder_Address.Replace("<AddressID>", Address.AddressIDDescriptor.DatabaseColumnName)
      sqlTextBuilder_Address.Replace("<FilteredClientTable>", loadOptions.FilterTableName)
      sqlTextBuilder_Address.Replace("<ClientID>", ClientIDDescriptor.DatabaseColumnName)
      Dim loadBuilder = GetLoadBuilderInternal(Of TClient)(sqlConn, sqlTrans)
      ' Records each client by ID for the address loaders below.
      loadBuilder.AddColumn(ClientIDDescriptor, Sub(c As TClient, valueFromDatabase As Guid) clients.TryAdd(valueFromDatabase, c))
      ' <PostalAddress>
      Dim addressBuilder = loadBuilder.AddLoadBuilder(Address.GetLoadBuilder3g)
      Dim sqlCommandString = sqlTextBuilder_Address.ToString
      ' Example: the template becomes "INNER JOIN Client c ON <alias>.<address id> = c.<postal
      ' column>".
      sqlCommandString = sqlCommandString.Replace("<AddressTableAlias>", addressBuilder.DatabaseTableAlias)
      sqlCommandString = sqlCommandString.Replace("<ClientAddress>", PostalAddressDescriptor.DatabaseColumnName)
      addressBuilder.DatabaseTableJoinQuery = sqlCommandString
      addressBuilder.GetAndSetEntityFactory(Of Guid)(Function() New ClientAddress(PostalAddressDescriptor.EditableOffline), True).AddDataKeyElement(Of Guid)(Address.AddressIDDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element1 = valueFromDatabase)
      addressBuilder.AddColumn(ClientIDDescriptor, Sub(a As Address, valueFromDatabase As Guid)
                                                      ' Item throws when the client is not yet recorded,
                                                      ' so client rows must precede their address rows.
                                                      Dim c = clients.Item(valueFromDatabase)
                                                      AssignAddress(c, c.m_PostalAddress, a, PostalAddressDescriptor)
                                                      CType(c.m_PostalAddress, ClientAddress).Client = c
                                                    End Sub).TableAlias = "c"
      ' Cleared before the work address loader is created.
      addressBuilder = Nothing
      ' <WorkAddress>
      addressBuilder = loadBuilder.AddLoadBuilder(Address.GetLoadBuilder3g)
      ' The template is reused unchanged, with the work address column substituted this time.
      sqlCommandString = sqlTextBuilder_Address.ToString
      sqlCommandString = sqlCommandString.Replace("<AddressTableAlias>", addressBuilder.DatabaseTableAlias)
      sqlCommandString = sqlCommandString.Replace("<ClientAddress>", WorkAddressDescriptor.DatabaseColumnName)
      addressBuilder.DatabaseTableJoinQuery = sqlCommandString
      addressBuilder.GetAndSetEntityFactory(Of Guid)(Function() New ClientAddress(WorkAddressDescriptor.EditableOffline), True).AddDataKeyElement(Of Guid)(Address.AddressIDDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element1 = valueFromDatabase)
      addressBuilder.AddColumn(ClientIDDescriptor, Sub(a As Address, valueFromDatabase As Guid)
                                                      Dim c = clients.Item(valueFromDatabase)
                                                      ' Places the address in the work slot and points it
                                                      ' back at its client.
                                                      AssignAddress(c, c.m_WorkAddress, a, WorkAddressDescriptor)
                                                      CType(c.m_WorkAddress, ClientAddress).Client = c
                                                    End Sub).TableAlias = "c"
      addressBuilder = Nothing
      ' The main client rows are filtered only when a filter table exists.
      If loadOptions.WasFilterTableCreated Then
        Dim sqlTextBuilder_Client = New StringBuilder(64)
        sqlTextBuilder_Client.AppendLine("INNER JOIN <FilteredClientTable> fc ON fc.<ClientID> = <DatabaseTableAlias>.<ClientID>")
        sqlTextBuilder_Client.Replace("<FilteredClientTable>", loadOptions.FilterTableName)
        sqlTextBuilder_Client.Replace("<DatabaseTableAlias>", loadBuilder.DatabaseTableAlias)
        sqlTextBuilder_Client.Replace("<ClientID>", ClientIDDescriptor.DatabaseColumnName)
        loadBuilder.DatabaseTableJoinQuery = sqlTextBuilder_Client.ToString
      End If
      loadBuilder.CancellationToken = cancellationToken
      ' Loading is left open so salesperson and workflows can be attached before EndLoadEntity
      ' closes each client.
      loadBuilder.EndLoadData = False
      Dim result = loadBuilder.Load(sqlConn, sqlTrans)
      ' A cancelled load returns an empty list.
      If cancellationToken.IsCancellationRequested Then Return Enumerable.Empty(Of TClient).ToList
      For Each loadedClient In result.Where(Function(c) c.m_SalespersonID.HasValue)
        ' GetValueOrDefault gives Nothing for an unknown user ID.
        loadedClient.m_Salesperson = users.GetValueOrDefault(loadedClient.m_SalespersonID.Value)
      Next
      If loadOptions.LoadWorkflows Then
        ' Prepares each client's workflows with True as the third argument before the batched
        ' query adds to them.
        result.ForEach(Sub(c) c.EnsureWorkflowsAreLateLoaded(sqlConn, sqlTrans, True))
        Dim workflowOptions = New ClientWorkflowLoadOptions With {.ClientLoadOptions = loadOptions}
        workflowOptions.Contacts.AddRange(result)
        ' One query loads workflows for every loaded client, and each workflow is added to its own
        ' client.
        For Each w In ClientWorkflow.Load(workflowOptions, sqlConn, sqlTrans)
          w.Client.Workflows.AddFromDataBase(w)
        Next
      End If
      For Each e In result
        ' Closes loading for each client, which also ends loading on any child collections already
        ' created.
        e.EndLoadEntity()
      Next
      Return result
    End Using
  End Function

#End Region

#Region "Save"

  Private Overloads Function SaveCreatedContactContactCategoryReference(contactCategoryToSave As ContactCategory, sqlCon As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
    ' Binds the category reference save to the client link table and its ClientID column.
    Return SaveCreatedContactContactCategoryReference(contactCategoryToSave, CLIENT_CATEGORY_TABLE, ClientCategory_ClientID, sqlCon, sqlTrans)
  End Function

  Private Overloads Function SaveDeletedContactContactCategoryReference(contactCategoryToRemove As ContactCategory, sqlConn As SqlConnection, sqlTrans As SqlTransaction) As Integer
    ' Same binding, for removing a category link.
    Return SaveDeletedContactContactCategoryReference(contactCategoryToRemove, CLIENT_CATEGORY_TABLE, ClientCategory_ClientID, sqlConn, sqlTrans)
  End Function

  Protected Overrides Function SaveDeleted(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
    Dim saveCount = 0
    ' Children are loaded first so that every database row, not only loaded ones, is marked for
    ' removal.
    If m_ClientSubscriptions Is Nothing Then EnsureClientSubscriptionsAreLateLoaded(sqlConn, sqlTrans)
    ClientSubscriptions.RemoveAll()
    ' Saving after RemoveAll writes the subscription deletions.
    saveCount = saveCount + OnSiteBusinessEntityBaseWithSavePattern.Save(ClientSubscriptions, sqlConn, sqlTrans)
    If m_PersonRelationships Is Nothing Then EnsurePersonRelationshipsAreLateLoaded(sqlConn, sqlTrans)
    PersonRelationships.RemoveAll()
    ' Relationships are written through SaveDeleted rather than Save.
    saveCount = saveCount + OnSiteBusinessEntityBaseWithSavePattern.SaveDeleted(PersonRelationships, sqlConn, sqlTrans)
    If m_JobEnquiries Is Nothing Then EnsureJobEnquiriesAreLateLoaded(sqlConn, sqlTrans)
    JobEnquiries.RemoveAll()
    ' Job enquiry deletions are written the same way as subscriptions.
    saveCount = saveCount + OnSiteBusinessEntityBaseWithSavePattern.Save(JobEnquiries, sqlConn, sqlTrans)
    EnsureContactCategoriesAreLateLoaded(sqlConn, sqlTrans)
    ContactCategories.RemoveAll()
    ' Each category link in the delete bucket is removed from the link table.
    CType(ContactCategories, BusinessEntityCollection(Of ContactCategory)).DeleteBucket.ForEach(Sub(cc) SaveDeletedContactContactCategoryReference(cc, sqlConn, sqlTrans))
    ' Child rows are written before the base removes the client's own row.
    Return saveCount + MyBase.SaveDeleted(sqlConn, sqlTrans)
  End Function

  Protected Overrides Function SaveDependencies(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
    ' The base dependencies are saved before the client's collections.
    Dim saveCount = MyBase.SaveDependencies(sqlConn, sqlTrans)
    If m_ContactCategories IsNot Nothing Then
      ' New category links are inserted before removed ones are deleted.
      ContactCategories.InsertBucket.ForEach(Sub(cc) SaveCreatedContactContactCategoryReference(cc, sqlConn, sqlTrans))
      CType(ContactCategories, BusinessEntityCollection(Of ContactCategory)).DeleteBucket.ForEach(Sub(cc) SaveDeletedContactContactCategoryReference(cc, sqlConn, sqlTrans))
    End If
    If m_ClientSubscriptions IsNot Nothing Then
      ' Subscriptions wrapped from a person's (New ClientSubscription(personSubscription)) get this client first.
      ClientSubscriptions.ForEach(Sub(cs) cs.AttachToClient(Me))
      ' Only collections that were loaded can hold changes, so only they are saved.
      saveCount = saveCount + OnSiteBusinessEntityBaseWithSavePattern.Save(ClientSubscriptions, sqlConn, sqlTrans)
    End If
    If m_PersonRelationships IsNot Nothing Then saveCount = saveCount + OnSiteBusinessEntityBaseWithSavePattern.Save(PersonRelationships, sqlConn, sqlTrans)
    If m_JobEnquiries IsNot Nothing Then saveCount = saveCount + OnSiteBusinessEntityBaseWithSavePattern.Save(JobEnquiries, sqlConn, sqlTrans)
    ' Total rows reported by the base and each collection save.
    Return saveCount
  End Function

#End Region

#Region "Utility Functions"

  ''' <summary>
  ''' Deletes clients with no jobs and their addresses, but only when at least one candidate address
  ''' is found first.
  ''' </summary>
  Public Shared Sub DeleteUnusedClientsFromDB(databaseConnection As SqlConnection)
    Dim sqlText As New StringBuilder(128)
    sqlText.AppendLine("SELECT a." & Address.AddressIDDescriptor.DatabaseColumnName)
    sqlText.AppendLine("FROM [Address] a")
    sqlText.AppendLine("LEFT OUTER JOIN Jobs j ON a.AddressID = j.AddressID")
    sqlText.AppendLine("LEFT OUTER JOIN ServiceProvider sp ON a.AddressID = sp.AddressID")
    ' The client join matches only clients with no jobs, so candidate addresses belong to job-less
    ' clients.
    sqlText.AppendLine("LEFT OUTER JOIN Client c ON a.AddressID = c.AddressID AND NOT EXISTS(SELECT NULL FROM JOBS WHERE Jobs.ClientID = c.ClientID)")
    ' Also excludes addresses used directly by a job or a service provider.
    sqlText.AppendLine("WHERE c.ClientID IS NOT NULL AND j.JobID IS NULL AND sp.ServiceProviderID IS NULL AND")
    sqlText.AppendLine("c.ClientID NOT IN (SELECT c2.ClientID FROM Client c2 INNER JOIN Jobs j2 ON j2.ClientID = c2.ClientID)")
    Dim candidateaddressIDs = New List(Of Guid)
    Using dbCommand = New SqlCommand(sqlText.ToString, databaseConnection)
      Dim reader = dbCommand.ExecuteReader
      ' Ordinal is found once and reused for every row.
      Dim addressIDOrdinal = reader.GetOrdinal(Address.AddressIDDescriptor)
      While reader.Read
        candidateaddressIDs.Add(reader.GetGuid(addressIDOrdinal))
      End While
      reader.Close()
      reader = Nothing
    End Using
    sqlText = New StringBuilder(128)
    ' Removes every client not referenced by any job, not only the clients found above.
    sqlText.AppendLine("DELETE FROM Client")
    sqlText.AppendLine("WHERE NOT EXISTS ( ")
    sqlText.AppendLine("SELECT 'x' ")
    sqlText.AppendLine("FROM Jobs ")
    sqlText.AppendLine("WHERE Jobs.ClientID = Client.ClientID)")
    ' With no candidate addresses, neither delete runs.
    If candidateaddressIDs.Any Then
      ' Both deletes share one transaction; disposing it before Commit rolls back.
      Using dbTransaction = databaseConnection.BeginTransaction
        Using dbCommand = New SqlCommand(sqlText.ToString, databaseConnection, dbTransaction)
          dbCommand.ExecuteNonQuery()
        End Using
        ' Now delete addresses
        sqlText = New StringBuilder(128)
        sqlText.AppendLine("DELETE FROM [Address]")
        sqlText.AppendLine("WHERE AddressID IN (")
        For Each result In candidateaddressIDs.Select(Function(ad, i) New With {
          Key .AddressToDelete = ad,
          Key .Index = i
          })
          ' Example: two IDs produce "'<id1>', '<id2>'" inside the IN list; Guid.ToString gives
          ' only GUID text.
          If result.Index > 0 Then sqlText.Append(", ")
          sqlText.Append("'" + result.AddressToDelete.ToString + "'")
        Next
        sqlText.Append(")")
        Using dbCommand = New SqlCommand(sqlText.ToString, databaseConnection, dbTransaction)
          dbCommand.ExecuteNonQuery()
        End Using
        ' Commits clients and addresses together.
        dbTransaction.Commit()
      End Using
    End If
  End Sub

  ''' <summary>
  ''' Finds all the duplicate Client items in the given data set (clients parameter) that match based on the Customer Name, Work Email or any of the numbers at the work address.
  ''' Item 1 of the tuple is the key client that was matched.  Item 2 of the tuple is the list of clients that match the nominated client.
  ''' </summary>
  ''' <param name="clients"></param>
  ''' <param name="sqlConn"></param>
  ''' <param name="sqlTrans"></param>
  ''' <param name="fieldsToCompare">Allows the consumer to choose which properties to compare.  If Nothing all possible will be compared.</param>
  ''' <returns></returns>
  Public Shared Function FindAllDuplicateClients(clients As List(Of Client), sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing, Optional fieldsToCompare As ClientDuplicatesFilterFields = Nothing) As List(Of Tuple(Of Client, List(Of Client)))
    ' Empty input is also rejected with ArgumentNullException.
    If clients.IsNullOrEmpty Then Throw New ArgumentNullException("clients", "The Client collection cannot be null or empty.")
    Dim Result = New List(Of Tuple(Of Client, List(Of Client)))
    ' ToDictionary throws if the list repeats a ClientID.
    Dim lookup = clients.ToDictionary(Function(c) c.ClientID)
    For Each c In clients
      ' Runs one database query per client.
      Dim candidateClientIDs As IEnumerable(Of Guid) = FindDuplicateClientIDs(c, sqlConn, sqlTrans, fieldsToCompare)
      If candidateClientIDs.IsNullOrEmpty Then Continue For
      ' Matches that are not in the given list are dropped. Example: for {A,B}, A matching B and X
      ' gives (A,[B]), and B gives (B,[A]), so each pair appears twice.
      Dim duplicateClients = candidateClientIDs.Select(Function(did) lookup.GetValueOrDefault(did)).Where(Function(dp) dp IsNot Nothing).ToList
      If duplicateClients.IsNullOrEmpty Then Continue For
      Result.Add(New Tuple(Of Client, List(Of Client))(c, duplicateClients))
    Next
    Return Result
  End Function

  Public Shared Function FindDuplicateClientsinList(clientsToSearch As IEnumerable(Of Client), peristedClientsToCompare As IEnumerable(Of Client), sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing, Optional fieldsToCompare As ClientDuplicatesFilterFields = Nothing) As List(Of Tuple(Of Client, List(Of Client)))
    ' Compared clients must already be saved, since matches come from the database.
    If peristedClientsToCompare.Any(Function(p) p.PersistenceState = IPersistenceState.PersistenceStateEnum.Add) Then Throw New ArgumentException("All Clients to Compare must be persisted to the database.", "persistedClientsToCompare")
    If clientsToSearch.IsNullOrEmpty Then Throw New ArgumentNullException("Clients", "The Clients collection cannot be null or empty.")
    Dim allClients = clientsToSearch.Concat(peristedClientsToCompare)
    ' Matches are kept only when they belong to the persisted list.
    Dim peristedClientsToCompareLookup = peristedClientsToCompare.ToDictionary(Function(p) p.ClientID)
    Dim allClientsLookup = allClients.ToDictionary(Function(p) p.ClientID)
    ' Searches each client, drops those with no database hits, then keeps only persisted matches,
    ' dropping clients left with none.
    Return clientsToSearch.Select(Function(p) Tuple.Create(p, FindDuplicateClientIDs(p, sqlConn, sqlTrans, fieldsToCompare))).Where(Function(t) t.Item2.Any).
      Select(Function(t) Tuple.Create(t.Item1, t.Item2.Select(Function(did) peristedClientsToCompareLookup.GetValueOrDefault(did)).Where(Function(dp) dp IsNot Nothing).ToList)).Where(Function(t) t.Item2.Any).ToList
  End Function

  Public Shared Function FindDuplicateClientIDs(keyClient As Client, sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing, Optional fieldsToCompare As ClientDuplicatesFilterFields = Nothing) As IEnumerable(Of Guid)
    ' A missing key client is rejected before any query.
    If keyClient Is Nothing Then Throw New ArgumentNullException("keyClient", "The key client cannot be nothing.")
    ' A default filter object decides which fields are compared when none is given.
    If fieldsToCompare Is Nothing Then fieldsToCompare = New ClientDuplicatesFilterFields()
    ' A field is compared only when enabled and the key client has a non-blank value.
    Dim compareWorkName = fieldsToCompare.OrganisationName AndAlso Not String.IsNullOrWhiteSpace(keyClient.OrganisationName)
    ' The trading-as name is compared with the organisation name, when the key client has one.
    Dim compareWorkTradingAsName = fieldsToCompare.OrganisationName AndAlso Not String.IsNullOrWhiteSpace(keyClient.OrganisationTradingAsName)
    ' Blank work fields never take part, so they cannot match other blank rows.
    Dim compareWorkEmail = fieldsToCompare.WorkEmail AndAlso Not String.IsNullOrWhiteSpace(keyClient.WorkEmail)
    Dim compareWorkMobile = fieldsToCompare.WorkMobile AndAlso Not String.IsNullOrWhiteSpace(keyClient.WorkMobile)
    Dim compareWorkPhone = fieldsToCompare.WorkPhone AndAlso Not String.IsNullOrWhiteSpace(keyClient.WorkPhone)
    Dim compareWorkDirect = fieldsToCompare.WorkDirect AndAlso Not String.IsNullOrWhiteSpace(keyClient.WorkDirect)
    Dim compareWorkFax = fieldsToCompare.WorkFax AndAlso Not String.IsNullOrWhiteSpace(keyClient.WorkFax)
    Dim conditions As New List(Of String)
    ' Conditions are joined with OR, so any single matching field marks a duplicate.
    If compareWorkName Then conditions.Add("c.<OrganisationName> = @<OrganisationName>")
    If compareWorkTradingAsName Then conditions.Add("c.<OrganisationTradingAsName> = @<OrganisationTradingAsName>")
    If compareWorkEmail Then conditions.Add("c.<WorkEmail> = @<WorkEmail>")
    ' Spaces are removed on both sides, so "0400 123 456" matches "0400123456"; other characters
    ' are compared as stored.
    If compareWorkMobile Then conditions.Add("REPLACE(c.<WorkMobile>,' ','') = REPLACE(@<WorkMobile>,' ','')")
    If compareWorkPhone Then conditions.Add("REPLACE(c.<WorkPhone>,' ','') = REPLACE(@<WorkPhone>,' ','')")
    If compareWorkDirect Then conditions.Add("REPLACE(c.<WorkDirect>,' ','') = REPLACE(@<WorkDirect>,' ','')")
    If compareWorkFax Then conditions.Add("REPLACE(c.<WorkFax>,' ','') = REPLACE(@<WorkFax>,' ','')")
    ' With no usable field, nothing is queried and an empty sequence is returned.
    If Not conditions.Any Then Return Enumerable.Empty(Of Guid)
    Dim sqlText As New StringBuilder(256)
    With sqlText
      ' Select statement
      .Append("SELECT c.<ClientID> ")
      ' From Clause
      .Append("FROM <ClientTable> c WITH (NOLOCK) ")
      ' Where clause
      .Append("WHERE " & String.Join(" OR ", conditions))
      ' Placeholders become real table and column names, so each condition reads like c.<column> =
      ' @<column>.
      .Replace("<ClientTable>", CLIENT_DATABASE_TABLE)
      .Replace("<ClientID>", ClientIDDescriptor.DatabaseColumnName)
      ' Work fields
      .Replace("<OrganisationName>", OrganisationNameDescriptor.DatabaseColumnName)
      .Replace("<OrganisationTradingAsName>", OrganisationTradingAsNameDescriptor.DatabaseColumnName)
      .Replace("<WorkEmail>", WorkEmailDescriptor.DatabaseColumnName)
      .Replace("<WorkMobile>", WorkMobileDescriptor.DatabaseColumnName)
      .Replace("<WorkPhone>", WorkPhoneDescriptor.DatabaseColumnName)
      .Replace("<WorkDirect>", WorkDirectDescriptor.DatabaseColumnName)
      .Replace("<WorkFax>", WorkFaxDescriptor.DatabaseColumnName)
    End With
    Dim candidateClientIDs As New List(Of Guid)
    Using sqlCmd As New SqlCommand(sqlText.ToString, sqlConn, sqlTrans)
      ' Uses the application's configured query timeout.
      sqlCmd.CommandTimeout = Connectivity.QueryTimeout
      ' Add parameters
      If compareWorkName Then sqlCmd.Parameters.AddDescriptor(OrganisationNameDescriptor).Value = keyClient.OrganisationName
      If compareWorkTradingAsName Then sqlCmd.Parameters.AddDescriptor(OrganisationTradingAsNameDescriptor).Value = keyClient.OrganisationTradingAsName
      If compareWorkEmail Then sqlCmd.Parameters.AddDescriptor(WorkEmailDescriptor).Value = keyClient.WorkEmail
      If compareWorkMobile Then sqlCmd.Parameters.AddDescriptor(WorkMobileDescriptor).Value = keyClient.WorkMobile
      If compareWorkPhone Then sqlCmd.Parameters.AddDescriptor(WorkPhoneDescriptor).Value = keyClient.WorkPhone
      If compareWorkDirect Then sqlCmd.Parameters.AddDescriptor(WorkDirectDescriptor).Value = keyClient.WorkDirect
      If compareWorkFax Then sqlCmd.Parameters.AddDescriptor(WorkFaxDescriptor).Value = keyClient.WorkFax
      Using reader = sqlCmd.ExecuteReader
        ' Reads IDs only when the query returned rows.
        If reader.HasRows Then
          Dim idOrdinal = reader.GetOrdinal(ClientIDDescriptor)
          While reader.Read
            candidateClientIDs.Add(reader.GetGuid(idOrdinal))
          End While
        End If
      End Using
    End Using
    ' The key client matches its own row, so its ID is removed from the results.
    candidateClientIDs.Remove(keyClient.ClientID)
    Return candidateClientIDs
  End Function

  Private Function IsUsed() As Boolean
    ' Opens its own connection for the check.
    Using sqlConn = Connectivity.GetSqlConnection()
      sqlConn.Open()
      ' True when any Jobs row in the dbo schema references this ClientID.
      Return DoesValueOccurInTable("Jobs", Job.ClientDescriptor.DatabaseColumnName, ClientID, sqlConn, Nothing, "dbo")
    End Using
  End Function

  ''' <summary>
  ''' Clears audit references to ContactWorkflow.WorkflowStatus
  ''' We do this because we are removing the associated property from our domain object but cannot leave the reference broken in the database
  ''' </summary>
  ''' <param name="workflowStatusIDToNull">The workflow status id to remove.</param>
  ''' <returns>The number of database rows affected.</returns>
  Public Shared Function RemoveAuditWorkflowStatusID(workflowStatusIDToNull As Guid, sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
    Dim sqlText As New StringBuilder(256)
    ' The parameter type and name come from the workflow status descriptor.
    Dim sqlTextParam As SqlParameter = CreateNewSqlParameter(Contact.LastStatusChangedWorkflowWorkflowStatusDescriptor, Nothing, Nothing)
    sqlTextParam.Value = workflowStatusIDToNull
    With sqlText
      ' After replacement the statement reads like "UPDATE [schema].[Client] SET [col] = NULL
      ' WHERE [col] = @param".
      .Append("UPDATE [<Schema>].[<TableName>] SET [<WorkflowStatusIDColumnName>] = NULL WHERE [<WorkflowStatusIDColumnName>] = <ParameterName>")
      .Replace("<ParameterName>", sqlTextParam.ParameterName)
      ' Schema comes from the current connection settings.
      .Replace("<Schema>", Connectivity.GetConnection.Schema)
      .Replace("<TableName>", CLIENT_DATABASE_TABLE)
      .Replace("<WorkflowStatusIDColumnName>", Contact.LastStatusChangedWorkflowWorkflowStatusDescriptor.DatabaseColumnName)
    End With
    Using sqlCmd As New SqlCommand(sqlText.GetSelf.ToString, sqlConn, sqlTrans)
      sqlCmd.Parameters.Add(sqlTextParam)
      ' Returns the number of client rows whose reference was cleared.
      Return sqlCmd.ExecuteNonQuery()
    End Using
  End Function

#End Region

End Class
