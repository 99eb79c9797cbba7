' Represents one stored value of a user-defined custom control for one owning container entity,
' keyed by the control plus the container's own data key. A single untyped Value holds the data,
' and the typed properties Date, DateAndTime, Number, Currency, Email, Text, Url and UncPath are
' views of it, each returning Nothing unless IsPropertyUsed matches it to the control's ValueType.
' Loading goes through GetLoadBuilder, whose column setters feed Value, after which the Load
' overloads attach the container to each entity's data key. Saving writes every typed column to
' the container's own table and logs inserts and updates to OfflineSyncLog in the same
' transaction, while FunctionCall values and empty new values are not written.
Imports System.Diagnostics.CodeAnalysis
Imports System.ServiceModel
Imports System.Text
Imports FenvoRix.Foundation

Public Class CustomControlValue
	Inherits OnSiteBusinessEntityBaseWithSavePattern
	Implements IEmailRecipient

#Region "Properties"
	''' <summary>
	''' Descriptors for the two data key elements: Element1 is the CustomControl and Element2 is the
	''' owning container, as built in GetNewDataKey and read back by the two lazy getters below.
	''' </summary>
	Public Shared ReadOnly CustomControlDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CustomControlValue, CustomControl)(Function(ccv) ccv.CustomControl)
	Public Shared ReadOnly CustomControlValueContainerDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CustomControlValue, ICustomControlValueContainer)(Function(ccv) ccv.CustomControlValueContainer)
	''' <summary>
	''' Set directly by the public constructor; for entities built by the load factory it stays
	''' Nothing until first read after the data key is initialised.
	''' </summary>
	Private m_CustomControl As CustomControl
	<BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="CustomControlID")>
	Public ReadOnly Property CustomControl As CustomControl
		Get
			' Falls back to the data key only when it is initialised, so an entity from the
			' protected constructor returns Nothing here until its key exists; a Nothing element
			' value is not cached and is retried on the next read.
			If m_CustomControl Is Nothing And IsDataKeyInitialised() Then
				m_CustomControl = GetDataKey(Of CustomControl, ICustomControlValueContainer)().Element1.Value
			End If

			Return m_CustomControl
		End Get
	End Property

	''' <summary>
	''' Like m_CustomControl, filled by the public constructor or lazily from data key Element2,
	''' which the Load methods assign after the rows are read.
	''' </summary>
	Private m_CustomControlValueContainer As ICustomControlValueContainer
	<BusinessEntityPropertyDescriptor>
	Public ReadOnly Property CustomControlValueContainer As ICustomControlValueContainer
		Get
			' The Load overloads replace Element2 after loading, so this cache is only correct if
			' it is first read after that assignment.
			If m_CustomControlValueContainer Is Nothing And IsDataKeyInitialised() Then
				m_CustomControlValueContainer = GetDataKey(Of CustomControl, ICustomControlValueContainer)().Element2.Value
			End If

			Return m_CustomControlValueContainer
		End Get
	End Property

	Public Shared ReadOnly ValueDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CustomControlValue, Object)(Function(ccv) ccv.Value)
	''' <summary>
	''' The one stored value behind every typed property; its runtime type depends on which column
	''' filled it (Date, Decimal or String).
	''' </summary>
	Private m_Value As Object
	<BusinessEntityPropertyDescriptor>
	Public Property Value As Object
		Get
			' Reading this calls Me.CustomControl first, which fills m_CustomControl from the data
			' key if needed, so the direct field use on the next line relies on that order.
			If Me.CustomControl.ValueType = CustomControl.CustomControlValueTypeEnum.FunctionCall Then
				'we dont want to cache FunctionCall Values - Service Function information can change and the caller may not pass it to us in SetServiceFunctionInformation
				Return m_CustomControl.GetFunctionValue(Me.CustomControlValueContainer)
			ElseIf TypeOf (m_Value) Is Decimal Then
				' Rounds on read as well as on write, so a decimal placed in m_Value without going
				' through the setter is still shown at the control's Scale; Math.Round uses
				' banker's rounding, so with Scale 2 the value 1.005 reads as 1.00.
				Return Math.Round(CType(m_Value, Decimal), Me.CustomControl.Scale)
			Else
				Return m_Value
			End If
		End Get
		Set(newValue As Object)
			' Normalises the incoming value before the equality test, so setting "abc " over a
			' stored "abc" is a no-op and fires no validation or change events.
			If newValue IsNot Nothing Then
				If TypeOf (newValue) Is String Then
					newValue = CStr(newValue).Trim()
				End If
				If TypeOf (newValue) Is Decimal Then
					newValue = Math.Round(CType(newValue, Decimal), Me.CustomControl.Scale)
				End If
				' Time is stripped only for the Date value type; a DateAndTime control keeps the
				' time, so a value at 14:30 stays at 14:30 there but becomes midnight of that day
				' for a Date control.
				If TypeOf (newValue) Is Date AndAlso Me.CustomControl.ValueType = CustomControl.CustomControlValueTypeEnum.Date Then
					newValue = CDate(newValue).Date
				End If
			End If
			If Object.Equals(newValue, m_Value) = False Then
				m_Value = newValue
				' Validate runs before the change events so listeners see the error and warning
				' already moved onto ValueDescriptor.
				Me.Validate()
				OnPropertyChanged(ValueDescriptor, PropertyChangeBehaviourEnum.Default)
				' Every typed view reads m_Value through GetValue, so each of them is raised as
				' changed whenever Value changes, not only the one matching the control's type.
				OnPropertyChanged(DateDescriptor, PropertyChangeBehaviourEnum.Default)
				OnPropertyChanged(DateAndTimeDescriptor, PropertyChangeBehaviourEnum.Default)
				OnPropertyChanged(NumberDescriptor, PropertyChangeBehaviourEnum.Default)
				OnPropertyChanged(CurrencyDescriptor, PropertyChangeBehaviourEnum.Default)
				OnPropertyChanged(EmailDescriptor, PropertyChangeBehaviourEnum.Default)
				OnPropertyChanged(TextDescriptor, PropertyChangeBehaviourEnum.Default)
				OnPropertyChanged(UrlDescriptor, PropertyChangeBehaviourEnum.Default)
				OnPropertyChanged(UncPathDescriptor, PropertyChangeBehaviourEnum.Default)
			End If
		End Set
	End Property

	''' <summary>
	''' Typed views share database columns: Date and DateAndTime use the "Date" column, Number and
	''' Currency the "Number" column, and Email, Text, Url and UncPath the "Text" column, differing
	''' in declared length and scale.
	''' </summary>
	Public Shared ReadOnly DateDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CustomControlValue, Date?)(Function(ccv) ccv.Date)
	<BusinessEntityPropertyDescriptor(SqlDbType.DateTime,
					   EditableOffline:=True,
					   IsNullable:=True)>
	Public ReadOnly Property [Date] As Date?
		Get
			' Returns Nothing unless the control's ValueType is Date, because GetValue first asks
			' IsPropertyUsed; otherwise it casts Value to Date?.
			Return Me.GetValue(Of Date?)(DateDescriptor)
		End Get
	End Property

	Public Shared ReadOnly DateAndTimeDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CustomControlValue, Date?)(Function(ccv) ccv.DateAndTime)
	<BusinessEntityPropertyDescriptor(SqlDbType.DateTime,
					   DatabaseColumnName:="Date",
					   EditableOffline:=True,
					   IsNullable:=True)>
	Public ReadOnly Property DateAndTime As Date?
		Get
			Return Me.GetValue(Of Date?)(DateAndTimeDescriptor)
		End Get
	End Property

	Public Shared ReadOnly NumberDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CustomControlValue, Decimal?)(Function(ccv) ccv.Number)
	<BusinessEntityPropertyDescriptor(SqlDbType.Decimal,
					   Scale:=4,
					   Precision:=19,
					   MinDecimalValue:=-99999999999999.0,
					   MaxDecimalValue:=99999999999999.0,
					   EditableOffline:=True,
					   IsNullable:=True)>
	Public ReadOnly Property Number As Decimal?
		Get
			' Rounded again to NumberDescriptor's own Scale, which can differ from the control's
			' Scale applied in Value.
			Dim value As Decimal? = GetValue(Of Decimal?)(NumberDescriptor)
			If value Is Nothing Then
				Return Nothing
			Else
				Return Math.Round(value.Value, NumberDescriptor.Scale)
			End If
		End Get
	End Property

	Public Shared ReadOnly CurrencyDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CustomControlValue, Decimal?)(Function(ccv) ccv.Currency)
	<BusinessEntityPropertyDescriptor(SqlDbType.Decimal,
					   DatabaseColumnName:="Number",
					   EditableOffline:=True,
					   IsNullable:=True)>
	Public ReadOnly Property Currency As Decimal?
		Get
			Return Me.GetValue(Of Decimal?)(CurrencyDescriptor)
		End Get
	End Property

	Public Shared ReadOnly EmailDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CustomControlValue, String)(Function(ccv) ccv.Email)
	<BusinessEntityPropertyDescriptor(SqlDbType.NVarChar,
					   DatabaseColumnName:="Text",
					   MaxLength:=250,
					   EditableOffline:=True,
					   IsNullable:=True)>
	Public ReadOnly Property Email As String
		Get
			Return Me.GetValue(Of String)(EmailDescriptor)
		End Get
	End Property

	Public Shared ReadOnly TextDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CustomControlValue, String)(Function(ccv) ccv.Text)
	<BusinessEntityPropertyDescriptor(SqlDbType.NVarChar,
					   MaxLength:=4000,
					   EditableOffline:=True,
					   IsNullable:=True)>
	Public ReadOnly Property Text As String
		Get
			Return Me.GetValue(Of String)(TextDescriptor)
		End Get
	End Property

	Public Shared ReadOnly UrlDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CustomControlValue, String)(Function(ccv) ccv.Url)
	<BusinessEntityPropertyDescriptor(SqlDbType.NVarChar,
					   DatabaseColumnName:="Text",
					   MaxLength:=250,
					   EditableOffline:=True,
					   IsNullable:=True)>
	Public ReadOnly Property Url As String
		Get
			Return Me.GetValue(Of String)(UrlDescriptor)
		End Get
	End Property

	Public Shared ReadOnly UncPathDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CustomControlValue, String)(Function(ccv) ccv.UncPath)
	<BusinessEntityPropertyDescriptor(SqlDbType.NVarChar,
					   DatabaseColumnName:="Text",
					   MaxLength:=250,
					   EditableOffline:=True,
					   IsNullable:=True)>
	Public ReadOnly Property UncPath As String
		Get
			Return Me.GetValue(Of String)(UncPathDescriptor)
		End Get
	End Property

	Public Shared ReadOnly FunctionValueDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CustomControlValue, String)(Function(ccv) ccv.FunctionValue)
	<BusinessEntityPropertyDescriptor>
	Public ReadOnly Property FunctionValue As String
		Get
			' Goes through GetValue, so it is Nothing unless the control is a FunctionCall; in
			' that case Value recomputes the function result on every read.
			Dim dbValue As Object = GetValue(Of Object)(FunctionValueDescriptor)

			If TypeOf (dbValue) Is Date Then
				Dim dateValue As Date = CType(dbValue, Date)
				' A date with no time part is shown in the current culture's short date format
				' ("d"); any other date uses the default ToString that includes the time.
				If dateValue.Date = dateValue Then
					Return dateValue.ToString("d")
				Else
					Return dateValue.ToString()
				End If
			Else
				If Me.CustomControl.ReturnsAsNumber() Then
					' For function results that the control reports as numeric, the value is cast
					' to Decimal and formatted with the control's own number format string.
					Return CType(dbValue, Decimal).ToString(Me.CustomControl.GetNumberFormatting())
				Else
					Return dbValue.ToString()
				End If
			End If
		End Get
	End Property

	Public ReadOnly Property IdentifyingString As String Implements IEmailRecipient.IdentifyingString
		Get
			' Identifies this recipient to the email code by the control's Tooltip text.
			Return Me.CustomControl.Tooltip
		End Get
	End Property
#End Region

#Region "Constructors"
	''' <summary>
	''' Used by the load factory in GetLoadBuilder; the control and container are then taken from
	''' the data key rather than from fields.
	''' </summary>
	Protected Sub New()
		MyBase.New()
	End Sub

	Public Sub New(customControl As CustomControl, customControlValueContainer As ICustomControlValueContainer)
		MyBase.New()
		m_CustomControl = customControl
		m_CustomControlValueContainer = customControlValueContainer
	End Sub
#End Region

	''' <summary>
	''' Builds the two-part key from the control and the container, so these must be set (by the
	''' public constructor or a loaded key) before a new key is requested.
	''' </summary>
	Protected Overrides Function GetNewDataKey() As DataKey
		Dim result As New DataKey(Of CustomControl, ICustomControlValueContainer)
		result.Element1 = result.GetNewElement(CustomControlDescriptor, Me.CustomControl)
		result.Element2 = result.GetNewElement(CustomControlValueContainerDescriptor, Me.CustomControlValueContainer)
		Return result
	End Function

	Public Function GetEmailContainers() As IEnumerable(Of EmailRecipient) Implements IEmailRecipient.GetEmailContainers
		' Only Email-type values produce a recipient, and exactly one; the Email text is passed
		' whole, even though validation allows several addresses separated by ';'.
		If Me.CustomControl.ValueType = CustomControl.CustomControlValueTypeEnum.Email Then
			Return {New EmailRecipient(Me, Me.Email)}
		Else
			Return Enumerable.Empty(Of EmailRecipient)()
		End If
	End Function

	Public Function CalculateEmailRecipientRelationshipDescription(emailRecipient As EmailRecipient) As String Implements IEmailRecipient.CalculateEmailRecipientRelationshipDescription
		' The description is built from the container's runtime type name run through
		' ToSpaceSeperatedPascalCaseString and followed by " Custom Control"; a container that is
		' not an IEmailRecipientContainer throws NotImplementedException instead.
		Dim container As Object = TryCast(Me.CustomControlValueContainer, IEmailRecipientContainer)
		If container Is Nothing Then
			Throw New NotImplementedException("Custom Control Value Container " & Me.CustomControlValueContainer.GetType().Name & " does not implement " & GetType(IEmailRecipientContainer).Name)
		End If
		Return container.GetType().Name.ToSpaceSeperatedPascalCaseString() & " Custom Control"
	End Function

	Public Function CalculateEmailRecipientEmailSource(emailRecipient As EmailRecipient) As EmailRecipient.EmailSource Implements IEmailRecipient.CalculateEmailRecipientEmailSource
		Return EmailRecipient.EmailSource.CustomField
	End Function

	''' <summary>
	''' Central gate for the typed views: when the descriptor is not used for this control's
	''' ValueType the default of TValueType is returned, otherwise Value is converted with CType,
	''' which throws if the stored value cannot convert.
	''' </summary>
	Public Function GetValue(Of TValueType)(propertyDescriptor As BusinessEntityPropertyDescriptor) As TValueType
		If IsPropertyUsed(propertyDescriptor, IsPropertyUsedIntentEnum.None) = False Then
			Return Nothing
		Else
			Return CType(Me.Value, TValueType)
		End If
	End Function

	''' <summary>
	''' The three save stages are all skipped together when the entity should not be persisted, so a
	''' skipped value never enters the base save pattern at any stage.
	''' </summary>
	Protected Overrides Sub BeginSaveEntityInternal()
		If Me.ShouldPersistEntityToDatabase() Then
			MyBase.BeginSaveEntityInternal()
		End If
	End Sub

	Protected Overrides Sub CancelSaveEntityInternal()
		If Me.ShouldPersistEntityToDatabase() Then
			MyBase.CancelSaveEntityInternal()
		End If
	End Sub

	Protected Overrides Sub EndSaveEntityInternal()
		If Me.ShouldPersistEntityToDatabase() Then
			MyBase.EndSaveEntityInternal()
		End If
	End Sub

	''' <summary>
	''' Each container type names its own table, so values for different container types are stored
	''' in separate tables.
	''' </summary>
	Protected Overrides ReadOnly Property DatabaseTableName As String
		Get
			Return Me.CustomControlValueContainer.CustomControlValueDatabaseTable
		End Get
	End Property

	Protected Overrides Function ShouldPersistEntityToDatabase() As Boolean
		' Rules apply in order: base refusal, then FunctionCall (nothing stored), then the
		' emptiness check that applies only to new entities.
		If Not MyBase.ShouldPersistEntityToDatabase() Then
			Return False
		ElseIf Me.CustomControl.ValueType = CustomControl.CustomControlValueTypeEnum.FunctionCall Then
			'FunctionCall has no values stored - it is a function call
			Return False
		Else
			If Me.PersistenceState = IPersistenceState.PersistenceStateEnum.[New] Then
				' A new entity with a Nothing value, or with an empty string, is not inserted
				' unless it is synchronised by the OnSiteForm gateway; existing entities are
				' always written so that clearing a value updates the stored row.
				If Me.Value Is Nothing And Not Me.SynchronisedByGateway.Contains(GatewayApplicationEnum.OnSiteForm) Then
					Return False
				ElseIf TypeOf (Me.Value) Is String AndAlso String.IsNullOrEmpty(DirectCast(Me.Value, String)) AndAlso Not Me.SynchronisedByGateway.Contains(GatewayApplicationEnum.OnSiteForm) Then
					Return False
				End If
			End If
			Return True
		End If
	End Function

	Protected Overrides Function GetSaveBuilder() As SqlBuilder
		Dim saveBuilder As SqlBuilder = MyBase.GetSaveBuilder()
		' The primary key is the CustomControlID plus every element of the container's own data
		' key, so one row exists per control per container.
		saveBuilder.AddColumn(CustomControl.CustomControlIDDescriptor, Me.CustomControl.CustomControlID).IsPrimaryKeyColumn = True
		For Each element As DataKeyElement In Me.CustomControlValueContainer.DataKey.GetElements()
			saveBuilder.AddColumn(element.PropertyDescriptor, element.GetValue()).IsPrimaryKeyColumn = True
		Next
		' All eight typed columns are added; only the one matching the control's ValueType carries
		' a value and the rest pass Nothing from their getters.
		saveBuilder.AddColumn(DateDescriptor, [Date])
		saveBuilder.AddColumn(DateAndTimeDescriptor, DateAndTime)
		saveBuilder.AddColumn(NumberDescriptor, Number)
		saveBuilder.AddColumn(CurrencyDescriptor, Currency)
		saveBuilder.AddColumn(EmailDescriptor, Me.Email)
		saveBuilder.AddColumn(TextDescriptor, Text)
		saveBuilder.AddColumn(UrlDescriptor, Url)
		saveBuilder.AddColumn(UncPathDescriptor, UncPath)

		' The precondition is only attached when the builder is a SaveCreatedSqlBuilder, the
		' builder type for newly created rows.
		Dim saveCreatedBuilder As SaveCreatedSqlBuilder = TryCast(saveBuilder.GetSelf(), SaveCreatedSqlBuilder)
		If saveCreatedBuilder IsNot Nothing Then
			Dim preConditionBuilder As New System.Text.StringBuilder(64)
			' The condition requires that no row with this control ID and container key already
			' exists in the container's table.
			preConditionBuilder.Append("NOT EXISTS(SELECT NULL FROM <CustomControlValueTable> WHERE <CustomControlID> = @<CustomControlID> ")
			For Each element As DataKeyElement In Me.CustomControlValueContainer.DataKey.GetElements()
				' Replace runs over the whole builder right after each append, so each element's
				' placeholder is filled before the next is appended; with key columns A and B this
				' yields "AND A = @A AND B = @B ".
				preConditionBuilder.Append("AND <Element> = @<Element> ").Replace("<Element>", element.PropertyDescriptor.DatabaseColumnName)
			Next
			preConditionBuilder.Append(")")
			preConditionBuilder.Replace("<CustomControlValueTable>", Me.CustomControlValueContainer.CustomControlValueDatabaseTable)
			preConditionBuilder.Replace("<CustomControlID>", CustomControl.CustomControlIDDescriptor.DatabaseColumnName)

			saveCreatedBuilder.PreCondition = preConditionBuilder.ToString()
		End If

		' The sync-log entry runs as a post-save function on the save's own connection and
		' transaction: Insert for a new entity, Update for a dirty one, and none otherwise.
		If Me.PersistenceState = IPersistenceState.PersistenceStateEnum.[New] Then _
			saveBuilder.AddPostSaveFunction(Function(connection As SqlClient.SqlConnection, transaction As SqlClient.SqlTransaction) OfflineSyncLog.InsertCustomControlValue(Me, OfflineSyncLog.ActionEnum.Insert, connection, transaction))
		If Me.PersistenceState = IPersistenceState.PersistenceStateEnum.Dirty Then _
			saveBuilder.AddPostSaveFunction(Function(connection As SqlClient.SqlConnection, transaction As SqlClient.SqlTransaction) OfflineSyncLog.InsertCustomControlValue(Me, OfflineSyncLog.ActionEnum.Update, connection, transaction))

		Return saveBuilder.GetSelf()
	End Function

	''' <summary>
	''' Shared by both Load overloads; the caller supplies the controls, the entity factory and the
	''' container's table name.
	''' </summary>
	Protected Shared Function GetLoadBuilder(customControls As IEnumerable(Of CustomControl), newEntityConstructorFunction As Func(Of CustomControlValue), customControlValueDatabaseTable As String) As SqlLoadBuilderWithContext(Of CustomControlValue)
		' ToDictionary throws if two controls share an ID; the lookup inside the key setter throws
		' KeyNotFoundException when a row refers to a control not in the supplied list.
		Dim customControlsByCustomControlID As Dictionary(Of Guid, CustomControl) = customControls.ToDictionary(Function(cc) cc.CustomControlID)

		Dim loadBuilder As SqlLoadBuilderWithContext(Of CustomControlValue) = GetLoadBuilder3G(Of CustomControlValue)()
		loadBuilder.DatabaseTable = customControlValueDatabaseTable
		' The factory only fills key Element1 with the loaded CustomControl; Element2, the
		' container, is attached by the Load methods afterwards.
		loadBuilder.GetAndSetEntityFactory(Of CustomControl, ICustomControlValueContainer)(newEntityConstructorFunction, False).
					AddDataKeyElement(Of Guid)(CustomControlDescriptor,
											   Sub(key As DataKey(Of CustomControl, ICustomControlValueContainer), valueFromDatabase As DataKeyElement(Of Guid))
												   key.Element1 = key.GetNewElement(CustomControlDescriptor, customControlsByCustomControlID(valueFromDatabase.Value))
											   End Sub)

		' Each column setter writes into the one shared Value, so the IsPropertyAccessible guard
		' matters: without it the later columns, which are Nothing for this control type, would
		' overwrite the value read from the right column.
		loadBuilder.AddColumn(Of Date?, CustomControlValue)(DateDescriptor,
															   Sub(ccv As CustomControlValue,
																   valueFromDatabase As Date?)
																   If ccv.IsPropertyAccessible(DateDescriptor) Then ccv.Value = valueFromDatabase
															   End Sub)
		loadBuilder.AddColumn(Of Date?, CustomControlValue)(DateAndTimeDescriptor,
															   Sub(ccv As CustomControlValue,
																   valueFromDatabase As Date?)
																   If ccv.IsPropertyAccessible(DateAndTimeDescriptor) Then ccv.Value = valueFromDatabase
															   End Sub)
		loadBuilder.AddColumn(Of Decimal?, CustomControlValue)(NumberDescriptor,
															   Sub(ccv As CustomControlValue,
																   valueFromDatabase As Decimal?)
																   If ccv.IsPropertyAccessible(NumberDescriptor) Then ccv.Value = valueFromDatabase
															   End Sub)
		loadBuilder.AddColumn(Of Decimal?, CustomControlValue)(CurrencyDescriptor,
															   Sub(ccv As CustomControlValue,
																   valueFromDatabase As Decimal?)
																   If ccv.IsPropertyAccessible(CurrencyDescriptor) Then ccv.Value = valueFromDatabase
															   End Sub)
		loadBuilder.AddColumn(Of String, CustomControlValue)(EmailDescriptor,
															   Sub(ccv As CustomControlValue,
																   valueFromDatabase As String)
																   If ccv.IsPropertyAccessible(EmailDescriptor) Then ccv.Value = valueFromDatabase
															   End Sub)
		loadBuilder.AddColumn(Of String, CustomControlValue)(TextDescriptor,
															   Sub(ccv As CustomControlValue,
																   valueFromDatabase As String)
																   If ccv.IsPropertyAccessible(TextDescriptor) Then ccv.Value = valueFromDatabase
															   End Sub)
		loadBuilder.AddColumn(Of String, CustomControlValue)(UrlDescriptor,
															   Sub(ccv As CustomControlValue,
																   valueFromDatabase As String)
																   If ccv.IsPropertyAccessible(UrlDescriptor) Then ccv.Value = valueFromDatabase
															   End Sub)
		loadBuilder.AddColumn(Of String, CustomControlValue)(UncPathDescriptor,
															   Sub(ccv As CustomControlValue,
																   valueFromDatabase As String)
																   If ccv.IsPropertyAccessible(UncPathDescriptor) Then ccv.Value = valueFromDatabase
															   End Sub)
		Return loadBuilder.GetSelf()
	End Function

	''' <summary>
	''' Loads values for many containers of one type at once by joining the value table to
	''' joinTableName on the container key columns, then matches each value back to its container by
	''' key.
	''' </summary>
	Public Shared Function Load(customControlValueContainers As IEnumerable(Of ICustomControlValueContainer),
								joinTableName As String,
								sqlConn As SqlClient.SqlConnection,
								Optional sqlTrans As SqlClient.SqlTransaction = Nothing,
								Optional valuesToLoad As IEnumerable(Of CustomControl) = Nothing) As List(Of CustomControlValue)
		' Null or empty input returns a new empty list without touching the database.
		If customControlValueContainers.IsNullOrEmpty() Then
			Return Enumerable.Empty(Of CustomControlValue)().ToList()
		End If

		Dim firstContainer As ICustomControlValueContainer = customControlValueContainers.First()

		If String.IsNullOrWhiteSpace(joinTableName) Then
			Throw New ArgumentException("The Table the Custom Control Value Containers cannot be null", "joinTableName")
		ElseIf customControlValueContainers.Any(Function(x) x.GetType() IsNot firstContainer.GetType()) Then
			Throw New ArgumentException("All ICustomControlValueContainer objects in parameter must be the same type", "CustomControlValueContainer")
		End If

		'We dont actually care how many customControlValueContainers we receive.
		'Their properties dont not reflect to the custom control.
		Dim customControls As List(Of CustomControl) = CustomControl.Load(sqlConn, sqlTrans)
		' The new-entity factory uses the protected constructor, so control and container come
		' from the data key, not from fields.
		Dim loadBuilder As SqlLoadBuilderWithContext(Of CustomControlValue) = GetLoadBuilder(customControls, Function() New CustomControlValue(), firstContainer.CustomControlValueDatabaseTable)

		Dim joinTableQuery As New System.Text.StringBuilder
		joinTableQuery.Append("INNER JOIN <TableName> AS x ON <JoinColumns>")
		joinTableQuery.Replace("<TableName>", joinTableName)
		' With key columns A and B the join reads "INNER JOIN <joinTableName> AS x ON <alias>.A =
		' x.A AND <alias>.B = x.B", where <alias> is the builder's own table alias.
		Dim joinColumns As IEnumerable(Of String) = firstContainer.DataKey.GetElements().Select(Function(x) loadBuilder.DatabaseTableAlias & "." & x.PropertyDescriptor.DatabaseColumnName & " = x." & x.PropertyDescriptor.DatabaseColumnName)
		joinTableQuery.Replace("<JoinColumns>", String.Join(" AND ", joinColumns))
		loadBuilder.DatabaseTableJoinQuery = joinTableQuery.ToString()

		Dim customControlValuesToEntityValueContainer As New Concurrent.ConcurrentDictionary(Of CustomControlValue, Concurrent.ConcurrentBag(Of Object))
		For Each element As DataKeyElement In firstContainer.DataKey.GetElements()
			' The container's key columns are read as extra columns only to record, per loaded
			' entity, the key values needed to find its container after the load.
			loadBuilder.AddColumn(Of Object, CustomControlValue)(element.PropertyDescriptor,
				Sub(ccv As CustomControlValue, y As Object)
					customControlValuesToEntityValueContainer.GetOrAdd(ccv, Function(x) New Concurrent.ConcurrentBag(Of Object)()).Add(y)
				End Sub)
		Next

		Dim whereBuilder As SqlWhereBuilder.SqlWhereComponent = Nothing
		' With no valuesToLoad there is no filter on CustomControlID, so values for all controls
		' are loaded; otherwise the listed IDs are combined with OR.
		For Each valueToLoad As CustomControl In If(valuesToLoad, Enumerable.Empty(Of CustomControl)())
			If whereBuilder Is Nothing Then
				whereBuilder = loadBuilder.WhereBuilder.Where(CustomControlDescriptor.DatabaseColumnName, Op.Equals, valueToLoad.CustomControlID)
			Else
				loadBuilder.WhereBuilder.OrWhere(CustomControlDescriptor.DatabaseColumnName, Op.Equals, valueToLoad.CustomControlID)
			End If
		Next

		Dim result As List(Of CustomControlValue) = loadBuilder.Load(sqlConn, sqlTrans)

		' Each container is indexed by the XOR of its key values' hash codes; ToDictionary throws
		' if two containers give the same hash, including the same container passed twice.
		Dim emailValueContainers = customControlValueContainers.ToDictionary(Function(x) x.DataKey.GetElements().Select(Function(e) e.GetValue().GetHashCode()).Aggregate(Function(p, q) p Xor q.GetHashCode()))

		For Each ccv In result
			Dim customControlValueDataKeyElements As Concurrent.ConcurrentBag(Of Object) = Nothing
			If customControlValuesToEntityValueContainer.TryGetValue(ccv, customControlValueDataKeyElements) Then
				' XOR ignores order, which is needed because a ConcurrentBag does not keep the
				' order in which the key values were added; the indexer on the next line throws if
				' no container has the same hash.
				Dim emailValueContainerHash As Integer = customControlValueDataKeyElements.Select(Function(e) e.GetHashCode()).Aggregate(Function(x, y) x Xor y.GetHashCode())
				Dim emailValueContainer = emailValueContainers(emailValueContainerHash)
				Dim emailValueContainerDataKeyElement As DataKeyElement(Of ICustomControlValueContainer) = ccv.DataKey.GetNewElement(CustomControlValueContainerDescriptor, emailValueContainer)
				' Replaces the key's Element2 so the CustomControlValueContainer property resolves
				' to the matched container instance.
				ccv.GetDataKey(Of CustomControl, ICustomControlValueContainer)().Element2 = emailValueContainerDataKeyElement
			End If
		Next

		Return result
	End Function

	''' <summary>
	''' Loads all values for one container, filtering on each of its key elements combined with AND.
	''' </summary>
	Public Shared Function Load(customControlValueContainer As ICustomControlValueContainer, sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As List(Of CustomControlValue)
		Dim customControls As List(Of CustomControl) = CustomControl.Load(sqlConn, sqlTrans)
		Dim loadBuilder As SqlLoadBuilderWithContext(Of CustomControlValue) = GetLoadBuilder(customControls, Function() New CustomControlValue(), customControlValueContainer.CustomControlValueDatabaseTable)

		Dim whereBuilder As SqlWhereBuilder.SqlWhereComponent = Nothing
		For Each element As DataKeyElement In customControlValueContainer.DataKey.GetElements()
			If whereBuilder Is Nothing Then
				whereBuilder = loadBuilder.WhereBuilder.Where(element.PropertyDescriptor, Op.Equals, element.GetValue())
			Else
				whereBuilder = whereBuilder.And(element.PropertyDescriptor, Op.Equals, element.GetValue())
			End If
		Next

		Dim result As List(Of CustomControlValue) = loadBuilder.Load(sqlConn, sqlTrans)

		' Every loaded value gets this same container as key Element2; the tuple pairs each key
		' with its new element before assigning.
		result.Select(Function(x) x.GetDataKey(Of CustomControl, ICustomControlValueContainer)()).Select(Function(x) (x, x.GetNewElement(CustomControlValueContainerDescriptor, customControlValueContainer))).ToList().ForEach(
			Sub(x)
				x.Item1.Element2 = x.Item2
			End Sub)

		Return result
	End Function

	''' <summary>
	''' Marks SynchronisedByGatewayDescriptor as used for this class, which
	''' ShouldPersistEntityToDatabase and IsBusinessRuleCompliant both read; all other descriptors
	''' defer to the base class.
	''' </summary>
	Protected Overloads Shared Function IsPropertyUsedInClass(propertyDescriptor As BusinessEntityPropertyDescriptor, intent As IsPropertyUsedIntentEnum) As Boolean
		If propertyDescriptor Is BusinessEntityBase.SynchronisedByGatewayDescriptor Then
			Return True
		Else
			Return OnSiteBusinessEntityBaseWithSavePattern.IsPropertyUsedInClass(propertyDescriptor, intent)
		End If
	End Function

	''' <summary>
	''' Exactly one typed descriptor is used per control type; for example a Currency control
	''' reports Currency used but Number unused, so Number returns Nothing even though both use the
	''' same column.
	''' </summary>
	Protected Overrides Function IsPropertyUsed(ByVal propertyDescriptor As BusinessEntityPropertyDescriptor, intent As IsPropertyUsedIntentEnum) As Boolean
		Dim controlValueType As CustomControl.CustomControlValueTypeEnum = Me.CustomControl.ValueType
		If propertyDescriptor Is DateDescriptor Then
			Return controlValueType = CustomControl.CustomControlValueTypeEnum.Date
		ElseIf propertyDescriptor Is DateAndTimeDescriptor Then
			Return controlValueType = CustomControl.CustomControlValueTypeEnum.DateAndTime
		ElseIf propertyDescriptor Is NumberDescriptor Then
			Return controlValueType = CustomControl.CustomControlValueTypeEnum.Number
		ElseIf propertyDescriptor Is CurrencyDescriptor Then
			Return controlValueType = CustomControl.CustomControlValueTypeEnum.Currency
		ElseIf propertyDescriptor Is EmailDescriptor Then
			Return controlValueType = CustomControl.CustomControlValueTypeEnum.Email
		ElseIf propertyDescriptor Is TextDescriptor Then
			Return controlValueType = CustomControl.CustomControlValueTypeEnum.Text
		ElseIf propertyDescriptor Is UrlDescriptor Then
			Return controlValueType = CustomControl.CustomControlValueTypeEnum.Url
		ElseIf propertyDescriptor Is UncPathDescriptor Then
			Return controlValueType = CustomControl.CustomControlValueTypeEnum.UncPath
		ElseIf propertyDescriptor Is FunctionValueDescriptor Then
			' FunctionValue counts as used only for FunctionCall controls and only with intent
			' None, the intent GetValue passes.
			Return controlValueType = CustomControl.CustomControlValueTypeEnum.FunctionCall And intent = IsPropertyUsedIntentEnum.None
		Else
			Return MyBase.IsPropertyUsed(propertyDescriptor, intent)
		End If
	End Function

	Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean
		If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then
			Return False
		ElseIf permissionAssister.PermissionRequest.HasFlag(Foundation.PermissionRequestEnum.DeletionRequest) Then
			If Me.CustomControl.ValueType = CustomControl.CustomControlValueTypeEnum.FunctionCall Then
				Return False
			ElseIf OnSiteBusinessEntityBase.Connectivity.IsOffline() And Not Me.CustomControl.IsEditableOffline Then
				Return False
			ElseIf Me.SynchronisedByGateway <> GatewayApplicationEnum.None Then
				Return False
			ElseIf m_CustomControl.IsSystemType() And OnSiteBusinessEntityBase.Options().SynchronisedWithBusinessCraftGateway = True Then
				Return False
			Else
				Dim customControlValueContainerPerson As Person = TryCast(Me.CustomControlValueContainer, Person)
				If customControlValueContainerPerson IsNot Nothing AndAlso customControlValueContainerPerson.SynchronisedByGateway.HasFlag(Foundation.GatewayApplicationEnum.OnSiteForm) Then
					Return False
				End If
			End If
		End If
		' Applied to every permission request, not only deletions: a container that reports its
		' values read-only makes every request fail.
		If Me.CustomControlValueContainer IsNot Nothing AndAlso Me.CustomControlValueContainer.AreCustomControlValuesReadOnly() Then
			Return False
		Else
			Return True
		End If
	End Function

	Protected Overrides Function GetNewPermissionRetriever() As Foundation.PermissionRetriever
		Return New CustomControlValuePermissionRetriever()
	End Function

	Private Class CustomControlValuePermissionRetriever
		Inherits PermissionRetriever(Of CustomControlValue)

		''' <summary>
		''' Permission IDs are the enum name, an underscore and the control's GUID, for example
		''' "CustomizedFields_" followed by the ID; a control that is still New returns Nothing.
		''' </summary>
		Protected Overrides Function GetSetPermissionId(businessEntity As CustomControlValue, permissionAssister As PropertyPermissionAssister) As String
			If businessEntity.CustomControl.PersistenceState = IPersistenceState.PersistenceStateEnum.[New] Then Return Nothing
			Return PermissionCodeEnum.CustomizedFields.ToString() & "_" & businessEntity.CustomControl.CustomControlID.ToString()
		End Function

		Protected Overrides Function GetEditPermissionId(businessEntity As CustomControlValue, permissionAssister As PermissionAssister) As String
			If businessEntity.CustomControl.PersistenceState = IPersistenceState.PersistenceStateEnum.[New] Then Return Nothing
			Return PermissionCodeEnum.CustomizedFields.ToString() & "_" & businessEntity.CustomControl.CustomControlID.ToString()
		End Function

		''' <summary>
		''' Viewing uses the separate CustomizedFields_ReadOnly code with the same control ID
		''' suffix.
		''' </summary>
		Protected Overrides Function GetViewPermissionId(businessEntity As CustomControlValue, permissionAssister As PermissionAssister) As String
			If businessEntity.CustomControl.PersistenceState = IPersistenceState.PersistenceStateEnum.[New] Then Return Nothing
			Return PermissionCodeEnum.CustomizedFields_ReadOnly.ToString() & "_" & businessEntity.CustomControl.CustomControlID.ToString()
		End Function

	End Class

	''' <summary>
	''' Called from the Value setter, so it runs on every real change of the value.
	''' </summary>
	Public Overrides Sub Validate()
		MyBase.Validate()

		Dim [error] As String = Nothing
		Dim warning As String = Nothing

		' Inactive controls skip validation, leaving error and warning Nothing, which clears any
		' earlier messages on Value.
		If Me.CustomControl.Active Then
			' The typed value is validated against the control's own DataValidationDescriptor,
			' which carries the rules set up for that control.
			Dim dataValidation As BusinessEntityPropertyDescriptor = Me.CustomControl.DataValidationDescriptor
			Select Case Me.CustomControl.ValueType
				Case CustomControl.CustomControlValueTypeEnum.Currency
					Me.ValidateDecimalProperty(dataValidation, Me.Currency, False)
				Case CustomControl.CustomControlValueTypeEnum.Date
					Me.ValidateDateProperty(dataValidation, Me.Date)
				Case CustomControl.CustomControlValueTypeEnum.DateAndTime
					Me.ValidateDateProperty(dataValidation, Me.DateAndTime)
				Case CustomControl.CustomControlValueTypeEnum.Email
					' Email values may hold several addresses separated by ';', and each is
					' validated.
					Me.ValidateMultipleEmailProperty(dataValidation, Me.Email, ";"c, Nothing)
				Case CustomControl.CustomControlValueTypeEnum.Number
					Me.ValidateDecimalProperty(dataValidation, Me.Number, False)
				Case CustomControl.CustomControlValueTypeEnum.Text
					Me.ValidateStringProperty(dataValidation, Me.Text)
				Case CustomControl.CustomControlValueTypeEnum.Url
					Me.ValidateStringProperty(dataValidation, Me.Url)
				Case CustomControl.CustomControlValueTypeEnum.UncPath
					Me.ValidateStringProperty(dataValidation, Me.UncPath)
				Case CustomControl.CustomControlValueTypeEnum.FunctionCall
					'Cannot direclty Edit a FunctionCall
				Case Else
					' Any ValueType not listed, including one added to the enum later, throws
					' rather than saving unvalidated data.
					Throw New Exception("Cannot validate " & Me.CustomControl.ValueType.ToString() & " Custom Control Value.")
			End Select

			' The messages the typed validation left on the control's descriptor are read, cleared
			' there, and then moved onto ValueDescriptor, so bindings to Value show them.
			[error] = Me(dataValidation.Name)
			warning = Me.GetWarning(dataValidation.Name)
			Me.SetError(dataValidation, CStr(Nothing))
			Me.SetWarning(dataValidation, CStr(Nothing))
		End If

		Me.SetError(ValueDescriptor, [error])
		Me.SetWarning(ValueDescriptor, warning)
		' Raised after the messages are moved so listeners see the final error and warning state.
		Me.OnEntityChanged()
	End Sub

End Class
