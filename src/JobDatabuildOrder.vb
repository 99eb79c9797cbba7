' Models a purchase order raised against a job for a databuild service: its keys, order details,
' authorisation and invoice totals, and the documents attached to it. Rows are read through
' GetLoadBuilder, which the shared Load uses for one job before it resolves each order's service
' type and provider IDs into objects. Saving runs GetSaveBuilder, which writes the fixed order
' columns only while the entity is NotSet and the editable columns every time, and then saves the
' documents through SaveDependencies or SaveDeleted. OkToPay and PercentAuthorised update each
' other and stamp who changed them and when. Documents load lazily and share their Document
' objects with the parent job's collection.
Imports FenvoRix.Foundation

Public Class JobDatabuildOrder : Inherits OnSiteBusinessEntityBaseWithSavePattern
	Implements IPrimaryKey(Of Guid), IDocumentContainer, OfflineSyncLog.IOfflineSynchronisable, IEmailRecipientContainer

	''' <summary>
	''' Table name shared by DatabaseTableName, OfflineSyncTableName and the load builder, so reads,
	''' saves and offline sync all target the same table.
	''' </summary>
	Public Const JOB_DATABUILD_ORDER_DATABASE_TABLE As String = "JobDatabuildOrder"

	''' <summary>
	''' Cached key. It stays Nothing until OrderID is first read, which then fixes it for the
	''' lifetime of the instance.
	''' </summary>
	Protected m_OrderID As Guid?

	Public Shared ReadOnly OrderIDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobDatabuildOrder, Guid)(Function(x) x.OrderID)
	''' <summary>The unique identifier (Guid) for this JobDatabuildOrder.</summary>
	<BusinessEntityPropertyDescriptor(Data.SqlDbType.UniqueIdentifier)> _
	Public ReadOnly Property OrderID() As Guid
		<System.Diagnostics.DebuggerStepThrough()> _
		Get
			' A loaded row already has a data key, so its stored Guid is reused. A new order has
			' none and gets a fresh Guid, which GetNewDataKey then builds its key from, so the key
			' and OrderID agree.
			If m_OrderID Is Nothing Then m_OrderID = If(IsDataKeyInitialised(), GetDataKey(Of Guid).Element1.Value, Guid.NewGuid)
			Return m_OrderID.Value
		End Get
	End Property

	''' <summary>
	''' Exposes OrderID through the generic primary-key interface, so any caller of IPrimaryKey gets
	''' the same lazily created Guid.
	''' </summary>
	Public ReadOnly Property PrimaryKey As Guid Implements IPrimaryKey(Of Guid).PrimaryKey
		Get
			Return OrderID
		End Get
	End Property

	''' <summary>
	''' The order number serves as the display alias, and IdentifyingString for email recipients
	''' returns the same value.
	''' </summary>
	Public Overrides Function GetAlias() As String
		Return OrderNumber
	End Function

	''' <summary>
	''' Set only by the public constructor or by the load builder's JobId column setter. No property
	''' setter exists, so the parent job cannot be swapped after creation.
	''' </summary>
	Private m_Job As Job
	Public Shared ReadOnly JobDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobDatabuildOrder, Job)(Function(x) x.Job)
	''' <summary>
	''' The descriptor maps this property to the JobId column. GetSaveBuilder writes Job.JobID
	''' there, and Load filters on that column.
	''' </summary>
	<BusinessEntityPropertyDescriptor(Data.SqlDbType.UniqueIdentifier, DatabaseColumnName:="JobId")>
	Public ReadOnly Property Job As Job
		<System.Diagnostics.DebuggerStepThrough()>
		Get
			Return m_Job
		End Get
	End Property


	''' <summary>
	''' Service type and provider are plain auto-properties with no change notification. On load
	''' they start empty and are resolved from ServiceTypeID and ServiceProviderID inside Load.
	''' </summary>
	Public Shared ReadOnly ServiceTypeDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobDatabuildOrder, ServiceType)(Function(x) x.ServiceType)
	<BusinessEntityPropertyDescriptor(Data.SqlDbType.UniqueIdentifier, DatabaseColumnName:="ServiceTypeID")>
	Public Property ServiceType As ServiceType
	Public Shared ReadOnly ServiceProviderDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobDatabuildOrder, ServiceProvider)(Function(x) x.ServiceProvider)
	<BusinessEntityPropertyDescriptor(Data.SqlDbType.UniqueIdentifier, DatabaseColumnName:="ServiceProviderID")>
	Public Property ServiceProvider As ServiceProvider
	Public Shared ReadOnly DatabuildCounterDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobDatabuildOrder, Integer)(Function(x) x.DatabuildCounter)
	<BusinessEntityPropertyDescriptor(Data.SqlDbType.Int)>
	Public Property DatabuildCounter As Integer
	Public Shared ReadOnly OrderDateDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobDatabuildOrder, Date)(Function(x) x.OrderDate)
	<BusinessEntityPropertyDescriptor(Data.SqlDbType.DateTime)>
	Public Property OrderDate As Date
	Public Shared ReadOnly OrderNumberDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobDatabuildOrder, String)(Function(x) x.OrderNumber)
	<BusinessEntityPropertyDescriptor(Data.SqlDbType.NVarChar, maxLength:=24)>
	Public Property OrderNumber As String
	Public Shared ReadOnly OrderValueDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobDatabuildOrder, Decimal)(Function(x) x.OrderValue)
	<BusinessEntityPropertyDescriptor(Data.SqlDbType.Money)>
	<PropertyPermissionToken(PermissionCodeEnum.ViewCurrencycolumninClaim)>
	Public Property OrderValue As Decimal
	Public Shared ReadOnly OrderedByDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobDatabuildOrder, String)(Function(x) x.OrderedBy)
	<BusinessEntityPropertyDescriptor(Data.SqlDbType.NVarChar, maxLength:=50, isNullable:=True)>
	Public Property OrderedBy As String
	Public Shared ReadOnly OrderedOnDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobDatabuildOrder, Date?)(Function(x) x.OrderedOn)
	<BusinessEntityPropertyDescriptor(Data.SqlDbType.DateTime, DatabaseColumnName:="OrderedOnUTC", IsNullable:=True)>
	Public Property OrderedOn As Date?

	''' <summary>
	''' New orders allow document sync by default. A loaded order has this field overwritten from
	''' the database without raising a change.
	''' </summary>
	Private m_AllowDocSync As Boolean = True
	Public Shared ReadOnly AllowDocSyncDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobDatabuildOrder, Boolean)(Function(x) x.AllowDocSync)
	<BusinessEntityPropertyDescriptor(Data.SqlDbType.Bit)>
	Public Property AllowDocSync As Boolean
		<System.Diagnostics.DebuggerStepThrough()>
		Get
			Return m_AllowDocSync
		End Get
		Set(value As Boolean)
			If Not Equals(value, m_AllowDocSync) Then
				m_AllowDocSync = value
				OnPropertyChanged(AllowDocSyncDescriptor)
			End If
		End Set
	End Property

	''' <summary>
	''' Each backed property below follows the same pattern: compare with the stored value, assign,
	''' then raise OnPropertyChanged. Setting an equal value therefore raises nothing and has no
	''' side effects.
	''' </summary>
	Private m_DeliveryDate As Date?
	Public Shared ReadOnly DeliveryDateDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobDatabuildOrder, Date?)(Function(x) x.DeliveryDate)
	<BusinessEntityPropertyDescriptor(Data.SqlDbType.DateTime, IsNullable:=True, EditableOffline:=True)>
	Public Property DeliveryDate As Date?
		<System.Diagnostics.DebuggerStepThrough()>
		Get
			Return m_DeliveryDate
		End Get
		Set(value As Date?)
			If Not Equals(value, m_DeliveryDate) Then
				m_DeliveryDate = value
				OnPropertyChanged(DeliveryDateDescriptor)
			End If
		End Set
	End Property

	''' <summary>
	''' Backing fields for OkToPay and its audit pair. The load builder writes them directly so that
	''' loading does not run OkToPayChangedStub and overwrite the stored audit values.
	''' </summary>
	Private m_OkToPay As Boolean, m_OkToPayLastUpdatedBy As String, m_OkToPayLastUpdatedOn As Date?
	''' <summary>Gets or sets the flag indicating whther this order is OK for pay.</summary>
	Public Shared ReadOnly OkToPayDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobDatabuildOrder, Boolean)(Function(x) x.OkToPay)
	<BusinessEntityPropertyDescriptor(Data.SqlDbType.Bit, EditableOffline:=True)>
	<PropertyPermissionToken(PermissionCodeEnum.AutopayFunctionality)>
	Public Property OkToPay As Boolean
		<System.Diagnostics.DebuggerStepThrough()>
		Get
			Return m_OkToPay
		End Get
		Set(value As Boolean)
			' The equality check is what ends the mutual updates with PercentAuthorised. When the
			' stub sets PercentAuthorised to 100, its own stub sets OkToPay to True again, which
			' is already the stored value, so nothing further runs.
			If Not Equals(value, m_OkToPay) Then
				m_OkToPay = value
				OnPropertyChanged(OkToPayDescriptor)
				' The stub runs after the new value is stored and announced, so OkToPay already
				' reads as the new value inside it.
				OkToPayChangedStub()
			End If
		End Set
	End Property
	''' <summary>
	''' Stamps the change with the current user's full name, or Nothing if no user is logged in, and
	''' with the local time. Turning the flag on also forces PercentAuthorised to 100. Turning it
	''' off leaves PercentAuthorised unchanged.
	''' </summary>
	Protected Overridable Sub OkToPayChangedStub()
		OkToPayLastUpdatedBy = If(User.CurrentlyLoggedInUser Is Nothing, Nothing, User.CurrentlyLoggedInUser.FullName)
		OkToPayLastUpdatedOn = Date.Now
		' Example: an order at 40% is marked OkToPay. PercentAuthorised becomes 100, its stub
		' re-stamps the PercentAuthorised audit fields, and AmountAuthorised rises to the full
		' OrderValue.
		If OkToPay Then
			PercentAuthorised = 100
		End If
	End Sub
	''' <summary>Gets or sets the FullName of the User who last updated the OkToPay property.</summary>
	Public Shared ReadOnly OkToPayLastUpdatedByDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobDatabuildOrder, String)(Function(x) x.OkToPayLastUpdatedBy)
	''' <summary>
	''' The maxLength of 50 declared here is the MaxLength that the setter truncates to.
	''' </summary>
	<BusinessEntityPropertyDescriptor(Data.SqlDbType.NVarChar, maxLength:=50, isNullable:=True, EditableOffline:=True)>
	Public Property OkToPayLastUpdatedBy As String
		<System.Diagnostics.DebuggerStepThrough()>
		Get
			Return m_OkToPayLastUpdatedBy
		End Get
		Set(value As String)
			' Non-empty names are trimmed and then cut to the descriptor's MaxLength, so "  A.
			' User  " is stored as "A. User". A whitespace-only value trims to an empty string
			' rather than Nothing. The tooltip treats both as "Nobody".
			If Not String.IsNullOrEmpty(value) Then
				value = value.Trim
				value = Left(value, OkToPayLastUpdatedByDescriptor.MaxLength)
			End If
			' Compares after normalisation, so setting a value that differs only by surrounding
			' spaces raises no change.
			If Not String.Equals(value, m_OkToPayLastUpdatedBy) Then
				m_OkToPayLastUpdatedBy = value
				OnPropertyChanged(OkToPayLastUpdatedByDescriptor)
			End If
		End Set
	End Property
	''' <summary>Gets or sets the date/time at which the OkToPay property was last changed.</summary>
	Public Shared ReadOnly OkToPayLastUpdatedOnDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobDatabuildOrder, Date?)(Function(x) x.OkToPayLastUpdatedOn)
	''' <summary>
	''' The column holds UTC. GetSaveBuilder converts the stored local time with ToUniversalTime,
	''' and the load builder converts it back with ToLocalTime.
	''' </summary>
	<BusinessEntityPropertyDescriptor(Data.SqlDbType.DateTime, DatabaseColumnName:="OkToPayLastUpdatedOnUTC", IsNullable:=True, EditableOffline:=True)>
	Public Property OkToPayLastUpdatedOn As Date?
		<System.Diagnostics.DebuggerStepThrough()>
		Get
			Return m_OkToPayLastUpdatedOn
		End Get
		Set(value As Date?)
			If Not Equals(value, m_OkToPayLastUpdatedOn) Then
				m_OkToPayLastUpdatedOn = value
				OnPropertyChanged(OkToPayLastUpdatedOnDescriptor)
			End If
		End Set
	End Property

	''' <summary>
	''' Backing fields for PercentAuthorised and its audit pair. Like the OkToPay fields, the load
	''' builder fills them directly to skip the stub.
	''' </summary>
	Private m_PercentAuthorised As Integer, m_PercentAuthorisedLastUpdatedBy As String, m_PercentAuthorisedLastUpdatedOn As Date?
	Public Shared ReadOnly PercentAuthorisedDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobDatabuildOrder, Integer)(Function(x) x.PercentAuthorised)
	<BusinessEntityPropertyDescriptor(Data.SqlDbType.Int, EditableOffline:=True)>
	<PropertyPermissionToken(PermissionCodeEnum.AutopayFunctionality)>
	Public Property PercentAuthorised As Integer
		<System.Diagnostics.DebuggerStepThrough()>
		Get
			Return m_PercentAuthorised
		End Get
		Set(value As Integer)
			' The same guard as OkToPay keeps the two setters from looping. Each side only
			' recurses when the other's value really changes.
			If Not Equals(value, m_PercentAuthorised) Then
				m_PercentAuthorised = value
				OnPropertyChanged(PercentAuthorisedDescriptor)
				' AmountAuthorised is derived from PercentAuthorised, so its change is announced
				' here too. Bindings to AmountAuthorised refresh without any setter of their own.
				OnPropertyChanged(AmountAuthorisedDescriptor)
				PercentAuthorisedChangedStub()
			End If
		End Set
	End Property
	''' <summary>
	''' Does a couple of things to do with the PercentAuthorised property, the LastUpdatedBy/On property
	''' as well as toggles on the OkToPay property if PercentAuthorised is set to 100%
	''' </summary>
	Protected Overridable Sub PercentAuthorisedChangedStub()
		'PercentAuthorised property changed. Store when it was, and by whom.
		PercentAuthorisedLastUpdatedBy = If(User.CurrentlyLoggedInUser Is Nothing, Nothing, User.CurrentlyLoggedInUser.FullName)
		' Date.Now is local time. GetSaveBuilder converts it to UTC for the column named
		' PercentAuthorisedLastUpdatedOnUTC.
		PercentAuthorisedLastUpdatedOn = Date.Now
		'Fully authorised, so the order is ok to pay.
		If PercentAuthorised = 100 Then OkToPay = True
	End Sub
	''' <summary>Gets or sets the FullName of the User who last updated the PercentAuthorised property.</summary>
	Public Shared ReadOnly PercentAuthorisedLastUpdatedByDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobDatabuildOrder, String)(Function(x) x.PercentAuthorisedLastUpdatedBy)
	<BusinessEntityPropertyDescriptor(Data.SqlDbType.NVarChar, maxLength:=50, isNullable:=True, EditableOffline:=True)>
	Public Property PercentAuthorisedLastUpdatedBy As String
		<System.Diagnostics.DebuggerStepThrough()>
		Get
			Return m_PercentAuthorisedLastUpdatedBy
		End Get
		Set(value As String)
			' Same trim and truncate rule as OkToPayLastUpdatedBy, bounded by this descriptor's
			' MaxLength.
			If Not String.IsNullOrEmpty(value) Then
				value = value.Trim
				value = Left(value, PercentAuthorisedLastUpdatedByDescriptor.MaxLength)
			End If
			If Not String.Equals(value, m_PercentAuthorisedLastUpdatedBy) Then
				m_PercentAuthorisedLastUpdatedBy = value
				OnPropertyChanged(PercentAuthorisedLastUpdatedByDescriptor)
			End If
		End Set
	End Property
	''' <summary>Gets or sets the date/time at which the PercentAuthorised property was last changed.</summary>
	Public Shared ReadOnly PercentAuthorisedLastUpdatedOnDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobDatabuildOrder, Date?)(Function(x) x.PercentAuthorisedLastUpdatedOn)
	<BusinessEntityPropertyDescriptor(Data.SqlDbType.DateTime, DatabaseColumnName:="PercentAuthorisedLastUpdatedOnUTC", IsNullable:=True, EditableOffline:=True)>
	Public Property PercentAuthorisedLastUpdatedOn As Date?
		<System.Diagnostics.DebuggerStepThrough()>
		Get
			Return m_PercentAuthorisedLastUpdatedOn
		End Get
		Set(value As Date?)
			If Not Equals(value, m_PercentAuthorisedLastUpdatedOn) Then
				m_PercentAuthorisedLastUpdatedOn = value
				OnPropertyChanged(PercentAuthorisedLastUpdatedOnDescriptor)
			End If
		End Set
	End Property

	''' <summary>
	''' The three invoice totals are plain stored values. Nothing in this class computes them, and
	''' BalanceUnpaid reads only the paid total.
	''' </summary>
	Private m_TotalUnAuthorisedInvoicesNetValue As Decimal
	Public Shared ReadOnly TotalUnAuthorisedInvoicesNetValueDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobDatabuildOrder, Decimal)(Function(x) x.TotalUnAuthorisedInvoicesNetValue)
	<BusinessEntityPropertyDescriptor(Data.SqlDbType.Money)>
	<PropertyPermissionToken(PermissionCodeEnum.ViewCurrencycolumninClaim)>
	Public Property TotalUnAuthorisedInvoicesNetValue As Decimal
		<System.Diagnostics.DebuggerStepThrough()>
		Get
			Return m_TotalUnAuthorisedInvoicesNetValue
		End Get
		Set
			' Decimal.Equals compares numeric value, so 10.0 and 10.00 count as equal and raise no
			' change.
			If Not Decimal.Equals(Value, m_TotalUnAuthorisedInvoicesNetValue) Then
				m_TotalUnAuthorisedInvoicesNetValue = Value
				OnPropertyChanged(TotalUnAuthorisedInvoicesNetValueDescriptor)
			End If
		End Set
	End Property

	Private m_TotalAuthorisedInvoicesNetValue As Decimal
	Public Shared ReadOnly TotalAuthorisedInvoicesNetValueDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobDatabuildOrder, Decimal)(Function(x) x.TotalAuthorisedInvoicesNetValue)
	<BusinessEntityPropertyDescriptor(Data.SqlDbType.Money)>
	<PropertyPermissionToken(PermissionCodeEnum.ViewCurrencycolumninClaim)>
	Public Property TotalAuthorisedInvoicesNetValue As Decimal
		<System.Diagnostics.DebuggerStepThrough()>
		Get
			Return m_TotalAuthorisedInvoicesNetValue
		End Get
		Set
			If Not Decimal.Equals(Value, m_TotalAuthorisedInvoicesNetValue) Then
				m_TotalAuthorisedInvoicesNetValue = Value
				OnPropertyChanged(TotalAuthorisedInvoicesNetValueDescriptor)
			End If
		End Set
	End Property

	Private m_TotalPaidInvoicesNetValue As Decimal
	Public Shared ReadOnly TotalPaidInvoicesNetValueDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobDatabuildOrder, Decimal)(Function(x) x.TotalPaidInvoicesNetValue)
	<BusinessEntityPropertyDescriptor(Data.SqlDbType.Money)>
	<PropertyPermissionToken(PermissionCodeEnum.ViewCurrencycolumninClaim)>
	Public Property TotalPaidInvoicesNetValue As Decimal
		<System.Diagnostics.DebuggerStepThrough()>
		Get
			Return m_TotalPaidInvoicesNetValue
		End Get
		Set
			If Not Decimal.Equals(Value, m_TotalPaidInvoicesNetValue) Then
				m_TotalPaidInvoicesNetValue = Value
				OnPropertyChanged(TotalPaidInvoicesNetValueDescriptor)
			End If
		End Set
	End Property

	''' <summary>Constucts a new JobDatabuildOrder object.</summary>
	''' <remarks>This construcor is included to facilitate "Load In". Use the other constructor instanciate new JobDatabuildOrder instances.</remarks>
	Protected Sub New()
		' Required to make Serialisation/Deserialisation work.
		MyBase.New()
	End Sub

	''' <summary>Constucts a new JobDatabuildOrder object.</summary>
	Public Sub New(parentJob As Job)
		' Callers building a new order must use this constructor. The protected parameterless one
		' is used only by the load builder's entity factory, which fills the job from the JobId
		' column.
		MyBase.New()
		If parentJob Is Nothing Then Throw New ArgumentNullException(NameOf(parentJob), $"Cannot instanciate {NameOf(JobDatabuildOrder)} without a {NameOf(parentJob)}.")
		m_Job = parentJob
	End Sub

	''' <summary>
	''' Builds the single-element Guid key from OrderID. For a new order, reading OrderID here
	''' creates and caches the Guid that later saves reuse.
	''' </summary>
	Protected Overrides Function GetNewDataKey() As DataKey
		Dim key As New DataKey(Of Guid)
		key.Element1 = key.GetNewElement(OrderIDDescriptor, OrderID)
		Return key
	End Function

	''' <summary>
	''' Raw foreign keys filled by the load builder. Load uses them to look up the ServiceType and
	''' ServiceProvider objects, so they only mean something right after loading.
	''' </summary>
	Protected Property ServiceTypeID As Guid
	Protected Property ServiceProviderID As Guid

	''' <summary>
	''' Stays Nothing until the documents are first requested. Several members check this field
	''' rather than Documents so they do not trigger a database load.
	''' </summary>
	Private m_Documents As JobDatabuildOrderDocumentCollection
	Public ReadOnly Property Documents As DocumentCollection_Base Implements IDocumentContainer.Documents
		Get
			' Reading Documents triggers the lazy load with a new connection. Callers inside a
			' transaction should call EnsureDocumentsAreLateLoaded with their connection first.
			If m_Documents Is Nothing Then EnsureDocumentsAreLateLoaded()
			Return m_Documents
		End Get
	End Property
	Public ReadOnly Property DocumentContainerDescription As String Implements IDocumentContainer.DocumentContainerDescription
		Get
			' Job must be set here. Example: order "PO-7" in contract "C100" reads "Documents for
			' Order #PO-7 in Job [C100]".
			Return $"Documents for Order #{OrderNumber} in Job [{Job.ContractNo}]"
		End Get
	End Property
	Public ReadOnly Property DocumentContainerId As String Implements IDocumentContainer.DocumentContainerId
		Get
			' Joins contract and order number with a tilde, so the same example gives "C100~PO-7".
			Return $"{Job.ContractNo}~{OrderNumber}"
		End Get
	End Property
	Public ReadOnly Property DocumentContainerPrimaryKeyName As String Implements IDocumentContainer.DocumentContainerPrimaryKeyName
		Get
			' The key column name comes from the descriptor, so it stays in step with the column
			' that GetSaveBuilder and the load builder use.
			Return OrderIDDescriptor.DatabaseColumnName
		End Get
	End Property
	Public ReadOnly Property DocumentContainerPrefix As String Implements IDocumentContainer.DocumentContainerPrefix
		Get
			' Single-letter prefix identifying this container type to the document infrastructure.
			Return "O"
		End Get
	End Property
	Public ReadOnly Property DocumentReferenceTable As String Implements IDocumentContainer.DocumentReferenceTable
		Get
			Return "JobDatabuildOrderDocument"
		End Get
	End Property
	''' <summary>
	''' Order documents live in the parent job's directory, which matches their sharing of Document
	''' objects with the job's collection.
	''' </summary>
	Public Function GetDocumentDirectory() As String Implements IDocumentContainer.GetDocumentDirectory
		Return Job.GetDocumentDirectory
	End Function
	Public Function IsDocumentsInstantiated() As Boolean Implements IDocumentContainer.IsDocumentsInstantiated
		Return m_Documents IsNot Nothing
	End Function
	''' <summary>
	''' This container never allows toggling client-portal synchronisation for its documents.
	''' </summary>
	Public Function CanToggleIsSynchronisedWithClientPortal() As Boolean Implements IDocumentContainer.CanToggleIsSynchronisedWithClientPortal
		Return False
	End Function
	''' <summary>This class is used to hide the procedures in this BE that are required by <see cref="IDocumentContainer"/> when it's documents are instantiated (or not).</summary>
	''' <returns>
	''' True if ok to sync,
	''' False is no permission.
	''' </returns>
	Private Class JobDatabuildOrderDocumentPermissionAssister : Inherits Job.JobAndVariationDocumentPermissionAssister
		''' <summary>
		''' Starts from the job-and-variation rules and then refuses any request carrying the
		''' Create, Update or Delete flag. Only requests that the base allows and that carry none of
		''' those flags return True.
		''' </summary>
		Public Overrides Function IsBusinessRuleCompliant(ByVal permissionAssister As FenvoRix.Foundation.PermissionAssister) As Boolean
			If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then Return False
			' HasFlag checks for the bit, so a combined request such as Read plus Update is also
			' refused.
			If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Create) Then Return False
			If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Update) Then Return False
			If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Delete) Then Return False
			Return True
		End Function
	End Class
	Public Function GetPermissionAssister() As IDocumentContainer.DocumentPermissionAssister Implements IDocumentContainer.GetPermissionAssister
		' A new assister is returned on every call, so no permission state is kept between
		' requests.
		Return New JobDatabuildOrderDocumentPermissionAssister()
	End Function
	''' <summary>
	''' Fills m_Documents on first call only. When a connection is passed, it is used with the given
	''' transaction. Otherwise a new connection is opened and closed here. Later calls do nothing,
	''' even with a different connection.
	''' </summary>
	Public Overridable Sub EnsureDocumentsAreLateLoaded(Optional ByVal sqlConn As Data.SqlClient.SqlConnection = Nothing, Optional ByVal sqlTrans As Data.SqlClient.SqlTransaction = Nothing) Implements IDocumentContainer.EnsureDocumentsAreLateLoaded
		If m_Documents Is Nothing Then
			' The collection is bound to the parent job, so documents added later also appear in,
			' or resolve to, the job's own documents.
			m_Documents = New JobDatabuildOrderDocumentCollection(Job)
			' An entity still NotSet has no stored row, so it gets an empty collection without a
			' database query.
			If PersistenceState <> IPersistenceState.PersistenceStateEnum.NotSet Then
				Try
					' While this flag is set, documents that are not already in the job's
					' collection are kept out of it rather than added to it.
					m_Documents.LoadingFromDatabase = True
					If sqlConn Is Nothing Then
						Using _SqlConnection = Connectivity.GetSqlConnection()
							_SqlConnection.Open()
							' The job's documents are loaded first, so the collection's lookup in
							' the job's GuidIndex can find them and each loaded order document
							' resolves to the job's existing instance.
							Job.EnsureDocumentsAreLateLoaded(_SqlConnection, Nothing)
							Document.Load(Me, _SqlConnection, Nothing, Nothing).ForEach( _
								Sub(_LoadedDocument As Document)
									m_Documents.AddFromDataBase(_LoadedDocument)
								End Sub)
						End Using
					Else
						' Same order as above, but on the caller's connection and transaction, so
						' the reads take part in that transaction.
						Job.EnsureDocumentsAreLateLoaded(sqlConn, sqlTrans)
						Document.Load(Me, sqlConn, sqlTrans, Nothing).ForEach( _
							Sub(_LoadedDocument As Document)
								m_Documents.AddFromDataBase(_LoadedDocument)
							End Sub)
					End If
				Finally
					' Cleared in Finally so a failed load does not leave the flag set, which would
					' keep later user-added documents out of the job's collection.
					m_Documents.LoadingFromDatabase = False
				End Try
			End If
		End If
	End Sub

	Public ReadOnly Property OfflineSyncTableName As String Implements OfflineSyncLog.IOfflineSynchronisable.OfflineSyncTableName
		Get
			Return JOB_DATABUILD_ORDER_DATABASE_TABLE
		End Get
	End Property

	''' <summary>
	''' Keeps the order's documents and the parent job's documents as one set of objects. Inserts
	''' reuse or register the job's copy, and removals are mirrored into the job.
	''' </summary>
	Private Class JobDatabuildOrderDocumentCollection : Inherits DocumentCollection
		Public Sub New(ByVal parentJob As Job)
			MyBase.New(parentJob)
			' A separate reference to the parent job, used by the overrides below to reach the
			' job's documents.
			m_ParentJob = parentJob
		End Sub
		Private m_ParentJob As Job
		''' <summary>
		''' Set by EnsureDocumentsAreLateLoaded for the duration of a database load.
		''' </summary>
		Public Property LoadingFromDatabase As Boolean
		Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As Document)
			Dim _JobDocument As Document = Nothing
			' If the job already holds a document with this DocumentID, that instance is inserted
			' instead of the one passed in. Both collections then reference one object, and edits
			' made through either are seen by both.
			If m_ParentJob.Documents.GuidIndex.TryGetValue(item.DocumentID, _JobDocument) Then
				item = _JobDocument
			ElseIf Not LoadingFromDatabase Then
				m_ParentJob.Documents.Add(item)
			End If
			MyBase.InsertItem(index, item)
		End Sub
		''' <summary>
		''' Removing a document from the order also removes the job's instance with the same
		''' DocumentID, so the two collections do not drift apart.
		''' </summary>
		Protected Overrides Sub OnItemRemoved(ByVal item As Document)
			Dim _JobDocument As Document = Nothing
			If m_ParentJob.Documents.GuidIndex.TryGetValue(item.DocumentID, _JobDocument) Then
				m_ParentJob.Documents.Remove(_JobDocument)
			End If
			MyBase.OnItemRemoved(item)
		End Sub
	End Class

	''' <summary>
	''' Lets a set of orders for one job act as a single email-recipient source. Recipients are the
	''' providers offering any service type used by the orders.
	''' </summary>
	Public Class JobDatabuildOrderEmailableCollection : Implements IEmailRecipientContainer
		Public Sub New(ByVal job As Job, ByVal initialOrders As IEnumerable(Of JobDatabuildOrder))
			m_Job = job
			' The orders are copied into a private list, so later changes to the caller's sequence
			' are not seen. List.AddRange throws if initialOrders is Nothing.
			m_Orders.AddRange(initialOrders)
		End Sub
		Private m_Job As Job
		Private m_Orders As New List(Of JobDatabuildOrder)
		Public Function GetAllDocumentsFromOrders() As IEnumerable(Of Document)
			' Reading Documents on each order lazily loads that order's documents, each with its
			' own connection.
			Return m_Orders.SelectMany(Function(o) o.Documents)
		End Function
		Private Function GetServiceTypesUsedByOrders() As IEnumerable(Of ServiceType)
			' Distinct uses ServiceType's default equality, so each service type is passed once to
			' the provider lookup.
			Return m_Orders.Select(Function(s) s.ServiceType).Distinct
		End Function

		Public Property DataKey As DataKey Implements IEmailRecipientContainer.DataKey

		''' <summary>
		''' The alias names the job rather than any order, so it reads the same however many orders
		''' are held.
		''' </summary>
		Public Function GetAlias() As String Implements IEmailRecipientContainer.GetAlias
			Return $"Databuild Order(s) for Job {m_Job.GetAlias}"
		End Function

		Public Function CalculateAssignedCategorySuffixes(emailRecipient As EmailRecipientWithContainer) As EmailRecipientWithContainer.CategorySuffixType Implements IEmailRecipientContainer.CalculateAssignedCategorySuffixes
			Return EmailRecipientWithContainer.CategorySuffixType.None
		End Function

		Public Function CalculateEmailRecipientRelationshipDescription(emailRecipient As EmailRecipientWithContainer) As String Implements IEmailRecipientContainer.CalculateEmailRecipientRelationshipDescription
			Return Nothing
		End Function

		Public Function CalculateEmailRecipientRelationshipType(emailRecipient As EmailRecipientWithContainer) As EmailRecipient.EmailSource Implements IEmailRecipientContainer.CalculateEmailRecipientRelationshipType
			Return EmailRecipient.EmailSource.NoContactType
		End Function

		Public Function GenerateEmailRecipientsWithContainer() As IEnumerable(Of EmailRecipientWithContainer) Implements IEmailRecipientContainer.GenerateEmailRecipientsWithContainer
			' Turns the distinct service types of all held orders into recipients through the
			' shared provider lookup.
			Return GetEmailRecipientsOfServicesWithServiceTypes(GetServiceTypesUsedByOrders)
		End Function

		Public ReadOnly Property IdentifyingString As String Implements IEmailRecipientContainer.IdentifyingString
			Get
				Return GetAlias()
			End Get
		End Property
	End Class

	''' <summary>
	''' The single-order email-recipient members mirror the collection's: no category suffix, no
	''' relationship description, and the NoContactType source.
	''' </summary>
	Public Function CalculateAssignedCategorySuffixes(emailRecipient As EmailRecipientWithContainer) As EmailRecipientWithContainer.CategorySuffixType Implements IEmailRecipientContainer.CalculateAssignedCategorySuffixes
		Return EmailRecipientWithContainer.CategorySuffixType.None
	End Function

	Public Function CalculateEmailRecipientRelationshipDescription(emailRecipient As EmailRecipientWithContainer) As String Implements IEmailRecipientContainer.CalculateEmailRecipientRelationshipDescription
		Return Nothing
	End Function

	Public Function CalculateEmailRecipientRelationshipType(emailRecipient As EmailRecipientWithContainer) As EmailRecipient.EmailSource Implements IEmailRecipientContainer.CalculateEmailRecipientRelationshipType
		Return EmailRecipient.EmailSource.NoContactType
	End Function

	Public Function GenerateEmailRecipientsWithContainer() As IEnumerable(Of EmailRecipientWithContainer) Implements IEmailRecipientContainer.GenerateEmailRecipientsWithContainer
		' A single order searches with a one-element filter holding its own service type.
		Return GetEmailRecipientsOfServicesWithServiceTypes({ServiceType})
	End Function

	Public ReadOnly Property IdentifyingString As String Implements IEmailRecipientContainer.IdentifyingString
		Get
			Return GetAlias()
		End Get
	End Property

	''' <summary>This functions returns the Email recipients of all ServiceProviders that provide
	''' any of the passed in collection of serviceTypes
	''' </summary>
	Public Shared Function GetEmailRecipientsOfServicesWithServiceTypes(serviceTypesFilter As IEnumerable(Of ServiceType)) As IEnumerable(Of EmailRecipientWithContainer)
		' Loads every service provider, keeps those whose ServiceTypes contain at least one filter
		' entry, and collects each kept provider's recipients. An empty filter matches no provider
		' and returns an empty list.
		Dim listOfRecipients As New List(Of EmailRecipientWithContainer)
		Dim _listOfServiceProviders As List(Of ServiceProvider)
		Using sqlConn = Connectivity.GetSqlConnection()
			sqlConn.Open()

			'get all the service providers that have service types in common with those passed in
			_listOfServiceProviders = ServiceProvider.Load(
				sqlConn, Nothing, Nothing).Where(Function(sp) serviceTypesFilter.Any(Function(st) sp.ServiceTypes.Contains(st))).ToList
		End Using

		' The connection is already closed here. Recipient generation runs on the providers
		' already in memory.
		_listOfServiceProviders.ForEach(Sub(_SP)
											listOfRecipients.AddRange(_SP.GenerateEmailRecipientsWithContainer)
										End Sub)
		Return listOfRecipients
	End Function

	Public Shared ReadOnly AmountAuthorisedDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobDatabuildOrder, Decimal)(Function(x) x.AmountAuthorised)
	''' <summary>Gets the value on which the order should be authorised (when fully authorised. e.g. 100% = Order Value)</summary>
	<BusinessEntityPropertyDescriptor>
	<PropertyPermissionToken(PermissionCodeEnum.ViewCurrencycolumninClaim)>
	Public ReadOnly Property AmountAuthorised() As Decimal
		Get
			' Example: OrderValue 2,500 at PercentAuthorised 40 gives 2,500 × 40 / 100 = 1,000. At
			' 100 it equals OrderValue.
			Return OrderValue * CDec(PercentAuthorised) / 100
		End Get
	End Property

	<PropertyPermissionToken(PermissionCodeEnum.ViewCurrencycolumninClaim)>
	Public ReadOnly Property BalanceUnpaid As Decimal
		Get
			' Example: OrderValue 2,500 with 1,800 of paid invoices leaves 700. Paid invoices
			' above the order value give a negative balance.
			Return OrderValue - TotalPaidInvoicesNetValue
		End Get
	End Property

	''' <summary>
	''' gets a value indicating whether the order has documents.
	''' </summary>
	<BusinessEntityPropertyDescriptor()>
	Public ReadOnly Property HasDocuments As Boolean
		Get
			' Reading Documents lazily loads them, so checking this property can cost a database
			' query the first time.
			Return Documents.Any
		End Get
	End Property

	''' <summary>Returns the ServiceProvider.OrganisationPreferredName value</summary>
	Public ReadOnly Property ServiceProviderOrganisationPreferredName As String
		Get
			' Returns Nothing when no provider is set, rather than throwing.
			If ServiceProvider IsNot Nothing Then Return ServiceProvider.OrganisationPreferredName
			Return Nothing
		End Get
	End Property

	''' <summary>Returns the ServiceProvider.OrganisationTradingAsName value</summary>
	Public ReadOnly Property ServiceProviderOrganizationTradingAsName As String
		Get
			Return ServiceProvider.OrganisationTradingAsName
		End Get
	End Property

	''' <summary>Returns the ServiceProvider.OrganisationName value</summary>
	Public ReadOnly Property ServiceProviderOrganisationName As String
		Get
			Return ServiceProvider.OrganisationName
		End Get
	End Property

	''' <summary>Returns the ServiceType.Description value</summary>
	Public ReadOnly Property ServiceTypeDescription As String
		Get
			If ServiceType IsNot Nothing Then Return ServiceType.Description
			Return Nothing
		End Get
	End Property

	''' <summary>Returns the Job.ContractNo value</summary>
	Public ReadOnly Property JobContractNumber As String
		Get
			If Job IsNot Nothing Then Return Job.ContractNo
			Return Nothing
		End Get
	End Property

	''' <summary>Returns the Job.ClientName value</summary>
	Public ReadOnly Property JobClientName As String
		Get
			If Job IsNot Nothing Then Return Job.ClientName
			Return Nothing
		End Get
	End Property

	''' <summary>Returns the Job.SingleLineAddress value</summary>
	Public ReadOnly Property JobSiteAddress As String
		Get
			If Job IsNot Nothing Then Return Job.SingleLineAddress
			Return Nothing
		End Get
	End Property

	''' <summary>
	''' Offers the current percentage plus every active master value above it, in ascending order,
	''' so the list never offers a lower value. Example: master list 0, 25, 50, 100 with current 40
	''' gives 40, 50, 100.
	''' </summary>
	Public Function GetValidPercentAuthorisedValues() As List(Of Integer)
		'' UNION will return distinct values from the 2 numbers too
		Return Options.PercentAuthorisedMasterList.Where(Function(i) i > PercentAuthorised).Union({PercentAuthorised}).Distinct.OrderBy(Function(i) i).ToList
	End Function

	Public Function GetHasDocumentsToolTip() As String
		Dim ut As String
		' Count goes through Documents, so building this tooltip can trigger the lazy document
		' load.
		Select Case Documents.Count
			Case 0
				ut = "No Documents"
			Case 1
				ut = "1 Document" & ControlChars.NewLine & ControlChars.NewLine &
					 "Double click to open Document"
			Case Else
				' "N0" formats with the current culture's group separator and no decimals, for
				' example "1,234 Documents".
				ut = Documents.Count.ToString("N0") & " Documents" & ControlChars.NewLine & ControlChars.NewLine &
					 "Double click to open Document Manager"
		End Select
		Return ut
	End Function
	Public Function GetOkToPayToolTip() As String
		Dim sb As New System.Text.StringBuilder(128)
		sb.Append("Last Updated:").AppendLine()
		If OkToPayLastUpdatedOn.HasValue Then
			' Both placeholders take the same value: {0:d} gives the culture's short date and
			' {0:T} its long time. The value is local because loading converts from UTC.
			sb.AppendFormat("  On {0:d} at {0:T}", OkToPayLastUpdatedOn.Value)
		Else
			sb.Append("  Never")
		End If
		sb.AppendLine()
		If String.IsNullOrWhiteSpace(OkToPayLastUpdatedBy) Then
			sb.Append("  By Nobody")
		Else
			sb.Append("  By ").Append(OkToPayLastUpdatedBy)
		End If
		sb.AppendLine().AppendLine()
		' The final line reports whether the current user may set OkToPay, which carries the
		' AutopayFunctionality permission token.
		If CanSetProperty(Function() OkToPay) Then
			sb.Append("You have permission to change this value.")
		Else
			sb.Append("You do not have permission to change this value.")
		End If
		Return sb.ToString
	End Function

	Public Function GetOrderedTooltip() As String
		Dim sb As New System.Text.StringBuilder(128)
		sb.Append("The Purchase Order was raised:").AppendLine()
		If OrderedOn.HasValue Then
			' Formats OrderedOn the same way, which the load builder has already converted from
			' UTC to local time.
			sb.AppendFormat("  On {0:d} at {0:T}", OrderedOn.Value)
		Else
			sb.Append("  Never")
		End If
		sb.AppendLine()
		If String.IsNullOrWhiteSpace(OrderedBy) Then
			sb.Append("  By Nobody")
		Else
			sb.Append("  By ").Append(OrderedBy)
		End If
		Return sb.ToString
	End Function

	Public Function GetPercentAuthorisedToolTip() As String
		Dim sb As New System.Text.StringBuilder(128)
		sb.Append("Last Updated:").AppendLine()
		If PercentAuthorisedLastUpdatedOn.HasValue Then
			sb.AppendFormat("  On {0:d} at {0:T}", PercentAuthorisedLastUpdatedOn.Value)
		Else
			sb.Append("  Never")
		End If
		sb.AppendLine()
		If String.IsNullOrWhiteSpace(PercentAuthorisedLastUpdatedBy) Then
			sb.Append("  By Nobody")
		Else
			sb.Append("  By ").Append(PercentAuthorisedLastUpdatedBy)
		End If
		sb.AppendLine().AppendLine()
		If CanSetProperty(Function() PercentAuthorised) Then
			sb.Append("You have permission to change this value.")
		Else
			sb.Append("You do not have permission to change this value.")
		End If
		Return sb.ToString
	End Function

	''' <summary>Gets the detailed tooltip for the ServiceProviderOrganisationPreferredName property based on the name facets of a Service Provider.</summary>
	Public Function GetServiceProviderOrganisationPreferredNameToolTip() As String
		Dim sb As New System.Text.StringBuilder(64)
		' The first line's label uses the customised vocabulary term for an entity, followed by
		' the provider's organisation name. The second line gives the trading-as name.
		sb.Append($"{VocabularyCustomisation.Entity.Term} Name: {ServiceProviderOrganisationName}").AppendLine()
		sb.Append($"Trading As Name: {ServiceProviderOrganizationTradingAsName}")
		Return sb.ToString
	End Function

	''' <summary>
	''' Re-entrancy guard. If cancelling the documents leads back into this method, the nested call
	''' sees the flag and does nothing.
	''' </summary>
	Private m_CancelingSaveData As Boolean
	Protected Overrides Sub CancelSaveEntityInternal()
		If IsSaving And Not m_CancelingSaveData Then
			m_CancelingSaveData = True
			' Checks the field rather than Documents, so cancelling does not trigger a database
			' load of documents that were never opened.
			If m_Documents IsNot Nothing Then
				Documents.CancelSaveEntities()
			End If
			' Documents are cancelled before the entity itself, which is the reverse of
			' EndSaveEntityInternal.
			MyBase.CancelSaveEntityInternal()
			m_CancelingSaveData = False
		End If
	End Sub
	Private m_EndingSaveData As Boolean
	''' <summary>
	''' Re-entrancy guard as in CancelSaveEntityInternal, but the entity's save is ended before its
	''' loaded documents are.
	''' </summary>
	Protected Overrides Sub EndSaveEntityInternal()
		If IsSaving And Not m_EndingSaveData Then
			m_EndingSaveData = True
			MyBase.EndSaveEntityInternal()
			If m_Documents IsNot Nothing Then
				Documents.EndSaveEntities()
			End If
			m_EndingSaveData = False
		End If
	End Sub
	Protected Overrides ReadOnly Property DatabaseTableName As String
		Get
			Return JOB_DATABUILD_ORDER_DATABASE_TABLE
		End Get
	End Property
	''' <summary>
	''' Generic so derived order types can reuse the column mapping with their own factory. jobDict
	''' must contain every JobId the query can return, because the indexer below throws on a missing
	''' key.
	''' </summary>
	Protected Shared Function GetLoadBuilder(Of TJobDatabuildOrder As JobDatabuildOrder)(jobDict As IDictionary(Of Guid, Job), getEntityFunction As Func(Of TJobDatabuildOrder)) As SqlLoadBuilderWithContext(Of TJobDatabuildOrder)
		Dim qb As SqlLoadBuilderWithContext(Of TJobDatabuildOrder) = GetLoadBuilder3G(Of TJobDatabuildOrder)()
		qb.DatabaseTable = JOB_DATABUILD_ORDER_DATABASE_TABLE
		Dim entityFactory = qb.GetAndSetEntityFactory(Of Guid)(getEntityFunction, True)
		' Entities from this builder are not taken from the shared data context, so each load
		' yields new instances.
		entityFactory.UseDataContext = False
		' The OrderID column fills the data key, which is where the OrderID getter reads the
		' stored Guid from.
		entityFactory.AddDataKeyElement(Of Guid)(OrderIDDescriptor,
												 Sub(dataKey, valueFromDatabase) dataKey.Element1 = valueFromDatabase)
		qb.AddColumn(Of Guid, TJobDatabuildOrder)(JobDescriptor,
			Sub(o, ValueFromDatabase)
				' Resolves the parent job from the supplied dictionary rather than loading it, so
				' every order shares the caller's Job instance.
				o.m_Job = jobDict(ValueFromDatabase)
			End Sub)
		qb.AddColumn(Of Guid, TJobDatabuildOrder)(ServiceTypeDescriptor,
			Sub(o, ValueFromDatabase)
				' Only the ID is kept here. Load turns it into a ServiceType object after the
				' query returns.
				o.ServiceTypeID = ValueFromDatabase
			End Sub)
		qb.AddColumn(Of Guid, TJobDatabuildOrder)(ServiceProviderDescriptor,
			Sub(o, ValueFromDatabase)
				o.ServiceProviderID = ValueFromDatabase
			End Sub)
		qb.AddColumn(Of Integer, TJobDatabuildOrder)(DatabuildCounterDescriptor,
			Sub(o, ValueFromDatabase)
				o.DatabuildCounter = ValueFromDatabase
			End Sub)
		qb.AddColumn(Of Date, TJobDatabuildOrder)(OrderDateDescriptor,
			Sub(o, ValueFromDatabase)
				o.OrderDate = ValueFromDatabase
			End Sub)
		qb.AddColumn(Of String, TJobDatabuildOrder)(OrderNumberDescriptor,
			Sub(o, ValueFromDatabase)
				o.OrderNumber = ValueFromDatabase
			End Sub)
		qb.AddColumn(Of Decimal, TJobDatabuildOrder)(OrderValueDescriptor,
			Sub(o, ValueFromDatabase)
				o.OrderValue = ValueFromDatabase
			End Sub)
		qb.AddColumn(Of String, TJobDatabuildOrder)(OrderedByDescriptor,
			Sub(o, ValueFromDatabase)
				o.OrderedBy = ValueFromDatabase
			End Sub)
		qb.AddColumn(Of Date?, TJobDatabuildOrder)(OrderedOnDescriptor,
			Sub(o, valueFromDatabase)
				' Stored values are UTC. They are converted to local time on read, matching the
				' ToUniversalTime calls in GetSaveBuilder.
				If valueFromDatabase.HasValue Then
					valueFromDatabase = valueFromDatabase.Value.ToLocalTime
				End If
				o.OrderedOn = valueFromDatabase
			End Sub)
		qb.AddColumn(Of Boolean, TJobDatabuildOrder)(AllowDocSyncDescriptor,
			Sub(o, ValueFromDatabase)
				' From here on, values go straight into backing fields. This skips
				' OnPropertyChanged and, for OkToPay and PercentAuthorised, the stubs that would
				' re-stamp the audit fields with the loading user and time.
				o.m_AllowDocSync = ValueFromDatabase
			End Sub)
		qb.AddColumn(Of Date?, TJobDatabuildOrder)(DeliveryDateDescriptor,
			Sub(o, ValueFromDatabase)
				' DeliveryDate is stored and read as is, with no UTC conversion.
				o.m_DeliveryDate = ValueFromDatabase
			End Sub)
		qb.AddColumn(Of Boolean, TJobDatabuildOrder)(OkToPayDescriptor,
			Sub(o, ValueFromDatabase)
				o.m_OkToPay = ValueFromDatabase
			End Sub)
		qb.AddColumn(Of String, TJobDatabuildOrder)(OkToPayLastUpdatedByDescriptor,
			Sub(o, ValueFromDatabase)
				o.m_OkToPayLastUpdatedBy = ValueFromDatabase
			End Sub)
		qb.AddColumn(Of Date?, TJobDatabuildOrder)(OkToPayLastUpdatedOnDescriptor,
			Sub(o, valueFromDatabase)
				If valueFromDatabase.HasValue Then
					valueFromDatabase = valueFromDatabase.Value.ToLocalTime
				End If
				o.m_OkToPayLastUpdatedOn = valueFromDatabase
			End Sub)
		qb.AddColumn(Of Integer, TJobDatabuildOrder)(PercentAuthorisedDescriptor,
			Sub(o, ValueFromDatabase)
				o.m_PercentAuthorised = ValueFromDatabase
			End Sub)
		qb.AddColumn(Of String, TJobDatabuildOrder)(PercentAuthorisedLastUpdatedByDescriptor,
			Sub(o, ValueFromDatabase)
				o.m_PercentAuthorisedLastUpdatedBy = ValueFromDatabase
			End Sub)
		qb.AddColumn(Of Date?, TJobDatabuildOrder)(PercentAuthorisedLastUpdatedOnDescriptor,
			Sub(o, valueFromDatabase)
				If valueFromDatabase.HasValue Then
					valueFromDatabase = valueFromDatabase.Value.ToLocalTime
				End If
				o.m_PercentAuthorisedLastUpdatedOn = valueFromDatabase
			End Sub)
		qb.AddColumn(Of Decimal, TJobDatabuildOrder)(TotalUnAuthorisedInvoicesNetValueDescriptor,
			Sub(o, ValueFromDatabase)
				o.m_TotalUnAuthorisedInvoicesNetValue = ValueFromDatabase
			End Sub)
		qb.AddColumn(Of Decimal, TJobDatabuildOrder)(TotalAuthorisedInvoicesNetValueDescriptor,
			Sub(o, ValueFromDatabase)
				o.m_TotalAuthorisedInvoicesNetValue = ValueFromDatabase
			End Sub)
		qb.AddColumn(Of Decimal, TJobDatabuildOrder)(TotalPaidInvoicesNetValueDescriptor,
			Sub(o, ValueFromDatabase)
				o.m_TotalPaidInvoicesNetValue = ValueFromDatabase
			End Sub)

		Return qb.GetSelf
	End Function
	''' <summary>
	''' The primary key is always included, and the editable columns are written on every save. The
	''' job, service, counter, order and ordered-by columns are written only while PersistenceState
	''' is NotSet, so later saves never change them.
	''' </summary>
	Protected Overrides Function GetSaveBuilder() As SqlBuilder
		Dim q As SqlBuilder = MyBase.GetSaveBuilder()
		q.AddColumn(OrderIDDescriptor, OrderID).IsPrimaryKeyColumn = True
		If PersistenceState = IPersistenceState.PersistenceStateEnum.NotSet Then
			q.AddColumn(JobDescriptor, Job.JobID)
			' At this point ServiceType and ServiceProvider must be set, because their keys are
			' read without a null check.
			q.AddColumn(ServiceTypeDescriptor, ServiceType.PrimaryKey)
			q.AddColumn(ServiceProviderDescriptor, ServiceProvider.ServiceProviderID)
			q.AddColumn(DatabuildCounterDescriptor, DatabuildCounter)
			q.AddColumn(OrderDateDescriptor, OrderDate)
			q.AddColumn(OrderNumberDescriptor, OrderNumber)
			q.AddColumn(OrderValueDescriptor, OrderValue)
			q.AddColumn(OrderedByDescriptor, OrderedBy)
			If OrderedOn.HasValue Then
				' Timestamps are converted from local time to UTC to match the UTC columns. A
				' missing value is passed as a typed Nothing so the column receives a null.
				q.AddColumn(OrderedOnDescriptor, OrderedOn.Value.ToUniversalTime)
			Else
				q.AddColumn(OrderedOnDescriptor, DirectCast(Nothing, Date?))
			End If
		End If

		' These columns are rewritten on every save, whether or not they changed.
		q.AddColumn(AllowDocSyncDescriptor, AllowDocSync)
		q.AddColumn(DeliveryDateDescriptor, DeliveryDate)
		q.AddColumn(OkToPayDescriptor, OkToPay)
		q.AddColumn(OkToPayLastUpdatedByDescriptor, OkToPayLastUpdatedBy)
		If OkToPayLastUpdatedOn.HasValue Then
			q.AddColumn(OkToPayLastUpdatedOnDescriptor, OkToPayLastUpdatedOn.Value.ToUniversalTime)
		Else
			q.AddColumn(OkToPayLastUpdatedOnDescriptor, DirectCast(Nothing, Date?))
		End If
		q.AddColumn(PercentAuthorisedDescriptor, PercentAuthorised)
		q.AddColumn(PercentAuthorisedLastUpdatedByDescriptor, PercentAuthorisedLastUpdatedBy)
		If PercentAuthorisedLastUpdatedOn.HasValue Then
			q.AddColumn(PercentAuthorisedLastUpdatedOnDescriptor, PercentAuthorisedLastUpdatedOn.Value.ToUniversalTime)
		Else
			q.AddColumn(PercentAuthorisedLastUpdatedOnDescriptor, DirectCast(Nothing, Date?))
		End If
		q.AddColumn(TotalUnAuthorisedInvoicesNetValueDescriptor, TotalUnAuthorisedInvoicesNetValue)
		q.AddColumn(TotalAuthorisedInvoicesNetValueDescriptor, TotalAuthorisedInvoicesNetValue)
		q.AddColumn(TotalPaidInvoicesNetValueDescriptor, TotalPaidInvoicesNetValue)

		Return q.GetSelf
	End Function
	''' <summary>
	''' Loads every order of one job. Service types and providers are resolved first from objects
	''' already in memory, and the database is queried only for IDs that cannot be found there.
	''' </summary>
	Public Shared Function Load(filterJob As Job, sqlConn As Data.SqlClient.SqlConnection, Optional sqlTrans As Data.SqlClient.SqlTransaction = Nothing) As List(Of JobDatabuildOrder)
		'filter the job activities that are member of Actual Data or Scope of Works
		Dim ServiceTypes As IEnumerable(Of ServiceType) = (From a In filterJob.Activities
														   Where (a.Service IsNot Nothing)
														   Select a.Service.Type).Union(DataContext.GetEntities(Of ServiceType)).Distinct
		' Candidate service types come from the job's activities plus those in the data context,
		' keyed by primary key for the lookups below.
		Dim ServiceTypeDict As Dictionary(Of Guid, ServiceType) = ServiceTypes.ToDictionary(Function(st) st.PrimaryKey)

		Dim ServiceProviders As IEnumerable(Of ServiceProvider) = (From a In filterJob.Activities
																   Where (a.ServiceProvider IsNot Nothing)
																   Select a.ServiceProvider).Distinct(ServiceProvider.GetComparerByServiceProviderID)
		' Providers used by the job's activities, deduplicated by ServiceProviderID so the
		' dictionary gets one entry per ID.
		Dim ServiceProviderDict As Dictionary(Of Guid, ServiceProvider) = ServiceProviders.ToDictionary(Function(sp) sp.ServiceProviderID)

		' The builder resolves every order's job through this one-entry dictionary. The JobID
		' filter below guarantees every row matches it.
		Dim JobDict As Dictionary(Of Guid, Job) = {filterJob}.ToDictionary(Function(j) j.JobID)

		' The factory uses the protected parameterless constructor. The parent job is set
		' afterwards from the JobId column.
		Dim qb As SqlLoadBuilderWithContext(Of JobDatabuildOrder) = GetLoadBuilder(Of JobDatabuildOrder)(JobDict, Function() New JobDatabuildOrder)
		qb.WhereBuilder.Where(qb.DatabaseTableAlias & ".JobID", Op.Equals, filterJob.JobID)
		Dim ret As List(Of JobDatabuildOrder) = qb.Load(sqlConn, sqlTrans)
		For Each jdo In ret
			' VB passes the property by reference through copy-in/copy-out, so a failed lookup
			' writes Nothing into ServiceType before the lines below replace it.
			If Not ServiceTypeDict.TryGetValue(jdo.ServiceTypeID, jdo.ServiceType) Then
				' On a miss, all service types are reloaded and the dictionary is replaced, so
				' later orders are looked up in the full set. An ID missing even there makes the
				' indexer throw.
				ServiceTypeDict = ServiceType.Load(sqlConn, sqlTrans, Nothing).ToDictionary(Function(st) st.PrimaryKey)
				jdo.ServiceType = ServiceTypeDict(jdo.ServiceTypeID)
			End If
			' A missing provider is loaded by its ID and added to the dictionary, so further
			' orders with the same provider reuse that instance without another query.
			If Not ServiceProviderDict.TryGetValue(jdo.ServiceProviderID, jdo.ServiceProvider) Then
				Dim _serviceProvider As ServiceProvider = ServiceProvider.Load(
					New ServiceProvider.ServiceProviderDatabaseFilter With {.ServiceProviderID = jdo.ServiceProviderID},
					sqlConn, sqlTrans, Nothing).FirstOrDefault
				jdo.ServiceProvider = _serviceProvider
				ServiceProviderDict.Add(_serviceProvider.ServiceProviderID, _serviceProvider)
			End If
		Next
		Return ret
	End Function
	''' <summary>
	''' Deleting an order deletes its documents first. The returned count adds the document rows
	''' saved to the rows removed by the base delete.
	''' </summary>
	Protected Overrides Function SaveDeleted(ByVal sqlConn As Data.SqlClient.SqlConnection, Optional sqlTrans As Data.SqlClient.SqlTransaction = Nothing) As Integer
		Dim ret As Integer = 0

		' Loading here on the caller's connection and transaction makes sure every stored document
		' is in the collection before RemoveAll, so none are left behind.
		EnsureDocumentsAreLateLoaded(sqlConn, sqlTrans)
		Documents.RemoveAll()
		ret += Document.Save(Me, sqlConn, sqlTrans)

		ret = ret + MyBase.SaveDeleted(sqlConn, sqlTrans)
		Return ret
	End Function
	''' <summary>
	''' Documents are saved only if they were loaded. An order whose documents were never opened has
	''' no document changes to write.
	''' </summary>
	Protected Overrides Function SaveDependencies(ByVal sqlConn As Data.SqlClient.SqlConnection, Optional sqlTrans As Data.SqlClient.SqlTransaction = Nothing) As Integer
		Dim ret As Integer = MyBase.SaveDependencies(sqlConn, sqlTrans)
		If m_Documents IsNot Nothing Then
			ret += Document.Save(Me, sqlConn, sqlTrans)
		End If
		Return ret
	End Function

	Public Overrides Sub Validate()
		MyBase.Validate()

		' A missing job sets an error, and a present one clears any earlier error, so repeated
		' validation reflects the current state.
		If Job Is Nothing Then
			SetError(JobDescriptor, $"{JobDescriptor.FriendlyName} not set.")
		Else
			SetError(JobDescriptor, Nothing)
		End If

		' Checks OrderNumber against the rules of its descriptor, which declares a maximum length
		' of 24.
		ValidateStringProperty(OrderNumberDescriptor, OrderNumber)
	End Sub

	''' <summary>Retuns the singelton on which custom formating/business rules for this business entity are stored.</summary>
	Public Shared Function Options() As JobDatabuildOrderOptions
		' A Static local is created once, on the first call, and the same options instance is
		' returned on every later call.
		Static _singleton As New JobDatabuildOrderOptions
		Return _singleton
	End Function
	''' <summary>
	''' Reads the configurable databuild rules from code and domain tables through the base options
	''' class.
	''' </summary>
	Public Class JobDatabuildOrderOptions : Inherits OnSiteBusinessEntityBaseOptions
		Protected Friend Sub New()
			MyBase.New()
		End Sub
		Public ReadOnly Property PercentAuthorisedMasterList As IEnumerable(Of Integer)
			Get
				' Takes only active codes. Each active code must carry an Integer1 value, or
				' .Value throws.
				Return DatabuildAuthPercentagesDomain.Where(Function(_Code) _Code.Active).Select(Function(_Code) _Code.Integer1.Value)
			End Get
		End Property
		Public ReadOnly Property ShouldAutoOkToPayOnActivityCompletion As Boolean
			Get
				' An AutoOkToPay code with no Boolean1 value reads as False.
				Return AutoOkToPayCode.Boolean1.GetValueOrDefault
			End Get
		End Property
		Private ReadOnly Property AutoOkToPayCode As Code
			Get
				' Looked up on every read, so the value follows the current code table rather than
				' a cached copy.
				Return OnSiteBusinessEntityBase.OnSiteBusinessEntityBaseOptions.GetCode(DomainEnum.Databuild, DatabuildOptionsCodesEnum.AutoOkToPay)
			End Get
		End Property
		Private ReadOnly Property DatabuildAuthPercentagesDomain As Domain
			Get
				Return OnSiteBusinessEntityBase.OnSiteBusinessEntityBaseOptions.GetDomain(DomainEnum.DatabuildAuthPercentages)
			End Get
		End Property
	End Class
End Class
