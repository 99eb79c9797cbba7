' Represents a sync group: a record in the SyncGroup table keyed by a Guid, with a trimmed name
' and at most one SyncGroupEntityType filter per sync action entity type. Load reads the groups
' through a load builder, then loads their filters and attaches each one to its parent's
' dictionary. AllSyncGroups caches that result in a shared field that GetSyncGroup reads from. The
' load, cancel and end-save hooks pass through to every filter, and deletes and dependency saves
' add the filters' row counts to the base counts. Property changes stamp the last-updated audit
' fields unless suppressed, and permissions require SuperAdmin and refuse several requests while
' offline.
Imports FenvoRix.Foundation
Imports System.Collections.Concurrent
Imports System.ServiceModel

Public Class SyncGroup
    Inherits OnSiteBusinessEntityBaseWithSavePattern
#Region " Constants "
    Public Const SYNC_GROUP_DATABASE_TABLE As String = "SyncGroup"
#End Region

#Region " Sub BusinessEntity Variables "

    ''' <summary>
    ''' Keyed by entity type, so each type has at most one filter: GetOrAdd and TryAdd both keep the
    ''' entry that is already there. Every value here takes part in the save hooks, SaveDeleted and
    ''' SaveDependencies.
    ''' </summary>
    Private m_EntityFilters As New ConcurrentDictionary(Of SyncGroupEntityType.SyncActionEntityTypeEnum, SyncGroupEntityType)
#End Region
#Region "Class Contants"
    ''' <summary>
    ''' Shared descriptors tie each property to its column for the data key, the load and save
    ''' builders, validation and change notification.
    ''' </summary>
    Public Shared ReadOnly SyncGroupIdDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of SyncGroup, Guid)(Function(x) x.SyncGroupId)
    Public Shared ReadOnly NameDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of SyncGroup, String)(Function(x) x.Name)
#End Region

    ''' <summary>
    ''' Reads SyncGroupId, so on a new entity with no data key yet this fixes the generated Guid as
    ''' the key.
    ''' </summary>
    Protected Overrides Function GetNewDataKey() As DataKey
        Dim dk As New DataKey(Of Guid)
        dk.Element1 = dk.GetNewElement(Of Guid)(SyncGroupIdDescriptor, SyncGroupId)
        Return dk
    End Function

#Region "Properties"
    Private m_SyncGroupId As Guid?
    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
    Public ReadOnly Property SyncGroupId As Guid

        Get
            ' Cached on first read: the value comes from the data key when it is initialised,
            ' otherwise from a fresh Guid. Once cached, a later change to the data key does not
            ' alter it.
            If Not m_SyncGroupId.HasValue Then
                m_SyncGroupId = If(IsDataKeyInitialised(), GetDataKey(Of Guid)().Element1.Value, Guid.NewGuid())
            End If
            Return m_SyncGroupId.Value
        End Get
    End Property
    Private m_Name As String
    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=100)>
    Public Property Name As String
        Get
            Return m_Name
        End Get
        Set
            ' Only non-empty values are trimmed. For example, "  Head Office " is stored as "Head
            ' Office", and setting "Head Office " afterwards counts as no change.
            If Not String.IsNullOrEmpty(Value) Then
                Value = Value.Trim()
            End If

            ' Nothing and "" compare as different here, so switching between them still validates
            ' and raises a change.
            If Not String.Equals(Value, m_Name) Then
                m_Name = Value
                ValidateStringProperty(NameDescriptor, m_Name)
                OnPropertyChanged(NameDescriptor)
            End If
        End Set
    End Property

    Public ReadOnly Property SyncGroupEntityTypes As IEnumerable(Of SyncGroupEntityType)
        Get
            ' Returns a read-only copy of the filters present at this moment, so filters created
            ' later do not appear in it.
            Return New ObjectModel.ReadOnlyCollection(Of SyncGroupEntityType)(m_EntityFilters.Values.ToList())
        End Get
    End Property

    ''' <summary>
    ''' Checked in OnPropertyChanged; while it is suppressed, changes do not update the last-updated
    ''' fields.
    ''' </summary>
    Private m_AuditTrailAutoUpdaterSuppressor As SuppressorGenerator = New SuppressorGenerator
    Public ReadOnly Property AuditTrailAutoUpdaterSuppressor() As SuppressorGenerator
        Get
            Return m_AuditTrailAutoUpdaterSuppressor
        End Get
    End Property

    Public ReadOnly Property JobSyncFilter() As SyncGroupEntityType
        Get
            ' Reading any of these filter properties creates that filter on first access, which
            ' adds it to the set that gets saved with the group.
            Return GetSyncActionEntityFilter(SyncGroupEntityType.SyncActionEntityTypeEnum.Job)
        End Get
    End Property

    Public ReadOnly Property ClientSyncFilter() As SyncGroupEntityType
        Get
            Return GetSyncActionEntityFilter(SyncGroupEntityType.SyncActionEntityTypeEnum.Client)
        End Get
    End Property

    Public ReadOnly Property PersonSyncFilter() As SyncGroupEntityType
        Get
            Return GetSyncActionEntityFilter(SyncGroupEntityType.SyncActionEntityTypeEnum.Person)
        End Get
    End Property

    Public ReadOnly Property ServiceProviderSyncFilter() As SyncGroupEntityType
        Get
            Return GetSyncActionEntityFilter(SyncGroupEntityType.SyncActionEntityTypeEnum.ServiceProvider)
        End Get
    End Property
#End Region

#Region "Public Methods"
    Public Overrides Sub Validate()
        MyBase.Validate()
        ValidateStringProperty(NameDescriptor, m_Name)
    End Sub

#Region "All"
    ''' <summary>
    ''' One cache shared by all callers; it stays Nothing until the first load or after
    ''' InvalidateSyncGroups.
    ''' </summary>
    Private Shared s_LoadedSyncGroups As BusinessEntityCollection(Of SyncGroup)
    Public Shared Function AllSyncGroups(Optional sqlConn As SqlClient.SqlConnection = Nothing,
                                          Optional sqlTrans As SqlClient.SqlTransaction = Nothing,
                                          Optional reload As Boolean = False) As BusinessEntityCollection(Of SyncGroup)

        If ((s_LoadedSyncGroups Is Nothing) Or reload) Then
            Dim oldLoadedSyncGroups As BusinessEntityCollection(Of SyncGroup) = Nothing
            ' Copies the current cache into the local, so the CompareExchange below can tell
            ' whether another caller replaced the cache during the load.
            Threading.Interlocked.Exchange(oldLoadedSyncGroups, s_LoadedSyncGroups)

            Dim newLoadedSyncGroups As BusinessEntityCollection(Of SyncGroup) = New BusinessEntityCollection(Of SyncGroup)()
            ' With no connection given, opens a connection of its own and disposes it afterwards.
            ' Otherwise it uses the caller's connection and transaction as they are.
            If sqlConn Is Nothing Then
                Using newSqlConn As SqlClient.SqlConnection = Connectivity.GetSqlConnection()
                    newSqlConn.Open()
                    newLoadedSyncGroups.AddRangeFromDatabase(Load(newSqlConn))
                End Using
            Else
                newLoadedSyncGroups.AddRangeFromDatabase(Load(sqlConn, sqlTrans))
            End If

            ' Stores the new list only if the cache still holds the snapshot taken above, and
            ' returns whatever the cache held.
            Dim storedSyncGroups As BusinessEntityCollection(Of SyncGroup) = Threading.Interlocked.CompareExchange(s_LoadedSyncGroups, newLoadedSyncGroups, oldLoadedSyncGroups)
            ' If another caller has already stored a different non-null list, that list wins and
            ' this load is discarded. If the cache was cleared in the meantime, the new list is
            ' returned but not cached.
            If storedSyncGroups IsNot oldLoadedSyncGroups AndAlso storedSyncGroups IsNot Nothing Then
                Return storedSyncGroups
            End If
            Return newLoadedSyncGroups
        End If
        Return s_LoadedSyncGroups
    End Function

    Public Shared Sub InvalidateSyncGroups()
        ' Only clears the cache; the next AllSyncGroups call loads from the database again.
        s_LoadedSyncGroups = Nothing
    End Sub

#End Region

    Public Shared Function GetSyncGroup(identifier As Guid, Optional sqlConn As SqlClient.SqlConnection = Nothing,
                                          Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As SyncGroup
        ' Tries the cache first; on a miss it forces a reload. Single then throws if the id is
        ' still absent, and both lookups throw if the id occurs twice.
        Dim asg As SyncGroup = AllSyncGroups(sqlConn, sqlTrans).SingleOrDefault(Function(sg) Object.Equals(sg.SyncGroupId, identifier))
        If asg Is Nothing Then
            asg = AllSyncGroups(sqlConn, sqlTrans, True).Single(Function(sg) Object.Equals(sg.SyncGroupId, identifier))
        End If
        Return asg
    End Function

    Public Sub UpdateLastUpdatedOnProperties(updatingUser As User)
        ' Skipped while loading, so values read from the database are not overwritten.
        If Not IsLoading Then
            UpdateLastUpdatedOnProperties(updatingUser.FullName)
        End If
    End Sub

    Public Sub UpdateLastUpdatedOnProperties(updatingName As String, Optional updatedTime As DateTime? = Nothing)
        If Not IsLoading Then
            LastUpdatedBy = updatingName
            ' Falls back to the local time (DateTime.Now) when no time is passed.
            LastUpdatedOn = If(updatedTime, DateTime.Now)
        End If
    End Sub

#End Region


#Region "Events"

    Protected Overrides Sub OnPropertyChanged(propertyDescriptor As BusinessEntityPropertyDescriptor, Optional behaviour As PropertyChangeBehaviourEnum = PropertyChangeBehaviourEnum.None)
        MyBase.OnPropertyChanged(propertyDescriptor, behaviour)

        ' Uses the non-short-circuit And, so IsSuppressed is evaluated even when the behaviour
        ' already rules out the update.
        If Not (behaviour = PropertyChangeBehaviourEnum.DoNotUpdatePropertiesForAudit) And Not AuditTrailAutoUpdaterSuppressor.IsSuppressed() Then
            UpdateLastUpdatedOnProperties(User.CurrentlyLoggedInUser)
        End If
    End Sub

#End Region

#Region " Private Methods "
    Private Function GetSyncActionEntityFilter(entityFilterToGet As SyncGroupEntityType.SyncActionEntityTypeEnum) As SyncGroupEntityType
        ' Under concurrent calls the factory may run more than once, but only one instance is
        ' stored, and every caller gets that one.
        Return m_EntityFilters.GetOrAdd(entityFilterToGet, Function(ef) New SyncGroupEntityType(Me, ef))
    End Function
#End Region

#Region " Dependencies "
    ''' <summary>
    ''' Checks the primary sync group column first and stops at the first hit. When neither column
    ''' matches, the function ends without a Return and yields False.
    ''' </summary>
    Public Function IsUsed(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Boolean

        If DependencyInTable(sqlConn, sqlTrans, "[User]", User.PrimarySyncGroupDescriptor.DatabaseColumnName) Then
            Return True
        ElseIf DependencyInTable(sqlConn, sqlTrans, "[User]", User.SecondarySyncGroupDescriptor.DatabaseColumnName) Then
            Return True
        End If

    End Function

    Private Function DependencyInTable(sqlConn As SqlClient.SqlConnection, sqlTrans As SqlClient.SqlTransaction, tableName As String, fieldName As String) As Boolean
        ' Searches the "dbo" schema for this group's Guid in the given column.
        Return DoesValueOccurInTable(tableName, fieldName, SyncGroupId, sqlConn, sqlTrans, "dbo")
    End Function

#End Region

#Region " Save "


#Region " Begin / End / Cancel Save "


    Protected Overrides Sub EndLoadEntityInternal()
        MyBase.EndLoadEntityInternal()

        ' Base first, then each filter, working on a list copy of the filters present at this
        ' point.
        Dim lateLoadedEntityFilters = m_EntityFilters.Values.ToList()
        lateLoadedEntityFilters.ForEach(Sub(ef) ef.EndLoadEntity())
    End Sub

    Protected Overrides Sub CancelSaveEntityInternal()
        MyBase.CancelSaveEntityInternal()

        Dim savedEntityFilters = m_EntityFilters.Values.ToList()
        savedEntityFilters.ForEach(Sub(ef) ef.CancelSaveEntity())
    End Sub

    Protected Overrides Sub EndSaveEntityInternal()
        MyBase.EndSaveEntityInternal()

        Dim lateLoadedEntityFilters = m_EntityFilters.Values.ToList()
        lateLoadedEntityFilters.ForEach(Sub(ef) ef.EndSaveEntity())
    End Sub

#End Region

#Region " Load Methods "
    Protected Overrides ReadOnly Property DatabaseTableName As String
        Get
            Return SYNC_GROUP_DATABASE_TABLE
        End Get
    End Property

    Private Shared Function GetLoadBuilder() As SqlLoadBuilderWithContext(Of SyncGroup)
        Dim lb As SqlLoadBuilderWithContext(Of SyncGroup) = GetLoadBuilder3G(Of SyncGroup)()
        lb.DatabaseTable = SYNC_GROUP_DATABASE_TABLE

        ' New entities are created blank, and the Id column fills element 1 of the data key, which
        ' the SyncGroupId getter then reads.
        lb.GetAndSetEntityFactory(Of Guid)(Function() New SyncGroup(), True).
            AddDataKeyElement(Of Guid)(SyncGroupIdDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element1 = valueFromDatabase)

        ' Writes the field directly, bypassing the Name setter, so loading does no trimming or
        ' validation and raises no change or audit update.
        lb.AddColumn(Of String, SyncGroup)(NameDescriptor, Sub(sa, valueFromDatabase) sa.m_Name = valueFromDatabase)

        Return lb.GetSelf()
    End Function

    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        Dim sb As SqlBuilder = MyBase.GetSaveBuilder()
        ' The id column is flagged as the primary key so the save builder can identify the row.
        sb.AddColumn(SyncGroupIdDescriptor, SyncGroupId).IsPrimaryKeyColumn = True
        sb.AddColumn(NameDescriptor, Name)

        Return sb.GetSelf()
    End Function

    Public Overloads Shared Function Load(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As List(Of SyncGroup)


        ' A Static local in a Shared function, so one preventer is shared by every call to Load.
        Static m_SimultaneousExecutionPreventer As New SimultanousExecutionPreventer()
        Using simultaneousExecutionSuppressor As SimultanousExecutionPreventer.SimultaneousExecutionSuppressor = m_SimultaneousExecutionPreventer.TryTakeLock(Threading.Thread.CurrentThread.ManagedThreadId)
            ' When TryTakeLock yields Nothing, this returns the SyncGroup entities DataContext
            ' already holds instead of querying again.
            If simultaneousExecutionSuppressor Is Nothing Then
                Return DataContext.GetEntities(Of SyncGroup)()
            End If


            Dim loadedSyncGroups As List(Of SyncGroup) = GetLoadBuilder().Load(sqlConn, sqlTrans)

            ' Loads the filter rows for just these groups and attaches each filter to its parent;
            ' TryAdd drops a second filter of the same type.
            Dim loadedSyncGroupEntityTypes As List(Of SyncGroupEntityType) = SyncGroupEntityType.Load(loadedSyncGroups, sqlConn, sqlTrans)
            loadedSyncGroupEntityTypes.ForEach(Sub(sget) sget.ParentSyncGroup.m_EntityFilters.TryAdd(sget.EntityType, sget))

            Return loadedSyncGroups
        End Using
    End Function
#End Region
#Region " Late Load Methods "


#End Region

    Public Sub EnsureSyncEntityStaffGroupsAreInitialised(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing)
        ' Covers only filters that already exist; types never loaded or accessed are skipped.
        m_EntityFilters.Values.ForEach(Sub(x) x.EnsureMyDataStaffGroupLinksIsLateLoaded(sqlConn, sqlTrans, False))
        m_EntityFilters.Values.ForEach(Sub(x) x.EnsureMyFileStaffGroupLinksIsLateLoaded(sqlConn, sqlTrans, False))
    End Sub

#Region " Save Methods "
    Protected Overloads Overrides Function SaveDeleted(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        ' Deleted filters are processed before the group's own row, and the row counts are summed.
        Return 0 + m_EntityFilters.Values.Sum(Function(ef) SaveDeleted(ef, sqlConn, sqlTrans)) + MyBase.SaveDeleted(sqlConn, sqlTrans)
    End Function

    Protected Overrides Function SaveDependencies(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        ' Base dependencies first, then every filter; the result is the total of the counts
        ' returned.
        Return MyBase.SaveDependencies(sqlConn, sqlTrans) + SaveEntities(m_EntityFilters.Values, sqlConn, sqlTrans)
    End Function
#End Region

#End Region

#Region " Permissions "
    Protected Overloads Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean
        If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then
            Return False
        End If

        ' Offline, ViewDetails, ViewValue, Delete and Merge are refused. Create is refused only
        ' for a PropertyPermissionAssister, so an offline Create through a plain
        ' PermissionAssister still returns True.
        If (permissionAssister.PermissionRequest = PermissionRequestEnum.ViewDetails) AndAlso Connectivity.IsOffline() Then
            Return False
        End If

        If permissionAssister.PermissionRequest = PermissionRequestEnum.ViewValue AndAlso Connectivity.IsOffline() Then
            Return False
        End If

        If (permissionAssister.PermissionRequest = PermissionRequestEnum.Create) And TypeOf permissionAssister Is PropertyPermissionAssister AndAlso Connectivity.IsOffline() Then
            Return False
        End If

        If permissionAssister.PermissionRequest = PermissionRequestEnum.Delete AndAlso Connectivity.IsOffline() Then
            Return False
        End If

        If permissionAssister.PermissionRequest = PermissionRequestEnum.Merge AndAlso Connectivity.IsOffline() Then
            Return False
        End If


        Return True
    End Function

    Protected Overrides Function GetNewPermissionRetriever() As PermissionRetriever
        Return New SyncGroupPermissionRetriever()
    End Function

    ''' <summary>
    ''' Both view and edit require the SuperAdmin code, whatever the entity or request.
    ''' </summary>
    Private Class SyncGroupPermissionRetriever
        Inherits PermissionRetriever(Of SyncGroup)

        Protected Overrides Function GetViewPermissionId(businessEntity As SyncGroup, permissionAssister As PermissionAssister) As String
            Return PermissionCodeEnum.SuperAdmin.ToString()
        End Function

        Protected Overrides Function GetEditPermissionId(businessEntity As SyncGroup, permissionAssister As PermissionAssister) As String
            Return PermissionCodeEnum.SuperAdmin.ToString()
        End Function

    End Class
#End Region


#Region " IsPropertyUsedInClass "
    ''' <summary>
    ''' Reports the four created and updated audit properties as used for any intent, and defers
    ''' every other descriptor to the base class.
    ''' </summary>
    Protected Shared Shadows Function IsPropertyUsedInClass(propertyDescriptor As BusinessEntityPropertyDescriptor, intent As BusinessEntityBase.IsPropertyUsedIntentEnum) As Boolean

        If propertyDescriptor Is CreatedByDescriptor Then
            Return True
        End If

        If propertyDescriptor Is CreatedOnDescriptor Then
            Return True
        End If

        If propertyDescriptor Is LastUpdatedByDescriptor Then
            Return True
        End If

        If propertyDescriptor Is LastUpdatedOnDescriptor Then
            Return True
        End If

        Return OnSiteBusinessEntityBaseWithSavePattern.IsPropertyUsedInClass(propertyDescriptor, intent)
    End Function

#End Region

End Class
