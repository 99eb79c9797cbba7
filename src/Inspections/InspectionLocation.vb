' Maps an inspection-location row to an entity that links one inspection to one location, with a
' not-applicable flag and a late-loaded list of inspection answers. The shared Load builds
' entities from cached inspections and locations, can fetch answers for all of them in one query
' and attach them, and only then ends loading for the whole list. Saving writes the row's columns
' and logs an offline-sync insert for new rows. Save, cancel and end-of-load calls are passed on
' to the answers list only when it has been loaded. Deleting loads and clears the answers so they
' are removed before the row itself.
Imports FenvoRix.Foundation

Namespace Inspections
    Public Class InspectionLocation
        Inherits OnSiteBusinessEntityBaseWithSavePattern
        Implements IPrimaryKey(Of Guid), OfflineSyncLog.IOfflineSynchronisable

#Region " Descriptors "

        Public Shared ReadOnly InspectionLocationIDDescriptor As BusinessEntityPropertyDescriptor
        Public Shared ReadOnly InspectionDescriptor As BusinessEntityPropertyDescriptor
        Public Shared ReadOnly LocationDescriptor As BusinessEntityPropertyDescriptor
        Public Shared ReadOnly NotApplicableDescriptor As BusinessEntityPropertyDescriptor
        Public Shared ReadOnly InspectionAnswersDescriptor As BusinessEntityPropertyDescriptor

#End Region

#Region " Private Members "

        ''' <summary>
        ''' Empty until PrimaryKey is first read, which fills it once and keeps it fixed for the
        ''' life of the entity.
        ''' </summary>
        Private m_InspectionLocationID As Nullable(Of Guid)
        Private m_Inspection As Inspection
        Private m_Location As Location
        Private m_NotApplicable As Boolean
        ''' <summary>
        ''' Nothing until first filled through EnsureInspectionAnswersAreLateLoaded; the save,
        ''' cancel and end hooks test for Nothing, so answers never touched cause no extra work.
        ''' </summary>
        Private m_InspectionAnswers As PersistedList(Of InspectionAnswer)

#End Region

        ''' <summary>
        ''' Constructor for a new row; the ID is not assigned here but on the first read of
        ''' PrimaryKey.
        ''' </summary>
        Public Sub New(inspection As Inspection, location As Location)
            Me.New()
            Me.m_Inspection = inspection
            Me.m_Location = location
        End Sub

        ''' <summary>
        ''' Used by the load factory, which then sets the inspection, location and flag straight
        ''' from database columns.
        ''' </summary>
        Private Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Reads PrimaryKey, so building the key also fixes the GUID that identifies this row.
        ''' </summary>
        Protected Overrides Function GetNewDataKey() As DataKey
            Dim newKey As New DataKey(Of Guid)
            newKey.Element1 = newKey.GetNewElement(InspectionLocationIDDescriptor, PrimaryKey)
            Return newKey
        End Function

#Region " Public Properties "

        <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
        Public ReadOnly Property PrimaryKey As Guid Implements IPrimaryKey(Of Guid).PrimaryKey
            Get
                ' An entity built by the loader has an initialised data key, so the stored ID is
                ' reused; a newly constructed one gets Guid.NewGuid once, and every later read
                ' returns that same value.
                If Not m_InspectionLocationID.HasValue Then
                    m_InspectionLocationID = If(IsDataKeyInitialised, GetDataKey(Of Guid)().Element1.Value, Guid.NewGuid)
                End If
                Return m_InspectionLocationID.Value
            End Get
        End Property

        ''' <summary>
        ''' Stored as the InspectionID column; with no setter, only the constructor or the load
        ''' builder sets it.
        ''' </summary>
        <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="InspectionID")>
        Public ReadOnly Property Inspection As Inspection
            Get
                Return m_Inspection
            End Get
        End Property

        <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="LocationID")>
        Public ReadOnly Property Location As Location
            Get
                Return m_Location
            End Get
        End Property

        ''' <summary>
        ''' The only property marked editable offline, and the only plain value the load builder
        ''' reads back besides the two keys.
        ''' </summary>
        <BusinessEntityPropertyDescriptor(SqlDbType.Bit, EditableOffline:=True)>
        Public Property NotApplicable As Boolean
            Get
                Return m_NotApplicable
            End Get
            Set(value As Boolean)
                ' Only a real change updates the inspection's denormalised answer fields and
                ' raises change notification. Inspection is used without a check, so it must be
                ' set before this flag changes.
                If Not Object.Equals(value, m_NotApplicable) Then
                    m_NotApplicable = value
                    Inspection.UpdateAnswerDenormalisedFields()
                    OnPropertyChanged(NotApplicableDescriptor)
                End If
            End Set
        End Property

        <BusinessEntityPropertyDescriptor()>
        Public ReadOnly Property InspectionAnswers As PersistedList(Of InspectionAnswer)
            Get
                ' Any read can trigger a database load the first time.
                EnsureInspectionAnswersAreLateLoaded()
                Return m_InspectionAnswers
            End Get
        End Property

        Public Overrides ReadOnly Property HasErrors As Boolean
            Get
                ' Or evaluates both sides, so reading HasErrors always late-loads the answers as
                ' well.
                Return MyBase.HasErrors Or InspectionAnswers.HasErrors
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Same table name as DatabaseTableName, given to OfflineSyncLog when it records this
        ''' entity.
        ''' </summary>
        Public ReadOnly Property OfflineSyncTableName As String Implements OfflineSyncLog.IOfflineSynchronisable.OfflineSyncTableName
            Get
                Return INSPECTION_LOCATION_DATABASE_TABLE
            End Get
        End Property

#Region " Behaviour "

        ''' <summary>
        ''' Counts answers flagged to create a defect, loading them first if needed; five answers
        ''' with two flagged gives 2.
        ''' </summary>
        Public Function GetDefectCreationCount() As Integer
            Return Me.InspectionAnswers.AsEnumerable.Count(Function(x) x.ShouldCreateDefect)
        End Function

        Public Overrides Sub Validate()
            MyBase.Validate()
            ' Validation cascades to every answer, which forces the answers to load.
            Me.InspectionAnswers.Validate()
        End Sub

#Region "IsSaved"
        ''' <summary>
        ''' Answers are cancelled only when already loaded, so cancelling never forces a database
        ''' load.
        ''' </summary>
        Protected Overrides Sub CancelSaveEntityInternal()
            MyBase.CancelSaveEntityInternal()
            If m_InspectionAnswers IsNot Nothing Then m_InspectionAnswers.CancelSaveEntities()
        End Sub

        Protected Overrides Sub EndSaveEntityInternal()
            MyBase.EndSaveEntityInternal()
            If m_InspectionAnswers IsNot Nothing Then m_InspectionAnswers.EndSaveEntities()
        End Sub

#End Region

#Region "IsLoaded"

        Protected Overrides Sub EndLoadEntityInternal()
            MyBase.EndLoadEntityInternal()
            If m_InspectionAnswers IsNot Nothing Then m_InspectionAnswers.EndLoadEntities()
        End Sub

        Protected Overrides Sub CancelLoadEntityInternal()
            MyBase.CancelLoadEntityInternal()
            ' Each answer's load is cancelled one by one, while EndLoadEntityInternal ends the
            ' whole list in one call.
            If m_InspectionAnswers IsNot Nothing Then m_InspectionAnswers.ForEach(Sub(x) x.CancelLoadEntity())
        End Sub

#End Region

#Region "Business logic validation"

        ''' <summary>
        ''' Rules come from the nested regulator, given the logged-in user and the request converted
        ''' from the permission assister.
        ''' </summary>
        Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean
            Dim regulator As New InspectionLocationBusinessRuleRegulator
            Return regulator.DoBusinessRulesSupport(User.CurrentlyLoggedInUser, permissionAssister.ConvertToUserWorkRequestDeclaration, Me)
        End Function

        Public Class InspectionLocationBusinessRuleRegulator
            Implements IBusinessRuleRegulator(Of InspectionLocation)

            ''' <summary>
            ''' Fails on a missing entity or inspection, on a completed inspection, and on an
            ''' inspection whose user is not the same object as thisUser; only the owner of an open
            ''' inspection passes.
            ''' </summary>
            Public Function DoBusinessRulesSupport(thisUser As User, requestedWork As UserWorkRequestDeclaration, toEntity As InspectionLocation) As Boolean Implements IBusinessRuleRegulator(Of InspectionLocation).DoBusinessRulesSupport

                If toEntity Is Nothing OrElse toEntity.Inspection Is Nothing Then
                    Return False
                ElseIf toEntity.Inspection.Complete = True Then
                    Return False
                ElseIf toEntity.Inspection?.User IsNot thisUser Then
                    Return False
                Else
                    Return True
                End If
            End Function

        End Class

        Public Class InspectionLocationPermissionRetriever
            Inherits PermissionRetriever(Of InspectionLocation)
            Implements IPermissionRetriever(Of InspectionLocation)

            Public Overloads Function GetPermissionID(thisUser As User, requestedWork As UserWorkRequestDeclaration, toEntity As InspectionLocation) As String Implements IPermissionRetriever(Of InspectionLocation).GetPermissionID
                ' Passes the entity, the request type and the request converted back to a
                ' permission assister to the base lookup.
                Return MyBase.GetPermissionId(toEntity, requestedWork.RequestType, requestedWork.ConvertToPermissionAssister)
            End Function

        End Class

#End Region

#End Region

        Protected Overrides ReadOnly Property DatabaseTableName As String
            Get
                Return INSPECTION_LOCATION_DATABASE_TABLE
            End Get
        End Property

        ''' <summary>
        ''' Entities are resolved against the given collections by key, not loaded. A row whose
        ''' inspection or location ID is missing from them makes the dictionary lookup throw
        ''' KeyNotFoundException, and duplicate keys in either collection make ToDictionary throw
        ''' ArgumentException.
        ''' </summary>
        Private Shared Function GetLoadBuilder(locations As IEnumerable(Of Location), inspections As IEnumerable(Of Inspection)) As SqlLoadBuilderWithContext(Of InspectionLocation)
            Dim retVal = GetLoadBuilder3G(Of InspectionLocation)()

            retVal.DatabaseTable = InspectionLocation.INSPECTION_LOCATION_DATABASE_TABLE

            ' Each entity comes from the parameterless constructor, and the ID column becomes
            ' element 1 of its data key, which PrimaryKey then reads.
            retVal.GetAndSetEntityFactory(Of Guid)(Function() New InspectionLocation).AddDataKeyElement(InspectionLocationIDDescriptor, Sub(key As DataKey(Of Guid), valueFromDatabase As DataKeyElement(Of Guid)) key.Element1 = valueFromDatabase)

            Dim inspectionsDictionary = inspections.ToDictionary(Function(x) x.PrimaryKey)
            retVal.AddColumn(Of Guid, InspectionLocation)(InspectionDescriptor, Sub(i, valueFromDatabase) i.m_Inspection = inspectionsDictionary(valueFromDatabase))
            Dim locationsDictionary = locations.ToDictionary(Function(x) x.LocationID)
            retVal.AddColumn(Of Guid, InspectionLocation)(LocationDescriptor, Sub(i, valueFromDatabase) i.m_Location = locationsDictionary(valueFromDatabase))
            retVal.AddColumn(Of Boolean, InspectionLocation)(NotApplicableDescriptor, Sub(i, valueFromDatabase) i.m_NotApplicable = valueFromDatabase) ' Only editable offline

            Return retVal.GetSelf

        End Function

#Region "Save"
        ''' <summary>
        ''' Writes the ID as the primary key plus the inspection, location and flag columns;
        ''' Inspection and Location must both be set.
        ''' </summary>
        Protected Overrides Function GetSaveBuilder() As SqlBuilder
            Dim builder = MyBase.GetSaveBuilder

            builder.AddColumn(InspectionLocationIDDescriptor, PrimaryKey).IsPrimaryKeyColumn = True
            builder.AddColumn(InspectionDescriptor, Inspection.PrimaryKey)
            builder.AddColumn(LocationDescriptor, Me.Location.LocationID)
            builder.AddColumn(NotApplicableDescriptor, NotApplicable)

            ' Only new rows get a pre-save step that records an Insert action for this entity in
            ' the offline sync log, using the connection and transaction it is called with.
            If PersistenceState = IPersistenceState.PersistenceStateEnum.IsNew Then
                Dim anonymous = Function(sqlConn As SqlClient.SqlConnection, sqlTrans As SqlClient.SqlTransaction)
                                    Return OfflineSyncLog.Insert(CType(Me, OfflineSyncLog.IOfflineSynchronisable), OfflineSyncLog.ActionEnum.Insert, sqlConn, sqlTrans)
                                End Function
                builder.AddPreSaveFunction(anonymous)
            End If

            Return builder.GetSelf
        End Function
#End Region

#Region "Late Loading"

        ''' <summary>
        ''' Delegates to LateLoadHelper with a loader that queries answers for this location's ID
        ''' alone and passes Me as the cached location. The optional connection and transaction let
        ''' callers such as SaveDeleted load inside their own transaction.
        ''' </summary>
        Public Sub EnsureInspectionAnswersAreLateLoaded(Optional sqlConn As SqlClient.SqlConnection = Nothing, Optional sqlTrans As SqlClient.SqlTransaction = Nothing, Optional includeDocuments As Boolean = False)
            LateLoadHelper.EnsurePersistedListIsLateLoaded(Of InspectionAnswer)(Me, Function(connection, transaction, token)
                                                                                       Dim answerLoadOptions As New InspectionAnswerLoadOptions
                                                                                       answerLoadOptions.InspectionLocationIDs.Add(Me.PrimaryKey)
                                                                                       answerLoadOptions.CachedInspectionLocations.Add(Me)
                                                                                       answerLoadOptions.IncludeDocuments = includeDocuments
                                                                                       Return InspectionAnswer.Load(answerLoadOptions, connection, transaction)
                                                                                   End Function, m_InspectionAnswers, InspectionAnswersDescriptor, Connectivity.GetConnection, sqlConn, sqlTrans)
        End Sub

#End Region

#Region "DB Schema"

        ''' <summary>
        ''' Missing cached locations are filled by loading locations with default options. Cached
        ''' inspections are required, because GetLoadBuilder resolves every row's inspection from
        ''' them.
        ''' </summary>
        Public Shared Function Load(loadOptions As InspectionLocationLoadOptions, sqlConn As System.Data.SqlClient.SqlConnection, Optional sqlTrans As System.Data.SqlClient.SqlTransaction = Nothing) As List(Of InspectionLocation)
            If loadOptions.CachedLocations.IsNullOrEmpty Then loadOptions.CachedLocations.AddRange(Location.Load(New LocationLoadOptions, sqlConn, sqlTrans))
            If loadOptions.CachedInspections.IsNullOrEmpty Then Throw New Exception("Inspection Locations must always have Inspections cached.")

            ' The filter table lives for this Using block; the query is joined to it only when one
            ' was created.
            Using loadOptions.CreateAndPopulateFilterTable(sqlConn, sqlTrans)
                Dim builder = GetLoadBuilder(loadOptions.CachedLocations, loadOptions.CachedInspections)
                If loadOptions.WasFilterTableCreated Then
                    Dim sqlJoin As New Text.StringBuilder(64)
                    ' With a filter table named #Filter and a column named InspectionLocationID,
                    ' this becomes INNER JOIN #Filter ft ON t.InspectionLocationID =
                    ' ft.InspectionLocationID.
                    sqlJoin.AppendLine("INNER JOIN <FilterTable> ft ON t.<InspectionLocationIDColumn> = ft.<InspectionLocationIDColumn>")
                    sqlJoin.Replace("<FilterTable>", loadOptions.FilterTableName)
                    sqlJoin.Replace("<InspectionLocationIDColumn>", InspectionLocationIDDescriptor.DatabaseColumnName)
                    builder.DatabaseTableJoinQuery = sqlJoin.ToString
                End If
                ' Ending the load is held back so answers can be attached first; EndLoadEntities
                ' runs on the full list afterwards.
                builder.EndLoadData = False
                Dim loadedList = builder.Load(sqlConn, sqlTrans)

                ' Answers for all loaded locations come from one query that reuses these options,
                ' and each answer is added to its own location's list.
                If loadOptions.IncludeInspectionAnswers Then
                    Dim answerLoadOptions = New InspectionAnswerLoadOptions
                    answerLoadOptions.CachedInspectionLocations.AddRange(loadedList)
                    answerLoadOptions.InspectionLocationLoadOptions = loadOptions
                    answerLoadOptions.IncludeDocuments = loadOptions.IncludeDocuments
                    Dim inspectionAnswerList = InspectionAnswer.Load(answerLoadOptions, sqlConn, sqlTrans)
                    ' Ensure their inspection locations are populated
                    inspectionAnswerList.ForEach(Sub(x)
                                                     x.InspectionLocation.InspectionAnswers.Add(x)
                                                 End Sub)
                End If

                ' Runs only after answers are attached, so ending each location's load also
                ' reaches any answers list it now holds through EndLoadEntityInternal.
                loadedList.EndLoadEntities()
                Return loadedList
            End Using
        End Function

        ''' <summary>
        ''' Base dependencies are saved first, then the answers only if they were loaded; the result
        ''' sums rows from both.
        ''' </summary>
        Protected Overrides Function SaveDependencies(sqlConn As System.Data.SqlClient.SqlConnection, Optional sqlTrans As System.Data.SqlClient.SqlTransaction = Nothing) As Integer
            Dim updatedRows As Integer = MyBase.SaveDependencies(sqlConn, sqlTrans)
            If m_InspectionAnswers IsNot Nothing Then
                updatedRows += Save(m_InspectionAnswers, sqlConn, sqlTrans)
            End If
            Return updatedRows
        End Function

        ''' <summary>
        ''' Answers, with documents, are loaded inside the same transaction and cleared, so saving
        ''' the emptied list removes them before the base deletes this row; the counts are added.
        ''' </summary>
        Protected Overrides Function SaveDeleted(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
            Dim updatedRows As Integer = 0
            Me.EnsureInspectionAnswersAreLateLoaded(sqlConn, sqlTrans, True)
            Me.InspectionAnswers.Clear()
            updatedRows += Save(Me.InspectionAnswers, sqlConn, sqlTrans)
            Return updatedRows + MyBase.SaveDeleted(sqlConn, sqlTrans)
        End Function

#End Region

#Region " Constants "

        Public Const INSPECTION_LOCATION_DATABASE_TABLE As String = "InspectionLocation"

#End Region

    End Class

    ''' <summary>
    ''' Options read by InspectionLocation.Load: ForInspections filters the query, the cached lists
    ''' supply the objects that rows link to, and the flags choose whether answers and their
    ''' documents are loaded.
    ''' </summary>
    Public Class InspectionLocationLoadOptions
        Inherits OnSiteBusinessEntityLoadOptions

        Public Sub New()
            ' Asks the base options to give the temporary filter table a primary key.
            CreatePrimaryKeyOnTempTable = True
        End Sub

        Public ReadOnly Property ForInspections As New List(Of Inspection)
        Public ReadOnly Property CachedLocations As New List(Of Location)
        Public ReadOnly Property CachedInspections As New List(Of Inspection)
        Public Property IncludeInspectionAnswers As Boolean
        Public Property IncludeDocuments As Boolean

        Protected Overrides Function GetPopulatedQueryBuilder() As Foundation.BusinessEntityLoadOptions.LoadOptionsQueryBuilder
            Dim builder = MyBase.GetPopulatedQueryBuilder

            builder.PrimaryTable = New Foundation.BusinessEntityLoadOptions.LoadOptionsQueryBuilderTable With {.TableName = InspectionLocation.INSPECTION_LOCATION_DATABASE_TABLE, .TableAlias = "il"}
            builder.PrimaryKeyColumns.Add(InspectionLocation.InspectionLocationIDDescriptor)

            ' An empty ForInspections adds no inspection filter here.
            If ForInspections.Any Then builder.AddIDInCollectionFilter(InspectionLocation.InspectionDescriptor, ForInspections.Select(Function(x) x.PrimaryKey))

            Return builder
        End Function

    End Class
End Namespace
