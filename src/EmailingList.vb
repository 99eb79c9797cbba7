' Represents an emailing list with an ID, description, active flag and display sequence, plus
' person and client subscriptions that are loaded lazily. Property setters raise change
' notifications through shared descriptors. GetSaveBuilder maps those descriptors to columns of
' the EmailingList table, and Load builds entities from rows before renumbering their sequences.
' The subscription collections are read from the database on first access, and only for entities
' that are neither new nor loading. The load, save, cancel and delete overrides pass through to a
' collection only once it exists, and the permission rules reject a subscription whose contact is
' missing or already subscribed.
Option Explicit On
Option Strict On

Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Threading
Imports FenvoRix.Foundation

Public Class EmailingList
  Inherits OnSiteBusinessEntityBaseWithSavePattern

#Region "Entity Code"


#Region "Constructors and Factory Methods"

  ''' <summary>
  ''' Private, so instances come only from CreateNewEmailingList or the factory lambda registered in
  ''' Load.
  ''' </summary>
  Private Sub New()
  End Sub


#End Region

#Region "Data Key Functionality"

  Protected Overrides Function GetNewDataKey() As DataKey

    Dim newDataKey As New DataKey(Of Guid)
    ' The key has one element, the list's Guid. Reading EmailingListID here fixes that Guid if it
    ' was not yet resolved.
    newDataKey.Element1 = newDataKey.GetNewElement(EmailingListIDDescriptor, Me.EmailingListID)

    Return newDataKey

  End Function

#End Region

#Region "Properties"

  Private m_EmailingListID As Guid?
  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
  Public ReadOnly Property EmailingListID As Guid
    Get
      ' Resolved once and then cached. A loaded entity takes the Guid from its data key, and a new
      ' entity gets a fresh Guid, so later reads, the data key and the save builder all see the
      ' same value.
      If Not m_EmailingListID.HasValue Then m_EmailingListID = If(IsDataKeyInitialised(), GetDataKey(Of Guid)().Element1.Value, Guid.NewGuid())
      Return m_EmailingListID.Value
    End Get
  End Property
  Public Shared ReadOnly EmailingListIDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of EmailingList, Guid)(Function(el) el.EmailingListID)

  Private m_Description As String
  <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=200, IsNullable:=False)>
  Public Property Description As String
    Get
      Return m_Description
    End Get
    Set(value As String)
      ' Trimming happens before the comparison, so setting "  News " when "News" is stored changes
      ' nothing and raises no event. Null and empty values are stored as given.
      If Not String.IsNullOrEmpty(value) Then value = value.Trim()
      If Not String.Equals(value, Me.m_Description) Then
        Me.m_Description = value
        ' Validation runs on the stored value against the descriptor, which declares NVarChar(200)
        ' and not nullable.
        ValidateStringProperty(DescriptionDescriptor, m_Description)
        OnPropertyChanged(DescriptionDescriptor)
      End If
    End Set
  End Property
  Public Shared ReadOnly DescriptionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of EmailingList, String)(Function(el) el.Description)

  ''' <summary>
  ''' New lists start active.
  ''' </summary>
  Private m_IsActive As Boolean = True
  <BusinessEntityPropertyDescriptor(SqlDbType.Bit, IsNullable:=False)> _
  Public Property IsActive As Boolean
    Get
      Return Me.m_IsActive
    End Get
    Set(value As Boolean)
      If Not Object.Equals(value, Me.m_IsActive) Then
        Me.m_IsActive = value
        Me.OnPropertyChanged(IsActiveDescriptor)
      End If
    End Set
  End Property
  Public Shared ReadOnly IsActiveDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of EmailingList, Boolean)(Function(el) el.IsActive)

  ''' <summary>
  ''' Integer.MinValue marks a sequence that was never assigned. The collection's MoveUp and
  ''' MoveDown test for it and replace it with the current maximum plus one.
  ''' </summary>
  Private m_Sequence As Integer = Integer.MinValue
  <BusinessEntityPropertyDescriptor(SqlDbType.Int)> _
  Public Property Sequence As Integer
    Get
      Return Me.m_Sequence
    End Get
    Set(value As Integer)
      If Not Object.Equals(value, Me.m_Sequence) Then
        Me.m_Sequence = value
        Me.OnPropertyChanged(SequenceDescriptor)
      End If
    End Set
  End Property
  Public Shared ReadOnly SequenceDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of EmailingList, Integer)(Function(el) el.Sequence)

#End Region

#Region "Relations"

  <BusinessEntityPropertyDescriptor()> _
  <PropertyPermissionToken(PermissionCodeEnum.AmmendEmailingListPropertyPersonSubscriptions)>
  <PropertyPermissionToken(PermissionCodeEnum.ViewEmailingListPropertyPersonSubscriptions)>
  Public ReadOnly Property PersonSubscriptions As BusinessEntityCollection(Of PersonSubscription)
    Get
      If Me.m_PersonSubscriptions Is Nothing Then
        Dim t As New BusinessEntityCollection(Of PersonSubscription)()
        ' New entities and entities still loading get an empty collection without a database round
        ' trip. Otherwise the subscriptions are fetched on a connection of their own.
        If Me.IsLoading = False And Me.PersistenceState <> IPersistenceState.PersistenceStateEnum.[New] Then
          Using sqlConn As SqlConnection = Connectivity.GetSqlConnection()
            sqlConn.Open()
            t.AddRangeFromDatabase(PersonSubscription.Load(Me, sqlConn))
          End Using
        End If
        ' The collection is published only if the field is still Nothing. If two callers race,
        ' both return whichever collection was stored first, and the other one is discarded.
        Interlocked.CompareExchange(Me.m_PersonSubscriptions, t, Nothing)
      End If
      Return Me.m_PersonSubscriptions
    End Get
  End Property
  Public Shared ReadOnly PersonSubscriptionsDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of EmailingList, BusinessEntityCollection(Of PersonSubscription))(Function(el) el.PersonSubscriptions)
  Private m_PersonSubscriptions As BusinessEntityCollection(Of PersonSubscription)

  <BusinessEntityPropertyDescriptor()> _
  Public ReadOnly Property ClientSubscriptions As BusinessEntityCollection(Of ClientSubscription)
    Get
      If Me.m_ClientSubscriptions Is Nothing Then
        Dim t As New BusinessEntityCollection(Of ClientSubscription)()
        ' Same lazy rule as PersonSubscriptions: no database read while loading or while the
        ' entity is new.
        If Me.IsLoading = False And Me.PersistenceState <> IPersistenceState.PersistenceStateEnum.[New] Then
          Using sqlConn As SqlConnection = Connectivity.GetSqlConnection()
            sqlConn.Open()
            t.AddRangeFromDatabase(ClientSubscription.Load(Me, sqlConn))
          End Using
        End If
        Interlocked.CompareExchange(Me.m_ClientSubscriptions, t, Nothing)
      End If
      Return Me.m_ClientSubscriptions
    End Get
  End Property
  Public Shared ReadOnly ClientSubscriptionsDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of EmailingList, BusinessEntityCollection(Of ClientSubscription))(Function(el) el.ClientSubscriptions)
  Private m_ClientSubscriptions As BusinessEntityCollection(Of ClientSubscription)

#End Region

#Region "Public methods"

  Public Shared Function CreateNewEmailingList(Optional description As String = Nothing) As EmailingList
    ' Sets the backing field directly, so the description is not trimmed, validated or announced
    ' as a change.
    Return New EmailingList() With {.m_Description = description}
  End Function

#End Region

#Region "Overrides"

  Protected Overrides Sub EndLoadEntityInternal()
    ' Does nothing unless a load or reload is in progress.
    If Not Me.IsLoading And Not Me.IsReloading Then Exit Sub
    MyBase.EndLoadEntityInternal()
    ' Tests the backing fields instead of the properties, so finishing a load does not trigger a
    ' lazy database read of collections nobody asked for.
    If m_ClientSubscriptions IsNot Nothing Then Me.ClientSubscriptions.EndLoadEntities()
    If m_PersonSubscriptions IsNot Nothing Then Me.PersonSubscriptions.EndLoadEntities()
  End Sub

  Protected Overrides Sub EndSaveEntityInternal()
    ' Does nothing outside a save. Only collections that were materialised are told that the save
    ' finished.
    If Not Me.IsSaving Then Exit Sub
    MyBase.EndSaveEntityInternal()
    If m_ClientSubscriptions IsNot Nothing Then Me.ClientSubscriptions.EndSaveEntities()
    If m_PersonSubscriptions IsNot Nothing Then Me.PersonSubscriptions.EndSaveEntities()
  End Sub

  Protected Overrides Sub CancelSaveEntityInternal()
    ' Mirrors EndSaveEntityInternal, cancelling the save on any collection that was created.
    If Not Me.IsSaving Then Exit Sub
    MyBase.CancelSaveEntityInternal()
    If m_ClientSubscriptions IsNot Nothing Then Me.ClientSubscriptions.CancelSaveEntities()
    If m_PersonSubscriptions IsNot Nothing Then Me.PersonSubscriptions.CancelSaveEntities()
  End Sub

#End Region

#Region "Database Load Save and Delete"


  Public Const EMAILING_LIST_DATABASE_TABLE As String = "EmailingList"

  Protected Overrides ReadOnly Property DatabaseTableName As String
    Get
      Return EMAILING_LIST_DATABASE_TABLE
    End Get
  End Property

  Protected Overrides Function GetSaveBuilder() As SqlBuilder
    Dim sb As SqlBuilder = MyBase.GetSaveBuilder()

    ' The ID is the only column flagged as primary key; the other three columns are written as
    ' plain values.
    sb.AddColumn(EmailingListIDDescriptor, Me.EmailingListID).IsPrimaryKeyColumn = True
    sb.AddColumn(DescriptionDescriptor, Me.Description)
    sb.AddColumn(IsActiveDescriptor, Me.IsActive)
    sb.AddColumn(SequenceDescriptor, Me.Sequence)

    Return sb.GetSelf()
  End Function

  Public Function IsUsed() As Boolean
    ' Checks the in-memory collection first, which may lazily load it, and then asks the database
    ' directly.
    If Me.PersonSubscriptions.Any Then Return True

    ' The descriptor's column name serves as both the column and the parameter name. A column
    ' named X gives "SELECT COUNT(*) FROM PersonSubscription WHERE X = @X".
    Dim sql As String = String.Format("SELECT COUNT(*) FROM {0} WHERE {1} = @{1}", "PersonSubscription", Subscription(Of Person).EmailingListIDDescriptor.DatabaseColumnName)

    Using sqlConn = Connectivity.GetSqlConnection
      sqlConn.Open()
      Using sqlComm = sqlConn.CreateCommand
        sqlComm.CommandText = sql
        sqlComm.Parameters.Add(String.Concat("@", Subscription(Of Person) _
                                                       .EmailingListIDDescriptor.DatabaseColumnName),
                               SqlDbType.UniqueIdentifier).Value = Me.EmailingListID
        ' COUNT(*) always returns one row, so ExecuteScalar yields a number here and never
        ' Nothing.
        Return CInt(sqlComm.ExecuteScalar()) > 0
      End Using
    End Using
  End Function

  Public Shared Shadows Function Load(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As EmailingListCollection

    Dim sbl As SqlLoadBuilderWithContext(Of EmailingList) = GetLoadBuilder3G(Of EmailingList)()

    sbl.DatabaseTable = EMAILING_LIST_DATABASE_TABLE

    ' Rows are materialised through the private constructor; the loaded key is filled in below.
    Dim dataKeyElementBuilder As LoadBuilderEntityFactory(Of DataKey(Of Guid), EmailingList) _
    = sbl.GetAndSetEntityFactory(Of Guid)(Function() New EmailingList, False)

    ' The ID column lands in Element1 of the loaded key. The EmailingListID getter reads it back
    ' from there.
    dataKeyElementBuilder.
      AddDataKeyElement(Of Guid) _
      (EmailingListIDDescriptor, Sub(loadedKey, valueFromDatabase) loadedKey.Element1 = valueFromDatabase)

    ' Loading goes through the public setters, so descriptions from the database are trimmed as
    ' well.
    sbl.AddColumn(Of String, EmailingList)(DescriptionDescriptor, Sub(el, valueFromDatabase) el.Description = valueFromDatabase)
    sbl.AddColumn(Of Boolean, EmailingList)(IsActiveDescriptor, Sub(el, valueFromDatabase) el.IsActive = valueFromDatabase)
    sbl.AddColumn(Of Integer, EmailingList)(SequenceDescriptor, Sub(el, valueFromDatabase) el.Sequence = valueFromDatabase)

    Dim emailingLists As New EmailingListCollection()
    emailingLists.AddRangeFromDatabase(sbl.Load(sqlConn, sqlTrans))
    ' Renumbers the lists 1..n in order of their stored sequence. Stored values 5, MinValue and 12
    ' become 2, 1 and 3.
    emailingLists.Resequence()

    Return emailingLists
  End Function

  Protected Overrides Function SaveDeleted(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
    Dim ret As Integer = 0

    ''need to delete the clientsubscriptions
    Me.ClientSubscriptions.RemoveAll()
    ret += Save(Me.ClientSubscriptions, sqlConn, sqlTrans)

    ''need to delete the person subscriptions
    Me.PersonSubscriptions.RemoveAll()
    ' Both child sets are saved before the base delete, so subscription rows are gone before the
    ' list row itself is removed. The return value sums all affected counts.
    ret += Save(Me.PersonSubscriptions, sqlConn, sqlTrans)

    ''now delete ourselves.
    ret += MyBase.SaveDeleted(sqlConn, sqlTrans)

    Return ret
  End Function

#End Region

#Region "Save"

  Protected Overrides Function SaveDependencies(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
    Dim ret As Integer = MyBase.SaveDependencies(sqlConn, sqlTrans)

    ' Only collections that were actually accessed are saved. Untouched subscriptions are never
    ' loaded just to be saved.
    If Me.m_ClientSubscriptions IsNot Nothing Then Save(Me.ClientSubscriptions, sqlConn, sqlTrans)
    If Me.m_PersonSubscriptions IsNot Nothing Then Save(Me.PersonSubscriptions, sqlConn, sqlTrans)

    Return ret
  End Function

#End Region

#Region "Permissions"

  ''' <summary>
  ''' Override this to check on a property by property basis whether this entity
  ''' is relevent to the permission request. If it is set the property will raise
  ''' a permission denied event and cause a failure.
  ''' </summary>
  ''' <param name="permissionAssister"></param>
  ''' <returns></returns>
  Protected Overrides Function IsPermissionRelevant(permissionAssister As PermissionAssister) As Boolean

    'Exit if the base find there's not permission
    If Not MyBase.IsPermissionRelevant(permissionAssister) Then Return False

    ' Not relevant when the salesperson rules say neither the view nor the amend permission for
    ' person subscriptions applies.
    If Not Contact.AreSalespersonPermissionsRelevent(permissionAssister,
                                                     PermissionCodeEnum.ViewEmailingListPropertyPersonSubscriptions,
                                                     PermissionCodeEnum.AmmendEmailingListPropertyPersonSubscriptions) _
    Then Return False

    Return True
  End Function

  ''' <summary>
  ''' Override this to check whether this property change is rule compliant
  ''' The form is to return FALSE if the change is NOT compliant in which case
  ''' the property change will not be saved and the validation code will be altered 
  ''' to reflec the nature of the rule break
  ''' </summary>
  ''' <param name="permissionAssister"></param>
  ''' <returns></returns>
  Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean

    'Exit if the base has a problem
    If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then Return False

    ' Only amend requests are checked here; view requests always pass this override.
    If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Ammend) Then

      ' Amend requests are expected to carry a PropertyPermissionAssister; CType throws if one
      ' does not.
      Dim propertyAssister As PropertyPermissionAssister = CType(permissionAssister, PropertyPermissionAssister)

      ' Looked up by property name. An unknown name gives Nothing, matches neither branch below
      ' and ends in True.
      Dim propertyDescriptor As BusinessEntityPropertyDescriptor =
        BusinessEntityPropertyDescriptor.GetPropertyDescriptors(Me.GetType()).
        GetValueOrDefault(permissionAssister.Name)

      ''''Case Is permission is to ammend personsubscription
      ''' 
      ''' if the value is a person, check the one at a time permission
      ''' if the value is a personsubscription, look at its partner's permission
      If propertyDescriptor Is EmailingList.PersonSubscriptionsDescriptor Then

        ' The value may be a Person being added directly, or a PersonSubscription whose Contact is
        ' used instead.
        Dim ContactBeingAdded As Person = TryCast(propertyAssister.Value, Person)

        If ContactBeingAdded Is Nothing Then
          'deal with the current version of the call.
          Dim CurrentPersonSubscriptionValue As PersonSubscription = TryCast(propertyAssister.Value, PersonSubscription)
          ContactBeingAdded = If(CurrentPersonSubscriptionValue IsNot Nothing, CurrentPersonSubscriptionValue.Contact, Nothing)
        End If

        '' This is the one that we will usually do.
        If propertyAssister.IsValueSet And (ContactBeingAdded Is Nothing _
                          OrElse (Me.PersonSubscriptions.Any(Function(ps) Object.Equals(ps.ContactID, ContactBeingAdded.PersonID)))) Then
          ' Rejects a set value when no person could be resolved, or when a subscription already
          ' has that PersonID as its ContactID. This stops the same person being subscribed twice.
          Return False
        End If

      End If

      ''''Case Is permission is to ammend clientsubscription
      ''' 
      ''' if the value is a Client, check the one at a time permission
      ''' if the value is a clientsubscription, look at its partner's permission

      If propertyDescriptor Is EmailingList.ClientSubscriptionsDescriptor Then

        ' Same rules as the person branch, resolved from a Client or from a ClientSubscription's
        ' Contact.
        Dim ContactBeingAdded As Client = TryCast(propertyAssister.Value, Client)

        If ContactBeingAdded Is Nothing Then
          'deal with the current version of the call.
          Dim CurrentClientSubscriptionValue As ClientSubscription = TryCast(propertyAssister.Value, ClientSubscription)
          ContactBeingAdded = If(CurrentClientSubscriptionValue IsNot Nothing, CurrentClientSubscriptionValue.Contact, Nothing)
        End If

        '' This is the one that we will usually do.
        If propertyAssister.IsValueSet And (ContactBeingAdded Is Nothing _
                          OrElse (Me.ClientSubscriptions.Any(Function(cs) Object.Equals(cs.ContactID, ContactBeingAdded.ClientID)))) Then
          ' Rejects a missing client, or a ClientID already present among the client
          ' subscriptions.
          Return False
        End If

      End If

    End If

    Return True
  End Function

  ''' <summary>
  ''' Re-checks the description, covering values set through CreateNewEmailingList, which skip the
  ''' setter's validation.
  ''' </summary>
  Public Overrides Sub Validate()
    MyBase.Validate()
    ValidateStringProperty(DescriptionDescriptor, Me.Description)
  End Sub
#End Region

  ''' <summary>
  ''' CreatedBy and CreatedOn always count as used for this class, whatever the intent. Every other
  ''' descriptor defers to the base rule.
  ''' </summary>
  Protected Shared Shadows Function IsPropertyUsedInClass(propertyDescriptor As BusinessEntityPropertyDescriptor,
                                                          intent As BusinessEntityBase.IsPropertyUsedIntentEnum) As Boolean
    'EmailingList is used as both a company and person design, thus overruling the  base class
    'that prevents person entities created or saved by for instance

    If propertyDescriptor Is CreatedByDescriptor Then
      Return True
    ElseIf propertyDescriptor Is CreatedOnDescriptor Then
      Return True
    Else
      Return OnSiteBusinessEntityBaseWithSavePattern.IsPropertyUsedInClass(propertyDescriptor, intent)
    End If
  End Function

#End Region

End Class
