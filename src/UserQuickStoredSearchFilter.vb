' Represents one row of the UserQuickStoredSearchFilter table, which links a user to a stored
' search filter under a composite key of the two Guids. Entities are built either through the
' public constructor from a user and a filter, or by the load builder, which fills the data key
' and resolves the user and filter from dictionaries passed to it. The user and the filter are
' resolved lazily through LateLoadHelper; the filter is held only through a weak reference, so the
' garbage collector can drop it and its Target then reads Nothing. Saving writes both key columns
' and logs inserts to OfflineSyncLog, and deleting logs before the base delete runs. The load
' options class narrows loads by user IDs and by stored filter identifiers on a joined
' StoredSearchFilter table.
Imports FenvoRix.Foundation
Imports System.ServiceModel
Imports System.Text
Imports FenvoRix.Foundation.BusinessEntityLoadOptions
Imports System.Data.SqlClient


Partial Public Class UserQuickStoredSearchFilter
  Inherits OnSiteBusinessEntityBaseWithSavePattern

  'unique identifier
  Private m_UserID As Guid?
  ''' <summary>
  ''' Held as a strong reference, unlike the filter, so once set the user stays reachable for as
  ''' long as this entity does.
  ''' </summary>
  Private m_User As User
  ''' <summary>
  ''' Cached separately from the weak reference so the key value survives even after the referenced
  ''' filter object has been collected.
  ''' </summary>
  Private m_StoredSearchFilterID As Guid?

  'tyhis weak reference pattern is used to keep from having circular object references (and therefore, memory leaks)
  Private m_StoredSearchFilterInternal As New WeakReference(Nothing)

  ''' <summary>
  ''' Shared by DatabaseTableName, the load builder and the load options' primary table, so all
  ''' three always address the same table.
  ''' </summary>
  Public Const USER_QUICK_STORED_SEARCH_FILTER_DATABASE_TABLE As String = "UserQuickStoredSearchFilter"

  'properties
  Public Shared ReadOnly UserIDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of UserQuickStoredSearchFilter, Guid)(Function(csfc) csfc.UserID)
  ''' <summary>
  ''' Together with UserIDDescriptor this names the two key columns; the user is always Element1 and
  ''' the filter Element2 of the data key.
  ''' </summary>
  Public Shared ReadOnly StoredSearchFilterIDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of UserQuickStoredSearchFilter, Guid)(Function(csfc) csfc.StoredSearchFilterID)

#Region " Constructors "

  ''' <summary>
  ''' Only the filter ID is copied up front; the user ID is worked out later by the UserID getter. A
  ''' Nothing storedSearchFilter fails at the next line when its ID is read.
  ''' </summary>
  Public Sub New(user As User, storedSearchFilter As StoredSearchFilter)
    m_User = user
    Me.StoredSearchFilterInternal = storedSearchFilter
    m_StoredSearchFilterID = storedSearchFilter.StoredSearchFilterID
  End Sub

  ''' <summary>
  ''' Used by the load builder's entity factory, which then fills the key and references from the
  ''' loaded columns.
  ''' </summary>
  Private Sub New()
    'hide constructor
  End Sub

#End Region

#Region " Datakey methods "

  ''' <summary>
  ''' The element order must match the getters and the load builder's AddDataKeyElement calls, or
  ''' the user and filter IDs would be swapped.
  ''' </summary>
  Protected Overrides Function GetNewDataKey() As DataKey

    Dim dk As New DataKey(Of Guid, Guid)

    dk.Element1 = dk.GetNewElement(Of Guid)(UserQuickStoredSearchFilter.UserIDDescriptor, Me.UserID)
    dk.Element2 = dk.GetNewElement(Of Guid)(UserQuickStoredSearchFilter.StoredSearchFilterIDDescriptor, Me.StoredSearchFilterID)

    Return dk

  End Function

#End Region

#Region " Public Properties "

  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
  Public ReadOnly Property UserID As Guid
    Get

      ' Resolved once and cached: a loaded entity takes Element1 of its data key, while a new one
      ' falls back to its User's ID.
      If Not m_UserID.HasValue Then
        m_UserID = If(IsDataKeyInitialised(), GetDataKey(Of Guid, Guid).Element1.Value, Me.User.UserID)
      End If

      Return m_UserID.Value

    End Get
  End Property

  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
  Public ReadOnly Property StoredSearchFilterID As Guid
    Get

      ' Same caching as UserID, using Element2 of the key or the referenced filter's ID.
      If Not m_StoredSearchFilterID.HasValue Then
        m_StoredSearchFilterID = If(IsDataKeyInitialised(), GetDataKey(Of Guid, Guid).Element2.Value, Me.StoredSearchFilter.StoredSearchFilterID)
      End If

      Return m_StoredSearchFilterID.Value

    End Get
  End Property


  Public ReadOnly Property User As User
    Get
      ' The loader lambda searches the in-memory User.AllUsers for a matching UserID, so no
      ' connection or transaction is passed.
      EnsureUserIsLateLoaded()
      Return m_User
    End Get
  End Property

  Public ReadOnly Property StoredSearchFilter As StoredSearchFilter
    Get
      Return EnsureStoredSearchFilterIsLateLoaded()
    End Get
  End Property

  ''' <summary>
  ''' Assigning through this setter does not keep the filter alive; something else must hold a
  ''' strong reference to it.
  ''' </summary>
  Private Property StoredSearchFilterInternal As StoredSearchFilter
    Get
      Return m_StoredSearchFilterInternal.Target
    End Get
    Set(value As StoredSearchFilter)
      m_StoredSearchFilterInternal.Target = value
    End Set
  End Property

#End Region

#Region " Database Table Name "

  Protected Overrides ReadOnly Property DatabaseTableName As String
    Get
      Return USER_QUICK_STORED_SEARCH_FILTER_DATABASE_TABLE
    End Get
  End Property

#End Region

#Region " Pointers"

  Public Sub EnsureUserIsLateLoaded()

    LateLoadHelper.EnsureObjectIsLateLoaded(Me,
                  Function(sqlCon, sqlTran, token) User.AllUsers.FirstOrDefault(Function(u) u.UserID = Me.UserID),
                  m_User,
                  UserIDDescriptor,
                  Connectivity.GetConnection,
                  Nothing,
                  Nothing,
                  Nothing,
                  Nothing)
  End Sub

  ''' <summary>
  ''' The loader first asks for the filter owned by this entity's user, then retries with owner type
  ''' None; both use the same filter ID in the load options.
  ''' </summary>
  Public Function EnsureStoredSearchFilterIsLateLoaded(Optional sqlConn As SqlConnection = Nothing, Optional sqlTrans As SqlTransaction = Nothing) As StoredSearchFilter

    LateLoadHelper.EnsureObjectIsLateLoaded(Me,
                             Function(sqlCon, sqlTran, token)

                               Dim loadOptions As New StoredSearchFilterLoadOptions With {
                                 .StoredFilterID = Me.StoredSearchFilterID
                               }

                               'load filter for user if exists
                               Dim loadedFilter As StoredSearchFilter = StoredSearchFilter.Load({Me.User}, StoredSearchFilter.FilterOwnerTypeEnum.User, loadOptions, sqlCon, sqlTran).FirstOrDefault()

                               If loadedFilter Is Nothing Then
                                 'or load public filter
                                 loadedFilter = StoredSearchFilter.Load({Me.User}, StoredSearchFilter.FilterOwnerTypeEnum.None, loadOptions, sqlCon, sqlTran).FirstOrDefault()
                               End If

                               Return loadedFilter

                             End Function,
                             Me.StoredSearchFilterInternal,
                             Me.StoredSearchFilterIDDescriptor,
                             Connectivity.GetConnection,
                             sqlConn,
                             sqlTrans,
                             Nothing,
                             Nothing)

    ' Reads the weak reference again, so the result is Nothing when neither load finds the filter.
    Return Me.StoredSearchFilterInternal

  End Function

  ''' <summary>
  ''' Bulk-loads user-owned filters once and seeds each link's weak reference, so the later per-link
  ''' ensure calls mostly find a filter already present. For example, if the user has three links
  ''' and the bulk load returns two of their filters, the third goes through the per-link
  ''' user-then-None fallback and is left out of the result only if that also finds nothing.
  ''' </summary>
  Public Shared Function GetUsersStoredSearchFilters(userToLoad As User, sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As List(Of StoredSearchFilter)

    'load users filters
    Dim loadOptions As New StoredSearchFilterLoadOptions()

    loadOptions.UserQuickStoredSearchFilterLoadOptions.Users.Add(userToLoad)

    Dim usersFilters As List(Of StoredSearchFilter) = StoredSearchFilter.Load(User.AllUsers,
                                                                              StoredSearchFilter.FilterOwnerTypeEnum.User,
                                                                              loadOptions,
                                                                              sqlConn,
                                                                              sqlTrans)

    userToLoad.EnsureQuickStoredSearchFiltersAreLateLoaded(sqlConn, sqlTrans)

    ' ToDictionary throws if two of the user's links carry the same filter ID.
    Dim userFiltersDic = userToLoad.QuickStoredSearchFilters.ToDictionary(Function(x) x.StoredSearchFilterID)

    usersFilters.ForEach(Sub(li)

                           Dim userFilter As UserQuickStoredSearchFilter = Nothing
                           If userFiltersDic.TryGetValue(li.StoredSearchFilterID, userFilter) Then
                             userFilter.StoredSearchFilterInternal = li
                           End If

                         End Sub)

    ' Links whose filter could not be resolved are removed by the Where, so the list can be
    ' shorter than QuickStoredSearchFilters.
    Return userToLoad.QuickStoredSearchFilters.Select(Function(x) x.EnsureStoredSearchFilterIsLateLoaded(sqlConn, sqlTrans)).Where(Function(x) x IsNot Nothing).ToList()

  End Function

#End Region

#Region " Save builder "

  ''' <summary>
  ''' Both ID columns are marked as primary key columns; only the Insert state adds the offline sync
  ''' log entry after the row is saved.
  ''' </summary>
  Protected Overrides Function GetSaveBuilder() As SqlBuilder

    Dim sqlBuilder As SqlBuilder = MyBase.GetSaveBuilder()

    sqlBuilder.AddColumn(UserQuickStoredSearchFilter.UserIDDescriptor, Me.UserID).IsPrimaryKeyColumn = True
    sqlBuilder.AddColumn(UserQuickStoredSearchFilter.StoredSearchFilterIDDescriptor, Me.StoredSearchFilterID).IsPrimaryKeyColumn = True

    If Me.PersistenceState = Foundation.IPersistenceState.PersistenceStateEnum.Insert Then
      sqlBuilder.AddPostSaveFunction(Function(sqlCon, sqlTran) OfflineSyncLog.InsertQuickSearch(Me, OfflineSyncLog.ActionEnum.Insert, sqlCon, sqlTran))
    End If

    Return sqlBuilder.GetSelf

  End Function

#End Region

#Region " Load Builder "

  ''' <summary>
  ''' Shadows the base builder so callers can supply users and filters that each loaded row is
  ''' linked to by ID; ToDictionary throws on duplicate IDs in either input.
  ''' </summary>
  Protected Shared Shadows Function GetLoadBuilder(users As IEnumerable(Of User), storedSearchFilters As IEnumerable(Of StoredSearchFilter)) As SqlLoadBuilderWithContext(Of UserQuickStoredSearchFilter)

    Dim loadBuilder As SqlLoadBuilderWithContext(Of UserQuickStoredSearchFilter) = GetLoadBuilder3G(Of UserQuickStoredSearchFilter)()

    loadBuilder.DatabaseTable = USER_QUICK_STORED_SEARCH_FILTER_DATABASE_TABLE

    Dim dataKeyFactory As LoadBuilderEntityFactory(Of DataKey(Of Guid, Guid), UserQuickStoredSearchFilter) =
      loadBuilder.GetAndSetEntityFactory(Of Guid, Guid)(Function() New UserQuickStoredSearchFilter(),
                                                        False)

    dataKeyFactory.AddDataKeyElement(Of Guid)(UserIDDescriptor,
                                             Sub(dk, el) dk.Element1 = el)

    dataKeyFactory.AddDataKeyElement(Of Guid)(StoredSearchFilterIDDescriptor,
                                             Sub(dk, el) dk.Element2 = el)

    'stuff for users
    Dim UsersDic = users.ToDictionary(Function(u) u.UserID)

    loadBuilder.AddColumn(Of Guid)(UserQuickStoredSearchFilter.UserIDDescriptor,
                                  Sub(x, valueFromDatabase)

                                    ' On a miss TryGetValue sets the out argument to Nothing,
                                    ' leaving m_User empty for the late loader to fill later.
                                    UsersDic.TryGetValue(valueFromDatabase, x.m_User)

                                  End Sub)


    Dim storedSearchFilterDic = storedSearchFilters.ToDictionary(Function(ssf) ssf.StoredSearchFilterID)

    loadBuilder.AddColumn(Of Guid)(UserQuickStoredSearchFilter.StoredSearchFilterIDDescriptor,
                                   Sub(x, valueFromDatabase)

                                     ' A property passed ByRef is copied back through its setter
                                     ' after the call, so a match lands in the weak reference and
                                     ' a miss stores Nothing.
                                     storedSearchFilterDic.TryGetValue(valueFromDatabase, x.StoredSearchFilterInternal)

                                   End Sub)

    Return loadBuilder.GetSelf

  End Function


#End Region

  ''' <summary>
  ''' The new options start with empty Users and identifier lists, so neither of their own filters
  ''' applies.
  ''' </summary>
  Public Shared Function Load(sqlConn As SqlConnection, sqlTrans As SqlTransaction) As List(Of UserQuickStoredSearchFilter)

    Dim loadOptions As New UserQuickStoredSearchFilterLoadOptions

    Return UserQuickStoredSearchFilter.Load(loadOptions,
                                            sqlConn,
                                            sqlTrans)

  End Function

  ''' <summary>
  ''' An empty filter sequence is given to the load builder, so loaded rows get their filters only
  ''' through late loading; the filter table is disposed once the rows are read.
  ''' </summary>
  Public Shared Function Load(loadOptions As UserQuickStoredSearchFilterLoadOptions,
                               sqlConn As SqlConnection,
                               sqlTrans As SqlTransaction) As List(Of UserQuickStoredSearchFilter)

    Dim loadedList As List(Of UserQuickStoredSearchFilter)

    Using filterTable As LoadOptionsFilterTable = loadOptions.CreateAndPopulateFilterTable(sqlConn, sqlTrans)

      Dim loadBuilder As SqlLoadBuilderWithContext(Of UserQuickStoredSearchFilter) = GetLoadBuilder(loadOptions.Users, Enumerable.Empty(Of StoredSearchFilter))

      'table join
      If loadOptions.WasFilterTableCreated Then

        ' The join matches the filter table on both key columns; for example <ID1> becomes the
        ' user ID column name. The capacity is only an initial size and grows with the replaced
        ' text.
        Dim stringBuilder As New StringBuilder(54)
        stringBuilder.AppendLine("INNER JOIN <CreatedTable> x ON <Alias>.<ID1> = x.<ID1> AND <Alias>.<ID2> = x.<ID2>")
        stringBuilder.Replace("<CreatedTable>", filterTable.FilterTableName)
        stringBuilder.Replace("<Alias>", loadBuilder.DatabaseTableAlias)
        stringBuilder.Replace("<ID1>", UserQuickStoredSearchFilter.UserIDDescriptor.DatabaseColumnName)
        stringBuilder.Replace("<ID2>", UserQuickStoredSearchFilter.StoredSearchFilterIDDescriptor.DatabaseColumnName)

        loadBuilder.DatabaseTableJoinQuery = stringBuilder.ToString()

      End If

      loadedList = loadBuilder.Load(sqlConn, sqlTrans)

    End Using

    Return loadedList

  End Function

#Region " Delete "

  ''' <summary>
  ''' The delete is logged before the base delete and the row counts of both are summed.
  ''' </summary>
  Protected Overrides Function SaveDeleted(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer

    Dim totalRowsAffected As Integer = 0
    totalRowsAffected += OfflineSyncLog.InsertQuickSearch(Me, OfflineSyncLog.ActionEnum.Delete, sqlConn, sqlTrans)
    totalRowsAffected += MyBase.SaveDeleted(sqlConn, sqlTrans)

    Return totalRowsAffected

  End Function

#End Region

End Class

#Region " UserQuickStoredSearchFilterLoadOptions "

Partial Public Class UserQuickStoredSearchFilterLoadOptions
  Inherits OnSiteBusinessEntityLoadOptions

  Private m_StoredSearchFilterIdentifiers As List(Of Guid)
  Private m_Users As List(Of User)

  ''' <summary>
  ''' Both lists start empty, so GetPopulatedQueryBuilder adds no filters unless callers fill them.
  ''' </summary>
  Sub New()
    MyBase.New()
    m_Users = New List(Of User)()
    m_StoredSearchFilterIdentifiers = New List(Of Guid)()
  End Sub

  Public ReadOnly Property Users As List(Of User)
    Get
      Return m_Users
    End Get
  End Property

  Public ReadOnly Property StoredSearchFilterIdentifiers As List(Of Guid)
    Get
      Return m_StoredSearchFilterIdentifiers
    End Get
  End Property
  Protected Overrides Function GetPopulatedQueryBuilder() As BusinessEntityLoadOptions.LoadOptionsQueryBuilder
    Dim queryBuilder As LoadOptionsQueryBuilder = MyBase.GetPopulatedQueryBuilder()
    ' The alias "t" is what replaces <Alias> in the join text built below.
    queryBuilder.PrimaryTable = New LoadOptionsQueryBuilderTable() With {.TableAlias = "t"}

    queryBuilder.PrimaryTable.TableName = UserQuickStoredSearchFilter.USER_QUICK_STORED_SEARCH_FILTER_DATABASE_TABLE
    queryBuilder.PrimaryKeyColumns.Add(UserQuickStoredSearchFilter.UserIDDescriptor)
    queryBuilder.PrimaryKeyColumns.Add(UserQuickStoredSearchFilter.StoredSearchFilterIDDescriptor)


    If Me.Users.Any() Then
      ' Restricts the primary table to the given users' IDs; the alias is given as a placeholder
      ' token rather than "t".
      queryBuilder.AddIDInCollectionFilter(Of Guid)(UserQuickStoredSearchFilter.UserIDDescriptor, Me.Users.Select(Function(u) u.UserID), "<PrimaryTableAlias>")
    End If

    If Me.StoredSearchFilterIdentifiers.Any() Then

      ' The identifiers are matched on the StoredSearchFilter table, so a join from the link
      ' table's filter ID column is needed first. The <Schema> token is not replaced here and
      ' stays in the join text.
      Dim filterJoinTable As New LoadOptionsQueryBuilderTable With {.TableName = "StoredSearchFilter", .TableAlias = "ssf"}
      Dim stringBuilder As New StringBuilder(56)
      stringBuilder.AppendLine("INNER JOIN <Schema>.<TableName> <JoinAlias> ON <Alias>.<StoredSearchFilter> = <JoinAlias>.<StoredSearchFilterID>")
      stringBuilder.Replace("<TableName>", filterJoinTable.TableName)
      stringBuilder.Replace("<JoinAlias>", filterJoinTable.TableAlias)
      stringBuilder.Replace("<Alias>", queryBuilder.PrimaryTable.TableAlias)
      stringBuilder.Replace("<StoredSearchFilter>", UserQuickStoredSearchFilter.StoredSearchFilterIDDescriptor.DatabaseColumnName)
      stringBuilder.Replace("<StoredSearchFilterID>", StoredSearchFilter.StoredSearchFilterIDDescriptor.DatabaseColumnName)

      filterJoinTable.TableJoinQuery = stringBuilder.ToString()
      queryBuilder.JoinTables.Add(filterJoinTable)

      ' Matching uses StoredSearchFilter.IdentifierDescriptor on the joined alias "ssf", not the
      ' filter ID column of the link table.
      queryBuilder.AddIDInCollectionFilter(Of Guid)(StoredSearchFilter.IdentifierDescriptor, Me.StoredSearchFilterIdentifiers, filterJoinTable.TableAlias)
    End If

    Return queryBuilder

  End Function

End Class

#End Region
