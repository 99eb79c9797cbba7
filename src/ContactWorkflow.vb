' Defines the abstract business entity for a workflow attached to a contact, built on the
' production workflow base with contact activities. Its string properties trim their input and
' raise changing and changed notifications around each real change, while the detailed description
' and the custom control values are read from the database only on first access. The load and save
' builders map the persisted columns; saving also writes any loaded custom control values, and
' deleting first empties and saves documents and custom control values before the base delete
' runs. Email recipient and document behaviour asks the base first and then the owning contact,
' and ConvertToJob pushes documents, address and flagged custom values into a job before marking
' this workflow as converted.
Imports FenvoRix.Foundation
Public MustInherit Class ContactWorkflow
	Inherits ProductionWorkflow(Of ContactActivity)
	Implements OfflineSyncLog.IOfflineSynchronisable
	Implements ICustomControlValueContainer

#Region " Declarations "
	''' <summary>
	''' Shared descriptors that tie each property to its database column; they are used by the
	''' change notifications, validation, builders and SQL text below.
	''' </summary>
	Public Shared ReadOnly WorkflowIDDescriptor As BusinessEntityPropertyDescriptor
	Public Shared ReadOnly CreatedJobContractNoDescriptor As BusinessEntityPropertyDescriptor
	Public Shared ReadOnly DetailedDescriptionDescriptor As BusinessEntityPropertyDescriptor
	Public Shared ReadOnly NameDescriptor As BusinessEntityPropertyDescriptor
	Public Shared ReadOnly SequenceDescriptor As BusinessEntityPropertyDescriptor
	Public Shared ReadOnly LabelDescriptor As BusinessEntityPropertyDescriptor
	Public Shared ReadOnly CustomControlValuesDescriptor As BusinessEntityPropertyDescriptor
	Public Shared ReadOnly DocumentContainerIDDescriptor As BusinessEntityPropertyDescriptor
#End Region

#Region " Primitive Properties "
	''' <summary>
	''' Overridden only to carry the attribute that maps the inherited key to the WorkflowID column;
	''' the value itself comes from the base.
	''' </summary>
	<BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="WorkflowID")>
	Public Overrides ReadOnly Property PrimaryKey As Guid
		Get
			Return MyBase.PrimaryKey
		End Get
	End Property

	Private m_CreatedJobContractNo As String
	<BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=50, IsNullable:=True)>
	<PropertyPermissionToken(PermissionCodeEnum.CanIgnoreJobContractNoCodeSystemRestrictions)>
	<PropertyPermissionToken(PermissionCodeEnum.ContactContractNoOverride)>
	Public Property CreatedJobContractNo As String
		<DebuggerStepThrough()>
		Get
			Return m_CreatedJobContractNo
		End Get
		Set(value As String)
			If Not String.IsNullOrEmpty(value) Then
				' Trims, cuts to the descriptor's MaxLength and trims again, so a cut that lands
				' just after a space leaves no trailing blank; for example, a 60-character value
				' keeps its first 50 characters. Nothing and empty strings pass through untouched.
				value = Left(value.Trim(), CreatedJobContractNoDescriptor.MaxLength).Trim()
			End If
			' String.Equals treats Nothing as different from an empty string, so switching between
			' them still raises notifications.
			If Not String.Equals(value, m_CreatedJobContractNo) Then
				' Changing is raised before the field changes and Changed, with the descriptor,
				' only after it, so listeners see the old and then the new value.
				OnPropertyChanging()
				m_CreatedJobContractNo = value
				OnPropertyChanged(CreatedJobContractNoDescriptor)
			End If
		End Set
	End Property

	Private m_DetailedDescription As String
	''' <summary>
	''' False until the description has been read from the database, or until the entity is found to
	''' be deleted.
	''' </summary>
	Private m_IsDetailedDescriptionInitialised As Boolean
	<BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=1073741823, IsNullable:=True, EditableOffline:=True)>
	<PropertyPermissionToken(PermissionCodeEnum.ContactNameEdit)>
	<PropertyPermissionToken(PermissionCodeEnum.ContactNameInsert)>
	Public Property DetailedDescription As String
		Get
			' A deleted entity skips the query and returns whatever is in the field. Otherwise the
			' getter opens its own connection, not any caller's transaction; if no row is found
			' the flag stays False and the next read queries again.
			If Not m_IsDetailedDescriptionInitialised Then
				If Me.PersistenceState = IPersistenceState.PersistenceStateEnum.Deleted Then
					m_IsDetailedDescriptionInitialised = True
				Else
					Using sqlConn As SqlClient.SqlConnection = Connectivity.GetSqlConnection()
						sqlConn.Open()
						LateLoadDetailedDescription(sqlConn)
					End Using
				End If
			End If
			Return m_DetailedDescription
		End Get
		Set(value As String)
			' Writing before the value has been read is refused unless the entity is deleted, so
			' callers must read the property once before assigning it.
			If Not m_IsDetailedDescriptionInitialised And Me.PersistenceState <> IPersistenceState.PersistenceStateEnum.Deleted Then
				Throw New InvalidOperationException("ContactWorkflow.DetailedDescription cannot be accessed because it has not been loaded yet.")
			End If
			If Not String.IsNullOrEmpty(value) Then
				value = value.Trim()
			End If
			If Not String.Equals(value, m_DetailedDescription) Then
				OnPropertyChanging()
				m_DetailedDescription = value
				' Validation runs after the field is set so the stored error matches the new
				' value.
				ValidateStringProperty(DetailedDescriptionDescriptor, m_DetailedDescription)
				OnPropertyChanged(DetailedDescriptionDescriptor)
			End If
		End Set
	End Property
	Private m_Name As String
	<BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=250, EditableOffline:=True)>
	<PropertyPermissionToken(PermissionCodeEnum.ContactNameEdit)>
	<PropertyPermissionToken(PermissionCodeEnum.ContactNameInsert)>
	Public Property Name As String
		<DebuggerStepThrough()>
		Get
			Return m_Name
		End Get
		Set(value As String)
			If Not String.IsNullOrEmpty(value) Then
				' A value of only spaces becomes an empty string here, which then goes through
				' validation.
				value = value.Trim()
			End If
			If Not String.Equals(value, m_Name) Then
				OnPropertyChanging()
				m_Name = value
				ValidateStringProperty(NameDescriptor, m_Name)
				OnPropertyChanged(NameDescriptor)
			End If
		End Set
	End Property
	Private m_Sequence As Integer
	<BusinessEntityPropertyDescriptor(SqlDbType.Int)>
	Public Property Sequence As Integer
		<DebuggerStepThrough()>
		Get
			Return m_Sequence
		End Get
		Set(value As Integer)
			' No trimming or range check applies; notifications are raised only when the number
			' actually changes.
			If Not Equals(value, m_Sequence) Then
				OnPropertyChanging()
				m_Sequence = value
				OnPropertyChanged(SequenceDescriptor)
			End If
		End Set
	End Property
#End Region

#Region " Foreign Entity Properties "
	''' <summary>
	''' Never assigned in this class, yet ConvertToJob and the document preparation dereference it
	''' directly, so it must be set before either is called.
	''' </summary>
	Protected m_OwningContact As Contact
	Public ReadOnly Property OwningContact As Contact
		Get
			Return Me.m_OwningContact
		End Get
	End Property

#End Region

#Region " Other Properties "
	''' <summary>
	''' The label is the name, so GetNextUniqueWorkflowName's check against existing labels is a
	''' check against names.
	''' </summary>
	<BusinessEntityPropertyDescriptor()>
	Public Overrides ReadOnly Property Label As String
		Get
			Return Me.Name
		End Get
	End Property
#End Region

#Region " Methods "
	''' <summary>
	''' Documents and the address go first, then a message naming the contact and this workflow;
	''' next, custom values flagged for copying land in their mapped job controls, and finally the
	''' job's contract number and the converted status are recorded here.
	''' </summary>
	Public Sub ConvertToJob(ByVal jobToConvertTo As Job)
		With jobToConvertTo
			.Documents.AddRange(Me.Documents)
			Address.Copy(Me.Address, .Address)
			Dim messageText As String = String.Format("This Job was created from {0}'s '{1}' workflow.",
																								Me.m_OwningContact.DisplayName,
																								Me.Label)
			.Messages.Add(New Message() With {.ParentContainer = jobToConvertTo,
																				.Subject = "Job Created From Client Workflow",
																				.MessageText = messageText,
																				.MessageType = Message.MessageTypeEnum.Standard
																})
			' Indexes the job's existing values by control ID so a target control already on the
			' job is reused rather than duplicated; ToDictionary throws if the job holds two
			' values for the same control.
			Dim jobCustomControlValues As Dictionary(Of Guid, CustomControlValue) = .CustomControlValues.
																																							ToDictionary(Function(ccv) ccv.CustomControl.CustomControlID)
			' ToList resolves every target before the ForEach adds anything, so two sources mapped
			' to the same control that is missing from the job each get their own new value object
			' at this point.
			Me.CustomControlValues.
				Where(Function(ccv) ccv.CustomControl.ShouldCopyToConvertedJob).
				Select(Function(ccv) New With {.CustomControlToCopyTo = ccv.CustomControl.CopyToConvertedJobCustomControl,
																			 .SourceCustomControlValue = ccv}).
				Select(Function(x) New With {.SourceCustomControlValue = x.SourceCustomControlValue,
																		 .CustomControlToCopyTo = If(jobCustomControlValues.ContainsKey(x.CustomControlToCopyTo.CustomControlID),
																																	jobCustomControlValues(x.CustomControlToCopyTo.CustomControlID),
																																	New CustomControlValue(x.CustomControlToCopyTo, jobToConvertTo))}).
				ToList().
				ForEach(Sub(x)
									x.CustomControlToCopyTo.Value = x.SourceCustomControlValue.Value
									' The first new target is added to the job and to the
									' dictionary; a later source mapped to the same control takes
									' the else branch and writes onto the value already
									' registered, so the last source in sequence wins.
									If Not jobCustomControlValues.ContainsKey(x.CustomControlToCopyTo.CustomControl.CustomControlID) Then
										.CustomControlValues.Add(x.CustomControlToCopyTo)
										jobCustomControlValues.Add(x.CustomControlToCopyTo.CustomControl.CustomControlID, x.CustomControlToCopyTo)
									Else
										jobCustomControlValues(x.CustomControlToCopyTo.CustomControl.CustomControlID).Value = x.SourceCustomControlValue.Value
									End If
								End Sub)
			' Once this is non-empty, AreCustomControlValuesReadOnly can return True when the lock
			' option is on.
			Me.CreatedJobContractNo = .ContractNo
			Me.WorkflowStatus = ContactWorkflowStatus.GetConvertedToJobWorkflowStatus
		End With
	End Sub

	Public Overrides Function GetWorkflowType() As Workflow.WorkflowTypeEnum
		Return Workflow.WorkflowTypeEnum.Contact
	End Function
	Public Shared Function DoesWorkflowNameExist(ByVal workflowName As String) As Boolean
		' Every call reads all names from the table again through GetWorkflowNames.
		Return GetWorkflowNames.Any(Function(wfn) wfn = workflowName)
	End Function
	''' <summary>
	''' The name is prefix Field1, the counter padded with zeros to Decimal1 digits, then suffix
	''' Field2, stepped by Integer3 from Integer2 until no existing label matches. With prefix
	''' "WF-", start 7, step 1 and 4 digits, the first try is "WF-0007" and "WF-0008" follows if
	''' that is taken.
	''' </summary>
	Public Shared Function GetNextUniqueWorkflowName(ByRef workflowNoStartNum As Integer?) As String
		With Options().WorkflowNameCode
			' Mode zero or unset means generation is off, matching CanGenerateWorkflowName.
			If .Integer1.GetValueOrDefault() = 0 Then
				Throw New Exception("Cannot generate a ContractNo in Disabled mode.")
			End If
			If Not .Integer2.HasValue Then Throw New Exception("ContractNo start number has not been initialised.")
			If Not .Integer3.HasValue Then Throw New Exception("ContractNo increment number has not been initialised.")
			Dim workflowNoCounter As Integer = .Integer2.Value
			Dim workflowNoIncrement As Integer = .Integer3.Value
			' Convert.ToInt32 rounds the decimal; a width of zero, or one shorter than the number,
			' leaves the counter unpadded.
			Dim maxWorkflowNoDigits As Integer = Convert.ToInt32(.Decimal1.GetValueOrDefault())
			Dim generatedWorkflowName As String = String.Empty
			Dim workflowName_Labels As List(Of String) = ProductionWorkflow(Of ContactActivity).
																											GetLabels("Name",
																																"ClientWorkflow", ContactWorkflow.NameDescriptor)
			' The empty-string test forces at least one pass, since no name has been built yet.
			Do While ((String.IsNullOrEmpty(generatedWorkflowName)) Or workflowName_Labels.Any(Function(cn) (cn = generatedWorkflowName)))
				generatedWorkflowName = .Field1 &
																workflowNoCounter.ToString().PadLeft(maxWorkflowNoDigits, "0"c) &
																.Field2
				workflowNoCounter += workflowNoIncrement
			Loop
			' The loop leaves the counter one step past the number used, so subtracting the step
			' hands back that number; in the example above, a unique "WF-0007" returns 7.
			workflowNoStartNum = workflowNoCounter - workflowNoIncrement
			Return generatedWorkflowName
		End With
	End Function
#End Region

#Region " ICustomControlValueContainer "
	' Mark as MustOverride to satisfy interface
	Public MustOverride ReadOnly Property CustomControlValueDatabaseTable As String Implements ICustomControlValueContainer.CustomControlValueDatabaseTable

	''' <summary>
	''' Reading the collection triggers the late load, so it is never Nothing to callers.
	''' </summary>
	<BusinessEntityPropertyDescriptor(IsPropertyCollectionForChildren:=True)>
	Public ReadOnly Property CustomControlValues As CustomControlValueCollection Implements ICustomControlValueContainer.CustomControlValues
		Get
			EnsureCustomControlValuesAreLateLoaded()
			Return m_CustomControlValues
		End Get
	End Property
	Private m_CustomControlValues As CustomControlValueCollection
	Public Function AreCustomControlValuesReadOnly() As Boolean Implements ICustomControlValueContainer.AreCustomControlValuesReadOnly
		' AndAlso means the options are only read when a contract number has been recorded by a
		' conversion.
		Return Not String.IsNullOrEmpty(Me.CreatedJobContractNo) AndAlso Activity.Options().LockConvertedContactWorkflow
	End Function
#End Region

#Region " IEmailRecipientContainer "
	Public Overrides Function GenerateEmailRecipientsWithContainer() As IEnumerable(Of EmailRecipientWithContainer)
		' Base recipients come first, then the owning contact's when it can supply any; Distinct
		' on the data key keeps the first of any duplicates.
		Dim emailRecipients As List(Of EmailRecipientWithContainer) = MyBase.GenerateEmailRecipientsWithContainer().ToList()
		If TypeOf OwningContact Is IEmailRecipientContainer Then
			Dim contactEmailRecipientContainer As IEmailRecipientContainer = CType(OwningContact, IEmailRecipientContainer)
			emailRecipients.AddRange(contactEmailRecipientContainer.GenerateEmailRecipientsWithContainer)
		End If
		Return emailRecipients.
						Distinct(IDataKeySupport.GetComparerByDataKey)
	End Function

	Public Overrides Function CalculateEmailRecipientRelationshipDescription(emailRecipient As EmailRecipientWithContainer) As String
		' The contact is asked only when the base returns Nothing.
		Dim eRrd As String = MyBase.CalculateEmailRecipientRelationshipDescription(emailRecipient)
		If eRrd IsNot Nothing Then Return eRrd
		If TypeOf OwningContact Is IEmailRecipientContainer Then
			Dim contactEmailRecipientContainer As IEmailRecipientContainer = CType(OwningContact, IEmailRecipientContainer)
			eRrd = contactEmailRecipientContainer.CalculateEmailRecipientRelationshipDescription(emailRecipient)
		End If
		Return eRrd
	End Function

	Public Overrides Function CalculateEmailRecipientRelationshipType(emailRecipientContainer As EmailRecipientWithContainer) As EmailRecipient.EmailSource
		Dim eRrt As EmailRecipient.EmailSource = MyBase.CalculateEmailRecipientRelationshipType(emailRecipientContainer)
		' NoContactType is treated as unresolved, and only then is the contact consulted.
		If eRrt <> EmailRecipient.EmailSource.NoContactType Then Return eRrt
		If TypeOf OwningContact Is IEmailRecipientContainer Then
			Dim contactEmailRecipientContainer As IEmailRecipientContainer = CType(OwningContact, IEmailRecipientContainer)
			eRrt = contactEmailRecipientContainer.CalculateEmailRecipientRelationshipType(emailRecipientContainer)
		End If
		Return eRrt
	End Function
	Public Overrides Function CalculateAssignedCategorySuffixes(emailRecipient As EmailRecipientWithContainer) As EmailRecipientWithContainer.CategorySuffixType
		' Unlike the two methods above, suffixes from the contact and from the base are merged
		' with a bitwise Or rather than one replacing the other.
		Dim categorySuffixes = EmailRecipientWithContainer.CategorySuffixType.None
		If TypeOf OwningContact Is IEmailRecipientContainer Then
			Dim contactEmailRecipientContainer As IEmailRecipientContainer = CType(OwningContact, IEmailRecipientContainer)
			categorySuffixes = contactEmailRecipientContainer.CalculateAssignedCategorySuffixes(emailRecipient)
		End If
			Return categorySuffixes Or MyBase.CalculateAssignedCategorySuffixes(emailRecipient)
	End Function
#End Region

#Region " IDocumentContainer "

	Public Overrides ReadOnly Property WorkflowContainer As IDocumentContainer
		Get
			' Documents are grouped under the owning contact, which is also the container handed
			' to new document collections.
			Return Me.OwningContact
		End Get
	End Property
	Public Overrides ReadOnly Property DocumentContainerPrimaryKeyName As String
		Get
			' Documents link back to this workflow through the WorkflowID column.
			Return WorkflowIDDescriptor.DatabaseColumnName
		End Get
	End Property

	<BusinessEntityPropertyDescriptor()>
	Public Overrides ReadOnly Property DocumentContainerId As String
		Get
			' The container ID is the workflow's name, not its key.
			Return Me.Name
		End Get
	End Property

	Public Overrides Function GetNewDocumentCollection() As DocumentCollection
		Return New DocumentCollection(Me.OwningContact)
	End Function

	Protected Overrides Sub EnsureDocumentsAreLateLoaded_PrepatoryWork(ByVal sqlConn As SqlClient.SqlConnection, ByVal sqlTrans As SqlClient.SqlTransaction)
		MyBase.EnsureDocumentsAreLateLoaded_PrepatoryWork(sqlConn, sqlTrans)
		' The contact's documents are loaded on the same connection and transaction, after the
		' base preparation.
		Me.m_OwningContact.EnsureDocumentsAreLateLoaded(sqlConn, sqlTrans)
	End Sub
#End Region

#Region " Save and Delete Operations "
	''' <summary>
	''' The same table name serves as the offline sync table name through the Implements clause.
	''' </summary>
	Protected Overrides ReadOnly Property DatabaseTableName As String Implements OfflineSyncLog.IOfflineSynchronisable.OfflineSyncTableName
		Get
			Return MyBase.DatabaseTableName
		End Get
	End Property

	''' <summary>
	''' Each column is applied through the public setters, so loaded values are trimmed and cut and
	''' raise notifications; the detailed description is left out because it loads lazily.
	''' </summary>
	Public Overloads Shared Function GetLoadBuilder(Of TWorkflow As ContactWorkflow)() As SqlLoadBuilderWithContext(Of TWorkflow)
		With ProductionWorkflow(Of ContactActivity).GetLoadBuilder(Of TWorkflow)()
			.AddColumn(CreatedJobContractNoDescriptor, Sub(w As TWorkflow, valueFromDatabase As String) w.CreatedJobContractNo = valueFromDatabase)
			.AddColumn(NameDescriptor, Sub(w As TWorkflow, valueFromDatabase As String) w.Name = valueFromDatabase)
			.AddColumn(SequenceDescriptor, Sub(w As TWorkflow, valueFromDatabase As Integer) w.Sequence = valueFromDatabase)
			Return .GetSelf()
		End With
	End Function

	Protected Overrides Function GetSaveBuilder() As SqlBuilder
		With MyBase.GetSaveBuilder()
			.AddColumn(WorkflowIDDescriptor, PrimaryKey).IsPrimaryKeyColumn = True
			.AddColumn(CreatedJobContractNoDescriptor, CreatedJobContractNo)
			' Reading DetailedDescription here loads it first on a separate connection if it has
			' not yet been read.
			.AddColumn(DetailedDescriptionDescriptor, DetailedDescription)
			.AddColumn(NameDescriptor, Name)
			.AddColumn(SequenceDescriptor, Sequence)
			Return .GetSelf()
		End With
	End Function

	''' <summary>
	''' Children go before the parent row: documents are emptied and saved as deletes, then custom
	''' control values, and only then the base delete runs; the result adds up all three counts.
	''' </summary>
	Protected Overrides Function SaveDeleted(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
		Dim saveCount As Integer = 0

		' Delete Documents
		Me.EnsureDocumentsAreLateLoaded(sqlConn, sqlTrans)
		Me.Documents.RemoveAll()
		saveCount += Document.Save(Me, sqlConn, sqlTrans)

		' Delete CustomControlValues
		Me.EnsureCustomControlValuesAreLateLoaded(sqlConn, sqlTrans)
		Me.CustomControlValues.RemoveAll()
		saveCount += Save(Me.CustomControlValues, sqlConn, sqlTrans)

		Return saveCount + MyBase.SaveDeleted(sqlConn, sqlTrans)
	End Function

	''' <summary>
	''' Returns every Name in the ClientWorkflow table; GetString throws if any Name is NULL.
	''' </summary>
	Private Shared Function GetWorkflowNames() As List(Of String)
		Dim workflowList As New List(Of String)
		Using sqlConn As SqlClient.SqlConnection = Connectivity.GetSqlConnection(),
					sqlComm As New SqlClient.SqlCommand("SELECT Name FROM ClientWorkflow cw", sqlConn)
			sqlConn.Open()
			Using sqlReader As SqlClient.SqlDataReader = sqlComm.ExecuteReader()
				Dim nameOrdinal As Integer = sqlReader.GetOrdinal(NameDescriptor)
				Do While sqlReader.Read()
					workflowList.Add(sqlReader.GetString(nameOrdinal))
				Loop
			End Using
		End Using
		Return workflowList
	End Function

	Private Sub LateLoadDetailedDescription(ByVal sqlConn As SqlClient.SqlConnection)
		Using sqlComm As New SqlClient.SqlCommand() With {.Connection = sqlConn}
			' The key goes in as a parameter named after the column, matching the @ placeholder in
			' the WHERE clause.
			sqlComm.Parameters.AddDescriptor(WorkflowIDDescriptor).Value = Me.PrimaryKey
			sqlComm.CommandText = $"SELECT {DetailedDescriptionDescriptor.DatabaseColumnName} " &
																	$"FROM {DatabaseTableName} " &
																	$"WHERE {WorkflowIDDescriptor.DatabaseColumnName} = @{WorkflowIDDescriptor.DatabaseColumnName}"
			Using sqlReader As SqlClient.SqlDataReader = sqlComm.ExecuteReader
				' The flag is set only when a row comes back, so a missing row leaves the
				' description unloaded.
				If sqlReader.HasRows Then
					Dim columnOrdinal As Integer = 0
					sqlReader.Read()
					m_DetailedDescription = sqlReader.GetNullableString(columnOrdinal)
					m_IsDetailedDescriptionInitialised = True
				End If
			End Using
		End Using
	End Sub

	''' <summary>
	''' The loader lambda ignores the token and loads this workflow's values through whatever
	''' connection and transaction the helper supplies.
	''' </summary>
	Public Sub EnsureCustomControlValuesAreLateLoaded(Optional sqlConn As SqlClient.SqlConnection = Nothing, Optional sqlTrans As SqlClient.SqlTransaction = Nothing)
		LateLoadHelper.EnsureCollectionIsLateLoaded(Me,
																							Function(conn, trans, token) CustomControlValue.Load(Me, conn, trans),
																							m_CustomControlValues,
																							CustomControlValuesDescriptor,
																							Connectivity.GetConnection(),
																							sqlConn,
																							sqlTrans)
	End Sub
	Protected Overrides Function SaveDependencies(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
		Dim saveCount As Integer = MyBase.SaveDependencies(sqlConn, sqlTrans)
		' A collection that was never loaded is still Nothing, so it is skipped and costs no
		' query.
		If m_CustomControlValues IsNot Nothing Then
			saveCount += Save(m_CustomControlValues, sqlConn, sqlTrans)
		End If
		Return saveCount
	End Function
#End Region

#Region " IsPropertyUsedInClass "
	''' <summary>
	''' CreatedBy, CreatedOn and StartDate count as used whatever the intent; every other descriptor
	''' falls back to the Workflow rule.
	''' </summary>
	Protected Overloads Shared Function IsPropertyUsedInClass(ByVal propertyDescriptor As BusinessEntityPropertyDescriptor, ByVal intent As IsPropertyUsedIntentEnum) As Boolean
		If propertyDescriptor Is CreatedByDescriptor Then
			Return True
		ElseIf propertyDescriptor Is CreatedOnDescriptor Then
			Return True
		ElseIf propertyDescriptor Is Workflow.StartDateDescriptor Then
			Return True
		Else
			Return Workflow.IsPropertyUsedInClass(propertyDescriptor, intent)
		End If
	End Function
#End Region

#Region " Validation "

	''' <summary>
	''' A base failure always wins; after that, requests without the insert flag pass, and inserts
	''' pass only while online.
	''' </summary>
	Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean
		If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then
			Return False
		ElseIf Not permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.CanInsert) Then
			' Edits can be made to a Contact Workflow offline (eg. logging an Activity)
			Return True
		ElseIf Not Connectivity.IsOffline Then
			' Inserts can only be made online
			Return True
		Else
			Return False
		End If
	End Function

	Public Overrides ReadOnly Property HasErrors As Boolean
		Get
			' Unloaded custom values are not checked, so reading HasErrors never triggers a load.
			If m_CustomControlValues IsNot Nothing Then
				Return MyBase.HasErrors OrElse m_CustomControlValues.HasErrors
			Else
				Return MyBase.HasErrors
			End If
		End Get
	End Property

	Public Overrides Sub Validate()
		' The description is validated only if already loaded, so validation never fetches it.
		If Me.m_IsDetailedDescriptionInitialised Then ValidateStringProperty(DetailedDescriptionDescriptor, Me.DetailedDescription)
		ValidateStringProperty(NameDescriptor, Me.Name)
		If m_CustomControlValues IsNot Nothing Then
			' Passing Nothing clears an earlier error once the collection has no errors left.
			SetError(CustomControlValuesDescriptor, If(m_CustomControlValues.HasErrors, "These Properties contain an error: CustomControlValues", Nothing))
		End If
	End Sub
	''' <summary>
	''' The empty body means nothing is checked here whenever the base calls this.
	''' </summary>
	Protected Overrides Sub ValidateMasterSubBulkChangeableActivities()
	End Sub
#End Region

#Region " Options "
	''' <summary>
	''' The static local is created on the first call, and every later call returns that same
	''' instance; Shadows hides the base Options.
	''' </summary>
	Public Shared Shadows Function Options() As ContactWorkflowOptions
		Static co As New ContactWorkflowOptions()
		Return co
	End Function
	Public Class ContactWorkflowOptions
		Inherits OnSiteBusinessEntityBase.OnSiteBusinessEntityBaseOptions
		Protected Friend Sub New()
		End Sub

		Public ReadOnly Property GetActiveContactWorkflowNames As List(Of String)
			Get
				' Only active entries, in ascending Sequence order, each giving its Field1 text.
				Return GetContactWorkflowNamesDomain.
								Where(Function(cwn) cwn.Active).
								OrderBy(Function(cwn) cwn.Sequence).
								Select(Function(cwn) cwn.Field1).
								ToList()
			End Get
		End Property
		Public ReadOnly Property CanEditWorkflowName As Boolean
			Get
				' Mode 2 forbids editing the name; any other value, including unset, allows it.
				Return (Not WorkflowNameCode.Integer1.GetValueOrDefault() = 2)
			End Get
		End Property
		Public ReadOnly Property CanGenerateWorkflowName As Boolean
			Get
				Return (WorkflowNameCode.Integer1.GetValueOrDefault() <> 0)
			End Get
		End Property

		Public ReadOnly Property WorkflowNameCode() As Code
			Get
				' Instance is called before GetCode and its return value is discarded, so only its
				' side effect matters; keep this order.
				DomainCollection.Instance()
				Return GetCode(DomainEnum.Options, OptionsDomainCodesEnum.GenerateWorkflowName)
			End Get
		End Property
		Private ReadOnly Property GetContactWorkflowNamesDomain As Domain
			Get
				Return GetDomain(DomainEnum.ContactWorkflowNames)
			End Get
		End Property

	End Class
#End Region

End Class
