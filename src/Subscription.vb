' Models one contact's subscription to one emailing list, with a subscribed flag and an optional
' note, persisted through the save-pattern base class. The entity is keyed by the pair (emailing
' list ID, contact ID). Until the data key is initialised, both IDs are read from the linked
' contact and list objects; after that they are read from the key. Saving also saves the linked
' contact and list, writes both IDs as primary key columns and adds entries to the offline sync
' log for inserts, offline column updates and deletes. Loading fills the flag and note through
' their property setters.
Imports FenvoRix.Foundation

Public MustInherit Class Subscription(Of TContact As Contact)
  Inherits OnSiteBusinessEntityBaseWithSavePattern

#Region "Private Member Variables"

  Protected m_Contact As TContact
  Protected m_EmailingList As EmailingList
  ''' <summary>
  ''' Defaults to True, so a new subscription counts as subscribed until the flag is cleared.
  ''' </summary>
  Private m_IsSubscribed As Boolean = True
  Private m_Note As String

#End Region

#Region "Construction"

  Protected Sub New()

  End Sub

#End Region

#Region "Designer Names - must match Private Member Variable name above, excluding prefix"

  Public Shared Shadows ReadOnly EmailingListIDDescriptor As BusinessEntityPropertyDescriptor = _
    BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Subscription(Of TContact), System.Guid)(Function(cs) cs.EmailingListID)
  Public Shared ReadOnly IsSubscribedDescriptor As BusinessEntityPropertyDescriptor = _
      BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Subscription(Of TContact), Boolean)(Function(cs) cs.IsSubscribed)
  Public Shared ReadOnly NoteDescriptor As BusinessEntityPropertyDescriptor = _
      BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Subscription(Of TContact), String)(Function(cs) cs.Note)

#End Region

#Region "Exposed Properties"

  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
  Public Shadows ReadOnly Property EmailingListID As Guid
    Get
      ' Before the key exists, the ID comes from the linked list, so m_EmailingList must already
      ' be set or this throws a NullReferenceException.
      If Not IsDataKeyInitialised() Then Return m_EmailingList.EmailingListID
      ' Element1 holds the emailing list ID, matching the order GetNewDataKey builds.
      Return GetDataKey(Of Guid, Guid)().Element1.Value
    End Get
  End Property

  Public Overridable ReadOnly Property ContactID As Guid
    Get
      If Not IsDataKeyInitialised() Then Return m_Contact.PrimaryKey
      ' Element2 holds the contact ID, the second key element built in GetNewDataKey.
      Return GetDataKey(Of Guid, Guid)().Element2.Value
    End Get
  End Property

  Public ReadOnly Property Contact As TContact
    Get
      Return m_Contact
    End Get
  End Property

  Public ReadOnly Property EmailingList As EmailingList
    Get
      Return m_EmailingList
    End Get
  End Property

  <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
  Public Property IsSubscribed As Boolean
    Get
      Return m_IsSubscribed
    End Get
    Set(value As Boolean)
      ' The change event is raised only on a real change, so assigning the current value is
      ' silent.
      If Not Equals(value, m_IsSubscribed) Then
        m_IsSubscribed = value
        OnPropertyChanged(IsSubscribedDescriptor)
      End If
    End Set
  End Property

  <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=200, IsNullable:=True)>
  Public Property Note As String
    Get
      Return m_Note
    End Get
    Set(value As String)
      ' Non-empty values are trimmed; Nothing and empty are kept as they are. For example, "  hi "
      ' is stored as "hi", and "   " becomes "". The comparison below uses the trimmed value, so
      ' assigning " hi" when the note is already "hi" raises no change.
      If Not String.IsNullOrEmpty(value) Then value = value.Trim()
      If Not String.Equals(value, m_Note) Then
        m_Note = value
        ' Validation runs on the value already stored, so a failing value still replaces the old
        ' one.
        ValidateStringProperty(NoteDescriptor, m_Note)
        OnPropertyChanged(NoteDescriptor)
      End If
    End Set
  End Property

  ''' <summary>
  ''' Copies only the flag and the note; the contact, the list and the key stay with the
  ''' destination. The note passes through the setter, so it is trimmed and validated again.
  ''' </summary>
  Public Shared Sub Copy(sourceSubscription As Subscription(Of TContact), destinationSubscription As Subscription(Of TContact))
    destinationSubscription.IsSubscribed = sourceSubscription.IsSubscribed
    destinationSubscription.Note = sourceSubscription.Note
  End Sub

  Public Shadows Function GetSubscriptionDatabaseTableName() As String
    Return DatabaseTableName
  End Function

#End Region

#Region "Methods"

#Region "DataKey Methods"

  ''' <summary>
  ''' The element order (list, then contact) is the order that EmailingListID and ContactID read
  ''' back.
  ''' </summary>
  Protected Overrides Function GetNewDataKey() As DataKey
    Dim newDataKey = New DataKey(Of Guid, Guid)()

    newDataKey.Element1 = newDataKey.GetNewElement(Of Guid)(EmailingListIDDescriptor, Me.EmailingListID)
    newDataKey.Element2 = newDataKey.GetNewElement(Of Guid)(BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function() Me.ContactID), Me.ContactID)

    Return newDataKey
  End Function

#End Region

#Region "Load/Save Related Functionality"

  Private Sub AddPostSaveFunctionToColumn(sqlSaveBuilderColumn As SqlBuilder.SqlSaveBuilderColumn, propertyDescriptor As BusinessEntityPropertyDescriptor)
    ' Applies only to existing entities while offline. New entities are logged once as an Insert
    ' in GetSaveBuilder instead of once per column.
    If PersistenceState <> IPersistenceState.PersistenceStateEnum.[New] And Connectivity.IsOffline() Then
      sqlSaveBuilderColumn.AddPostSaveFunction(Function(sqlConn, sqlTrans) OfflineSyncLog.InsertSubscriptionReference(Of TContact)(Me, OfflineSyncLog.ActionEnum.Update, sqlConn, sqlTrans, propertyDescriptor))
    End If
  End Sub

  Protected Overloads Shared Function GetLoadBuilder(Of TSubscription As Subscription(Of TContact))() As SqlLoadBuilderWithContext(Of TSubscription)
    Dim sqlLoadBuilder As SqlLoadBuilderWithContext(Of TSubscription) = OnSiteBusinessEntityBaseWithSavePattern.GetLoadBuilder3G(Of TSubscription)

    ' Values are loaded through the setters, so the note is trimmed and validated on load and
    ' change notifications can fire.
    sqlLoadBuilder.AddColumn(IsSubscribedDescriptor, Sub(s As TSubscription, valueFromDatabase As Boolean) s.IsSubscribed = valueFromDatabase)
    sqlLoadBuilder.AddColumn(NoteDescriptor, Sub(s As TSubscription, valueFromDatabase As String) s.Note = valueFromDatabase)

    Return sqlLoadBuilder.GetSelf
  End Function

  Protected Overrides Function GetSaveBuilder() As SqlBuilder
    Dim saveBuilder As SqlBuilder = MyBase.GetSaveBuilder()

    ' Both IDs are flagged as primary key columns, so the saved row is identified by the
    ' contact–list pair.
    saveBuilder.AddColumn(BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function() Me.ContactID), Me.ContactID).IsPrimaryKeyColumn = True
    saveBuilder.AddColumn(Subscription(Of TContact).EmailingListIDDescriptor, Me.EmailingListID).IsPrimaryKeyColumn = True

    AddPostSaveFunctionToColumn(saveBuilder.AddColumn(IsSubscribedDescriptor, IsSubscribed), IsSubscribedDescriptor)
    AddPostSaveFunctionToColumn(saveBuilder.AddColumn(NoteDescriptor, Note), NoteDescriptor)

    ' A new entity gets one Insert log entry for the whole row, not per-column Update entries.
    If PersistenceState = IPersistenceState.PersistenceStateEnum.[New] Then
      saveBuilder.AddPostSaveFunction(Function(sqlConn, sqlTrans) OfflineSyncLog.InsertSubscriptionReference(Of TContact)(Me, OfflineSyncLog.ActionEnum.Insert, sqlConn, sqlTrans))
    End If

    Return saveBuilder.GetSelf
  End Function

  Protected Overrides Function SaveAntecedences(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
    Dim saveCount As Integer = MyBase.SaveAntecedences(sqlConn, sqlTrans)

    ' The contact and the list are saved on the same connection and transaction, but their save
    ' counts are not added to saveCount.
    Me.Contact.SaveEntity(sqlConn, sqlTrans)
    Me.EmailingList.SaveEntity(sqlConn, sqlTrans)

    Return saveCount
  End Function

  Protected Overrides Function SaveDeleted(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
    ' The returned count is the base delete count plus the value returned by the Delete sync log
    ' entry.
    Return MyBase.SaveDeleted(sqlConn, sqlTrans) + _
          OfflineSyncLog.InsertSubscriptionReference(Of TContact)(Me, OfflineSyncLog.ActionEnum.Delete, sqlConn, sqlTrans)
  End Function

#End Region

#Region "Validation"

  Public Overrides Sub Validate()
    MyBase.Validate()

    ' Repeats the note check during whole-entity validation, on top of the check the setter runs.
    ValidateStringProperty(NoteDescriptor, Note)
  End Sub

#End Region

#Region "IsPropertyUsedInClass"
  Protected Overloads Shared Function IsPropertyUsedInClass(propertyDescriptor As BusinessEntityPropertyDescriptor, intent As IsPropertyUsedIntentEnum) As Boolean
    ' CreatedBy and CreatedOn are reported as used for every intent; all other descriptors are
    ' decided by the base class.
    If propertyDescriptor Is CreatedByDescriptor Then
      Return True
    ElseIf propertyDescriptor Is CreatedOnDescriptor Then
      Return True
    Else
      Return OnSiteBusinessEntityBaseWithSavePattern.IsPropertyUsedInClass(propertyDescriptor, intent)
    End If
  End Function

#End Region

#End Region

End Class
