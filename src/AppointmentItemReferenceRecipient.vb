' Models one attendee of an Outlook appointment as a database row, keyed by a Guid and holding the
' response status, the email address and a link to the parent appointment reference. Instances are
' created from a live Outlook Recipient or loaded through the load builder. The save builder
' writes those same fields and, for a new object, also logs an insert in the offline sync log. The
' parent must be set before saving, because the save reads its PrimaryKey. The parent is set at
' creation, or after loading by LoadRecipientsByAppointmentItemReference.
Imports FenvoRix.Foundation.ComWrapper
Imports Microsoft.Office.Interop.Outlook

<CLSCompliant(False)> _
Public Class AppointmentItemReferenceRecipient
	Inherits OnSiteBusinessEntityBaseWithSavePattern
	Implements OfflineSyncLog.IOfflineSynchronisable

#Region "Constructor"
	Public Sub New()
	End Sub
#End Region

#Region "Property Descriptors"
	Protected Overrides Function GetNewDataKey() As Foundation.DataKey
		Dim newDataKey As New Foundation.DataKey(Of Guid)
		' Reading PrimaryKey here fixes the recipient's Guid, so the new data key and later saves
		' use the same ID.
		newDataKey.Element1 = newDataKey.GetNewElement(RecipientIDDescriptor, PrimaryKey)
		Return newDataKey
	End Function

	<Foundation.BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
	Public ReadOnly Property PrimaryKey As Guid Implements Foundation.IPrimaryKey(Of Guid).PrimaryKey
		Get
			' The ID is resolved once and cached. It comes from the data key's first element when
			' a key exists, otherwise from a fresh Guid, so repeated reads always return the same
			' value.
			If Not m_RecipientID.HasValue Then
				m_RecipientID = If(IsDataKeyInitialised(), GetDataKey(Of Guid).Element1.Value, Guid.NewGuid)
			End If
			Return m_RecipientID.Value
		End Get
	End Property
	Public Shared ReadOnly RecipientIDDescriptor As Foundation.BusinessEntityPropertyDescriptor
	Private m_RecipientID As Guid?

	<Foundation.BusinessEntityPropertyDescriptor(SqlDbType.Int, EditableOffline:=True)>
	Public Property ResponseStatus As OlResponseStatus
		Get
			Return m_ResponseStatus
		End Get
		Set(ByVal value As OlResponseStatus)
			' A change notification is raised only for a different value, so reassigning the
			' current status leaves the entity unchanged.
			If Not Object.Equals(value, m_ResponseStatus) Then
				m_ResponseStatus = value
				OnPropertyChanged(ResponseStatusDescriptor, Foundation.BusinessEntityBase.PropertyChangeBehaviourEnum.Default)
			End If
		End Set
	End Property
	Public Shared ReadOnly ResponseStatusDescriptor As Foundation.BusinessEntityPropertyDescriptor
	Private m_ResponseStatus As OlResponseStatus

	<Foundation.BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=300)>
	Public ReadOnly Property Email As String
		Get
			Return m_Email
		End Get
	End Property
	Public Shared ReadOnly EmailDescriptor As Foundation.BusinessEntityPropertyDescriptor
	Private m_Email As String

	<Foundation.BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="AppointmentItemReferenceID")>
	Public ReadOnly Property ParentAppointmentItemReference As AppointmentItemReference
		Get
			Return m_ParentAppointmentItemRefernece
		End Get
	End Property
	Public Shared ReadOnly ParentAppointmentItemReferenceDescriptor As Foundation.BusinessEntityPropertyDescriptor
	Private m_ParentAppointmentItemRefernece As AppointmentItemReference

	Public ReadOnly Property GuiResponseStatus As String
		Get
			Select Case ResponseStatus
				Case OlResponseStatus.olResponseAccepted
					Return "Accepted"
				Case OlResponseStatus.olResponseDeclined
					Return "Declined"
				Case OlResponseStatus.olResponseNone
					Return "None"
				Case OlResponseStatus.olResponseNotResponded
					Return "Not Responded"
				Case OlResponseStatus.olResponseOrganized
					Return "Organized"
				Case OlResponseStatus.olResponseTentative
					Return "Tentative"
			End Select
			' Any status outside the six handled values throws when this property is read, for
			' example when it is displayed.
			Throw New NotImplementedException(String.Format("Response Status ""{0}"" not implemented.", ResponseStatus.ToString))
		End Get
	End Property

#End Region

#Region "Construction"

	Public Shared Function CreateAppointmentItemReferenceRecipient(parentAppointmentItemReference As AppointmentItemReference,
																   recipient As Recipient) As AppointmentItemReferenceRecipient
		Dim airr = New AppointmentItemReferenceRecipient

		' The status is set through the property, so the new entity records a change notification
		' for it.
		airr.ResponseStatus = recipient.MeetingResponseStatus

		' Both wrappers are disposed at the end of the block. If the address entry does not
		' resolve to an Exchange user, the wrapped object is Nothing.
		Using addressEntry = Wrap(recipient.AddressEntry, Nothing), exchangeUser = Wrap(addressEntry.WrappedObject.GetExchangeUser, Nothing)
			' Exchange users are stored by their primary SMTP address. Any other recipient keeps
			' the raw Address reported by Outlook.
			airr.m_Email = If(exchangeUser.WrappedObject Is Nothing, recipient.Address, exchangeUser.WrappedObject.PrimarySmtpAddress)
			airr.m_ParentAppointmentItemRefernece = parentAppointmentItemReference
		End Using

		Return airr
	End Function

#End Region

#Region "Database Interaction"

	Public Const APPOINTMENT_ITEM_REFERENCE_RECIPIENT_DATABASE_TABLE = "AppointmentItemReferenceRecipient"

	Protected Overrides ReadOnly Property DatabaseTableName As String Implements OfflineSyncLog.IOfflineSynchronisable.OfflineSyncTableName
		Get
			Return APPOINTMENT_ITEM_REFERENCE_RECIPIENT_DATABASE_TABLE
		End Get
	End Property

	Public Shared Function GetLoadBuilder() As Foundation.SqlLoadBuilderWithContext(Of AppointmentItemReferenceRecipient)
		Dim builder = GetLoadBuilder3G(Of AppointmentItemReferenceRecipient)()
		builder.DatabaseTable = APPOINTMENT_ITEM_REFERENCE_RECIPIENT_DATABASE_TABLE

		' Each loaded row gets a new instance, and the RecipientID column fills the first element
		' of its data key.
		builder.GetAndSetEntityFactory(Of Guid)(Function() New AppointmentItemReferenceRecipient, False).
			AddDataKeyElement(Of Guid)(RecipientIDDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element1 = valueFromDatabase)
		' The status is stored as an integer and cast back to the Outlook enum without range
		' checks, so an unknown number only fails later, in GuiResponseStatus.
		builder.AddColumn(Of Integer, AppointmentItemReferenceRecipient)(ResponseStatusDescriptor, Sub(airr, valueFromDatabase) airr.m_ResponseStatus = CType(valueFromDatabase, OlResponseStatus))
		' The parent column is not mapped here. Entities loaded through this builder alone have no
		' parent until the caller assigns one.
		builder.AddColumn(Of String, AppointmentItemReferenceRecipient)(EmailDescriptor, Sub(airr, valueFromDatabase) airr.m_Email = valueFromDatabase)

		Return builder.GetSelf
	End Function

	Protected Overrides Function GetSaveBuilder() As Foundation.SqlBuilder
		Dim builder = MyBase.GetSaveBuilder()

		builder.AddColumn(RecipientIDDescriptor, PrimaryKey).IsPrimaryKeyColumn = True
		builder.AddColumn(ResponseStatusDescriptor, ResponseStatus)
		' This line needs a non-Nothing parent, which the creation or by-parent load paths supply.
		builder.AddColumn(ParentAppointmentItemReferenceDescriptor, ParentAppointmentItemReference.PrimaryKey)
		builder.AddColumn(EmailDescriptor, Email)

		' Only the first save of a new object adds the offline sync insert. It runs after the
		' save, on the same connection and transaction.
		If PersistenceState = Foundation.IPersistenceState.PersistenceStateEnum.NewObject Then
			builder.AddPostSaveFunction(Function(sqlConn, sqlTrans) OfflineSyncLog.Insert(Me, OfflineSyncLog.ActionEnum.Insert, sqlConn, sqlTrans))
		End If

		Return builder.GetSelf
	End Function

	Public Shared Function LoadRecipientsByAppointmentItemReference(appointmentItemReference As AppointmentItemReference,
																	sqlConn As SqlClient.SqlConnection,
																	Optional sqlTrans As SqlClient.SqlTransaction = Nothing) _
																	As IEnumerable(Of AppointmentItemReferenceRecipient)
		Dim builder = GetLoadBuilder()
		builder.WhereBuilder.Where(ParentAppointmentItemReferenceDescriptor, Foundation.Op.Equals, appointmentItemReference.PrimaryKey)

		Dim airrs = builder.Load(sqlConn, sqlTrans)
		' Every loaded recipient shares the instance passed in as its parent, instead of loading
		' its own copy.
		airrs.ForEach(Sub(airr) airr.m_ParentAppointmentItemRefernece = appointmentItemReference)

		Return airrs
	End Function

#End Region

End Class
