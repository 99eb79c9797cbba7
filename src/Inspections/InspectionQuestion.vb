' Loads, edits and saves inspection questions, along with their many-to-many links to locations
' and service types and their attached documents. Load runs a main query, optionally joined to a
' filter table. It then runs a second query over the service-type link table, which attaches
' cached ServiceType objects through an ID dictionary, and can bulk-attach documents per
' inspection before ending the load on every question. Saving writes the question row from
' GetSaveBuilder, then SaveDependencies inserts and deletes link rows from each collection's
' buckets. The end-load, end-save and cancel-save hooks pass the same lifecycle step to each
' collection. Locations and documents load lazily and are only touched once their fields are set,
' while service types exist from construction onward.
Imports System.Text
Imports FenvoRix.Foundation
Imports System.Data.SqlClient

Namespace Inspections
	''' <summary>
	''' Represents a question used in an inspection questionaire used to determine the condition of an asset.
	''' </summary>
	''' <remarks>
	''' <para>
	''' Offline synchronisation: Questions are downloaded on-demand when used in a template (for Builder Inspections) or when an inspection is requested. The questions
	''' that are downloaded only include the template or requested inspection and when documents are downloaded with the question, they are downloaded when the inspection is synchronised.
	''' </para>
	''' </remarks>
	Public Class InspectionQuestion
		Inherits OnSiteBusinessEntityBaseWithSavePattern
		Implements IPrimaryKey(Of Guid),
			IRootDocumentContainer

		#Region " Constants "

		''' <summary>
		''' Table names are used both to build queries and, for the two link tables, by the
		''' reference save helpers below.
		''' </summary>
		Public Const INSPECTION_QUESTION_DATABASE_TABLE As String = "InspectionQuestion"
		Public Const INSPECTION_QUESTION_LOCATION_DATABASE_TABLE As String = "InspectionQuestionLocation"
		''' <summary>
		''' Descriptors for the question-location link table; their DatabaseColumnName values are
		''' passed to the Location reference save helpers.
		''' </summary>
		Public Shared ReadOnly InspectionQuestionLocationInspectionQuestionIDColumn As BusinessEntityPropertyDescriptor
		Public Shared ReadOnly InspectionQuestionLocationLocationIDColumn As BusinessEntityPropertyDescriptor
		Public Const INSPECTION_QUESTION_SERVICE_TYPE_DATABASE_TABLE As String = "InspectionQuestionServiceType"
		''' <summary>
		''' Descriptors for the question-service-type link table; they name the columns joined in
		''' Load and written by the service-type reference helpers.
		''' </summary>
		Public Shared ReadOnly InspectionQuestionServiceTypeInspectionQuestionIDColumn As BusinessEntityPropertyDescriptor
		Public Shared ReadOnly InspectionQuestionServiceTypeServiceTypeIDColumn As BusinessEntityPropertyDescriptor

		#End Region

		#Region " Constructors "

		''' <summary>
		''' The service-type collection is created here, so ServiceTypes is never Nothing and the
		''' save and load hooks use it without a null check. The directory number holder starts
		''' unset, so its first read computes or loads it.
		''' </summary>
		Public Sub New()
			Me.m_ServiceTypes = New ServiceTypeReferenceCollection
			Me.m_DocumentDirectoryNumber = New WriteOnce(Of Integer)
		End Sub

		#End Region

		#Region " Properties "

		''' <summary>
		''' The key is built from PrimaryKey, so a new question's data key carries the same Guid
		''' that PrimaryKey generated and cached.
		''' </summary>
		Protected Overrides Function GetNewDataKey() As DataKey
			Dim newDataKey As New DataKey(Of Guid)
			newDataKey.Element1 = newDataKey.GetNewElement(Of Guid)(InspectionQuestionIDDescriptor, Me.PrimaryKey)

			Return newDataKey
		End Function

		<BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
		Public ReadOnly Property PrimaryKey As Guid Implements IPrimaryKey(Of Guid).PrimaryKey
			Get
				' On first read, the ID comes from the data key when one is initialised, otherwise
				' a new Guid is made. It is cached afterward, so repeated reads on an unsaved
				' question return the same Guid. Loading sets the field directly.
				If Me.m_InspectionQuestionID Is Nothing Then
					Me.m_InspectionQuestionID = If(Me.IsDataKeyInitialised(), Me.GetDataKey(Of Guid).Element1.Value, Guid.NewGuid)
				End If

				Return Me.m_InspectionQuestionID.Value
			End Get
		End Property
		Public Shared ReadOnly InspectionQuestionIDDescriptor As BusinessEntityPropertyDescriptor
		Private m_InspectionQuestionID As Guid?

		'Locations: Determines the locations that are valid for a particular question. Usually a question can be answered with regard to 
		'every location of an asset, but some questions are specific to certain asset sections. For example, if the question relates to a sump pump then only the basement location should be returned.
		<BusinessEntityPropertyDescriptor()>
		Public ReadOnly Property Locations As BusinessEntityReferenceCollection(Of Location)
			Get
				' Each read makes sure the locations are loaded; called with no connection, the
				' late-load helper is given Connectivity.GetConnection to open one.
				Me.EnsureLocationsAreLateLoaded()
				Return Me.m_Locations
			End Get
		End Property
		Private m_Locations As Location.LocationReferenceCollection
		Public Shared ReadOnly LocationsDescriptor As BusinessEntityPropertyDescriptor

		' Does an incomplete response mean that there is a defect with the asset?
		<BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
		Public Property CreatesDefect As Boolean
			Get
				Return Me.m_CreatesDefect
			End Get
			Set(value As Boolean)
				' A change notification is raised only when the value differs, so setting the same
				' value leaves the entity unchanged.
				If Not Object.Equals(Me.m_CreatesDefect, value) Then
					Me.m_CreatesDefect = value
					Me.OnPropertyChanged(CreatesDefectDescriptor)
				End If
			End Set
		End Property
		Private m_CreatesDefect As Boolean
		Public Shared ReadOnly CreatesDefectDescriptor As BusinessEntityPropertyDescriptor

		<BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=250)>
		Public Property Name As String
			Get
				Return Me.m_Name
			End Get
			Set(value As String)
				If Not String.Equals(Me.m_Name, value) Then
					Me.m_Name = value
					' The new value is stored first and then validated against NameDescriptor, so
					' the validation sees the value being set before listeners are notified.
					Me.ValidateStringProperty(NameDescriptor, Me.Name)
					Me.OnPropertyChanged(NameDescriptor)
				End If
			End Set
		End Property
		Private m_Name As String
		Public Shared ReadOnly NameDescriptor As BusinessEntityPropertyDescriptor

		<BusinessEntityPropertyDescriptor()>
		Public ReadOnly Property ServiceTypes As BusinessEntityReferenceCollection(Of ServiceType)
			Get
				' Unlike Locations and Documents, no late loading happens here; the collection is
				' filled only by Load or by callers adding to it.
				Return Me.m_ServiceTypes
			End Get
		End Property
		Private m_ServiceTypes As ServiceTypeReferenceCollection
		Public Shared ReadOnly ServiceTypesDescriptor As BusinessEntityPropertyDescriptor

		''' <summary>
		''' Used internally when saving/loading for offline/conflict purposes.
		''' </summary>
		Public ReadOnly Property Documents As DocumentCollection_Base Implements IDocumentContainer.Documents
			Get
				' Loading happens only while the field is Nothing; after that the same collection
				' is returned, including any unsaved additions or removals.
				If Me.m_Documents Is Nothing Then
					Me.EnsureDocumentsAreLateLoaded()
				End If

				Return Me.m_Documents
			End Get
		End Property
		Private m_Documents As DocumentCollection
		Public Shared ReadOnly DocumentsDescriptor As BusinessEntityPropertyDescriptor

		Public ReadOnly Property DocumentDirectoryNumber As Integer Implements IRootDocumentContainer.DocumentDirectoryNumber
			Get
				' The number is worked out once, on an opened connection, using the current
				' offline state. The WriteOnce holder keeps it, so later reads skip the database.
				' A value read by the load builder also fills this holder and prevents the
				' calculation.
				If Not Me.m_DocumentDirectoryNumber.IsSet Then
					Using sqlConn = OnSiteBusinessEntityBase.Connectivity.GetSqlConnection
						sqlConn.Open()

						Me.m_DocumentDirectoryNumber.Value = Me.CalculateDocumentDirectoryNumber(OnSiteBusinessEntityBase.Connectivity.IsOffline, sqlConn)
					End Using
				End If

				Return Me.m_DocumentDirectoryNumber.Value
			End Get
		End Property
		Public Shared ReadOnly DocumentDirectoryNumberDescriptor As BusinessEntityPropertyDescriptor
		Private m_DocumentDirectoryNumber As WriteOnce(Of Integer)

		<BusinessEntityPropertyDescriptor(SqlDbType.Int)>
		Public Property RequiresDetail() As InspectionQuestionRequiresDetailEnum
			Get
				Return Me.m_RequiresDetail
			End Get
			Set
				' Only a different enum value updates the field and raises the change for
				' RequiresDetailDescriptor.
				If Me.m_RequiresDetail <> Value Then
					Me.m_RequiresDetail = Value
					Me.OnPropertyChanged(RequiresDetailDescriptor)
				End If
			End Set
		End Property
		Private m_RequiresDetail As InspectionQuestionRequiresDetailEnum
		Public Shared ReadOnly RequiresDetailDescriptor As BusinessEntityPropertyDescriptor

		<BusinessEntityPropertyDescriptor(SqlDbType.Int)>
		Public Property RequiresPhoto() As InspectionQuestionRequiresPhotoEnum
			Get
				Return Me.m_RequiresPhoto
			End Get
			Set
				' Same pattern as RequiresDetail: the notification is raised only when the stored
				' enum value actually changes.
				If Me.m_RequiresPhoto <> Value Then
					Me.m_RequiresPhoto = Value
					Me.OnPropertyChanged(RequiresPhotoDescriptor)
				End If
			End Set
		End Property
		Private m_RequiresPhoto As InspectionQuestionRequiresPhotoEnum
		Public Shared ReadOnly RequiresPhotoDescriptor As BusinessEntityPropertyDescriptor

		Protected Overrides ReadOnly Property DatabaseTableName() As String
			Get
				Return INSPECTION_QUESTION_DATABASE_TABLE
			End Get
		End Property

		#End Region

		#Region " Methods "

		''' <summary>
		''' Columns are mapped straight onto backing fields, so loading neither runs property
		''' setters nor raises change notifications or validation.
		''' </summary>
		Public Shared Function GetLoadBuilder(serviceTypeByIdDict As Dictionary(Of Guid, ServiceType)) As SqlLoadBuilderWithContext(Of InspectionQuestion)
			Dim loadBuilder As SqlLoadBuilderWithContext(Of InspectionQuestion) = GetLoadBuilder3G(Of InspectionQuestion)()
			loadBuilder.DatabaseTable = INSPECTION_QUESTION_DATABASE_TABLE

			' The factory creates each question, and its data key's single element is filled from
			' the ID column of the row.
			With loadBuilder.GetAndSetEntityFactory(Of Guid)(Function() New InspectionQuestion)
				.AddDataKeyElement(InspectionQuestionIDDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element1 = valueFromDatabase)
			End With

			loadBuilder.AddColumn(Of Guid, InspectionQuestion)(InspectionQuestionIDDescriptor, Sub(iq, ValueFromDatabase) iq.m_InspectionQuestionID = ValueFromDatabase)
			loadBuilder.AddColumn(Of Boolean, InspectionQuestion)(CreatesDefectDescriptor, Sub(iq, ValueFromDatabase) iq.m_CreatesDefect = ValueFromDatabase)
			loadBuilder.AddColumn(Of String, InspectionQuestion)(NameDescriptor, Sub(iq, ValueFromDatabase) iq.m_Name = ValueFromDatabase)

			'Do not load the document directory number if it is already set. This is important for new items to avoid overwriting the newly calculated value that was set when the
			'entity was created - CS-2107
			With loadBuilder.AddColumn(Of Integer?, InspectionQuestion)(DocumentDirectoryNumberDescriptor, Sub(iq, valueFromDatabase) If valueFromDatabase.HasValue Then iq.m_DocumentDirectoryNumber.Value = valueFromDatabase.Value)
				.OnlyLoadOnce = True
			End With

			' The Int columns are assigned to the enum fields, matching how GetSaveBuilder writes
			' the enum properties back.
			loadBuilder.AddColumn(Of Integer, InspectionQuestion)(RequiresDetailDescriptor, Sub(iq, ValueFromDatabase) iq.m_RequiresDetail = ValueFromDatabase)
			loadBuilder.AddColumn(Of Integer, InspectionQuestion)(RequiresPhotoDescriptor, Sub(iq, ValueFromDatabase) iq.m_RequiresPhoto = ValueFromDatabase)

			Return loadBuilder.GetSelf
		End Function

		''' <summary>
		''' The ID column is flagged as the primary key, so the base builder can locate the existing
		''' row; the other columns come from the current property values.
		''' </summary>
		Protected Overrides Function GetSaveBuilder() As SqlBuilder
			Dim sb As SqlBuilder = MyBase.GetSaveBuilder()
			sb.AddColumn(InspectionQuestionIDDescriptor, Me.PrimaryKey).IsPrimaryKeyColumn = True
			sb.AddColumn(CreatesDefectDescriptor, Me.CreatesDefect)
			sb.AddColumn(NameDescriptor, Me.Name)
			sb.AddColumn(InspectionQuestion.RequiresDetailDescriptor, Me.RequiresDetail)
			sb.AddColumn(InspectionQuestion.RequiresPhotoDescriptor, Me.RequiresPhoto)
			Return sb.GetSelf
		End Function

		''' <summary>
		''' Method supports loading options and the filter table and will not load any <c>InspectionQuestion</c>s unless they meet the requirements specified in the options.
		''' </summary>
		''' <param name="loadOptions">The options that determine which questions to load</param>
		''' <param name="sqlConn">The connection to search</param>
		''' <param name="sqlTrans">Optional. The transaction to enrol in</param>
		Public Shared Function Load(ByVal loadOptions As InspectionQuestionLoadOptions, ByVal sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As List(Of InspectionQuestion)
			' The service types are stored on the options, so calling Load again with the same
			' options object reuses them instead of querying again.
			If loadOptions.CachedServiceTypes Is Nothing Then
				loadOptions.CachedServiceTypes = ServiceType.Load(sqlConn, sqlTrans)
			End If

			' ToDictionary throws if two cached service types share a primary key.
			Dim serviceTypeByIdDict As Dictionary(Of Guid, ServiceType) = loadOptions.CachedServiceTypes.ToDictionary(Function(st) st.PrimaryKey)

			Dim inspectionQuestions As List(Of InspectionQuestion)
			Dim inspectionQuestionByIDDict As Dictionary(Of Guid, InspectionQuestion)
			' The filter table lasts only for this Using block, so both queries that join it must
			' run inside; the document loading below does not use it.
			Using loadOptions.CreateAndPopulateFilterTable(sqlConn, sqlTrans)
				Dim loadBuilder As SqlLoadBuilderWithContext(Of InspectionQuestion) = GetLoadBuilder(serviceTypeByIdDict)

				With New StringBuilder(64)
					' With no filter table the join text stays empty, the Replace calls change
					' nothing, and every question in the table is loaded.
					If loadOptions.WasFilterTableCreated Then
						.AppendLine("INNER JOIN <FilterTable> ft ON t.<InspectionQuestionIDColumn> = ft.<InspectionQuestionIDColumn>")
					End If

					.Replace("<FilterTable>", loadOptions.FilterTableName)
					.Replace("<InspectionQuestionIDColumn>", InspectionQuestionIDDescriptor.DatabaseColumnName)

					loadBuilder.DatabaseTableJoinQuery = .ToString
				End With

				' Turning off the end-of-load step keeps the questions loading while service types
				' and documents are added; EndLoadEntities further down ends the load for all of
				' them at once.
				loadBuilder.EndLoadData = False
				inspectionQuestions = loadBuilder.Load(sqlConn, sqlTrans)

				' The lookup by ID lets each link row and document group find its question without
				' a scan; ToDictionary would throw on a repeated ID.
				inspectionQuestionByIDDict = inspectionQuestions.ToDictionary(Function(x) x.PrimaryKey)

				'Load the reference members for the inspection questions (Service Types)
				Dim referenceLoadBuilder As New NewOnSiteSqlLoadBuilder(Of ServiceType)
				' The ServiceType objects come from the cached dictionary, so the begin and end
				' load steps are turned off for them and each row only links an existing instance.
				referenceLoadBuilder.BeginLoadEntity = False
				referenceLoadBuilder.EndLoadEntity = False

				referenceLoadBuilder.SqlTable = INSPECTION_QUESTION_SERVICE_TYPE_DATABASE_TABLE

				' Without a filter table every link row is read. Rows whose question was not
				' loaded are then dropped by the TryGetValue in the column callback.
				If loadOptions.WasFilterTableCreated Then
					With New StringBuilder(64)
						.AppendLine("INNER JOIN <FilterTable> ft ON t.<InspectionQuestionReferenceID> = ft.<InspectionQuestionIDColumn>")

						.Replace("<FilterTable>", loadOptions.FilterTableName)
						.Replace("<InspectionQuestionReferenceID>", InspectionQuestionServiceTypeInspectionQuestionIDColumn.DatabaseColumnName)
						.Replace("<InspectionQuestionIDColumn>", InspectionQuestionIDDescriptor.DatabaseColumnName)

						referenceLoadBuilder.SqlTableJoinQuery = .ToString
					End With
				End If

				' Each row's ServiceTypeID is resolved to the cached instance; an ID missing from
				' the cache throws KeyNotFoundException.
				referenceLoadBuilder.SetBusinessEntityConstructorFunction(Of Guid)(InspectionQuestionServiceTypeServiceTypeIDColumn, Function(x) serviceTypeByIdDict(x))
				referenceLoadBuilder.AddColumn(Of ServiceType, Guid)(InspectionQuestionServiceTypeInspectionQuestionIDColumn,
							Sub(st, valueFromDatabase)
								Dim inspectionQuestion As InspectionQuestion = Nothing
								' For example, a row (Q1, S2) adds cached service type S2 to
								' question Q1 if Q1 was loaded; a row for an unloaded Q9 is
								' ignored.
								If inspectionQuestionByIDDict.TryGetValue(valueFromDatabase, inspectionQuestion) Then
									inspectionQuestion.ServiceTypes.AddFromDataBase(st)
								End If

							End Sub)

				referenceLoadBuilder.Load(sqlConn, sqlTrans)
				referenceLoadBuilder = Nothing
			End Using

			'CS-20603: Many questions will have the same documents when used in different inspections. So, filter out inspection questions that already have a specific document
			'associated with them to avoid duplicating (and potentially requiring downloading) the same document data for many different questions.
			If loadOptions.IncludeDocuments Then
				' Only the first inspection that supplies documents for a question is used. If
				' question Q is answered in inspections A and B, A's documents are added and B's
				' group for Q is skipped.
				Dim inspectionQuestionsWithDocuments As New HashSet(Of InspectionQuestion)

				For Each inspectionID In loadOptions.InspectionIDs
					' Rows come back as (question ID, document) pairs and are grouped by question
					' ID, so each group holds all documents for one question in that inspection.
					For Each iqGroup In BulkLoadDocumentsFromInspection(inspectionID, sqlConn, sqlTrans).GroupBy(Function(x) x.Item1, Function(x) x.Item2)
						Dim iq As InspectionQuestion = Nothing
						If inspectionQuestionByIDDict.TryGetValue(iqGroup.Key, iq) AndAlso Not inspectionQuestionsWithDocuments.Contains(iq) Then
							iq.Documents.AddRange(iqGroup)
							inspectionQuestionsWithDocuments.Add(iq)
						End If
					Next
				Next
			End If

			' Ends the load deferred above, which also ends the load on each question's service
			' types and any documents attached.
			EndLoadEntities(inspectionQuestions)

			If loadOptions.BulkLoadLocationsInitially Then
				' Runs one location query per question on the same connection and transaction, so
				' the Locations getter later finds them already loaded.
				inspectionQuestions.ForEach(Sub(I) I.EnsureLocationsAreLateLoaded(sqlConn, sqlTrans))
			End If

			Return inspectionQuestions
		End Function

		''' <summary>
		''' The loader passed in fetches only the locations linked to this question. With no
		''' connection given, the helper is handed Connectivity.GetConnection to use instead.
		''' </summary>
		Public Sub EnsureLocationsAreLateLoaded(Optional sqlConn As SqlClient.SqlConnection = Nothing, Optional sqlTrans As SqlClient.SqlTransaction = Nothing)
			EnsureCollectionIsLateLoaded(Of Location, Location.LocationReferenceCollection)(Me, Function(conn, trans, token) Location.Load(New LocationLoadOptions With {.InspectionQuestionToLoadFor = Me}, conn, trans), Me.m_Locations, LocationsDescriptor, OnSiteBusinessEntityBase.Connectivity.GetConnection, sqlConn, sqlTrans, Nothing, Nothing)
		End Sub

		''' <summary>
		''' The base dependencies are saved first. Location links are saved only if locations were
		''' ever loaded, service-type inserts run before deletes, and documents are saved only when
		''' instantiated. The affected row counts are summed and returned.
		''' </summary>
		Protected Overrides Function SaveDependencies(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
			Dim rowsAffected As Integer = 0
			rowsAffected += MyBase.SaveDependencies(sqlConn, sqlTrans)

			If Me.m_Locations IsNot Nothing Then
				rowsAffected += Me.Locations.InsertBucket.Sum(Function(x) Me.SaveCreatedLocationReference(x, sqlConn, sqlTrans))
				' The cast exposes DeleteBucket on the base collection type; each removed location
				' deletes its link row for this question.
				rowsAffected += DirectCast(Me.Locations, BusinessEntityCollection(Of Location)).DeleteBucket.Sum(Function(x) Me.SaveDeletedLocationReference(x, sqlConn, sqlTrans))
			End If

			rowsAffected += Me.ServiceTypes.InsertBucket.Sum(Function(x) Me.SaveCreatedServiceTypeReference(x, sqlConn, sqlTrans))
			' The same bucket pattern applies to service types; each entry in the insert or delete
			' bucket adds or removes one row in the link table, keyed by both IDs.
			rowsAffected += DirectCast(Me.ServiceTypes, BusinessEntityCollection(Of ServiceType)).DeleteBucket.Sum(Function(x) Me.SaveDeletedServiceTypeReference(x, sqlConn, sqlTrans))

			If Me.m_Documents IsNot Nothing Then
				rowsAffected += Document.Save(Me, sqlConn, sqlTrans)
			End If


			Return rowsAffected
		End Function

		''' <summary>
		''' The delete matches the link row on both this question's ID and the service type's ID.
		''' </summary>
		Private Function SaveDeletedServiceTypeReference(serviceType As ServiceType, sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
			Return DataHelperModule.SaveDeletedReference(InspectionQuestion.INSPECTION_QUESTION_SERVICE_TYPE_DATABASE_TABLE,
				InspectionQuestionServiceTypeInspectionQuestionIDColumn.DatabaseColumnName, Me.PrimaryKey,
				InspectionQuestionServiceTypeServiceTypeIDColumn.DatabaseColumnName, serviceType.PrimaryKey,
				sqlConn, sqlTrans)
		End Function

		Private Function SaveCreatedServiceTypeReference(serviceType As ServiceType, sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
			Return DataHelperModule.SaveCreatedReference(InspectionQuestion.INSPECTION_QUESTION_SERVICE_TYPE_DATABASE_TABLE,
				InspectionQuestionServiceTypeInspectionQuestionIDColumn.DatabaseColumnName, Me.PrimaryKey,
				InspectionQuestionServiceTypeServiceTypeIDColumn.DatabaseColumnName, serviceType.PrimaryKey,
				sqlConn, sqlTrans)
		End Function

		''' <summary>
		''' Both location helpers pass LocationsDescriptor.EditableOffline, so Location can treat
		''' the link row according to that descriptor's offline setting.
		''' </summary>
		Private Function SaveDeletedLocationReference(location As Location, sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
			Return Location.SaveDeletedReference(location, Me.PrimaryKey, InspectionQuestion.INSPECTION_QUESTION_LOCATION_DATABASE_TABLE,
				InspectionQuestionLocationInspectionQuestionIDColumn.DatabaseColumnName, InspectionQuestionLocationLocationIDColumn.DatabaseColumnName, LocationsDescriptor.EditableOffline,
				sqlConn, sqlTrans)
		End Function

		Private Function SaveCreatedLocationReference(location As Location, sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
			Return Location.SaveCreatedReferenace(location, Me.PrimaryKey, InspectionQuestion.INSPECTION_QUESTION_LOCATION_DATABASE_TABLE,
				InspectionQuestionLocationInspectionQuestionIDColumn.DatabaseColumnName, InspectionQuestionLocationLocationIDColumn.DatabaseColumnName, LocationsDescriptor.EditableOffline,
				sqlConn, sqlTrans)
		End Function

		''' <summary>
		''' Each collection that has been created is cancelled before the base entity, so no child
		''' keeps a pending save state after the question's save is cancelled.
		''' </summary>
		Protected Overrides Sub CancelSaveEntityInternal()
			If Me.m_Locations IsNot Nothing Then
				Me.m_Locations.CancelSaveEntities()
			End If

			If Me.m_Documents IsNot Nothing Then
				Me.Documents.CancelSaveEntities()
			End If

			Me.ServiceTypes.CancelSaveEntities()

			MyBase.CancelSaveEntityInternal()
		End Sub

		''' <summary>
		''' This mirrors the cancel path: each loaded collection finishes its save before the base
		''' entity does.
		''' </summary>
		Protected Overrides Sub EndSaveEntityInternal()
			If Me.m_Locations IsNot Nothing Then
				Me.m_Locations.EndSaveEntities()
			End If

			If Me.m_Documents IsNot Nothing Then
				Me.Documents.EndSaveEntities()
			End If

			Me.ServiceTypes.EndSaveEntities()

			MyBase.EndSaveEntityInternal()

		End Sub

		''' <summary>
		''' Locations and documents are only ended when created; service types always exist, so they
		''' are always ended.
		''' </summary>
		Protected Overrides Sub EndLoadEntityInternal()
			If Me.m_Locations IsNot Nothing Then
				Me.m_Locations.EndLoadEntities()
			End If

			If Me.m_Documents IsNot Nothing Then
				Me.Documents.EndLoadEntities()
			End If

			Me.ServiceTypes.EndLoadEntities()

			MyBase.EndLoadEntityInternal()
		End Sub

		''' <inheritdoc/>
		''' <remarks>
		''' Also deletes references to Locations and the question's documents.
		''' </remarks>
		Protected Overrides Function SaveDeleted(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
			' Reading Locations forces them to load, so every location link is deleted, not just
			' the ones already in memory.
			Dim rowsAffected As Integer = Me.Locations.ToList().Sum(Function(l) Me.SaveDeletedLocationReference(l, sqlConn, sqlTrans))

			' The documents are loaded, cleared and saved so their removals are written before the
			' question row itself is deleted by the base call.
			Me.EnsureDocumentsAreLateLoaded(sqlConn, sqlTrans)

			Me.Documents.RemoveAll()
			rowsAffected += Document.Save(Me, sqlConn, sqlTrans)

			rowsAffected += MyBase.SaveDeleted(sqlConn, sqlTrans)

			Return rowsAffected
		End Function

		Public Sub EnsureDocumentsAreLateLoaded(Optional sqlConn As SqlClient.SqlConnection = Nothing, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) Implements IDocumentContainer.EnsureDocumentsAreLateLoaded
			' The loader fetches documents for this question, and the factory creates an empty
			' DocumentCollection bound to this question for the helper to fill.
			EnsureCollectionIsLateLoaded(Of Document, DocumentCollection, DocumentCollection)(Me, Function(conn, trans, token) Document.Load(Me, conn, trans, Nothing), Me.m_Documents, Function() New DocumentCollection(Me), DocumentsDescriptor, OnSiteBusinessEntityBase.Connectivity.GetConnection, sqlConn, sqlTrans, Nothing, Nothing)
		End Sub

		''' <summary>
		''' Tests to see whether this inspection question is used in any templates or inspections of work. If so, cannot delete.
		''' </summary>
		Public Function IsUsed(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Boolean

			' Template usage is checked first and returns at once; answers are queried only when
			' no template uses the question.
			If OnSiteBusinessEntityBase.DoesValueOccurInTable("InspectionTemplateQuestion", InspectionTemplateQuestion.InspectionQuestionDescriptor.DatabaseColumnName, Me.PrimaryKey, sqlConn, sqlTrans, "dbo") Then
				Return True
			ElseIf OnSiteBusinessEntityBase.DoesValueOccurInTable("InspectionAnswer", InspectionAnswer.InspectionQuestionDescriptor.DatabaseColumnName, Me.PrimaryKey, sqlConn, sqlTrans, "dbo") Then
				Return True
			Else
				Return False
			End If
		End Function

		''' <summary>
		''' Loads every document linked to any question that has an answer in the given inspection.
		''' Each joined row adds a (question ID, document) pair, so a document linked to two such
		''' questions appears twice. The result is copied into a list before returning.
		''' </summary>
		Public Shared Function BulkLoadDocumentsFromInspection(inspectionID As Guid, sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As IEnumerable(Of (Guid, Document))

			Dim documentLoadBuilder As NewOnSiteSqlLoadBuilder(Of Document) = Document.GetLoadBuilder
			Dim bag As New ConcurrentBagOfValues(Of Guid, Document)

			documentLoadBuilder.SqlTableJoinQuery = "INNER JOIN [InspectionQuestionDocument] iqd ON t.DocumentID = iqd.DocumentID" & Environment.NewLine &
				$"WHERE EXISTS(SELECT NULL FROM [InspectionAnswer] ia2 WHERE ia2.InspectionQuestionID = iqd.InspectionQuestionID AND ia2.InspectionID = '{inspectionID}')"

			' The extra column is read from the link table alias iqd, and its callback records
			' which question each loaded document belongs to.
			documentLoadBuilder.AddColumn(Of Document, Guid)(New BusinessEntityPropertyDescriptor("InspectionQuestionID", SqlDbType.UniqueIdentifier), Sub(d, valueFromDatabase) bag.Add(valueFromDatabase, d)).TableAlias = "iqd"
			documentLoadBuilder.Load(sqlConn, sqlTrans)

			Return bag.Select(Function(x) (x.Value1, x.Value2)).ToList()

		End Function

		Public Overrides Sub Validate()
			MyBase.Validate()
			' The name check is repeated here so a value assigned without the setter, such as by
			' loading, is also validated.
			Me.ValidateStringProperty(InspectionQuestion.NameDescriptor, Me.Name)
			MyBase.OnEntityChanged()
		End Sub

		#Region " IDocumentContainer implementation "

		Public ReadOnly Property DocumentContainerDescription As String Implements IDocumentContainer.DocumentContainerDescription
			Get
				' For example, a question named Roof gives "Documents for InspectionQuestion
				' [Roof]".
				Return "Documents for " & Me.GetType.Name & " [" & Me.Name & "]"
			End Get
		End Property

		Public ReadOnly Property DocumentContainerId As String Implements IDocumentContainer.DocumentContainerId
			Get
				Return "IQDoc"
			End Get
		End Property

		Public ReadOnly Property DocumentContainerPrimaryKeyName As String Implements IDocumentContainer.DocumentContainerPrimaryKeyName
			Get
				Return "InspectionQuestionID"
			End Get
		End Property

		Public ReadOnly Property DocumentContainerPrefix As String Implements IDocumentContainer.DocumentContainerPrefix
			Get
				Return "IQ"
			End Get
		End Property

		''' <summary>
		''' This is the same link table joined as iqd in BulkLoadDocumentsFromInspection.
		''' </summary>
		Public ReadOnly Property DocumentReferenceTable As String Implements IDocumentContainer.DocumentReferenceTable
			Get
				Return "InspectionQuestionDocument"
			End Get
		End Property

		Public Function GetDocumentDirectoryNumberDatabaseColumnName() As String Implements IRootDocumentContainer.GetDocumentDirectoryNumberDatabaseColumnName
			Return DocumentDirectoryNumberDescriptor.DatabaseColumnName
		End Function

		Public Function GetDatabaseTableName() As String Implements IRootDocumentContainer.GetDatabaseTableName
			Return InspectionQuestion.INSPECTION_QUESTION_DATABASE_TABLE
		End Function

		Public Function GetPrimaryKeyDatabaseTableName() As String Implements IRootDocumentContainer.GetPrimaryKeyDatabaseTableName
			Return InspectionQuestionIDDescriptor.DatabaseColumnName
		End Function

		''' <summary>
		''' This is the name of the database sequence for this container's document directory
		''' numbers.
		''' </summary>
		Public Function GetDocumentDirectoryNumberDatabaseSequence() As String Implements IRootDocumentContainer.GetDocumentDirectoryNumberDatabaseSequence
			Return "InspectionQuestionDocumentDirectoryNumber"
		End Function

		Public Function GetPrimaryKeyValue() As Guid Implements IRootDocumentContainer.GetPrimaryKeyValue
			Return Me.PrimaryKey
		End Function

		''' <summary>
		''' The directory is calculated by the base helper, not stored on this class.
		''' </summary>
		Public Function GetDocumentDirectory() As String Implements IDocumentContainer.GetDocumentDirectory
			Return Me.CalculateDocumentDirectory
		End Function

		''' <summary>
		''' This lets callers check for documents without triggering the lazy load that reading
		''' Documents would start.
		''' </summary>
		Public Function IsDocumentsInstantiated() As Boolean Implements IDocumentContainer.IsDocumentsInstantiated
			Return (Me.m_Documents IsNot Nothing)
		End Function

		Public Function CanToggleIsSynchronisedWithClientPortal() As Boolean Implements IDocumentContainer.CanToggleIsSynchronisedWithClientPortal
			Return False
		End Function

		Private Class InspectionQuestionDocumentPermissionAssister
			Inherits IDocumentContainer.DocumentPermissionAssister

			''' <summary>
			''' The result is the base check's outcome; this class adds no further rule.
			''' </summary>
			Public Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean
				If MyBase.IsBusinessRuleCompliant(permissionAssister) = False Then Return False

				Return True
			End Function

		End Class

		Public Function GetPermissionAssister() As IDocumentContainer.DocumentPermissionAssister Implements IDocumentContainer.GetPermissionAssister
			Return New InspectionQuestionDocumentPermissionAssister
		End Function

		#End Region

		#Region " IBusinessRuleRegulator "

		''' <summary>
		''' The check is passed to the regulator with the current user and the request converted to
		''' a work declaration; the regulator shown returns True for every request.
		''' </summary>
		Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean
			Dim businessRuleRegulator As New InspectionQuestionBusinessRuleRegulator

			Return businessRuleRegulator.DoBusinessRulesSupport(User.CurrentlyLoggedInUser, permissionAssister.ConvertToUserWorkRequestDeclaration, Me)
		End Function

		Public Class InspectionQuestionBusinessRuleRegulator
			Implements IBusinessRuleRegulator(Of InspectionQuestion)

			' Determines if the User's request to use this InspectionQuestion object is acceptable.
			Public Function DoBusinessRulesSupport(thisUser As User, requestedWork As UserWorkRequestDeclaration, toEntity As InspectionQuestion) As Boolean Implements IBusinessRuleRegulator(Of InspectionQuestion).DoBusinessRulesSupport

				Return True

			End Function

		End Class

		#End Region

		#Region " IPermissionRetriever Implementation "

		Protected Overrides Function GetNewPermissionRetriever() As PermissionRetriever
			Return New InspectionQuestionPermissionRetriever
		End Function

		Public Class InspectionQuestionPermissionRetriever
			Inherits PermissionRetriever(Of InspectionQuestion)
			Implements IPermissionRetriever(Of InspectionQuestion)

			Public Overloads Function GetPermissionID(thisUser As User, requestedWork As UserWorkRequestDeclaration, toEntity As InspectionQuestion) As String Implements IPermissionRetriever(Of InspectionQuestion).GetPermissionID

				Return Me.GetPermissionId(toEntity, requestedWork.RequestType, requestedWork.ConvertToPermissionAssister)

			End Function

			''' <summary>
			''' The create, delete and edit permission lookups below all fall back to
			''' Configuration_InspectionQuestions when the base lookup returns Nothing.
			''' </summary>
			Protected Overrides Function GetCreatePermissionId(businessEntity As InspectionQuestion, permissionAssister As PermissionAssister) As String
				Dim permissionID As String = MyBase.GetCreatePermissionId(businessEntity, permissionAssister)

				'Override default permission if nothing set
				If permissionID Is Nothing Then permissionID = PermissionCodeEnum.Configuration_InspectionQuestions.ToString

				Return permissionID
			End Function

			Protected Overrides Function GetDeletePermissionId(businessEntity As InspectionQuestion, permissionAssister As PermissionAssister) As String
				Dim permissionID As String = MyBase.GetDeletePermissionId(businessEntity, permissionAssister)

				'Override default permission if nothing set
				If permissionID Is Nothing Then permissionID = PermissionCodeEnum.Configuration_InspectionQuestions.ToString

				Return permissionID
			End Function

			Protected Overrides Function GetEditPermissionId(businessEntity As InspectionQuestion, permissionAssister As PermissionAssister) As String
				Dim permissionID As String = MyBase.GetEditPermissionId(businessEntity, permissionAssister)

				'Override default permission if nothing set
				If permissionID Is Nothing Then permissionID = PermissionCodeEnum.Configuration_InspectionQuestions.ToString

				Return permissionID
			End Function
		End Class

		#End Region

		''' <summary>
		''' Reference collection for service types here is by default not editable offline as it is a fixed number of records that users will not regularly add/remove to.
		''' </summary>
		Public Class ServiceTypeReferenceCollection
			Inherits BusinessEntityReferenceCollection(Of ServiceType)

			Public Sub New()
				MyBase.New()
				' Entries are compared by data key, so two ServiceType instances with the same key
				' count as the same member.
				Me.BusinessEntityEqualityComparer = IDataKeySupport.GetComparerByDataKey
			End Sub

		End Class

		#End Region

	End Class

End Namespace
