' Loads, saves and permission-checks stored filters kept in the StoredFilter table, along with
' their child controls, the collection items under those controls, and the QuickFilter rows that
' reference them. Each public Load builds a SQL prefix that fills the table variable
' @FilteredStoredFilters with the wanted IDs. The private Load then appends three SELECTs and
' reads the three result sets in order: filters, then controls, then items, attaching each child
' to its parent by ID. Save writes created and modified filters and their dependencies, records
' each change in OfflineSyncLog, and then deletes removed filters, all inside one transaction. The
' permission helpers check against the logged-in user's permission group, and the overrides narrow
' which permissions apply by owner, form name and company flag.
Imports System.Data.SqlClient
Imports FenvoRix.Foundation

Public Class OscStoredFilter
  Inherits CsStoredFilter
  ''' <summary>
  ''' Table name used by the insert and update builders and the delete statement, and passed as the
  ''' table key on every OfflineSyncLog entry written here.
  ''' </summary>
  Public Const STORED_FILTER_DATABASE_TABLE As String = "StoredFilter"


  Public Overrides Property FilterOwner As IPrimaryKey(Of System.Guid)
    Get
      Return MyBase.FilterOwner
    End Get
    Set(ByVal value As IPrimaryKey(Of System.Guid))
      ' Only Nothing or a User is accepted, which is what lets FilterOwnerDisplayValue DirectCast
      ' the owner to User without checking.
      If (value IsNot Nothing) AndAlso (Not TypeOf value Is User) Then
        Throw New Exception("Filter Owner must be a User.")
      End If
      MyBase.FilterOwner = value
    End Set
  End Property

  Public Overrides Property IsQuickFilter As Boolean
    Get
      ' Quick-filter status is not stored on the filter. It is derived from whether the logged-in
      ' user's quick filters for this FormName include one with the same StoredFilterID, and it is
      ' False when nobody is logged in.
      Return If(User.CurrentlyLoggedInUser Is Nothing, False, User.CurrentlyLoggedInUser.GetQuickFilters(FormName).Any(Function(qf) qf.StoredFilterID = StoredFilterID))
    End Get
    Set(value As Boolean)
      Dim isSet As Boolean = User.CurrentlyLoggedInUser.GetQuickFilters(FormName).Any(Function(qf) qf.StoredFilterID = StoredFilterID)

      ' The setter acts only when the requested value differs from current membership, so setting
      ' True twice adds the quick filter once and raises change notifications only on a real
      ' change.
      If value And Not isSet Then
        ' OnPropertyChanging before the user's quick-filter list is changed and OnPropertyChanged
        ' afterwards bracket the mutation for listeners, using IsQuickFilterDescriptor because no
        ' backing field changes.
        OnPropertyChanging()
        User.CurrentlyLoggedInUser.AddQuickFilter(Me)
        Me.OnPropertyChanged(IsQuickFilterDescriptor)
      ElseIf Not value And isSet Then
        OnPropertyChanging()
        User.CurrentlyLoggedInUser.DeleteQuickFilter(Me)
        Me.OnPropertyChanged(IsQuickFilterDescriptor)
      End If
    End Set
  End Property

  Public Overrides ReadOnly Property FilterOwnerDisplayValue As String
    Get
      ' An empty string stands for no owner; otherwise the cast holds because the FilterOwner
      ' setter rejects non-User owners.
      Return If(FilterOwner Is Nothing, String.Empty, DirectCast(FilterOwner, User).FullName)
    End Get
  End Property


  ''' <summary>
  ''' Counts QuickFilter rows for this filter across all users, since the WHERE has no user
  ''' condition. It opens and disposes its own connection, so it never runs inside a caller's
  ''' transaction.
  ''' </summary>
  Public Shared Function GetQuickFilterCount(storedFilter As CsStoredFilter) As Integer
    Dim quickFilterCount As Integer
    Dim sqlSelect As String = "SELECT COUNT(*) FROM QuickFilter WHERE StoredFilterID = @StoredFilterID"
    Using sqlConn As SqlConnection = OnSiteBusinessEntityBase.Connectivity.GetSqlConnection
      sqlConn.Open()

      Using sqlCmd As New SqlCommand With {.Connection = sqlConn, .CommandText = sqlSelect}
        ' The query text names the parameter @StoredFilterID, so the name produced here from the
        ' StoredFilterID property must match it.
        sqlCmd.Parameters.AddDescriptor(Function() storedFilter.StoredFilterID).Value = storedFilter.StoredFilterID

        ' COUNT(*) always returns exactly one row, so ExecuteScalar yields 0 rather than Nothing
        ' when no quick filter references the filter.
        quickFilterCount = CInt(sqlCmd.ExecuteScalar())
      End Using
    End Using

    Return quickFilterCount
  End Function


  Public Shared Function Load(ByVal storedFilterID As System.Guid, ByVal sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As CsStoredFilter
    Dim sqlLoadQuery As New Text.StringBuilder(256)

    sqlLoadQuery.AppendLine("DECLARE @FilteredStoredFilters TABLE (StoredFilterID uniqueidentifier NOT NULL)")
    sqlLoadQuery.AppendLine("INSERT INTO @FilteredStoredFilters (StoredFilterID) VALUES (@StoredFilterID)")

    ' User and form name are passed as Nothing, so the shared loader adds only the @StoredFilterID
    ' parameter the prefix uses.
    Return Load(sqlLoadQuery, storedFilterID, Nothing, Nothing, sqlConn, sqlTrans).FirstOrDefault
  End Function

  ''' <summary>
  ''' Selects the filters a user owns plus every company filter, optionally limited to one form, and
  ''' loads them with their controls and items.
  ''' </summary>
  Public Shared Function Load(ByVal user As User, ByVal formName As String, ByVal sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As CsStoredFilterCollection
    Dim sqlLoadQuery As New Text.StringBuilder(256)

    sqlLoadQuery.AppendLine("DECLARE @FilteredStoredFilters TABLE (StoredFilterID uniqueidentifier NOT NULL)")
    sqlLoadQuery.AppendLine("INSERT  @FilteredStoredFilters ")
    sqlLoadQuery.AppendLine("SELECT  sf.StoredFilterID ")
    sqlLoadQuery.AppendLine("FROM    StoredFilter sf ")
    ' The OR is parenthesised so the FormName condition appended below limits both owned and
    ' company filters.
    sqlLoadQuery.AppendLine("WHERE   (sf.FilterOwnerID = @FilterOwnerID OR sf.IsCompanyFilter = 1)")

    ' The form condition and the @FormName parameter are added under the same test, so the text
    ' and parameters stay consistent. An empty or Nothing formName means all forms.
    If Not String.IsNullOrEmpty(formName) Then sqlLoadQuery.AppendLine("          AND FormName = @FormName")

    Return Load(sqlLoadQuery, Nothing, user, formName, sqlConn, sqlTrans)
  End Function

  Private Shared Function Load(sqlLoadQuery As Text.StringBuilder, storedFilterID As Nullable(Of Guid), user As User, formName As String, sqlConn As SqlConnection, sqlTrans As SqlTransaction) As CsStoredFilterCollection
    With sqlLoadQuery
      .AppendLine("SELECT sf.StoredFilterID, FilterName, FilterDescription, FilterGroup, FormName, FilterOwnerID, IsDefaultFilter, IsCompanyFilter, LastUpdatedOnUTC, LastUpdatedBy, Sequence ")
      .AppendLine("FROM   StoredFilter sf INNER JOIN ")
      .AppendLine("       @FilteredStoredFilters fsf ON sf.StoredFilterID = fsf.StoredFilterID ")
      ' Semicolons split the batch into separate result sets, and the reading code below depends
      ' on them arriving as filters, controls, items.
      .AppendLine("; ")
      .AppendLine("SELECT StoredFilterControlID, sfc.StoredFilterID, ControlName, ControlProperty, PropertyValue ")
      .AppendLine("FROM   StoredFilterControl sfc INNER JOIN ")
      .AppendLine("       @FilteredStoredFilters fsf ON sfc.StoredFilterID = fsf.StoredFilterID ")
      .AppendLine("; ")
      ' Items carry only a StoredFilterControlID, so they reach the filter set through their
      ' control before joining @FilteredStoredFilters.
      .AppendLine("SELECT StoredFilterCollectionitemID, sfci.StoredFilterControlID, ItemIdentifier, ItemProperty, sfci.PropertyValue ")
      .AppendLine("FROM   StoredFilterCollectionItem sfci INNER JOIN ")
      .AppendLine("       StoredFilterControl sfc ON sfci.StoredFilterControlID = sfc.StoredFilterControlID INNER JOIN ")
      .AppendLine("       @FilteredStoredFilters fsf ON sfc.StoredFilterID = fsf.StoredFilterID ")
    End With

    Dim loadedStoredFilters As New CsStoredFilterCollection

    Using sqlCmd As New SqlCommand(sqlLoadQuery.ToString, sqlConn, sqlTrans)
      sqlCmd.CommandTimeout = OnSiteBusinessEntityBase.Connectivity.QueryTimeout
      ' Only the parameters the chosen prefix refers to are added. The ID overload passes
      ' storedFilterID, and the user overload passes the user and the optional formName.
      If storedFilterID IsNot Nothing Then sqlCmd.Parameters.AddDescriptor(StoredFilterIDDescriptor).Value = storedFilterID.Value
      If user IsNot Nothing Then sqlCmd.Parameters.AddDescriptor(FilterOwnerDescriptor).Value = user.UserID
      If Not String.IsNullOrEmpty(formName) Then sqlCmd.Parameters.AddDescriptor(FormNameDescriptor).Value = formName


      Using dbReader As SqlDataReader = sqlCmd.ExecuteReader

        ' The order matters. Filters are read first so controls can find their parent, and
        ' controls are read before items for the same reason, matching the order of the result
        ' sets.
        LoadStoredFilters(loadedStoredFilters, dbReader)

        ' NextResult is called whether or not the previous set had rows, keeping the reader
        ' aligned with the result set each loader expects.
        dbReader.NextResult()

        LoadStoredFilterControls(loadedStoredFilters, dbReader)

        dbReader.NextResult()

        ' SelectMany flattens the controls of every loaded filter into one sequence, so items can
        ' be matched to any control in the batch.
        LoadStoredFilterCollections(loadedStoredFilters.SelectMany(Function(sf) sf.FilterControls), dbReader)
      End Using
      ' Called after the reader is closed, once all three levels are attached to their parents.
      loadedStoredFilters.EndLoadEntities()
    End Using
    Return loadedStoredFilters
  End Function
  ''' <summary>
  ''' Fills the collection from the first result set. The HasRows guard skips the ordinal lookups
  ''' when no filter matched. Ordinals are resolved once by descriptor before the loop, and each row
  ''' is then read by position.
  ''' </summary>
  Private Shared Sub LoadStoredFilters(ByVal storedFilters As BusinessEntityCollection(Of CsStoredFilter), ByVal sqlReader As SqlDataReader)
    If sqlReader.HasRows Then
      With sqlReader
        Dim storedFilterIDOrdinal As Integer = .GetOrdinal(StoredFilterIDDescriptor)
        Dim filterNameOrdinal As Integer = .GetOrdinal(FilterNameDescriptor)
        Dim filterDescriptionOrdinal As Integer = .GetOrdinal(FilterDescriptionDescriptor)
        Dim filterGroupOrdinal As Integer = .GetOrdinal(FilterGroupDescriptor)
        Dim formNameOrdinal As Integer = .GetOrdinal(FormNameDescriptor)
        Dim filterOwnerOrdinal As Integer = .GetOrdinal(FilterOwnerDescriptor)
        Dim isDefaultFilterOrdinal As Integer = .GetOrdinal(IsDefaultFilterDescriptor)
        Dim isCompanyFilterOrdinal As Integer = .GetOrdinal(IsCompanyFilterDescriptor)
        Dim lastUpdatedOnOrdinal As Integer = .GetOrdinal(LastUpdatedOnDescriptor)
        Dim lastUpdatedByOrdinal As Integer = .GetOrdinal(LastUpdatedByDescriptor)

        Dim sequenceOrdinal As Integer = .GetOrdinal(SequenceDescriptor)
        ' Owners are resolved from the in-memory user index rather than by a SQL join.
        Dim allUsers As System.Collections.Concurrent.ConcurrentDictionary(Of Guid, User) = User.AllUsers.GuidIndex

        While .Read
          Dim storedFilter As New OscStoredFilter
          Dim ownerUser As User = Nothing
          ' A null FilterOwnerID is looked up as the default Guid. When TryGetValue finds no
          ' match, ownerUser stays Nothing and the filter is loaded without an owner.
          allUsers.TryGetValue(.GetNullableGuid(filterOwnerOrdinal).GetValueOrDefault, ownerUser)

          With storedFilter
            ' BeginLoadEntity is called before any property is set. While IsLoading is true, this
            ' class's OnPropertyChanged leaves LastUpdatedBy as read instead of stamping the
            ' current user when LastUpdatedOn is assigned.
            .BeginLoadEntity()
            .StoredFilterID = sqlReader.GetGuid(storedFilterIDOrdinal)
            .FilterName = sqlReader.GetString(filterNameOrdinal)
            .FilterDescription = sqlReader.GetNullableString(filterDescriptionOrdinal)
            .FilterGroup = sqlReader.GetInt32(filterGroupOrdinal)
            .FormName = sqlReader.GetString(formNameOrdinal)
            .FilterOwner = ownerUser
            .IsDefaultFilter = sqlReader.GetBoolean(isDefaultFilterOrdinal)
            .IsCompanyFilter = sqlReader.GetBoolean(isCompanyFilterOrdinal)
            ' The value is written as UTC by SaveCreated and SaveModified. ToLocalTime treats a
            ' reader value of Unspecified kind as UTC, so times round-trip between save and load.
            .LastUpdatedOn = sqlReader.GetDateTime(lastUpdatedOnOrdinal).ToLocalTime
            .LastUpdatedBy = sqlReader.GetString(lastUpdatedByOrdinal)
            .Sequence = sqlReader.GetInt32(sequenceOrdinal)
          End With

          storedFilters.AddFromDataBase(storedFilter)
        End While
      End With
    End If
  End Sub

  ''' <summary>
  ''' Reads the second result set into CsStoredFilterControl objects, finding each parent through a
  ''' dictionary keyed by StoredFilterID that is built from the filters already loaded.
  ''' </summary>
  Private Shared Sub LoadStoredFilterControls(ByVal storedFilters As IEnumerable(Of CsStoredFilter), ByVal sqlReader As SqlDataReader)
    If sqlReader.HasRows Then
      With sqlReader
        Dim storedFilterControlIDOrdinal As Integer = .GetOrdinal(CsStoredFilterControl.StoredFilterControlIDDescriptor)
        ' The parent ID column is located through the control's StoredFilterDescriptor, which
        ' corresponds to sfc.StoredFilterID in the SELECT.
        Dim storedFilterIDOrdinal As Integer = .GetOrdinal(CsStoredFilterControl.StoredFilterDescriptor)
        Dim controlNameOrdinal As Integer = .GetOrdinal(CsStoredFilterControl.ControlNameDescriptor)
        Dim controlPropertyOrdinal As Integer = .GetOrdinal(CsStoredFilterControl.ControlPropertyDescriptor)
        Dim propertyValueOrdinal As Integer = .GetOrdinal(CsStoredFilterControl.PropertyValueDescriptor)

        Dim filtersLookup As Dictionary(Of Guid, CsStoredFilter) = storedFilters.ToDictionary(Function(sf) sf.StoredFilterID, Function(sf) sf)

        While .Read
          Dim filterControl As New CsStoredFilterControl
          Dim parentFilter As CsStoredFilter = Nothing
          ' Controls were selected through the same @FilteredStoredFilters join as the filters,
          ' which is what lets this lookup find a parent loaded from the first set.
          filtersLookup.TryGetValue(.GetGuid(storedFilterIDOrdinal), parentFilter)

          With filterControl
            .BeginLoadEntity()
            .StoredFilterControlID = sqlReader.GetGuid(storedFilterControlIDOrdinal)
            .StoredFilter = parentFilter
            .ControlName = sqlReader.GetString(controlNameOrdinal)
            .ControlProperty = sqlReader.GetString(controlPropertyOrdinal)
            ' PropertyValue is read as a nullable object, so its type follows whatever the column
            ' holds.
            .PropertyValue = sqlReader.GetNullableValue(propertyValueOrdinal)
          End With

          parentFilter.FilterControls.AddFromDataBase(filterControl)
        End While
      End With
    End If
  End Sub

  ''' <summary>
  ''' Third level, using the same pattern as controls. Items are matched to a parent control by
  ''' StoredFilterControlID across every control loaded in this batch.
  ''' </summary>
  Private Shared Sub LoadStoredFilterCollections(ByVal storedFilterControls As IEnumerable(Of CsStoredFilterControl), ByVal sqlReader As SqlDataReader)
    If sqlReader.HasRows Then
      With sqlReader
        Dim storedFilterCollectionItemIDOrdinal As Integer = .GetOrdinal(CsStoredFilterCollectionItem.StoredFilterCollectionItemIDDescriptor)
        Dim storedFilterControlIDOrdinal As Integer = .GetOrdinal(CsStoredFilterCollectionItem.StoredFilterControlDescriptor)
        Dim itemIdentifierOrdinal As Integer = .GetOrdinal(CsStoredFilterCollectionItem.ItemIdentifierDescriptor)
        Dim itemPropertyOrdinal As Integer = .GetOrdinal(CsStoredFilterCollectionItem.ItemPropertyDescriptor)
        Dim propertyValueOrdinal As Integer = .GetOrdinal(CsStoredFilterCollectionItem.PropertyValueDescriptor)

        Dim filterControlsLookup As Dictionary(Of Guid, CsStoredFilterControl) = storedFilterControls.ToDictionary(Function(sfc) sfc.StoredFilterControlID, Function(sfc) sfc)

        While .Read
          Dim filterCollectionItem As New CsStoredFilterCollectionItem
          Dim parentFilterControl As CsStoredFilterControl = Nothing
          filterControlsLookup.TryGetValue(.GetGuid(storedFilterControlIDOrdinal), parentFilterControl)

          With filterCollectionItem
            .BeginLoadEntity()
            .StoredFilterCollectionItemID = sqlReader.GetGuid(storedFilterCollectionItemIDOrdinal)
            .StoredFilterControl = parentFilterControl
            ' ItemIdentifier is read with GetValue, so it keeps the column's own type rather than
            ' being converted.
            .ItemIdentifier = sqlReader.GetValue(itemIdentifierOrdinal)
            .ItemProperty = sqlReader.GetNullableString(itemPropertyOrdinal)
            .PropertyValue = sqlReader.GetNullableValue(propertyValueOrdinal)
          End With

          parentFilterControl.FilterCollection.AddFromDataBase(filterCollectionItem)
        End While
      End With
    End If
  End Sub
#Region " Storage Management "


  ''' <summary>
  ''' Returns the total rows affected, including the sync-log rows. Created and modified filters are
  ''' taken only if they are of type TStoredFilter, while the deleted-objects loop handles every
  ''' removed filter regardless of type.
  ''' </summary>
  Public Shared Function Save(Of TStoredFilter As CsStoredFilter)(ByVal filtersToSave As BusinessEntityCollection(Of CsStoredFilter), ByVal sqlConn As SqlConnection, Optional ByVal sqlTrans As SqlTransaction = Nothing) As Integer
    Dim numRecordsAffected As Integer = 0

    ' With a caller's transaction, all the work runs in it. Without one, the else branch opens a
    ' transaction and calls Save again, and that nested call takes this branch.
    If sqlTrans IsNot Nothing Then
      For Each filterToSave As TStoredFilter In filtersToSave.OfType(Of TStoredFilter)
        ' A created filter gets its row inserted first and then an Insert sync-log entry. A
        ' modified filter gets an Update entry after its row is updated.
        If filterToSave.PersistenceState = IPersistenceState.PersistenceStateEnum.Created Then
          filterToSave.BeginSaveEntity()
          numRecordsAffected += SaveCreated(filterToSave, sqlConn, sqlTrans)

          numRecordsAffected += OfflineSyncLog.InsertNonIOfflineSynchronisableEntry(STORED_FILTER_DATABASE_TABLE, filterToSave.StoredFilterID, OfflineSyncLog.ActionEnum.Insert, sqlConn, sqlTrans)
        ElseIf filterToSave.PersistenceState = IPersistenceState.PersistenceStateEnum.Modified Then
          filterToSave.BeginSaveEntity()
          numRecordsAffected += SaveModified(filterToSave, sqlConn, sqlTrans)

          numRecordsAffected += OfflineSyncLog.InsertNonIOfflineSynchronisableEntry(STORED_FILTER_DATABASE_TABLE, filterToSave.StoredFilterID, OfflineSyncLog.ActionEnum.Update, sqlConn, sqlTrans)
        ElseIf OnSiteBusinessEntityBase.Connectivity.IsOffline Then
          If filterToSave.FilterControls.Any(Function(sfc) (sfc.PersistenceState <> IPersistenceState.PersistenceStateEnum.Deleted) Or sfc.FilterCollection.Any(Function(sfci) sfci.PersistenceState <> IPersistenceState.PersistenceStateEnum.Deleted)) Then
            numRecordsAffected += OfflineSyncLog.InsertNonIOfflineSynchronisableEntry(STORED_FILTER_DATABASE_TABLE, filterToSave.StoredFilterID, OfflineSyncLog.ActionEnum.Update, sqlConn, sqlTrans)
          End If
        End If

        ' Dependencies are saved after the parent's own row, so a newly created filter exists
        ' before its controls are written.
        numRecordsAffected += SaveDependencies(filterToSave, sqlConn, sqlTrans)
      Next

      ' Deletions run after all inserts and updates. SaveDeleted removes the children before the
      ' filter row itself.
      For Each filterToSave As CsStoredFilter In filtersToSave.DeletedObjects
        numRecordsAffected += SaveDeleted(filterToSave, sqlConn, sqlTrans)

        numRecordsAffected += OfflineSyncLog.InsertNonIOfflineSynchronisableEntry(STORED_FILTER_DATABASE_TABLE, filterToSave.StoredFilterID, OfflineSyncLog.ActionEnum.Delete, sqlConn, sqlTrans)
      Next
    Else
      Try
        Using newSqlTrans As SqlTransaction = sqlConn.BeginTransaction
          numRecordsAffected += Save(Of TStoredFilter)(filtersToSave, sqlConn, newSqlTrans)
          ' EndSaveEntities runs only after Commit succeeds, so entity states are finalised only
          ' once the database change is committed.
          newSqlTrans.Commit()

          filtersToSave.EndSaveEntities()
        End Using
      Catch ex As Exception
        ' On any failure the entities' save state is cancelled, the error is logged and rethrown.
        ' Disposing the uncommitted transaction rolls back every statement it held.
        filtersToSave.CancelSaveEntities()
        LogFile.EnterException("OscStoredFilter.Save", ex, "Attempting to save CsStoredFilter Collection.")
        Throw
      End Try
    End If

    Return numRecordsAffected
  End Function

  Private Shared Function SaveCreated(Of TStoredFilter As CsStoredFilter)(ByVal storedFilter As TStoredFilter, ByVal sqlConn As SqlConnection, ByVal sqlTrans As SqlTransaction) As Integer
    Dim numRecordsAffected As Integer = 0
    ' The state is re-checked here, so a call for a filter in any other state returns 0 and writes
    ' nothing.
    If storedFilter.PersistenceState = IPersistenceState.PersistenceStateEnum.Created Then
      ' ownerID stays Nothing when the filter has no owner. Otherwise it is taken from the owner's
      ' primary key.
      Dim ownerID As Nullable(Of Guid) = Nothing
      If storedFilter.FilterOwner IsNot Nothing Then ownerID = storedFilter.FilterOwner.PrimaryKey

      With New OnSiteSaveCreatedSqlBuilder(storedFilter)
        .AddColumn(StoredFilterIDDescriptor, storedFilter.StoredFilterID)
        .AddColumn(FilterNameDescriptor, storedFilter.FilterName)
        .AddColumn(FilterDescriptionDescriptor, storedFilter.FilterDescription)
        .AddColumn(FilterGroupDescriptor, storedFilter.FilterGroup)
        .AddColumn(FormNameDescriptor, storedFilter.FormName)
        .AddColumn(FilterOwnerDescriptor, ownerID).SaveGuidEmptyAsNull = True
        .AddColumn(IsDefaultFilterDescriptor, storedFilter.IsDefaultFilter)
        .AddColumn(IsCompanyFilterDescriptor, storedFilter.IsCompanyFilter)
        ' LastUpdatedOn is stored as UTC, mirroring the ToLocalTime applied in LoadStoredFilters.
        .AddColumn(LastUpdatedOnDescriptor, storedFilter.LastUpdatedOn.ToUniversalTime)
        .AddColumn(LastUpdatedByDescriptor, storedFilter.LastUpdatedBy)
        .AddColumn(SequenceDescriptor, storedFilter.Sequence)

        numRecordsAffected = .UpdateDatabase(STORED_FILTER_DATABASE_TABLE, sqlConn, sqlTrans)
      End With
    End If

    Return numRecordsAffected
  End Function

  ''' <summary>
  ''' The command is built first but executed last. Controls are removed and saved, then QuickFilter
  ''' rows are deleted, and only then is the StoredFilter row deleted, so no row still references it
  ''' when it goes.
  ''' </summary>
  Private Shared Function SaveDeleted(ByVal storedFilter As CsStoredFilter, ByVal sqlConn As SqlConnection, ByVal sqlTrans As SqlTransaction) As Integer
    Dim numRecordsAffected As Integer = 0

    ' The parameter name is the column name with an @ prefix. For a column named StoredFilterID
    ' this gives "DELETE FROM StoredFilter WHERE StoredFilterID = @StoredFilterID".
    Dim sqlDelete As String = String.Format("DELETE FROM {0} WHERE {1} = @{1}", STORED_FILTER_DATABASE_TABLE, StoredFilterIDDescriptor.DatabaseColumnName)
    Using sqlCmd As New SqlCommand(sqlDelete, sqlConn, sqlTrans)
      sqlCmd.CommandTimeout = OnSiteBusinessEntityBase.Connectivity.QueryTimeout

      sqlCmd.Parameters.AddDescriptor(StoredFilterIDDescriptor).Value = storedFilter.StoredFilterID

      ' RemoveAll is called before the controls are saved, so that save treats every control of
      ' the deleted filter as removed.
      storedFilter.FilterControls.RemoveAll()
      numRecordsAffected += OscStoredFilterControl.Save(storedFilter.FilterControls, sqlConn, sqlTrans)
      numRecordsAffected += SaveDeletedQuickFilters(storedFilter, sqlConn, sqlTrans)

      numRecordsAffected += sqlCmd.ExecuteNonQuery()
    End Using

    Return numRecordsAffected
  End Function

  ''' <summary>
  ''' Saves the filter's control collection, and skips the call entirely when the collection has no
  ''' entries.
  ''' </summary>
  Private Shared Function SaveDependencies(ByVal storedFilter As CsStoredFilter, ByVal sqlConn As SqlConnection, ByVal sqlTrans As SqlTransaction) As Integer
    Dim numRecordsAffected As Integer = 0

    If storedFilter.FilterControls.Any Then
      numRecordsAffected += OscStoredFilterControl.Save(storedFilter.FilterControls, sqlConn, sqlTrans)
    End If

    Return numRecordsAffected
  End Function

  ''' <summary>
  ''' Mirrors SaveCreated, except that StoredFilterID goes through AddPrimaryKey to identify the row
  ''' to update rather than being written as a column.
  ''' </summary>
  Private Shared Function SaveModified(Of TStoredFilter As CsStoredFilter)(ByVal storedFilter As TStoredFilter, ByVal sqlConn As SqlConnection, ByVal sqlTrans As SqlTransaction) As Integer
    Dim numRecordsAffected As Integer = 0

    If storedFilter.PersistenceState = IPersistenceState.PersistenceStateEnum.Modified Then
      Dim ownerID As Nullable(Of Guid) = Nothing
      If storedFilter.FilterOwner IsNot Nothing Then ownerID = storedFilter.FilterOwner.PrimaryKey

      With New OnSiteSaveModifiedSqlBuilder(storedFilter)
        .AddPrimaryKey(StoredFilterIDDescriptor, storedFilter.StoredFilterID)
        .AddColumn(FilterNameDescriptor, storedFilter.FilterName)
        .AddColumn(FilterDescriptionDescriptor, storedFilter.FilterDescription)
        .AddColumn(FilterGroupDescriptor, storedFilter.FilterGroup)
        .AddColumn(FormNameDescriptor, storedFilter.FormName)
        ' ownerID is Nothing when the filter has no owner.
        .AddColumn(FilterOwnerDescriptor, ownerID).SaveGuidEmptyAsNull = True
        .AddColumn(IsDefaultFilterDescriptor, storedFilter.IsDefaultFilter)
        .AddColumn(IsCompanyFilterDescriptor, storedFilter.IsCompanyFilter)
        .AddColumn(LastUpdatedOnDescriptor, storedFilter.LastUpdatedOn.ToUniversalTime)
        .AddColumn(LastUpdatedByDescriptor, storedFilter.LastUpdatedBy)
        .AddColumn(SequenceDescriptor, storedFilter.Sequence)

        numRecordsAffected = .UpdateDatabase(STORED_FILTER_DATABASE_TABLE, sqlConn, sqlTrans)
      End With
    End If

    Return numRecordsAffected
  End Function

  ''' <summary>
  ''' Deletes the QuickFilter rows of every user for this filter, which are the same rows
  ''' GetQuickFilterCount counts. It runs inside the caller's transaction.
  ''' </summary>
  Private Shared Function SaveDeletedQuickFilters(ByVal storedFilter As CsStoredFilter, ByVal sqlConn As SqlConnection, ByVal sqlTrans As SqlTransaction) As Integer
    Dim numRecordsAffected As Integer = 0

    Dim sqlDelete As String = String.Format("DELETE FROM {0} WHERE {1} = @{1}", "QuickFilter", StoredFilterIDDescriptor.DatabaseColumnName)
    Using sqlCmd As New SqlCommand(sqlDelete, sqlConn, sqlTrans)
      sqlCmd.CommandTimeout = OnSiteBusinessEntityBase.Connectivity.QueryTimeout

      sqlCmd.Parameters.AddDescriptor(StoredFilterIDDescriptor).Value = storedFilter.StoredFilterID

      numRecordsAffected += sqlCmd.ExecuteNonQuery()
    End Using

    Return numRecordsAffected
  End Function

#End Region

#Region "Base Overrides and Overloads"

  Protected Overrides Sub OnPropertyChanged(ByVal propertyDescriptor As BusinessEntityPropertyDescriptor, Optional ByVal behaviour As PropertyChangeBehaviourEnum = PropertyChangeBehaviourEnum.None)
    ' Any change to LastUpdatedOn outside loading stamps LastUpdatedBy with the logged-in user's
    ' full name before the base notification is raised. Setting LastUpdatedOn is therefore what
    ' records the editor.
    If (propertyDescriptor Is LastUpdatedOnDescriptor) AndAlso (Not IsLoading) Then LastUpdatedBy = User.CurrentlyLoggedInUser.FullName

    MyBase.OnPropertyChanged(propertyDescriptor, behaviour)
  End Sub

#End Region
#Region " Permissions "
  ''' <summary>
  ''' Returns False for Nothing and otherwise asks the base create check using the logged-in user's
  ''' permission group.
  ''' </summary>
  Public Shared Function CanCreateInstance(storedFilter As OscStoredFilter) As Boolean
    Dim canCreate As Boolean

    If storedFilter IsNot Nothing Then
      canCreate = storedFilter.CanCreateMe(User.CurrentlyLoggedInUser.PermissionGroup)
    End If

    Return canCreate
  End Function
  ''' <summary>
  ''' The check runs against a fresh filter flagged as a company filter, because permission
  ''' relevance depends on IsCompanyFilter. It returns False when the source is Nothing or is
  ''' already a company filter.
  ''' </summary>
  Public Shared Function CanCreateCompanyCopy(storedFilter As OscStoredFilter) As Boolean
    Dim canCreate As Boolean

    If (storedFilter IsNot Nothing) AndAlso (Not storedFilter.IsCompanyFilter) Then
      Dim companyFilter As New OscStoredFilter
      companyFilter.IsCompanyFilter = True
      canCreate = companyFilter.CanCreateMe(User.CurrentlyLoggedInUser.PermissionGroup)
    End If

    Return canCreate
  End Function
  ''' <summary>
  ''' The reverse of CanCreateCompanyCopy: it applies only to company filters and checks creation of
  ''' a non-company filter.
  ''' </summary>
  Public Shared Function CanCreateUserCopy(storedFilter As OscStoredFilter) As Boolean
    Dim canCreate As Boolean

    If (storedFilter IsNot Nothing) AndAlso storedFilter.IsCompanyFilter Then
      Dim userFilter As New OscStoredFilter
      userFilter.IsCompanyFilter = False
      canCreate = userFilter.CanCreateMe(User.CurrentlyLoggedInUser.PermissionGroup)
    End If

    Return canCreate
  End Function

  Public Shared Function CanDeleteInstance(storedFilter As OscStoredFilter) As Boolean
    Return (storedFilter IsNot Nothing) AndAlso storedFilter.CanDeleteMe(User.CurrentlyLoggedInUser.PermissionGroup)
  End Function
  Public Shared Function CanEditInstance(storedFilter As OscStoredFilter) As Boolean
    Return (storedFilter IsNot Nothing) AndAlso storedFilter.CanEditMe(User.CurrentlyLoggedInUser.PermissionGroup)
  End Function
  Public Shared Function CanViewInstance(storedFilter As OscStoredFilter) As Boolean
    Return (storedFilter IsNot Nothing) AndAlso storedFilter.CanViewMe(User.CurrentlyLoggedInUser.PermissionGroup)
  End Function

  ''' <summary>
  ''' Permission checks are computed against the logged-in user's group, and NotOverridable stops
  ''' subclasses from changing that.
  ''' </summary>
  Protected NotOverridable Overrides Function GetCalculatablePermissionGroup() As CsPermissionGroup
    Return User.CurrentlyLoggedInUser.PermissionGroup
  End Function
  ''' <summary>
  ''' The first matching branch wins. The base rule, the Controller user and the filter's owner each
  ''' make a permission irrelevant. A permission inheriting from a form's search permission applies
  ''' only on that form; for example, one inheriting ActivityFilterSearch is ignored for a filter on
  ''' "frmMessageSearch". Edit and delete codes apply only to non-company filters, company-delete
  ''' codes only to company filters, and any other code applies.
  ''' </summary>
  Protected Overrides Function IsPermissionRelevant(permissionAssister As PermissionAssister) As Boolean
    Dim permissionRelevant As Boolean

    If Not MyBase.IsPermissionRelevant(permissionAssister) Then
      permissionRelevant = False
    ElseIf User.CurrentlyLoggedInUser Is User.Controller Then
      permissionRelevant = False
    ElseIf IsCurrentUserOwner Then
      permissionRelevant = False
    ElseIf permissionAssister.DoesPermissionInheritFrom(PermissionCodeEnum.ActivityFilterSearch) And (Not String.Equals(FormName, "frmActivitySearch")) Then
      permissionRelevant = False
    ElseIf permissionAssister.DoesPermissionInheritFrom(PermissionCodeEnum.EmailFilterSearch) And (Not String.Equals(FormName, "frmMessageSearch")) Then
      permissionRelevant = False
    ElseIf permissionAssister.DoesPermissionInheritFrom(PermissionCodeEnum.OscVariationFilterSearch) And (Not String.Equals(FormName, "frmVariationSearch")) Then
      permissionRelevant = False
    ElseIf permissionAssister.PermissionIs(PermissionCodeEnum.ActivityFilterEdit) Then
      permissionRelevant = Not IsCompanyFilter
    ElseIf permissionAssister.PermissionIs(PermissionCodeEnum.ActivityFilterDelete) Then
      permissionRelevant = Not IsCompanyFilter
    ElseIf permissionAssister.PermissionIs(PermissionCodeEnum.EmailFilterEdit) Then
      permissionRelevant = Not IsCompanyFilter
    ElseIf permissionAssister.PermissionIs(PermissionCodeEnum.EmailFilterDelete) Then
      permissionRelevant = Not IsCompanyFilter
    ElseIf permissionAssister.PermissionIs(PermissionCodeEnum.OscVariationFilterEdit) Then
      permissionRelevant = Not IsCompanyFilter
    ElseIf permissionAssister.PermissionIs(PermissionCodeEnum.OscVariationFilterDelete) Then
      permissionRelevant = Not IsCompanyFilter
    ElseIf permissionAssister.PermissionIs(PermissionCodeEnum.ActivityCompanyFilterDelete) Then
      permissionRelevant = IsCompanyFilter
    ElseIf permissionAssister.PermissionIs(PermissionCodeEnum.EmailCompanyFilterDelete) Then
      permissionRelevant = IsCompanyFilter
    ElseIf permissionAssister.PermissionIs(PermissionCodeEnum.OscVariationCompanyFilterDelete) Then
      permissionRelevant = IsCompanyFilter
    Else
      permissionRelevant = True
    End If

    Return permissionRelevant
  End Function

  ''' <summary>
  ''' Create is checked first and depends only on being online. For non-company filters, reading or
  ''' updating IsDefaultFilter or IsQuickFilter is limited to the owner, and every other case is
  ''' compliant.
  ''' </summary>
  Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean
    Dim businessRuleCompliant As Boolean

    If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then
      businessRuleCompliant = False
    ElseIf permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Create) Then
      businessRuleCompliant = OnSiteBusinessEntityBase.Connectivity.IsOnline
    ElseIf (Not IsCompanyFilter) And (String.Equals(permissionAssister.Name, IsDefaultFilterDescriptor.Name) Or String.Equals(permissionAssister.Name, IsQuickFilterDescriptor.Name)) Then
      ' Read and Update give the same answer. A request carrying neither flag falls through to
      ' True.
      If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Read) Then
        businessRuleCompliant = IsCurrentUserOwner()
      ElseIf permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Update) Then
        businessRuleCompliant = IsCurrentUserOwner()
      Else
        businessRuleCompliant = True
      End If
    Else
      businessRuleCompliant = True
    End If

    Return businessRuleCompliant
  End Function

  ''' <summary>
  ''' Compares by reference with Is, so the result is True only when FilterOwner is the same User
  ''' instance as the logged-in user.
  ''' </summary>
  Private Function IsCurrentUserOwner() As Boolean
    Return User.CurrentlyLoggedInUser Is FilterOwner
  End Function
#End Region
End Class
