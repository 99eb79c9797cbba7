' Models one node in a tree of regions stored in the Region table, keyed by a GUID and optionally
' linked to a parent region and a non-work-day calendar. Setting ParentRegion also updates the
' parents' SubRegions lists, so the tree can be walked upward (pedigree, calendar inheritance,
' ancestry checks) and downward (descendants, cascading delete, usage checks). Three fixed GUIDs
' mark system regions (all, any, none), and the shared list-matching helpers treat these
' specially. Load reads every row first and records parent IDs separately. It links parents only
' after all rows exist, and only then finishes loading each entity. Deleting removes link rows and
' sub-regions before the region itself.
Imports FenvoRix.Foundation

''' <summary>
''' Represents a geographical region
''' </summary>
<DebuggerDisplay("Region: DescriptionPedigree = {DescriptionPedigree}, SubRegions: {SubRegions.Count}")>
Public Class Region

    Inherits OnSiteBusinessEntityBaseWithSavePattern
    Implements IPrimaryKey(Of Guid)

#Region "Descriptors"

    ''' <summary>
    ''' Shared descriptors identify each mapped property to the change-notification, validation and
    ''' SQL load and save calls below.
    ''' </summary>
    Public Shared ReadOnly RegionIDDescriptor As BusinessEntityPropertyDescriptor

    Public Shared ReadOnly DescriptionDescriptor As BusinessEntityPropertyDescriptor

    Public Shared ReadOnly ActiveDescriptor As BusinessEntityPropertyDescriptor

    Public Shared ReadOnly ParentRegionDescriptor As BusinessEntityPropertyDescriptor

    Public Shared ReadOnly IsDefaultJobRegionDescriptor As BusinessEntityPropertyDescriptor

    Public Shared ReadOnly IsDefaultServiceProviderRegionDescriptor As BusinessEntityPropertyDescriptor

    Public Shared ReadOnly GlobalCalendarDescriptor As BusinessEntityPropertyDescriptor

    Public Shared ReadOnly DescriptionPedigreeDescriptor As BusinessEntityPropertyDescriptor

    Public Shared ReadOnly GlobalCalendarNameDescriptor As BusinessEntityPropertyDescriptor

#End Region

#Region "Data members"

    ''' <summary>
    ''' Nullable so that PrimaryKey can tell a key not yet assigned from an assigned one; the shared
    ''' system instances set it directly in their initializers.
    ''' </summary>
    Private m_RegionID As Guid?

    Private m_Description As String

    Private m_Active As Boolean

    Private m_Parent As Region

    Private m_IsDefaultJobRegion As Boolean

    Private m_IsDefaultServiceProviderRegion As Boolean

    Private m_GlobalCalendar As NonWorkDayCalendar

    ''' <summary>
    ''' The ParentRegion setter of each child adds or removes the child here, so the list holds the
    ''' regions that name this one as parent through that setter.
    ''' </summary>
    Private m_SubRegions As New List(Of Region)

#End Region

#Region "Construction"

    Protected Overrides Function GetNewDataKey() As Foundation.DataKey
        ' Builds the data key from PrimaryKey, so reading the key here also fixes the region's
        ' GUID if it had none yet.
        Dim returnDataKey As New DataKey(Of Guid)

        returnDataKey.Element1 = returnDataKey.GetNewElement(RegionIDDescriptor, Me.PrimaryKey)

        Return returnDataKey
    End Function

#End Region

#Region "Properties"

#Region "Database-stored properties"

    ''' <summary>
    ''' Gets the primary key for the region
    ''' </summary>
    <BusinessEntityPropertyDescriptor(Data.SqlDbType.UniqueIdentifier)>
    Public ReadOnly Property PrimaryKey As Guid Implements IPrimaryKey(Of Guid).PrimaryKey
        <DebuggerStepThrough()>
        Get
            ' The key is fixed on first read. A region with an initialised data key takes its GUID
            ' from that key, and any other region gets a fresh random GUID. That value is then
            ' kept for all later reads and saves.
            If Not m_RegionID.HasValue Then
                m_RegionID = If(IsDataKeyInitialised(), GetDataKey(Of Guid).Element1.Value, Guid.NewGuid)
            End If

            Return m_RegionID
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets the description of the region
    ''' </summary>
    <BusinessEntityPropertyDescriptor(Data.SqlDbType.NVarChar, MaxLength:=150, IsNullable:=True)>
    Public Property Description As String
        <DebuggerStepThrough()>
        Get
            Return m_Description
        End Get
        Set(value As String)
            ' Non-empty values are trimmed before the comparison, so setting "  North " while the
            ' field holds "North" counts as no change and raises no events. Nothing and an empty
            ' string are left as they are and compare as different from each other.
            If Not String.IsNullOrEmpty(value) Then
                value = value.Trim
            End If

            If Not String.Equals(value, m_Description) Then
                ' OnPropertyChanging runs before the field changes, and OnPropertyChanged runs
                ' after validation. Listeners are told before the old value is replaced, and
                ' validation has already run when they hear of the change.
                OnPropertyChanging()

                m_Description = value

                ValidateStringProperty(DescriptionDescriptor, Me.Description)

                OnPropertyChanged(DescriptionDescriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets whether the region is active
    ''' </summary>
    <BusinessEntityPropertyDescriptor(Data.SqlDbType.Bit, IsNullable:=False)>
    Public Property Active As Boolean
        <DebuggerStepThrough()>
        Get
            Return m_Active
        End Get
        Set(value As Boolean)
            If value <> m_Active Then
                OnPropertyChanging()

                m_Active = value

                OnPropertyChanged(ActiveDescriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the parent region of this region
    ''' </summary>
    <BusinessEntityPropertyDescriptor(Data.SqlDbType.UniqueIdentifier, IsNullable:=True, DatabaseColumnName:="ParentRegionID")>
    Public Property ParentRegion As Region
        Get
            Return m_Parent
        End Get
        Set(value As Region)
            ' Object.Equals lets Nothing on either side compare without error, so clearing a
            ' parent that is already empty does nothing.
            If Not Object.Equals(value, m_Parent) Then
                OnPropertyChanging()

                ' update the old parent region's prospective child regions if it has one
                If m_Parent IsNot Nothing Then
                    ' The old parent loses this region before the new one gains it. Moving a
                    ' region from A to B therefore removes it from A's SubRegions and appends it
                    ' to B's, leaving it in one parent's list.
                    m_Parent.SubRegions.Remove(Me)
                End If

                ' set the parent region member
                m_Parent = value

                ' update the new parent region's prospective child regions if it has one
                If m_Parent IsNot Nothing Then
                    m_Parent.SubRegions.Add(Me)
                End If

                OnPropertyChanged(ParentRegionDescriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets whether or not this is the default region for Jobs
    ''' </summary>
    <BusinessEntityPropertyDescriptor(Data.SqlDbType.Bit, IsNullable:=False)>
    Public Property IsDefaultJobRegion As Boolean
        Get
            Return m_IsDefaultJobRegion
        End Get
        Set(value As Boolean)
            ' Comparing the boxed Booleans with Object.Equals gives the same result as <>, so
            ' events are raised only on a real change.
            If Not Object.Equals(m_IsDefaultJobRegion, value) Then
                OnPropertyChanging()

                m_IsDefaultJobRegion = value

                OnPropertyChanged(IsDefaultJobRegionDescriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets whether or not this is the default region for Service Providers
    ''' </summary>
    <BusinessEntityPropertyDescriptor(Data.SqlDbType.Bit, IsNullable:=False)>
    Public Property IsDefaultServiceProviderRegion As Boolean
        Get
            Return m_IsDefaultServiceProviderRegion
        End Get
        Set(value As Boolean)
            If Not Object.Equals(m_IsDefaultServiceProviderRegion, value) Then
                OnPropertyChanging()

                m_IsDefaultServiceProviderRegion = value

                OnPropertyChanged(IsDefaultServiceProviderRegionDescriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' the GlobalCalendar associated with the current region
    ''' </summary>
    <BusinessEntityPropertyDescriptor(Data.SqlDbType.UniqueIdentifier, DatabaseColumnName:="GlobalCalendarID", IsNullable:=True, EditableOffline:=True)>
    Public Property GlobalCalendar As NonWorkDayCalendar
        <DebuggerStepThrough()>
        Get
            Return m_GlobalCalendar
        End Get
        Set(value As NonWorkDayCalendar)
            ' Compared by reference, so assigning a different calendar object that has the same
            ' key still counts as a change.
            If value IsNot m_GlobalCalendar Then
                OnPropertyChanging()

                ' set the non working calendar
                m_GlobalCalendar = value

                OnPropertyChanged(GlobalCalendarDescriptor)
                ' GlobalCalendarName is derived from this property, so its change is announced as
                ' well.
                OnPropertyChanged(GlobalCalendarNameDescriptor)
            End If
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Returns the live list itself, so callers that add or remove entries here change the tree
    ''' without going through the ParentRegion links the setter maintains.
    ''' </summary>
    Public ReadOnly Property SubRegions As List(Of Region)
        Get
            Return m_SubRegions
        End Get
    End Property

#Region "Shared properties"

    Public ReadOnly Property IsSystemRegion As Boolean
        Get
            ' True when the key equals one of the three fixed system GUIDs. The match is by key,
            ' so any instance with such a key qualifies, not only the shared instances.
            Return IsAllRegions OrElse IsAnyRegion OrElse IsNoRegion
        End Get
    End Property

    Public ReadOnly Property IsAllRegions As Boolean
        Get
            Return Object.Equals(Region.AllRegionsGUID, Me.PrimaryKey)
        End Get
    End Property

    Public ReadOnly Property IsAnyRegion As Boolean
        Get
            Return Object.Equals(Region.AnyRegionGUID, Me.PrimaryKey)
        End Get
    End Property

    Public ReadOnly Property IsNoRegion As Boolean
        Get
            Return Object.Equals(Region.NoRegionGUID, Me.PrimaryKey)
        End Get
    End Property

    ' No queries should be run for this entity with this Region assigned for the query to return anything
    Public Shared ReadOnly Property AllRegionsGUID As Guid
        Get
            ' The static local is parsed once on first access and then reused on every call; the
            ' two properties below work the same way.
            Static returnGUID As Guid = Guid.Parse("e9ccab3a-9069-4fbe-bade-c778af4be310")
            Return returnGUID
        End Get
    End Property

    ' Queries should be run for this entity with this Region assigned for every region.
    Public Shared ReadOnly Property AnyRegionGUID As Guid
        Get
            Static returnGUID As Guid = Guid.Parse("09e7c53a-e675-4d61-83cb-3105a2bef225")
            Return returnGUID
        End Get
    End Property

    Public Shared ReadOnly Property NoRegionGUID As Guid
        Get
            Static returnGUID As Guid = Guid.Parse("58e2e307-3c05-4eb8-a517-726d7ef4aeb8")
            Return returnGUID
        End Get
    End Property

#End Region

    Public Shared ReadOnly Property EmptyRegion As Region
        <DebuggerStepThrough()>
        Get
            ' A single shared instance is created on first access. m_RegionID is set directly, so
            ' PrimaryKey returns this fixed key instead of generating one, while Description still
            ' goes through its normal setter.
            Static returnEmptyRegion As New Region With {.Description = "- - - No Region - - -", .m_RegionID = Guid.Empty}

            Return returnEmptyRegion
        End Get
    End Property

    Public Shared ReadOnly Property AnyRegion As Region
        Get
            ' IsRegionInList treats this exact instance as a wildcard. A separately built region
            ' that carries AnyRegionGUID matches there only by key.
            Static regionAny As New Region With {.Description = " - - - Any Region - - - ", .m_RegionID = Region.AnyRegionGUID}

            Return regionAny
        End Get
    End Property

    Public Shared ReadOnly Property NoRegion As Region
        Get
            ' Unlike EmptyRegion, this instance is keyed by NoRegionGUID, so IsNoRegion and
            ' HasWithin recognise it.
            Static returnNoRegion As New Region With {.Description = " - - - No Region - - - ", .m_RegionID = Region.NoRegionGUID}

            Return returnNoRegion
        End Get
    End Property

#Region "Unmapped Properties"

    Public ReadOnly Property ParentRegionDescription As String
        Get
            ' Returns Nothing for a root region, whereas GlobalCalendarName returns an empty
            ' string when there is no calendar.
            If ParentRegion IsNot Nothing Then
                Return ParentRegion.Description
            End If

            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Gets the full pedigree for the region
    ''' </summary>
    <BusinessEntityPropertyDescriptor>
    Public ReadOnly Property DescriptionPedigree As String
        Get
            ' Recurses up through the ancestors and stops at a root or at a region whose parent is
            ' All Regions, so that region never appears in a pedigree. With All Regions > Europe >
            ' France, Europe's pedigree is "Europe" and France's is "Europe / France".
            If ParentRegion Is Nothing OrElse ParentRegion.IsAllRegions Then
                Return Me.Description
            Else
                Return ParentRegion.DescriptionPedigree & " / " & Me.Description
            End If
        End Get
    End Property

    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property GlobalCalendarName As String
        Get
            If GlobalCalendar IsNot Nothing Then
                Return GlobalCalendar.Name
            End If

            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Serves as both the entity's DatabaseTableName and the table given to the load builder.
    ''' </summary>
    Public Const REGION_TABLE_NAME As String = "Region"

#End Region

#End Region

#Region "Functions"

    ''' <summary>
    ''' Walks up the parent chain and returns True if this region or any ancestor is equivalent to
    ''' the argument by IDataKeySupport.Equivalent, so a region counts as inheriting from itself.
    ''' </summary>
    Public Function IsOrInheritsFrom(suspectParentRegion As Region) As Boolean
        Return IDataKeySupport.Equivalent(Me, suspectParentRegion) OrElse
                ((ParentRegion IsNot Nothing) AndAlso ParentRegion.IsOrInheritsFrom(suspectParentRegion))
    End Function

#Region "Shared Functions"

    ''' <summary>
    ''' Decides whether the comparison regions are covered by these regions. An empty comparison set
    ''' means no restriction, so the result is True. If these regions are empty, only a No Region
    ''' entry among the comparisons matches. Otherwise a comparison entry keyed Any Region matches
    ''' any non-empty set, and other entries match by key or when these regions hold the shared
    ''' AnyRegion instance. Example: these {North} against comparisons {South} gives False, and
    ''' adding AnyRegion to the comparisons gives True.
    ''' </summary>
    Public Shared Function HasWithin(theseRegions As IEnumerable(Of Region), comparisonRegions As IEnumerable(Of Region)) As Boolean
        If comparisonRegions.IsNullOrEmpty Then
            Return True
        ElseIf theseRegions.IsNullOrEmpty Then
            Return comparisonRegions.Any(Function(cr) cr.IsNoRegion)
        Else
            Return (theseRegions.Any And comparisonRegions.Any(Function(cr) cr.IsAnyRegion)) OrElse comparisonRegions.Any(Function(cr) IsRegionInList(cr, theseRegions))
        End If
    End Function

    ''' <summary>
    ''' Prefers the first region flagged as the default job region and falls back to the first
    ''' region keyed as All Regions. Returns Nothing for a Nothing list or when neither exists.
    ''' </summary>
    Public Shared Function GetDefaultJobRegionOrAllRegionsOrNothing(regions As IEnumerable(Of Region)) As Region
        Dim returnRegion As Region = Nothing

        If regions IsNot Nothing Then
            returnRegion = regions.FirstOrDefault(Function(r) r.IsDefaultJobRegion)

            If returnRegion Is Nothing Then
                returnRegion = regions.FirstOrDefault(Function(r) r.IsAllRegions)
            End If
        End If

        Return returnRegion
    End Function

    ''' <summary>
    ''' Same lookup as above but without the All Regions fallback.
    ''' </summary>
    Public Shared Function GetDefaultJobRegionOrNothing(regions As IEnumerable(Of Region)) As Region
        Dim returnRegion As Region = Nothing

        If regions IsNot Nothing Then
            returnRegion = regions.FirstOrDefault(Function(r) r.IsDefaultJobRegion)
        End If

        Return returnRegion
    End Function

    Public Shared Function GetDefaultServiceProviderRegionOrAllRegionsOrNothing(regions As IEnumerable(Of Region), Optional excludeInActive As Boolean = False) As Region
        Dim returnRegion As Region = Nothing

        If regions IsNot Nothing Then
            ' With excludeInActive set, an inactive default is skipped, but the All Regions
            ' fallback below is taken whether or not that region is active.
            If excludeInActive Then
                returnRegion = regions.FirstOrDefault(Function(r) r.IsDefaultServiceProviderRegion And r.Active)
            Else
                returnRegion = regions.FirstOrDefault(Function(r) r.IsDefaultServiceProviderRegion)
            End If


            If returnRegion Is Nothing Then
                returnRegion = regions.FirstOrDefault(Function(r) r.IsAllRegions)
            End If
        End If

        Return returnRegion
    End Function


    ''' <summary>
    ''' Lists the region first, then its parent, grandparent and so on up to the root; Union drops
    ''' any element equal to one already listed.
    ''' </summary>
    Public Shared Function GetParentRegionsAndSelf(region As Region) As IEnumerable(Of Region)
        If region.ParentRegion Is Nothing Then
            Return {region}
        Else
            Return {region}.Union(GetParentRegionsAndSelf(region.ParentRegion))
        End If
    End Function

    Public Shared Function IsRegionInList(regionToCheck As Region, regionsList As IEnumerable(Of Region)) As Boolean
        ' Matches when some list entry has the same key, or whenever the list holds the shared
        ' AnyRegion instance itself.
        Return regionsList.Any(Function(r) Object.Equals(r.PrimaryKey, regionToCheck.PrimaryKey) Or r Is Region.AnyRegion)
    End Function

#End Region

    Public Function GetAllChildRegionsRecursively() As IEnumerable(Of Region)
        ' Gives the direct children first, then deeper descendants gathered through recursion,
        ' with duplicates removed by Union. The sequence is evaluated lazily, so it reflects
        ' SubRegions at the time it is enumerated.
        Return SubRegions.Union(SubRegions.SelectMany(Function(r) r.GetAllChildRegionsRecursively))
    End Function

    ''' <summary>
    ''' Iterates through the parent regions to find the first Global calendar associated with this region
    ''' </summary>
    Public Function GetCalculatableCalendar() As NonWorkDayCalendar
        ' The region's own calendar wins; otherwise the nearest ancestor's calendar is used, and
        ' Nothing results only when no region up to the root has one. Example: Europe has calendar
        ' C and France has none, so France returns C.
        Dim returnGlobalCalendar As NonWorkDayCalendar = Me.GlobalCalendar

        If returnGlobalCalendar Is Nothing Then
            Dim myParentRegion As Region = Me.ParentRegion

            If myParentRegion Is Nothing Then
                Return Nothing
            End If

            returnGlobalCalendar = myParentRegion.GetCalculatableCalendar()
        End If

        Return returnGlobalCalendar
    End Function


#End Region

#Region "Overrides - Handle the sub-regions"

    Protected Overrides Sub EndLoadEntityInternal()

        ' Base load completion runs first, then load completion for the sub-regions. Load links
        ' parents before it calls EndLoadEntities, so when this is reached from there the
        ' SubRegions lists are already filled.
        MyBase.EndLoadEntityInternal()

        SubRegions.EndLoadEntities()

    End Sub

#End Region

#Region "Save/Load Builders"

    Protected Overrides ReadOnly Property DatabaseTableName As String
        Get
            Return REGION_TABLE_NAME
        End Get
    End Property

    Private Shared Function GetLoadBuilder(globalCalendarDict As IDictionary(Of Guid, NonWorkDayGlobalCalendar)) As SqlLoadBuilderWithContext(Of Region)
        ' Most columns are written straight into fields, so loading them raises no change events
        ' and runs no validation. The calendar instead goes through its setter, which raises
        ' change notifications.
        Dim returnLoadBuilder = GetLoadBuilder3G(Of Region)()
        returnLoadBuilder.DatabaseTable = Region.REGION_TABLE_NAME

        ' set up the load builder
        returnLoadBuilder.GetAndSetEntityFactory(Of Guid)(Function() New Region, False).AddDataKeyElement(RegionIDDescriptor, Sub(dataKey As DataKey(Of Guid), valueFromDatabase As DataKeyElement(Of Guid)) dataKey.Element1 = valueFromDatabase)

        returnLoadBuilder.AddColumn(DescriptionDescriptor, Sub(e As Region, valueFromDatabase As String) e.m_Description = valueFromDatabase)

        returnLoadBuilder.AddColumn(ActiveDescriptor, Sub(e As Region, valueFromDatabase As Boolean) e.m_Active = valueFromDatabase)

        returnLoadBuilder.AddColumn(IsDefaultJobRegionDescriptor, Sub(e As Region, valueFromDatabase As Boolean) e.m_IsDefaultJobRegion = valueFromDatabase)

        returnLoadBuilder.AddColumn(IsDefaultServiceProviderRegionDescriptor, Sub(e As Region, valueFromDatabase As Boolean) e.m_IsDefaultServiceProviderRegion = valueFromDatabase)

        ' The calendar is looked up in the preloaded dictionary rather than queried per row. The
        ' parent column is not mapped here; Load adds it.
        returnLoadBuilder.AddColumn(GlobalCalendarDescriptor, Sub(e As Region, valueFromDatabase As Guid?) e.GlobalCalendar = globalCalendarDict.GetValueOrDefault(valueFromDatabase))

        Return returnLoadBuilder.GetSelf
    End Function

    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        ' Starts from the base builder and adds this region's columns. A missing parent or
        ' calendar is written as Guid.Empty, and SaveGuidEmptyAsNull is set on those two columns.
        Dim returnSaveBuilder As SqlBuilder = MyBase.GetSaveBuilder()

        ' add the ID
        returnSaveBuilder.AddColumn(RegionIDDescriptor, Me.PrimaryKey).IsPrimaryKeyColumn = True

        ' add  the properties
        returnSaveBuilder.AddColumn(DescriptionDescriptor, Me.Description)
        returnSaveBuilder.AddColumn(ActiveDescriptor, Me.Active)
        returnSaveBuilder.AddColumn(IsDefaultJobRegionDescriptor, m_IsDefaultJobRegion)
        returnSaveBuilder.AddColumn(IsDefaultServiceProviderRegionDescriptor, m_IsDefaultServiceProviderRegion)

        ' assign the parent/child relationship
        returnSaveBuilder.AddColumn(ParentRegionDescriptor, If(ParentRegion Is Nothing, Guid.Empty, ParentRegion.PrimaryKey)).SaveGuidEmptyAsNull = True

        ' the global calendar ID
        returnSaveBuilder.AddColumn(GlobalCalendarDescriptor, If(Me.GlobalCalendar Is Nothing, Guid.Empty, Me.GlobalCalendar.PrimaryKey)).SaveGuidEmptyAsNull = True

        Return returnSaveBuilder.GetSelf
    End Function

#End Region

#Region "Loading"

    Public Overloads Shared Function Load(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As List(Of Region)
        ' Loads with default RegionLoadOptions.
        Return Load(New RegionLoadOptions, sqlConn, sqlTrans)
    End Function

    Public Overloads Shared Function Load(loadOptions As RegionLoadOptions, sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As List(Of Region)
        Dim returnList As List(Of Region) = Nothing

        ' this dictionary is used to link the parent region by Id before the end load data override is called
        Dim parentIdsByRegion As New Concurrent.ConcurrentDictionary(Of Region, Guid)

        ' Get the global calendars, put them into a dictionary
        Dim globalCalendarDict As Dictionary(Of Guid, NonWorkDayGlobalCalendar) = NonWorkDayCalendar.GlobalCalendars(sqlConn, sqlTrans).ToDictionary(Function(c) c.PrimaryKey)

        Dim loadBuilder As SqlLoadBuilderWithContext(Of Region)

        ' first load the list, then set the sub entity lists
        Using loadOptions.CreateAndPopulateFilterTable(sqlConn, sqlTrans)
            ' get the region load builder
            loadBuilder = GetLoadBuilder(globalCalendarDict)

            ' The query is restricted only when the options produced a filter table, using an
            ' inner join on the region ID. For example, alias r, filter table #F and column
            ' RegionID give "INNER JOIN #F ft ON r.RegionID = ft.RegionID".
            If loadOptions.WasFilterTableCreated Then
                ' the join query for Regions
                Dim joinSqlBuilder As New Text.StringBuilder("INNER JOIN <FilteredTable> ft ON <TableAlias>.<RegionID> = ft.<RegionID>", 128)

                joinSqlBuilder.Replace("<FilteredTable>", loadOptions.FilterTableName)
                joinSqlBuilder.Replace("<TableAlias>", loadBuilder.DatabaseTableAlias)
                joinSqlBuilder.Replace("<RegionID>", RegionIDDescriptor.DatabaseColumnName)

                ' assign the join SQL statement
                loadBuilder.DatabaseTableJoinQuery = joinSqlBuilder.ToString
            End If

            ' Parent IDs are only recorded during the read because a parent row may come after its
            ' child in the results. A NULL parent adds nothing, so that region stays a root.
            loadBuilder.AddColumn(ParentRegionDescriptor, Sub(e As Region, valueFromDatabase As Guid?)
                                                              If valueFromDatabase.HasValue Then
                                                                  parentIdsByRegion.TryAdd(e, valueFromDatabase.Value)
                                                              End If
                                                          End Sub)

            ' Load completion is held back here and run by the EndLoadEntities call below, once
            ' parents and SubRegions are linked.
            loadBuilder.EndLoadData = False

            returnList = loadBuilder.Load(sqlConn, sqlTrans)

            loadBuilder = Nothing
        End Using

        ' setup the binding the object to the parent Region object
        Dim regionDict As Dictionary(Of Guid, Region)
        ' ToDictionary throws if two rows share a key. A parent ID that is not among the loaded
        ' regions, such as one excluded by the filter, yields Nothing, so that region becomes a
        ' root.
        regionDict = returnList.ToDictionary(Function(r) r.PrimaryKey)

        For Each keyValuePair In parentIdsByRegion
            ' Assigning through the setter also appends the child to its parent's SubRegions,
            ' which is how the downward links get built.
            keyValuePair.Key.ParentRegion = regionDict.GetValueOrDefault(keyValuePair.Value)
        Next

        ' Load completion runs only now, after every parent and SubRegions link exists.
        returnList.EndLoadEntities()

        Return returnList
    End Function

#End Region

#Region "Saving"

    ''' <summary>
    ''' Deletes from the bottom up. First it removes link rows in
    ''' PersonServiceProviderRelationshipWorkReleaseRegion that name this region. Then each
    ''' sub-region repeats these steps for its own subtree, and finally the base class deletes this
    ''' row. The return value is the sum of all affected-row counts.
    ''' </summary>
    Protected Overrides Function SaveDeleted(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Dim deleteCount As Integer = 0

        ' first delete any PSPR regions that use this region
        Dim sqlParam As SqlClient.SqlParameter = CreateNewSqlParameter(PersonServiceProviderRelationship.RegionReferenceRegionIDDescriptor, Nothing, Nothing)
        ' The key is sent as a parameter value; only the table and column names are formatted into
        ' the SQL text.
        sqlParam.Value = PrimaryKey

        Using sqlComm As New SqlClient.SqlCommand(String.Format("DELETE FROM {0} WHERE {1} = {2}",
                                                                "PersonServiceProviderRelationshipWorkReleaseRegion",
                                                                PersonServiceProviderRelationship.RegionReferenceRegionIDDescriptor.DatabaseColumnName,
                                                                sqlParam.ParameterName), sqlConn, sqlTrans)

            sqlComm.Parameters.Add(sqlParam)

            deleteCount += sqlComm.ExecuteNonQuery
        End Using

        ' make sure that we delete the sub regions.
        SubRegions.ForEach(Sub(r) deleteCount += r.SaveDeleted(sqlConn, sqlTrans))

        ' save this object
        deleteCount += MyBase.SaveDeleted(sqlConn, sqlTrans)

        Return deleteCount
    End Function

    ''' <summary>
    ''' returns True if a Job or a Service provider is tagged to this region
    ''' </summary>
    Public Function IsUsed(sqlConn As SqlClient.SqlConnection) As Boolean
        ' Checks the subtree first, so a region counts as used when any descendant is. It then
        ' counts Jobs rows and then ServiceProviderRegion rows that point at this key, returning
        ' at the first hit. The connection must already be open, and these commands are given no
        ' transaction.
        If SubRegions.Any(Function(r) r.IsUsed(sqlConn)) Then
            ' we are pointing to by a sub-region
            Return True
        Else
            ' check if a Job is pointing to it
            Dim sqlBuilder As New Text.StringBuilder
            ' The placeholders are replaced with the schema, table and column names; the region
            ' key reaches the query only through the @GUIDToCheck parameter.
            sqlBuilder.Append("SELECT COUNT(<DatabaseColumnName>) FROM <Schema>.<DatabaseTableName> WHERE <DatabaseColumnName> = @GUIDToCheck")
            sqlBuilder.Replace("<Schema>", Connectivity.GetConnection.Schema)
            sqlBuilder.Replace("<DatabaseTableName>", "Jobs")
            sqlBuilder.Replace("<DatabaseColumnName>", Job.RegionDescriptor.DatabaseColumnName)

            Using sqlComm As New SqlClient.SqlCommand() With {.Connection = sqlConn,
                    .CommandText = sqlBuilder.ToString}

                sqlComm.Parameters.Add("@GUIDToCheck", SqlDbType.UniqueIdentifier).Value = Me.PrimaryKey

                If CInt(sqlComm.ExecuteScalar) > 0 Then
                    Return True
                End If

            End Using

            ' check if a Service Provider is pointing to it
            sqlBuilder = New Text.StringBuilder
            ' Same query shape as above, run against ServiceProviderRegion using the service
            ' provider's region column.
            sqlBuilder.Append("SELECT COUNT(<DatabaseColumnName>) FROM <Schema>.<DatabaseTableName> WHERE <DatabaseColumnName> = @GUIDToCheck")
            sqlBuilder.Replace("<Schema>", Connectivity.GetConnection.Schema)
            sqlBuilder.Replace("<DatabaseTableName>", "ServiceProviderRegion")
            sqlBuilder.Replace("<DatabaseColumnName>", ServiceProvider.RegionIDDescriptor.DatabaseColumnName)

            Using sqlComm As New SqlClient.SqlCommand() With {.Connection = sqlConn,
                        .CommandText = sqlBuilder.ToString}

                sqlComm.Parameters.Add("@GUIDToCheck", SqlDbType.UniqueIdentifier).Value = Me.PrimaryKey

                If CInt(sqlComm.ExecuteScalar) > 0 Then
                    Return True
                End If

            End Using

            ' the Region currently isn't referenced by anything.
            Return False
        End If
    End Function

    ''' <summary>
    ''' returns True if another Region has the same description that has been saved to the database
    ''' </summary>
    Public Function IsDescriptionUsed(sqlConn As SqlClient.SqlConnection) As Boolean
        Dim sqlBuilder As New Text.StringBuilder
        ' Excluding rows with this region's own key stops a saved region from matching itself, and
        ' a new region's fresh key matches no row. Parameter placeholders take the column names,
        ' so a column named Description gives @Description, which the names added by AddDescriptor
        ' must match.
        sqlBuilder.Append("SELECT COUNT(<DescriptionDatabaseColumnName>) FROM <Schema>.<DatabaseTableName> WHERE <DescriptionDatabaseColumnName> = @<DescriptionDatabaseColumnName> AND <RegionIDatabaseColumnName> <> @<RegionIDatabaseColumnName>")
        sqlBuilder.Replace("<Schema>", Connectivity.GetConnection.Schema)
        sqlBuilder.Replace("<DatabaseTableName>", DatabaseTableName)
        sqlBuilder.Replace("<DescriptionDatabaseColumnName>", DescriptionDescriptor.DatabaseColumnName)
        sqlBuilder.Replace("<RegionIDatabaseColumnName>", Region.RegionIDDescriptor.DatabaseColumnName)

        Using sqlComm As New SqlClient.SqlCommand() With {.Connection = sqlConn,
                .CommandText = sqlBuilder.ToString}

            ' add the description
            sqlComm.Parameters.AddDescriptor(DescriptionDescriptor).Value = Me.Description

            ' add the region ID
            sqlComm.Parameters.AddDescriptor(RegionIDDescriptor).Value = Me.PrimaryKey

            ' Any count above zero means another saved region already has this description.
            Return (CInt(sqlComm.ExecuteScalar) > 0)
        End Using
    End Function

#End Region

#Region "Validation"

    Public Overrides Sub Validate()

        MyBase.Validate()

        ' Description is validated again here because loading writes m_Description without going
        ' through the setter's validation.
        ValidateStringProperty(DescriptionDescriptor, Me.Description)

        ' if the description property has a value and has changed then make sure that it is not used
        If Not Me.HasError(DescriptionDescriptor) And Me.HasPropertyChanged(DescriptionDescriptor) Then
            ' The database check runs only for a description that is valid and has changed, so
            ' unchanged descriptions cost no query. It uses its own connection, which the Using
            ' block closes.
            Using sqlConn As SqlClient.SqlConnection = Connectivity.GetSqlConnection
                ' open the connection
                sqlConn.Open()

                If IsDescriptionUsed(sqlConn) Then
                    ' The conflict is recorded as a property error rather than thrown, so callers
                    ' learn of it through the entity's error state.
                    SetError(DescriptionDescriptor, "Description is already in use.")
                End If
            End Using
        End If

    End Sub

#End Region

End Class
