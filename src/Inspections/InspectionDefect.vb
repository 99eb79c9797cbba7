' Defines the inspection defect entity: three free-text fields, a link to its parent inspection
' and service type, an ordering number, and late-loaded collections of locations and attached
' documents. Setters validate and raise change notifications, and Validate re-runs every check
' together. Loading builds rows through a SQL load builder that resolves parent inspections and
' service types from caller-supplied lists, then bulk-fills documents and locations before ending
' the load. Saving trims the text, writes the row, and saves document and location link rows as
' dependencies. Deletion removes the link rows first, and the defect can be turned into a
' DefectActivity.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports FenvoRix.Foundation
Imports FenvoRix.OnSiteBusinessEntities.OfflineSyncLog

Namespace Inspections
    <DebuggerDisplay("InspectionDefect Description = {Description} Detail = {Detail} Action = {Action}")>
    Public Class InspectionDefect
        Inherits OnSiteBusinessEntityBaseWithSavePattern
        Implements IDocumentContainer
        Implements IOfflineSynchronisable
        Implements ISequencedItem

        ''' <summary>
        ''' Decides whether the current user may act on a defect, and is called from
        ''' IsBusinessRuleCompliant further down.
        ''' </summary>
        Public Class InspectionDefectBusinessRuleRegulator
            Implements IBusinessRuleRegulator(Of InspectionDefect)

            ''' <summary>
            ''' Returns False when there is no entity or no parent inspection, when that inspection
            ''' is marked complete, or when the inspection's user is not the given user; otherwise
            ''' returns True.
            ''' </summary>
            Public Function DoBusinessRulesSupport(thisUser As User, requestedWork As UserWorkRequestDeclaration, toEntity As InspectionDefect) As Boolean Implements IBusinessRuleRegulator(Of InspectionDefect).DoBusinessRulesSupport
                If toEntity Is Nothing OrElse toEntity.Inspection Is Nothing Then Return False
                If toEntity.Inspection.Complete Then Return False
                Dim currentUser As User = toEntity.Inspection?.User
                ' IsNot compares references, so thisUser must be the very User instance held by
                ' the inspection. An equal but separately loaded User object is refused.
                If currentUser IsNot thisUser Then Return False
                Return True
            End Function

        End Class

        Public Class InspectionQuestionPermissionRetriever
            Inherits PermissionRetriever(Of InspectionDefect)
            Implements IPermissionRetriever(Of InspectionDefect)

            ''' <summary>
            ''' Passes the entity, the request type and the request converted to a permission
            ''' assister on to the base class's GetPermissionId.
            ''' </summary>
            Public Overloads Function GetPermissionID(thisUser As User, requestedWork As UserWorkRequestDeclaration, toEntity As InspectionDefect) As String Implements IPermissionRetriever(Of InspectionDefect).GetPermissionID
                Return GetPermissionId(toEntity, requestedWork.RequestType, requestedWork.ConvertToPermissionAssister)
            End Function

        End Class

        Private Class InspectionDefectPermissionAssister
            Inherits IDocumentContainer.DocumentPermissionAssister

            ''' <summary>
            ''' The base document-container checks must pass first; this type adds no further rule
            ''' of its own.
            ''' </summary>
            Public Overrides Function IsBusinessRuleCompliant(ByVal permissionAssister As PermissionAssister) As Boolean
                If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then Return False

                Return True
            End Function

        End Class

        ''' <summary>
        ''' Describes the key column; GetNewDataKey, the load builder, the save builder, the
        ''' filter-table join and SaveDeleted all use it.
        ''' </summary>
        Public Shared ReadOnly InspectionDefectIDDescriptor As BusinessEntityPropertyDescriptor
        Private m_InspectionDefectID As Guid?
        <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
        Public ReadOnly Property PrimaryKey As Guid Implements IPrimaryKey(Of Guid).PrimaryKey
            Get
                ' Assigns the key lazily and caches it in the nullable field. A loaded entity
                ' takes the GUID from its data key; a new one gets a fresh GUID on first read and
                ' keeps it from then on, so GetNewDataKey and the save builder see the same value.
                If Not m_InspectionDefectID.HasValue Then m_InspectionDefectID = If(IsDataKeyInitialised(), GetDataKey(Of Guid)().Element1.Value, System.Guid.NewGuid)
                Return m_InspectionDefectID.Value
            End Get
        End Property

        Public Shared ReadOnly DescriptionDescriptor As BusinessEntityPropertyDescriptor
        Private m_Description As String
        <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, EditableOffline:=True, MaxLength:=250)>
        Public Property Description As String
            Get
                Return m_Description
            End Get
            Set(value As String)
                ' String.Equals is null-safe, so setting Nothing over Nothing (or an identical
                ' string) raises no validation and no notification.
                If Not String.Equals(value, m_Description) Then
                    m_Description = value
                    ' Only the trimmed copy is validated. The stored value keeps its whitespace
                    ' until BeginSaveEntityInternal trims it at save time.
                    ValidateStringProperty(DescriptionDescriptor, Description?.Trim)
                    OnPropertyChanged(DescriptionDescriptor)
                End If
            End Set
        End Property

        Public Shared ReadOnly DetailDescriptor As BusinessEntityPropertyDescriptor
        Private m_Detail As String
        <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, EditableOffline:=True, MaxLength:=1073741823, IsNullable:=True)>
        Public Property Detail As String
            Get
                Return m_Detail
            End Get
            Set(value As String)
                ' Follows the same compare, store, validate trimmed and notify steps as
                ' Description.
                If Not String.Equals(value, m_Detail) Then
                    m_Detail = value
                    ValidateStringProperty(DetailDescriptor, Detail?.Trim)
                    OnPropertyChanged(DetailDescriptor)
                End If
            End Set
        End Property

        Public Shared ReadOnly ActionDescriptor As BusinessEntityPropertyDescriptor
        Private m_Action As String
        <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, EditableOffline:=True, MaxLength:=1073741823, IsNullable:=True)>
        Public Property Action As String
            Get
                Return m_Action
            End Get
            Set(value As String)
                ' Follows the same pattern again; Action is also copied into the DefectAction of
                ' activities built by CreateDefectActivity.
                If Not String.Equals(value, m_Action) Then
                    m_Action = value
                    ValidateStringProperty(ActionDescriptor, Action?.Trim)
                    OnPropertyChanged(ActionDescriptor)
                End If
            End Set
        End Property

        Public Shared ReadOnly InspectionDescriptor As BusinessEntityPropertyDescriptor
        Private m_Inspection As Inspection
        <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="InspectionID")>
        Public Property Inspection As Inspection
            Get
                Return m_Inspection
            End Get
            Set(value As Inspection)
                ' No validation runs here. A missing Inspection shows up only when it is
                ' dereferenced, for example in DocumentContainerId, CreateDefectActivity or
                ' GetSaveBuilder.
                If Not Object.Equals(m_Inspection, value) Then
                    m_Inspection = value
                    OnPropertyChanged(InspectionDescriptor)
                End If
            End Set
        End Property

        Public Shared ReadOnly ServiceTypeDescriptor As BusinessEntityPropertyDescriptor
        Private m_ServiceType As ServiceType
        <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, EditableOffline:=True, DatabaseColumnName:="ServiceTypeID")>
        Public Property ServiceType As ServiceType
            Get
                Return m_ServiceType
            End Get
            Set(value As ServiceType)
                If Not Object.Equals(m_ServiceType, value) Then
                    m_ServiceType = value
                    ' Validation runs after the new value is stored, so the error reflects the
                    ' incoming service type before listeners are notified.
                    ValidateServiceType()
                    OnPropertyChanged(ServiceTypeDescriptor)
                End If
            End Set
        End Property

        Public Shared ReadOnly LocationsDescriptor As BusinessEntityPropertyDescriptor
        Private m_Locations As BusinessEntityReferenceCollection(Of Location)
        <BusinessEntityPropertyDescriptor(EditableOffline:=True)>
        Public ReadOnly Property Locations As BusinessEntityReferenceCollection(Of Location)
            Get
                ' Reading the collection triggers the late load, so the first access may query the
                ' database.
                EnsureLocationsAreLateLoaded()
                Return m_Locations
            End Get
        End Property

        Public Shared ReadOnly RequiresAttachmentDescriptor As BusinessEntityPropertyDescriptor

        <BusinessEntityPropertyDescriptor()>
        Public ReadOnly Property RequiresAttachment As Boolean
            Get
                ' Returns True while no documents are attached; this is the same condition on
                ' which ValidateRequiresAttachment sets its error.
                Return Documents.IsNullOrEmpty
            End Get
        End Property

        Public Property Sequence As Integer Implements ISequencedItem.Sequence
            <DebuggerStepThrough()>
            Get
                Return m_Sequence
            End Get
            Set(value As Integer)
                ' Object.Equals boxes both integers and compares their values, so assigning the
                ' current number does nothing.
                If Not Object.Equals(value, m_Sequence) Then
                    ' Unlike the other setters, this one raises a changing notification before the
                    ' field is updated.
                    OnPropertyChanging()
                    m_Sequence = value
                    OnPropertyChanged(SequenceDescriptor)
                End If
            End Set
        End Property
        Private m_Sequence As Integer

        Public Function ShouldResequenceAfterInsert() As Boolean Implements ISequencedItem.ShouldResequenceAfterInsert
            ' Resequencing is wanted only for an entity that is new and is not in the middle of
            ' being populated by a load.
            Return Not IsLoading And PersistenceState = IPersistenceState.PersistenceStateEnum.IsNewState
        End Function

        Public Shared ReadOnly SequenceDescriptor As BusinessEntityPropertyDescriptor

        <EditorBrowsable(EditorBrowsableState.Never)>
        Public ReadOnly Property Documents As DocumentCollection_Base Implements IDocumentContainer.Documents
            Get
                ' Builds the collection on first access only; IsDocumentsInstantiated lets callers
                ' check for it without causing that load.
                If m_Documents Is Nothing Then EnsureDocumentsAreLateLoaded()
                Return m_Documents
            End Get
        End Property
        Private m_Documents As DocumentCollection

        Public Shared ReadOnly DocumentsDescriptor As BusinessEntityPropertyDescriptor

        Public ReadOnly Property DocumentContainerDescription As String Implements IDocumentContainer.DocumentContainerDescription
            Get
                Return $"Documents for {Me.GetType().Name} [{DocumentContainerId}]"
            End Get
        End Property

        Public ReadOnly Property DocumentContainerId As String Implements IDocumentContainer.DocumentContainerId
            Get
                ' Uses the parent inspection's name as the identifier, so Inspection must be set
                ' before this is read, including through DocumentContainerDescription.
                Return Inspection.Name
            End Get
        End Property

        Public ReadOnly Property DocumentContainerPrimaryKeyName As String Implements IDocumentContainer.DocumentContainerPrimaryKeyName
            Get
                ' Names the column in the InspectionDefectDocument link table that holds this
                ' defect's key; Load and SaveDeleted use the same column.
                Return InspectionDefectDocument_InspectionDefectIDColumn.DatabaseColumnName
            End Get
        End Property

        Public ReadOnly Property DocumentContainerPrefix As String Implements IDocumentContainer.DocumentContainerPrefix
            Get
                ' The documents live in the job's directory, so the job's prefix applies.
                Return Inspection.Job.DocumentContainerPrefix
            End Get
        End Property

        Public ReadOnly Property DocumentReferenceTable As String Implements IDocumentContainer.DocumentReferenceTable
            Get
                Return "InspectionDefectDocument"
            End Get
        End Property

        Public Function GetDocumentDirectory() As String Implements IDocumentContainer.GetDocumentDirectory
            ' Delegates to the job, so both Inspection and Inspection.Job must be set.
            Return Inspection.Job.GetDocumentDirectory
        End Function

        Public Function IsDocumentsInstantiated() As Boolean Implements IDocumentContainer.IsDocumentsInstantiated
            Return m_Documents IsNot Nothing
        End Function

        Public Function CanToggleIsSynchronisedWithClientPortal() As Boolean Implements IDocumentContainer.CanToggleIsSynchronisedWithClientPortal
            ' Documents of a defect can never have their client-portal synchronisation toggled.
            Return False
        End Function

        Public Function GetPermissionAssister() As IDocumentContainer.DocumentPermissionAssister Implements IDocumentContainer.GetPermissionAssister
            Return New InspectionDefectPermissionAssister
        End Function

        Public Sub EnsureDocumentsAreLateLoaded(Optional sqlConn As SqlConnection = Nothing, Optional sqlTrans As SqlTransaction = Nothing) Implements IDocumentContainer.EnsureDocumentsAreLateLoaded
            ' Hands the helper a loader that reads this container's documents, the backing field,
            ' a factory for an empty DocumentCollection owned by this entity, the descriptor, and
            ' a connection source. The optional connection and transaction let a caller load
            ' inside its own transaction.
            LateLoadHelper.EnsureCollectionIsLateLoaded(Of Document,
                                                        DocumentCollection,
                                                        DocumentCollection)(Me,
                                                                            Function(conn As SqlConnection,
                                                                                     tran As SqlTransaction,
                                                                                     token As Threading.CancellationToken) Document.Load(Me, conn, tran, Nothing),
                                                                            m_Documents,
                                                                            Function() New DocumentCollection(Me),
                                                                            DocumentsDescriptor,
                                                                            Connectivity.GetConnection,
                                                                            sqlConn, sqlTrans, Nothing, Nothing)
        End Sub

        Public Sub New()
        End Sub

        Protected Overrides Function GetNewDataKey() As DataKey
            Dim toReturn As New DataKey(Of Guid)
            ' Builds the data key from PrimaryKey, which fixes the lazily generated GUID if it has
            ' not been read yet.
            toReturn.Element1 = toReturn.GetNewElement(InspectionDefectIDDescriptor, PrimaryKey)
            Return toReturn
        End Function

        Public Function CreateDefectActivity(user As User) As DefectActivity

            ' Both parents are checked up front because the initialiser below dereferences
            ' Inspection.Job and ServiceType.PrimaryKey.
            If Inspection Is Nothing Then
                Throw New NullReferenceException("Inspection cannot be null when creating a Defect Activity.")
            End If
            If ServiceType Is Nothing Then
                Throw New NullReferenceException("Service Type cannot be null when creating a Defect Activity.")
            End If
            ' Copies the defect's text, job, the inspection's defect category and the service type
            ' into a new activity starting today. The service provider is chosen by DefectActivity
            ' from the job's existing activities using the service type key.
            Dim newDefectActivity As New DefectActivity() With {.DefectAction = Action,
                                                                .Job = Inspection.Job,
                                                                .DefectCategory = Inspection.DefectCategory,
                                                                .DefectType = Me.ServiceType,
                                                                .ForecastedStartDate = Date.Today,
                                                                .DefectDescription = Me.Description,
                                                                .DefectDetail = Me.Detail,
                                                                .User = user,
                                                                .ServiceProvider = DefectActivity.GetAutoAssignServiceProvider(Inspection.Job.Activities, ServiceType.PrimaryKey)}
            ' Reading Locations here may late-load them from the database before they are copied
            ' across.
            newDefectActivity.DefectLocations.AddRange(Locations)

            ' A "Defect Photos" message is attached only when there are documents, so a defect
            ' without attachments yields an activity with no message. Reading Documents may also
            ' late-load them.
            If Documents.Any Then
                Dim photoMessage As New Message With {.Subject = "Defect Photos",
                                                      .ParentContainer = newDefectActivity}
                photoMessage.Documents.AddRange(Documents)
                newDefectActivity.Messages.Add(photoMessage)
            End If

            Return newDefectActivity
        End Function

        Protected Overrides Sub BeginSaveEntityInternal()
            ' Trims the backing fields directly rather than through the setters, so saving raises
            ' no change notifications and no re-validation. For example, "  Leak " is stored as
            ' "Leak".
            MyBase.BeginSaveEntityInternal()
            If m_Action IsNot Nothing Then
                m_Action = m_Action.Trim
            End If
            If m_Description IsNot Nothing Then
                m_Description = m_Description.Trim
            End If
            If m_Detail IsNot Nothing Then
                m_Detail = m_Detail.Trim
            End If
        End Sub

        Protected Overrides Sub EndSaveEntityInternal()
            MyBase.EndSaveEntityInternal()
            ' Only collections that were actually instantiated are told the save ended; untouched
            ' lazy collections stay unloaded.
            If m_Locations IsNot Nothing Then m_Locations.EndSaveEntities()
            If m_Documents IsNot Nothing Then m_Documents.EndSaveEntities()
        End Sub

        Protected Overrides Sub CancelSaveEntityInternal()
            MyBase.CancelSaveEntityInternal()
            ' Cancelling finishes the collections the same way as a completed save, using
            ' EndSaveEntities rather than a separate cancel call.
            If m_Locations IsNot Nothing Then m_Locations.EndSaveEntities()
            If m_Documents IsNot Nothing Then m_Documents.EndSaveEntities()
        End Sub

        Protected Overrides Sub EndLoadEntityInternal()
            MyBase.EndLoadEntityInternal()
            ' Load sets EndLoadData to False and calls EndLoadEntity only after the bulk fills, so
            ' these collections are already populated when they are told loading has ended.
            If m_Locations IsNot Nothing Then
                m_Locations.EndLoadEntities()
            End If
            If m_Documents IsNot Nothing Then
                m_Documents.EndLoadEntities()
            End If
        End Sub

        Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean
            Dim businessRuleRegulator As New InspectionDefectBusinessRuleRegulator
            ' Checks permission against the currently logged-in user rather than any user carried
            ' by the request.
            Return businessRuleRegulator.DoBusinessRulesSupport(User.CurrentlyLoggedInUser, permissionAssister.ConvertToUserWorkRequestDeclaration, Me)
        End Function

        Public Const INSPECTION_DEFECT_DATABASE_TABLE As String = "InspectionDefect"

        ''' <summary>
        ''' One table name serves both as the entity's database table and as its offline sync table
        ''' name.
        ''' </summary>
        Protected Overrides ReadOnly Property DatabaseTableName As String Implements IOfflineSynchronisable.OfflineSyncTableName
            Get
                Return INSPECTION_DEFECT_DATABASE_TABLE
            End Get
        End Property

        ''' <summary>
        ''' Each parent reference column is resolved against the supplied lists instead of being
        ''' loaded separately, so every inspection and service type referenced by the rows must be
        ''' in those lists.
        ''' </summary>
        Public Shared Function GetLoadBuilder(allParentInspections As IEnumerable(Of Inspection), allServiceTypes As IEnumerable(Of ServiceType)) As SqlLoadBuilderWithContext(Of InspectionDefect)
            Dim loadBuilder = GetLoadBuilder3G(Of InspectionDefect)()
            loadBuilder.DatabaseTable = INSPECTION_DEFECT_DATABASE_TABLE
            ' The entity factory creates bare instances, and the data key is filled from the ID
            ' column.
            loadBuilder.GetAndSetEntityFactory(Of Guid)(Function() New InspectionDefect, False).AddDataKeyElement(Of Guid)(InspectionDefectIDDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element1 = valueFromDatabase)
            ' Writes the key field directly, so the lazy PrimaryKey path never generates a GUID
            ' for a loaded row.
            loadBuilder.AddColumn(Of Guid, InspectionDefect)(InspectionDefectIDDescriptor, Sub(x, valueFromDatabase) x.m_InspectionDefectID = valueFromDatabase)
            loadBuilder.AddColumn(Of String, InspectionDefect)(DescriptionDescriptor, Sub(x, valueFromDatabase) x.m_Description = valueFromDatabase)
            loadBuilder.AddColumn(Of String, InspectionDefect)(DetailDescriptor, Sub(x, valueFromDatabase) x.m_Detail = valueFromDatabase)
            loadBuilder.AddColumn(Of String, InspectionDefect)(ActionDescriptor, Sub(x, valueFromDatabase) x.m_Action = valueFromDatabase)
            loadBuilder.AddColumn(Of Integer, InspectionDefect)(SequenceDescriptor, Sub(x, valueFromDatabase) x.m_Sequence = valueFromDatabase)

            ' ToDictionary throws ArgumentException if two supplied inspections share a primary
            ' key.
            Dim inspectionDictionary = allParentInspections.ToDictionary(Of Guid)(Function(x) x.PrimaryKey)
            loadBuilder.AddColumn(Of Guid, InspectionDefect)(InspectionDescriptor,
                                            Sub(x, valueFromDatabase)
                                                Dim foundInspection As Inspection = Nothing
                                                If inspectionDictionary.TryGetValue(valueFromDatabase, foundInspection) Then
                                                    x.m_Inspection = foundInspection
                                                Else
                                                    ' A row whose inspection ID is absent from the
                                                    ' supplied list stops the whole load with this
                                                    ' exception.
                                                    Throw New KeyNotFoundException($"Inspection with ID ""{valueFromDatabase}"" not found.")
                                                End If
                                            End Sub)

            ' Follows the same lookup rules as inspections: duplicate keys throw while the
            ' dictionary is built, and an unknown ID throws while a row is read.
            Dim serviceTypeDictionary = allServiceTypes.ToDictionary(Of Guid)(Function(x) x.PrimaryKey)
            loadBuilder.AddColumn(Of Guid, InspectionDefect)(ServiceTypeDescriptor,
                                            Sub(x, valueFromDatabase)
                                                Dim foundServiceType As ServiceType = Nothing
                                                If serviceTypeDictionary.TryGetValue(valueFromDatabase, foundServiceType) Then
                                                    x.m_ServiceType = foundServiceType
                                                Else
                                                    Throw New KeyNotFoundException($"Service Type with ID ""{valueFromDatabase}"" not found.")
                                                End If
                                            End Sub)

            Return loadBuilder.GetSelf()
        End Function

        Protected Overrides Function GetSaveBuilder() As SqlBuilder
            ' Fields are written from their backing values; m_Inspection and m_ServiceType are
            ' dereferenced, so both must be set before saving.
            Dim toReturn = MyBase.GetSaveBuilder()
            toReturn.AddColumn(InspectionDefectIDDescriptor, PrimaryKey).IsPrimaryKeyColumn = True
            toReturn.AddColumn(DescriptionDescriptor, m_Description)
            toReturn.AddColumn(DetailDescriptor, m_Detail)
            toReturn.AddColumn(ActionDescriptor, m_Action)
            toReturn.AddColumn(InspectionDescriptor, m_Inspection.PrimaryKey)
            toReturn.AddColumn(ServiceTypeDescriptor, m_ServiceType.PrimaryKey)
            toReturn.AddColumn(SequenceDescriptor, Sequence)

            ' The post-save step runs only for first inserts. It logs the insert for offline sync
            ' on the transaction's own connection, so the log entry joins the same transaction as
            ' the row.
            If PersistenceState = IPersistenceState.PersistenceStateEnum.IsNewState Then
                toReturn.AddPostSaveFunction(Function(conn As SqlConnection, tran As SqlTransaction) 0 + OfflineSyncLog.Insert(Me, OfflineSyncLog.ActionEnum.Insert, tran.Connection, tran))
            End If
            Return toReturn.GetSelf()
        End Function

        Public Overloads Shared Function Load(loadOptions As InspectionDefectLoadOptions, allParentInspections As IEnumerable(Of Inspection), allServiceTypes As IEnumerable(Of ServiceType), sqlConnection As SqlConnection, Optional sqlTransaction As SqlTransaction = Nothing) As IEnumerable(Of InspectionDefect)
            ' The filter table is disposed when the Using block ends, after the document and
            ' location bulk loads that may read from it.
            Using filterTable = loadOptions.CreateAndPopulateFilterTable(sqlConnection, sqlTransaction)
                Dim loadBuilder = GetLoadBuilder(allParentInspections, allServiceTypes)
                If loadOptions.WasFilterTableCreated Then
                    ' When a filter table exists, the inner join limits the load to defects whose
                    ' IDs are in that table; without one, every row of the defect table is read.
                    loadBuilder.DatabaseTableJoinQuery = $"INNER JOIN {filterTable.FilterTableName} ft ON {loadBuilder.DatabaseTableAlias}.{InspectionDefectIDDescriptor.DatabaseColumnName} = ft.{InspectionDefectIDDescriptor.DatabaseColumnName}"
                End If
                ' Stops the builder from ending the load itself, so documents and locations can be
                ' added while the entities are still in loading state; EndLoadEntity is called at
                ' the end instead.
                loadBuilder.EndLoadData = False
                Dim foundInspectionDefects = loadBuilder.Load(sqlConnection, sqlTransaction)
                If loadOptions.IncludeDocuments Then
                    Dim foundInspectionDefectDictionary = foundInspectionDefects.ToDictionary(Of Guid)(Function(x) x.PrimaryKey)
                    ' Bulk-loads (defect ID, document) pairs for the same set of defects, keyed on
                    ' the filter table or the whole defect table. Pairs for defects not in this
                    ' result are dropped, and the rest go into their owner's collection.
                    Document.BulkLoad("InspectionDefectDocument", InspectionDefectDocument_InspectionDefectIDColumn.DatabaseColumnName, If(loadOptions.WasFilterTableCreated, filterTable.FilterTableName, loadBuilder.DatabaseTable), InspectionDefectIDDescriptor.DatabaseColumnName, sqlConnection, sqlTransaction) _
                        .Where(Function(x) foundInspectionDefectDictionary.ContainsKey(x.Item1)) _
                        .ForEach(Sub(x) foundInspectionDefectDictionary(x.Item1).Documents.AddFromDataBase(x.Item2))
                    ' Reads Documents on every defect, so each has gone through the getter,
                    ' including defects that received no documents above.
                    foundInspectionDefects.ForEach(Function(x) x.Documents)
                End If
                If loadOptions.IncludeLocations Then
                    Dim foundInspectionDefectDictionary = foundInspectionDefects.ToDictionary(Of Guid)(Function(x) x.PrimaryKey)
                    ' Locations are bulk-filled the same way: references are read for the same
                    ' defect set, unmatched pairs are dropped, and each location is added to its
                    ' owner.
                    Location.BulkLoadReferences(INSPECTION_DEFECT_LOCATION_DATABASE_TABLE, InspectionDefectLocation_InspectionDefectIDColumn.DatabaseColumnName, If(loadOptions.WasFilterTableCreated, filterTable.FilterTableName, loadBuilder.DatabaseTable), InspectionDefectIDDescriptor.DatabaseColumnName, sqlConnection, sqlTransaction) _
                        .Where(Function(x) foundInspectionDefectDictionary.ContainsKey(x.Item1)) _
                        .ForEach(Sub(x) foundInspectionDefectDictionary(x.Item1).Locations.Add(x.Item2))
                    foundInspectionDefects.ForEach(Function(x) x.Locations)
                End If
                ' Ends loading on every defect only after the optional bulk fills, which in turn
                ' ends loading on any instantiated collections.
                foundInspectionDefects.ForEach(Sub(x) x.EndLoadEntity)
                Return foundInspectionDefects
            End Using
        End Function

        Public Sub EnsureLocationsAreLateLoaded(Optional sqlConn As SqlConnection = Nothing, Optional sqlTrans As SqlTransaction = Nothing)
            ' Loads this defect's locations through a LocationLoadOptions that names this defect,
            ' using the caller's connection and transaction when given.
            LateLoadHelper.EnsureCollectionIsLateLoaded(Of Location,
                                                                    BusinessEntityReferenceCollection(Of Location))(Me,
                                                                                                     Function(sqlCon As SqlConnection, sqlTran As SqlTransaction, token As Threading.CancellationToken) Location.Load(New LocationLoadOptions With {.InspectionDefectToLoadFor = Me}, sqlCon, sqlTran),
                                                                                                     m_Locations,
                                                                                                     LocationsDescriptor,
                                                                                                     Connectivity.GetConnection, sqlConn, sqlTrans, Nothing, Nothing)
        End Sub

        Protected Overrides Function SaveDependencies(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
            Dim toReturn = MyBase.SaveDependencies(sqlConn, sqlTrans)
            ' Documents and locations are saved only when their collections were instantiated, so
            ' an untouched defect issues no child writes.
            If m_Documents IsNot Nothing Then toReturn += Document.Save(Me, sqlConn, sqlTrans)
            If m_Locations IsNot Nothing Then
                ' Writes one link row per added location and removes one per dropped location. The
                ' affected-row counts are summed into the total returned with the base
                ' dependencies.
                toReturn += m_Locations.InsertBucket.Sum(Function(x) SaveCreatedLocationReference(x, sqlConn, sqlTrans))
                toReturn += m_Locations.DeleteBucket.Sum(Function(x) SaveDeletedLocationReference(x, sqlConn, sqlTrans))
            End If
            Return toReturn
        End Function

        Public Shared ReadOnly InspectionDefectDocument_InspectionDefectIDColumn As BusinessEntityPropertyDescriptor

        Protected Overrides Function SaveDeleted(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
            Dim toReturn = 0
            ' Removes the defect's document link rows and then its location link rows before the
            ' base class deletes the defect itself.
            Using command = New SqlCommand($"DELETE FROM {"InspectionDefectDocument"} WHERE {InspectionDefectDocument_InspectionDefectIDColumn.DatabaseColumnName} = @ID", sqlConn, sqlTrans)
                command.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = Me.PrimaryKey
                toReturn += command.ExecuteNonQuery()
            End Using

            Using command = New SqlCommand($"DELETE FROM {INSPECTION_DEFECT_LOCATION_DATABASE_TABLE} WHERE {InspectionDefectLocation_InspectionDefectIDColumn.DatabaseColumnName} = @ID", sqlConn, sqlTrans)
                command.Parameters.Add("@ID", SqlDbType.UniqueIdentifier).Value = Me.PrimaryKey
                toReturn += command.ExecuteNonQuery()
            End Using

            ' The result is the sum of rows affected by both link deletes and the base delete.
            toReturn += MyBase.SaveDeleted(sqlConn, sqlTrans)
            Return toReturn
        End Function

        Public Const INSPECTION_DEFECT_LOCATION_DATABASE_TABLE As String = "InspectionDefectLocation"
        Public Shared ReadOnly InspectionDefectLocation_InspectionDefectIDColumn As BusinessEntityPropertyDescriptor
        Public Shared ReadOnly InspectionDefectLocation_LocationIDColumn As BusinessEntityPropertyDescriptor

        Private Function SaveDeletedLocationReference(locationToSave As Location, sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
            ' Removes a single InspectionDefectLocation link row. The locations descriptor's
            ' EditableOffline flag is passed on to Location.
            Return Location.SaveDeletedReference(locationToSave, PrimaryKey, INSPECTION_DEFECT_LOCATION_DATABASE_TABLE, InspectionDefectLocation_InspectionDefectIDColumn.DatabaseColumnName, InspectionDefectLocation_LocationIDColumn.DatabaseColumnName, LocationsDescriptor.EditableOffline, sqlConn, sqlTrans)
        End Function

        Private Function SaveCreatedLocationReference(locationToSave As Location, sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
            ' Inserts a single InspectionDefectLocation link row through
            ' Location.SaveCreatedReferenace, using the same table, columns and offline flag as
            ' the delete.
            Return Location.SaveCreatedReferenace(locationToSave, PrimaryKey, INSPECTION_DEFECT_LOCATION_DATABASE_TABLE, InspectionDefectLocation_InspectionDefectIDColumn.DatabaseColumnName, InspectionDefectLocation_LocationIDColumn.DatabaseColumnName, LocationsDescriptor.EditableOffline, sqlConn, sqlTrans)
        End Function

        Public Overrides Sub Validate()
            ' Re-runs every property check at once, including the string checks the setters run,
            ' so errors are current even for values set directly by load or save code.
            MyBase.Validate()
            ValidateServiceType()
            ' Reading Documents and Locations in these checks may late-load both collections from
            ' the database.
            ValidateRequiresAttachment()
            ValidateLocation()

            ValidateStringProperty(DescriptionDescriptor, Description?.Trim)
            ValidateStringProperty(DetailDescriptor, Detail?.Trim)
            ValidateStringProperty(ActionDescriptor, Action?.Trim)

            ' A single entity-changed notification follows the batch of SetError calls.
            OnEntityChanged()
        End Sub

        Private Sub ValidateServiceType()
            Dim errorText As String = String.Empty
            ' Rejects a missing service type and the two shared instances returned by
            ' GetAnyServiceType and GetNoServiceType; these are compared by reference.
            If ServiceType Is Nothing Or ServiceType Is ServiceType.GetAnyServiceType Or ServiceType Is ServiceType.GetNoServiceType Then
                errorText = "Service Type cannot be empty."
            End If
            SetError(ServiceTypeDescriptor, errorText)
        End Sub

        Private Sub ValidateRequiresAttachment()
            Dim errorText As String = Nothing
            ' Raises the error while no document is attached and clears it once at least one
            ' exists, matching RequiresAttachment.
            If Documents.IsNullOrEmpty Then
                errorText = "This defect requires an attachment."
            End If
            SetError(RequiresAttachmentDescriptor, errorText)
        End Sub

        Private Sub ValidateLocation()
            Dim errorText As String = Nothing
            ' At least one location is required; an empty or null collection sets the error on the
            ' locations property.
            If Locations.IsNullOrEmpty Then
                errorText = "This defect requires a Location."
            End If
            SetError(LocationsDescriptor, errorText)
        End Sub

    End Class
End Namespace
