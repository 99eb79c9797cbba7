' Defines a persisted location record (name, display sequence, active flag) keyed by a Guid. It
' also holds the SQL builders that load and save it, and the routines that attach locations to
' defect activities or to any container link table. Loading always goes through GetLoadBuilder3g.
' The reference loaders first load the Location rows themselves and index them by LocationID, then
' read the link table and hand back those same instances, so one Location object can be shared by
' many owners. The nested LocationCollection keeps Sequence values in step with list order when
' items move, are inserted or are removed.
Imports System.ComponentModel
Imports System.Text
Imports FenvoRix.Foundation
Imports FenvoRix.OnSiteBusinessEntities.Inspections

Public Class Location
    Inherits OnSiteBusinessEntityBaseWithSavePattern

#Region " BusinessEntity Configuration (Public - Shared) "

    Public Const LOCATION_DATABASE_TABLE As String = "Location"

    Public Shared ReadOnly LocationIDDescriptor As BusinessEntityPropertyDescriptor =
        BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Location, Guid)(Function(a) a.LocationID)
    Public Shared ReadOnly NameDescriptor As BusinessEntityPropertyDescriptor =
        BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Location, String)(Function(a) a.Name)
    Public Shared ReadOnly SequenceDescriptor As BusinessEntityPropertyDescriptor =
        BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Location, Int32)(Function(a) a.Sequence)
    Public Shared ReadOnly IsActiveDescriptor As BusinessEntityPropertyDescriptor =
        BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Location, Boolean)(Function(a) a.IsActive)

#End Region

#Region " Properties "

    ''' <summary>
    ''' Nullable so the ID can be assigned lazily on first read rather than at construction.
    ''' </summary>
    Private m_LocationID As Guid? 'member variable for LocationID
    Private m_Name As String 'member variable for Name
    Private m_Sequence As Int32 'member variable for Sequence
    ''' <summary>
    ''' New locations start active; loaded rows overwrite this from the IsActive column.
    ''' </summary>
    Private m_IsActive As Boolean = True

    ''' <summary>
    ''' Reading LocationID here fixes a new Guid for an unsaved entity, so the key and the property
    ''' always agree afterwards.
    ''' </summary>
    Protected Overrides Function GetNewDataKey() As DataKey
        Dim key As New DataKey(Of Guid)
        key.Element1 = key.GetNewElement(LocationIDDescriptor, Me.LocationID)
        Return key
    End Function

    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
    Public ReadOnly Property LocationID() As Guid
        Get
            ' On first read the ID comes from the data key if one is set, else a fresh Guid; after
            ' that the cached value is returned, so the ID stays stable for the life of the
            ' instance.
            If Not Me.m_LocationID.HasValue Then
                Me.m_LocationID = If(Me.IsDataKeyInitialised,
                                 Me.GetDataKey(Of Guid).Element1.Value,
                                 Guid.NewGuid)
            End If
            Return CType(Me.m_LocationID, Guid)
        End Get
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=50)>
    Public Property Name() As String
        Get
            Return Me.m_Name
        End Get
        Set(value As String)
            ' Null and empty pass through untrimmed; "  Hall " is stored as "Hall", and setting
            ' "Hall " when the name is already "Hall" raises no change.
            If Not String.IsNullOrEmpty(value) Then value = value.Trim()
            ' Ordinal, case-sensitive comparison, so "hall" versus "Hall" counts as a change, and
            ' Nothing versus an empty string also differs.
            If Not String.Equals(value, Me.m_Name) Then
                Me.m_Name = value
                ' Validation runs on the stored, trimmed value against the descriptor's
                ' 50-character limit.
                ValidateStringProperty(NameDescriptor, Me.m_Name)
                OnPropertyChanged(NameDescriptor)
            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
    Public Property Sequence() As Int32
        Get
            Return Me.m_Sequence
        End Get
        Set(value As Int32)
            ' The change event fires only when the value really differs, so setting the same
            ' number does not mark the entity changed.
            If Not Object.Equals(value, Me.m_Sequence) Then
                Me.m_Sequence = value
                OnPropertyChanged(SequenceDescriptor)
            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
    Public Property IsActive() As Boolean
        Get
            Return Me.m_IsActive
        End Get
        Set(value As Boolean)
            If Not Object.Equals(value, Me.m_IsActive) Then
                Me.m_IsActive = value
                OnPropertyChanged(IsActiveDescriptor)
            End If
        End Set
    End Property

#End Region

#Region " BusinessEntityBase Property Overrides "

    Protected Overrides ReadOnly Property DatabaseTableName() As String
        Get
            Return LOCATION_DATABASE_TABLE
        End Get
    End Property

#End Region

#Region " Loading Public (Shared) "

    ''' <summary>
    ''' The builder creates a new Location per row and fills the key from the LocationID column.
    ''' Other columns are written straight into the fields, so loading skips trimming, validation
    ''' and change notification.
    ''' </summary>
    Public Shared Function GetLoadBuilder3g() As SqlLoadBuilderWithContext(Of Location)
        Dim loadBuilder = OnSiteBusinessEntityBaseWithSavePattern.GetLoadBuilder3G(Of Location)()
        loadBuilder.DatabaseTable = LOCATION_DATABASE_TABLE
        loadBuilder.GetAndSetEntityFactory(Of Guid)(Function() New Location, False).
            AddDataKeyElement(Of Guid)(LocationIDDescriptor,
                                       Sub(x, valueFromDatabase)
                                           x.Element1 = valueFromDatabase
                                       End Sub)
        loadBuilder.AddColumn(Of String, Location)(NameDescriptor, Sub(x, valueFromdatabase) x.m_Name = valueFromdatabase)
        loadBuilder.AddColumn(Of Int32, Location)(SequenceDescriptor, Sub(x, valueFromDatabase) x.m_Sequence = valueFromDatabase)
        loadBuilder.AddColumn(Of Boolean, Location)(IsActiveDescriptor, Sub(x, valueFromDatabase) x.m_IsActive = valueFromDatabase)
        Return loadBuilder.GetSelf
    End Function

    ''' <summary>
    ''' LocationID is flagged as the primary key column; for an unsaved entity this read is what
    ''' fixes its generated Guid.
    ''' </summary>
    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        Dim saveBuilder = MyBase.GetSaveBuilder()
        saveBuilder.AddColumn(LocationIDDescriptor, LocationID).IsPrimaryKeyColumn = True
        saveBuilder.AddColumn(SequenceDescriptor, Sequence)
        saveBuilder.AddColumn(NameDescriptor, Name)
        saveBuilder.AddColumn(IsActiveDescriptor, IsActive)
        Return saveBuilder.GetSelf
    End Function

    ''' <summary>
    ''' Returns every passed defect paired with a bag of its linked locations; defects with no links
    ''' come back with an empty bag. ToDictionary throws if two defects share a PrimaryKey.
    ''' </summary>
    Public Shared Function LoadDefectReferences(defects As IEnumerable(Of DefectActivity),
                                  sqlConn As SqlClient.SqlConnection,
                                  Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As IEnumerable(Of Tuple(Of DefectActivity, Collections.Concurrent.ConcurrentBag(Of Location)))

        Dim defectActivityInspectionDefectRefs = defects.ToDictionary(Function(da) da.PrimaryKey,
                                                                      Function(da) Tuple.Create(da, New Collections.Concurrent.ConcurrentBag(Of Location)))

        ' Batches are grouped by CInt(index / 1000), which rounds half to even. Indexes 0 to 500
        ' form batch 0, 501 to 1499 batch 1, and 1500 to 2500 batch 2. No batch exceeds 1001
        ' items, keeping the per-batch IN parameter count under the SQL Server limit of 2100.
        For Each defectBatch In defects.Select(Function(x, i) Tuple.Create(i, x)).
                                                GroupBy(Function(x) CInt(x.Item1 / 1000)).
                                                Select(Function(x) x.Select(Function(v) v.Item2).ToList).ToList

            ' Now we want to load locations for these inspections defects
            Dim filterOptions As New LocationLoadOptions
            ' The filter table holds only this batch's defects and is dropped when the Using block
            ' ends, so each batch loads only its own locations.
            filterOptions.DefectActivitiesToLoadFor.AddRange(defectBatch)
            Using filterOptions.CreateAndPopulateFilterTable(sqlConn, sqlTrans)
                Dim foundLocations = Load(filterOptions, sqlConn, sqlTrans).ToDictionary(Function(location) location.LocationID)

                Dim referenceQuery As New NewOnSiteSqlLoadBuilder(Of Location)
                referenceQuery.SqlTable = "DefectActivityLocation"
                ' Each link row's LocationID is resolved to the instance loaded above; an ID
                ' missing from foundLocations makes the dictionary lookup throw.
                referenceQuery.SetBusinessEntityConstructorFunction(Of Guid)(
                    DefectActivity.DefectActivityLocationLocationIDColumn,
                    Function(valueFromDatabase) foundLocations(valueFromDatabase))
                referenceQuery.AddColumn(Of Location, Guid)(DefectActivity.DefectActivityLocationActivityIDColumn,
                                                                    Sub(rn, valueFromDatabase)
                                                                        ' The activity ID on the link row picks the defect's
                                                                        ' bag, and the shared Location instance is added to
                                                                        ' it.
                                                                        defectActivityInspectionDefectRefs(valueFromDatabase).Item2.Add(rn)
                                                                    End Sub)
                ' Parameters are numbered per batch (p0, p1, ...), which gives the IN list
                ' "@p0,@p1,...".
                Dim defectActivityIDs = defectBatch.Select(Function(x, i) New SqlClient.SqlParameter("p" + i.ToString, x.PrimaryKey)).ToList
                referenceQuery.WhereBuilder.
                    Where(String.Format("{0}.{1} IN ({2})",
                          referenceQuery.SqlTableAlias,
                          DefectActivity.DefectActivityLocationActivityIDColumn.DatabaseColumnName, String.Join(",", (From p In defectActivityIDs Select "@" + p.ParameterName))))

                referenceQuery.WhereBuilder.AddParameters(defectActivityIDs)
                referenceQuery.BeginLoadEntity = False
                referenceQuery.EndLoadEntity = False
                referenceQuery.Load(sqlConn, sqlTrans)
                referenceQuery = Nothing

            End Using

        Next

        ' Values are taken from the dictionary, so order follows the dictionary rather than being
        ' guaranteed to match the input.
        Return defectActivityInspectionDefectRefs.Values.ToList
    End Function

    Public Shared Function LoadForSelection(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As CsBindingList(Of Location)
        ' Active-only is requested from the query, and IsActive is checked again in memory before
        ' sorting by Sequence ascending.
        Dim results = Load(New LocationLoadOptions With {.RetrieveActiveItemsOnly = True}, sqlConn, sqlTrans)
        Dim sortedByDate = results.Where(Function(rl) rl.IsActive).ToCsBindingList
        sortedByDate.ApplySort(SequenceDescriptor.Name, ListSortDirection.Ascending)
        Return sortedByDate
    End Function

    ''' <summary>
    ''' Works in two queries. First, an EXISTS filter loads each location referenced by a link row
    ''' whose container ID is in the container filter table. Then the link table, joined to that
    ''' filter table, is read to pair each container ID with its location. Table and column names
    ''' are pasted into the SQL text as given.
    ''' </summary>
    Public Shared Function BulkLoadReferences(referenceTableName As String,
                                                               referenceTableContainerIdColumnName As String,
                                                               containerFilterTableName As String,
                                                               containerFilterTableContainerIdColumnName As String,
                                                               sqlConn As SqlClient.SqlConnection,
                                                               Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As IEnumerable(Of (containerID As Guid, reference As Location))

        Dim loadBuilder = GetLoadBuilder3g()
        Dim existsSql As New System.Text.StringBuilder(256)

        existsSql.AppendLine("EXISTS(SELECT TOP 1 NULL FROM <ReferenceTable> ref")
        existsSql.AppendLine("INNER JOIN <ContainerTable> ct ON ref.<ReferenceTableIDColumn> = ct.<ContainerTableIDColumn>")
        existsSql.AppendLine("WHERE <TableAlias>.<LocationIDColumn> = ref.<LocationIDColumn>)")

        ' StringBuilder.Replace substitutes every occurrence, so both <LocationIDColumn>
        ' placeholders receive the same column name.
        existsSql.Replace("<ReferenceTable>", referenceTableName)
        existsSql.Replace("<ContainerTable>", containerFilterTableName)
        existsSql.Replace("<ReferenceTableIDColumn>", referenceTableContainerIdColumnName)
        existsSql.Replace("<ContainerTableIDColumn>", containerFilterTableContainerIdColumnName)
        existsSql.Replace("<TableAlias>", loadBuilder.DatabaseTableAlias)
        existsSql.Replace("<LocationIDColumn>", LocationIDDescriptor.DatabaseColumnName)

        loadBuilder.WhereBuilder.Where(existsSql.ToString)

        Dim foundItems = loadBuilder.Load(sqlConn, sqlTrans)
        loadBuilder = Nothing

        ' Now we have all the Items for the container reference table(could be a large number!)

        Dim loadReferenceBuilder As New NewOnSiteSqlLoadBuilder(Of Location)
        loadReferenceBuilder.SqlTable = referenceTableName
        loadReferenceBuilder.SqlTableJoinQuery = String.Format("INNER JOIN {0} cft On {1}.{2} = cft.{3}",
                                                                   containerFilterTableName,
                                                                   loadReferenceBuilder.SqlTableAlias,
                                                                   referenceTableContainerIdColumnName,
                                                                   containerFilterTableContainerIdColumnName)

        loadReferenceBuilder.BeginLoadEntity = False
        loadReferenceBuilder.EndLoadEntity = False
        ' Link rows are resolved against this dictionary, so every LocationID they carry must have
        ' been returned by the first query.
        Dim foundItemDictionary = foundItems.ToDictionary(Function(x) x.LocationID)

        loadReferenceBuilder.SetBusinessEntityConstructorFunction(Of Guid)(LocationIDDescriptor,
                                                                                Function(valueFromDatabase) foundItemDictionary(valueFromDatabase))

        Dim referenceResults = New ConcurrentBagOfValues(Of Guid, Location)
        ' The container ID column is described on the fly. Each link row adds a (containerID,
        ' location) pair, so a location linked to three containers yields three pairs.
        loadReferenceBuilder.AddColumn(Of Location, Guid)(
                    New BusinessEntityPropertyDescriptor(containerFilterTableContainerIdColumnName, SqlDbType.UniqueIdentifier),
                         Sub(x, valueFromDatabase) referenceResults.Add(valueFromDatabase, x))
        loadReferenceBuilder.Load(sqlConn, sqlTrans)

        Return referenceResults.Select(Function(x) (x.Value1, x.Value2)).ToList
    End Function

    ''' <summary>
    ''' Loads every location when the options create no filter table; otherwise only rows whose ID
    ''' appears in the filter table. The result is sorted by Sequence ascending.
    ''' </summary>
    Public Shared Function Load(loadOptions As LocationLoadOptions, sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As LocationCollection
        Dim items As LocationCollection = New LocationCollection

        Dim itemLoadBuilder = GetLoadBuilder3g()

        Using loadOptions.CreateAndPopulateFilterTable(sqlConn, sqlTrans)

            If loadOptions.WasFilterTableCreated Then
                Dim filterJoinSql As System.Text.StringBuilder = New System.Text.StringBuilder(56)
                ' <IDColumn> fills both sides of the join, so the filter table must name its ID
                ' column exactly like Location's ID column.
                filterJoinSql.Append("INNER JOIN <FilterTable> ft ON <TableAlias>.<IDColumn> = ft.<IDColumn>")
                filterJoinSql.Replace("<FilterTable>", loadOptions.FilterTableName)
                filterJoinSql.Replace("<TableAlias>", itemLoadBuilder.DatabaseTableAlias)
                filterJoinSql.Replace("<IDColumn>", LocationIDDescriptor.DatabaseColumnName)
                itemLoadBuilder.DatabaseTableJoinQuery = filterJoinSql.ToString
            End If

            ' Loading happens inside the Using so the filter table still exists while the query
            ' runs.
            items.AddRangeFromDatabase(itemLoadBuilder.Load(sqlConn, sqlTrans))

        End Using
        itemLoadBuilder = Nothing

        items.ApplySort(SequenceDescriptor.Name, ListSortDirection.Ascending)
        Return items
    End Function

#End Region

#Region " Other Public (Overridable) Methods "

    ''' <summary>
    ''' AndAlso skips the usage queries when the base check already refuses deletion.
    ''' </summary>
    Public Overrides Function CanDeleteFromDatabase(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Boolean
        Return (MyBase.CanDeleteFromDatabase(sqlConn, sqlTrans) AndAlso Not IsUsed(sqlConn, sqlTrans))
    End Function

    ''' <summary>
    ''' With no connection given, it opens its own and calls itself once with it. It then checks the
    ''' five link tables in turn and returns True at the first one that references this LocationID.
    ''' </summary>
    Public Function IsUsed(Optional sqlConn As SqlClient.SqlConnection = Nothing, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Boolean
        If sqlConn Is Nothing Then
            Using conn = Connectivity.GetSqlConnection
                conn.Open()
                Return IsUsed(conn, Nothing)
            End Using
        Else
            ' Queries run on the supplied transaction when one is given, so uncommitted links in
            ' that transaction are seen.
            If DoesValueOccurInTable("DefectActivityLocation", DefectActivity.DefectActivityLocationLocationIDColumn.DatabaseColumnName, LocationID, sqlConn, sqlTrans, "dbo") Then Return True
            If DoesValueOccurInTable("InspectionDefectLocation", InspectionDefect.InspectionDefectLocation_LocationIDColumn.DatabaseColumnName, LocationID, sqlConn, sqlTrans, "dbo") Then Return True
            If DoesValueOccurInTable("JobLocation", Job.JobLocationLocationIDColumn.DatabaseColumnName, LocationID, sqlConn, sqlTrans, "dbo") Then Return True
            If DoesValueOccurInTable("InspectionQuestionLocation", InspectionQuestion.InspectionQuestionLocationLocationIDColumn.DatabaseColumnName, LocationID, sqlConn, sqlTrans, "dbo") Then Return True
            If DoesValueOccurInTable("WorkflowTemplateLocation", WorkflowTemplate.WorkflowTemplateLocationLocationIDColumn.DatabaseColumnName, LocationID, sqlConn, sqlTrans, "dbo") Then Return True
            Return False
        End If
    End Function

    ''' <summary>
    ''' The count returned is the rows removed from the reference table plus, when syncOffline is
    ''' set, the rows written to the offline sync log as a delete.
    ''' </summary>
    Public Shared Function SaveDeletedReference(location As Location, ownerID As Guid, referenceTable As String, referenceOwnerIDColumn As String, referenceLocationIDColumn As String, syncOffline As Boolean, sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Dim recordsAffected As Integer = DataHelperModule.SaveDeletedReference(referenceTable, referenceOwnerIDColumn, ownerID, referenceLocationIDColumn, location.LocationID, sqlConn, sqlTrans)
        If syncOffline Then
            recordsAffected += OfflineSyncLog.InsertLocationReference(referenceTable, referenceOwnerIDColumn, ownerID, location, OfflineSyncLog.ActionEnum.Delete, sqlConn, sqlTrans)
        End If
        Return recordsAffected
    End Function

    ''' <summary>
    ''' Mirrors SaveDeletedReference but records the offline log entry with the Insert action.
    ''' </summary>
    Public Shared Function SaveCreatedReferenace(location As Location, ownerID As Guid, referenceTable As String, referenceOwnerIDColumn As String, referenceLocationIDColumn As String, syncOffline As Boolean, sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Dim recordsAffected As Integer = DataHelperModule.SaveCreatedReference(referenceTable, referenceOwnerIDColumn, ownerID, referenceLocationIDColumn, location.LocationID, sqlConn, sqlTrans)
        If syncOffline Then
            recordsAffected += OfflineSyncLog.InsertLocationReference(referenceTable, referenceOwnerIDColumn, ownerID, location, OfflineSyncLog.ActionEnum.Insert, sqlConn, sqlTrans)
        End If
        Return recordsAffected
    End Function

#End Region

#Region " LocationCollection "

    ''' <summary>
    ''' Keeps each item's Sequence consistent with its position, but only while the list is sorted
    ''' by Sequence ascending.
    ''' </summary>
    Public Class LocationCollection
        Inherits BusinessEntityCollection(Of Location)

#Region " Arrangement "

        ''' <summary>
        ''' After re-sorting, a move is refused (Nothing) unless the list is sorted by Sequence
        ''' ascending. An item still at Int32.MinValue first gets max + 1. The two neighbours then
        ''' swap Sequence values: A(1), B(2) and MoveUp(B) give B 1 and A 2.
        ''' </summary>
        Public Overrides Function MoveUp(AlterationLocationMovingUp As Location) As Location
            ReSort()
            If Not Me.IsSortedBySequenceAscending() Then Return Nothing
            If AlterationLocationMovingUp.Sequence = Int32.MinValue Then
                AlterationLocationMovingUp.Sequence = Me.GetNextSequenceNumber
            End If
            Dim locationBeforeUs = MyBase.MoveUp(AlterationLocationMovingUp)
            If locationBeforeUs IsNot Nothing Then
                Dim tmp As Int32 = AlterationLocationMovingUp.Sequence
                AlterationLocationMovingUp.Sequence = locationBeforeUs.Sequence
                locationBeforeUs.Sequence = tmp
            End If
            Return locationBeforeUs
        End Function

        ''' <summary>
        ''' Renumbers 0 to n-1 in Sequence order. OrderBy is stable, so ties keep their list order:
        ''' sequences 5, 5, 9 become 0, 1, 2.
        ''' </summary>
        Public Sub Resequence()
            Dim sorted = (From s In Me Order By s.Sequence).ToList
            sorted.ForEachWithIndex(Sub(s, i)
                                        s.Sequence = i
                                    End Sub)
        End Sub

        ''' <summary>
        ''' Same guard as MoveUp. If the neighbour's Sequence is Int32.MaxValue the list is
        ''' renumbered first, and the swap then uses the compact values.
        ''' </summary>
        Public Overrides Function MoveDown(AlterationLocationMovingDown As Location) As Location
            ReSort()
            If Not Me.IsSortedBySequenceAscending() Then Return Nothing
            Dim locationBeforeUs = MyBase.MoveDown(AlterationLocationMovingDown)
            If locationBeforeUs IsNot Nothing Then
                If locationBeforeUs.Sequence = Int32.MaxValue Then
                    Me.Resequence()
                End If
                Dim tmp As Int32 = AlterationLocationMovingDown.Sequence
                AlterationLocationMovingDown.Sequence = locationBeforeUs.Sequence
                locationBeforeUs.Sequence = tmp
            End If
            Return locationBeforeUs
        End Function

        ''' <summary>
        ''' True only when the binding sort is on Sequence ascending and each item's Sequence is not
        ''' less than the one before it. An empty list passes the item check.
        ''' </summary>
        Public Function IsSortedBySequenceAscending() As Boolean
            Return (Me.IsSortedCore And
                    Me.SortDirectionCore = ListSortDirection.Ascending AndAlso
                    String.Equals(Me.SortPropertyCore.Name, Location.SequenceDescriptor.Name) AndAlso
                    Me.Select(Function(s, i) i).All(Function(index) index = 0 OrElse Not Me.Item(index).Sequence < Me.Item(index - 1).Sequence))
        End Function

        ''' <summary>
        ''' Throws on an empty collection, and VB's checked arithmetic throws if the maximum is
        ''' already Int32.MaxValue.
        ''' </summary>
        Private Function GetNextSequenceNumber() As Int32
            Return (From s In Me Select s.Sequence).Max + 1
        End Function

        ''' <summary>
        ''' Outside loading, the new item takes its insertion index as Sequence and the list is then
        ''' renumbered. Inserting at 1 into 0, 1, 2 gives 0, 1(new), 1, 2, which the stable renumber
        ''' turns into 0, 1, 2, 3 with the new item second.
        ''' </summary>
        Protected Overrides Sub InsertItem(index As Integer, item As Location)
            If Not item.IsLoading And IsSortedBySequenceAscending() Then item.Sequence = index
            MyBase.InsertItem(index, item)
            If Not item.IsLoading And IsSortedBySequenceAscending() Then Resequence()
        End Sub

        ''' <summary>
        ''' Removal closes the gap: removing the middle of 0, 1, 2 leaves 0, 1.
        ''' </summary>
        Protected Overrides Sub OnItemRemoved(item As Location)
            MyBase.OnItemRemoved(item)
            Resequence()
        End Sub

#End Region

    End Class

#End Region

#Region " LocationReferenceCollection "

    ''' <summary>
    ''' Equality by data key means two separate instances with the same LocationID count as the same
    ''' reference.
    ''' </summary>
    Public Class LocationReferenceCollection
        Inherits BusinessEntityReferenceCollection(Of Location)

        Public Sub New()
            MyBase.New()
            BusinessEntityEqualityComparer = IDataKeySupport.GetComparerByDataKey
        End Sub

    End Class

#End Region

#Region " Validation "

    ''' <summary>
    ''' Name is rechecked here as well as in its setter, because loaded values bypass the setter.
    ''' </summary>
    Public Overrides Sub Validate()
        MyBase.Validate()
        ValidateStringProperty(NameDescriptor, Me.Name)
    End Sub

#End Region

End Class
