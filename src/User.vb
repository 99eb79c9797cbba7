' Represents a system user as a Person subtype stored in the [User] table, and keeps one shared
' in-process collection of every user that the static lookups (Users, ActiveUsers, Controller,
' CurrentlyLoggedInUser and others) all draw from. Load fills that collection and refills it in
' place after InvalidateUsers, so object references held elsewhere stay valid and reference
' comparisons such as Manager Is Me keep working. Related data (HIA account, sync groups,
' permission group, staff group memberships, quick stored search filters) is late-loaded on first
' property read through LateLoadHelper and saved only if it was loaded. Quick filters are loaded
' and written with this class's own SQL. ChangeUserTo moves one user's open work to another in a
' single batch. Permission overrides restrict what may be done to the Controller and to the
' logged-in user.
Imports FenvoRix.Foundation
Imports System.Data.SqlClient
Imports System.Text
Imports System.ComponentModel
Imports System.Threading

<ClassPermissionTokenAttribute(PermissionCodeEnum.MaintainUsers)>
<ClassPermissionTokenAttribute(PermissionCodeEnum.SendNotifications)>
Partial Public Class User
	Inherits Person

	''' <summary>
	''' Nothing until GetQuickFilters first runs. It is declared WithEvents so that
	''' m_QuickFilters_ItemInsertedOrRemoved can turn its ItemInserted and ItemRemoved events into
	''' QuickFilterChanged.
	''' </summary>
	Private WithEvents m_QuickFilters As BusinessEntityCollection(Of CsQuickFilter)

#Region " Fields "

	''' <summary>
	''' Bracketed because USER is a reserved word in SQL Server, so the bare name cannot be used as
	''' a table identifier.
	''' </summary>
	Public Const USER_DATABASE_TABLE As String = "[User]"
	''' <summary>
	''' Target table for the insert and delete statements built by SaveCreatedQuickFilter and
	''' SaveDeletedQuickFilter.
	''' </summary>
	Private Const QUICK_FILTER_DATABASE_TABLE As String = "QuickFilter"

	''' <summary>
	''' These descriptors identify User properties to the load builder, the save builder, SetError
	''' and change notification. IsBusinessRuleCompliant also compares permission names against
	''' their Name values.
	''' </summary>
	Public Shared ReadOnly UserIDDescriptor As BusinessEntityPropertyDescriptor
	Public Shared ReadOnly HiaAccountDescriptor As BusinessEntityPropertyDescriptor
	Public Shared ReadOnly CanAccessInspectionsDescriptor As BusinessEntityPropertyDescriptor
	Public Shared ReadOnly QuickStoredSearchFiltersDescriptor As BusinessEntityPropertyDescriptor
	Public Shared ReadOnly PermissionGroupDescriptor As BusinessEntityPropertyDescriptor
	Public Shared ReadOnly PrimarySyncGroupDescriptor As BusinessEntityPropertyDescriptor
	Public Shared ReadOnly SecondarySyncGroupDescriptor As BusinessEntityPropertyDescriptor
	''' <summary>
	''' Lets permission checks name the GetManagedUsers method; IsBusinessRuleCompliant only grants
	''' Read on it to managers.
	''' </summary>
	Public Shared ReadOnly GetManagedUsersDescriptor As New BusinessEntityMethodDescriptor(NameOf(GetManagedUsers))

	Private m_HiaAccount As HiaAccount
	''' <summary>
	''' The ID fields hold the foreign key while the matching object field is Nothing. Load sets the
	''' ID and clears the object so the next getter late-loads it, and GetSaveBuilder writes the
	''' object's key when the object is loaded, otherwise this ID.
	''' </summary>
	Private m_HiaAccountID As Guid?
	Private m_CanAccessInspections As Boolean
	Private m_QuickStoredSearchFilters As BusinessEntityCollection(Of UserQuickStoredSearchFilter)
	Private m_PermissionGroup As UserPermissionGroup
	Private m_PrimarySyncGroup As SyncGroup
	''' <summary>
	''' The sync group setters do not update this ID. InvalidateUsers therefore copies the key from
	''' the loaded group before clearing it, so that it is not lost.
	''' </summary>
	Private m_PrimarySyncGroupID As Guid?
	Private m_SecondarySyncGroup As SyncGroup
	Private m_SecondarySyncGroupID As Guid?
	''' <summary>
	''' Nothing means not yet loaded. InvalidateUserStaffGroups resets it to Nothing, and
	''' PopulateStaffGroupUsers fills it directly.
	''' </summary>
	Private m_StaffGroupUsers As BusinessEntityCollection(Of StaffGroupUser)

	''' <summary>
	''' Every user, loaded from the User table by Load (see AllUsers).
	''' </summary>
	Private Shared s_AllUsers As BusinessEntityCollection(Of User)
	''' <summary>
	''' The setter always stores the instance found in AllUsers, not the object passed in. This lets
	''' comparisons such as Me Is CurrentlyLoggedInUser work by reference.
	''' </summary>
	Private Shared s_CurrentlyLoggedInUser As User
	''' <summary>
	''' Built on first read of EmptyUser and never added to AllUsers, so it is not saved with the
	''' other users.
	''' </summary>
	Private Shared s_EmptyUser As User
	''' <summary>
	''' Filled on first call to WindowsLogon.
	''' </summary>
	Private Shared s_WindowsLogon As String
	''' <summary>
	''' Set by InvalidateUsers and cleared by Load when it actually reloads. It stays True while the
	''' throttle or a suppressor blocks the reload.
	''' </summary>
	Private Shared _DoUsersRequireReload As Boolean
	''' <summary>
	''' Stamped at the start of each reload; HasEnoughTimeElapsedFromPreviousReload measures from
	''' it.
	''' </summary>
	Private Shared s_LastReloadTime As Date
	''' <summary>
	''' While a suppressor from GetUserReloadSuppressor is held, Load does not reload.
	''' </summary>
	Private Shared ReadOnly s_UserReloadSuppressor As New SuppressorGenerator(Nothing, Nothing)
	''' <summary>
	''' Maps each calculated full name to whether exactly one user has it; Nothing until needed.
	''' </summary>
	Private Shared s_IsUserFullNameUniqueCache As Dictionary(Of String, Boolean)
	''' <summary>
	''' Recursion is allowed: building the cache may load AllUsers, whose changes clear the cache.
	''' </summary>
	Private Shared ReadOnly s_UserFullNameCacheLock As New ReaderWriterLockSlim(LockRecursionPolicy.SupportsRecursion)

#End Region


#Region " Events "

	''' <summary>
	''' Raised when a quick filter or a quick stored search filter is added to or removed from this
	''' user's collections; edits to existing items do not raise it.
	''' </summary>
	Public Event QuickFilterChanged As EventHandler

	Protected Sub OnQuickFilterChanged()
		If Not QuickFilterChangedEvent Is Nothing Then
			RaiseEvent QuickFilterChanged(Me, EventArgs.Empty)
		End If
	End Sub

#End Region ' Events


#Region " Constructors "

	''' <summary>
	''' New users start without inspection access, with an empty logon name and as on-site users.
	''' The last two fields belong to the base class.
	''' </summary>
	Public Sub New()
		m_CanAccessInspections = False
		m_LogonName = String.Empty
		m_IsOnSiteUser = True
	End Sub

#End Region


#Region " Public properties "

	''' <summary>
	''' Overridden only to attach the descriptor attribute that maps the key to the UserID column;
	''' the value comes from the base class.
	''' </summary>
	<BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="UserID")>
	Public Overrides ReadOnly Property PrimaryKey As Guid
		Get
			Return MyBase.PrimaryKey
		End Get
	End Property

	''' <summary>
	''' This is defined as just reading from the primary key.
	''' </summary>
	Public ReadOnly Property UserID As Guid
		<DebuggerStepThrough()>
		Get
			Return PrimaryKey
		End Get
	End Property

	<BusinessEntityPropertyDescriptor>
	<PropertyPermissionToken(PermissionCodeEnum.MaintainUsers)>
	<PropertyPermissionToken(PermissionCodeEnum.AccessEmails)>
	<PropertyPermissionToken(PermissionCodeEnum.AccessClientPortal)>
	Public Overrides ReadOnly Property FullName As String
		Get
			' Name disambiguation. An empty base name falls back to LogonName. A name shared by
			' more than one user gets the logon name appended, unless this is a system user. For
			' example, if two users are both "Ann Lee" with logons alee and alee2, the first reads
			' as "Ann Lee (alee)" and the second as "Ann Lee (alee2)".
			Dim returnName As String = MyBase.FullName
			If String.IsNullOrEmpty(returnName) Then
				returnName = LogonName
			Else
				If Not IsSystemUser AndAlso Not IsUserFullNameUnique(returnName) Then
					returnName = returnName & " (" & LogonName & ")"
				End If
			End If
			Return returnName
		End Get
	End Property

	<BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, IsNullable:=True, IsForeignKey:=True, DatabaseColumnName:="HiaAccountID")>
	Public Property HiaAccount As HiaAccount
		Get
			EnsureHiaAccountIsLateLoaded()
			Return m_HiaAccount
		End Get
		Set(ByVal Value As HiaAccount)
			' Equivalent decides equality, so assigning an equivalent account raises no change.
			' The ID is kept in step here so that GetSaveBuilder and later late loads see the new
			' key; Nothing clears it.
			If Not IDataKeySupport.Equivalent(m_HiaAccount, Value) Then
				m_HiaAccount = Value
				m_HiaAccountID = If(Value Is Nothing, Nothing, Value.AccountID)
				OnPropertyChanged(HiaAccountDescriptor)
			End If
		End Set
	End Property

	Public ReadOnly Property IsSystemUser As Boolean
		Get
			' Or evaluates all three operands, so reading this also runs the Controller lookup,
			' which reads UsersWithController and may trigger Load.
			Return Me Is AllUser Or Me Is EmptyUser Or Me Is Controller
		End Get
	End Property

	<BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
	Public Property CanAccessInspections As Boolean
		Get
			Return m_CanAccessInspections
		End Get
		Set(ByVal Value As Boolean)
			' Notifications are only raised when the value really changes; OnPropertyChanging is
			' raised before the field is overwritten.
			If Not Object.Equals(Value, m_CanAccessInspections) Then
				OnPropertyChanging()
				m_CanAccessInspections = Value
				OnPropertyChanged(CanAccessInspectionsDescriptor)
			End If
		End Set
	End Property

	<BusinessEntityPropertyDescriptor>
	Public ReadOnly Property QuickStoredSearchFilters As BusinessEntityCollection(Of UserQuickStoredSearchFilter)
		Get
			' The first successful load also attaches the ListChanged handler that raises
			' QuickFilterChanged (see EnsureQuickStoredSearchFiltersAreLateLoaded).
			EnsureQuickStoredSearchFiltersAreLateLoaded()
			Return m_QuickStoredSearchFilters
		End Get
	End Property

	<BusinessEntityPropertyDescriptor>
	Public ReadOnly Property PermissionGroup As UserPermissionGroup
		Get
			' There is no ID guard here, unlike the other late loads.
			' EnsurePermissionGroupIsLateLoaded always hands the field to LateLoadHelper, and
			' InvalidateUserPermissions clears it so that a reload can happen.
			EnsurePermissionGroupIsLateLoaded()
			Return m_PermissionGroup
		End Get
	End Property

	<BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, IsNullable:=True, IsForeignKey:=True, DatabaseColumnName:="PrimarySyncGroupId")>
	<PropertyPermissionToken(PermissionCodeEnum.MaintainUsers)>
	Public Property PrimarySyncGroup As SyncGroup
		Get
			EnsurePrimarySyncGroupIsLateLoaded()
			Return m_PrimarySyncGroup
		End Get
		Set(ByVal Value As SyncGroup)
			' Only the object is replaced; m_PrimarySyncGroupID is left as it was. GetSaveBuilder
			' prefers the object whenever it is non-Nothing. ValidateSyncGroup then records or
			' clears the "must have a value" error for offline-capable users.
			If Not IDataKeySupport.Equivalent(m_PrimarySyncGroup, Value) Then
				m_PrimarySyncGroup = Value
				ValidateSyncGroup(PrimarySyncGroup, PrimarySyncGroupDescriptor)
				OnPropertyChanged(PrimarySyncGroupDescriptor)
			End If
		End Set
	End Property

	<BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, IsNullable:=True, IsForeignKey:=True, DatabaseColumnName:="SecondarySyncGroupId")>
	<PropertyPermissionToken(PermissionCodeEnum.MaintainUsers)>
	Public Property SecondarySyncGroup As SyncGroup
		Get
			EnsureSecondarySyncGroupIsLateLoaded()
			Return m_SecondarySyncGroup
		End Get
		Set(ByVal Value As SyncGroup)
			' Mirrors PrimarySyncGroup: the ID field is untouched, and the error state is
			' refreshed before change notification.
			If Not IDataKeySupport.Equivalent(m_SecondarySyncGroup, Value) Then
				m_SecondarySyncGroup = Value
				ValidateSyncGroup(SecondarySyncGroup, SecondarySyncGroupDescriptor)
				OnPropertyChanged(SecondarySyncGroupDescriptor)
			End If
		End Set
	End Property

	Public ReadOnly Property StaffGroupUsers As BusinessEntityCollection(Of StaffGroupUser)
		Get
			' Reloads after InvalidateUserStaffGroups, because the late load only queries when the
			' field is Nothing.
			EnsureStaffGroupUsersIsLateLoaded()
			Return m_StaffGroupUsers
		End Get
	End Property

	Public ReadOnly Property IsWhsAuthorised As Boolean
		Get
			' A named alias for the compliance permission check, so it can be bound or read as a
			' property.
			Return IsResponsibleForServiceProviderCompliance()
		End Get
	End Property


	Public ReadOnly Property ParentPermissionGroupsToString As String
		Get
			Dim returnString As New StringBuilder(128)
			' Example: a group with its own permissions and parent groups "Admin" and "Sales"
			' gives "CUSTOMISED, " followed by the parent names as formatted by
			' ToCommaSeperatedString. Without own permissions only the parent list appears.
			With PermissionGroup ' Read once to prevent chained calls to LoadSingleUserPermissions
				If .Permissions.Any Then
					returnString.Append("CUSTOMISED")
					If .ParentPermissionGroups.Any Then
						returnString.Append(", ")
					End If
				End If

				returnString.Append(.ParentPermissionGroups.ToCommaSeperatedString(Function(ppg) ppg.Name))
			End With
			Return returnString.ToString
		End Get
	End Property

	Public ReadOnly Property StaffGroupUsersAsStaffGroups As IEnumerable(Of StaffGroup)
		Get
			' A deferred projection: it reads StaffGroupUsers, and therefore may late-load, each
			' time it is enumerated.
			Return StaffGroupUsers.Select(Function(sgu) sgu.StaffGroup)
		End Get
	End Property

#End Region ' Public properties


#Region " Public functions "

	Public Shared Sub InvalidateAllUserPermissions()
		' ToList takes a snapshot first, so the ForEach does not run over the live collection.
		' Each user then reloads permissions on its next PermissionGroup read. Reading AllUsers
		' here may itself trigger Load.
		AllUsers.ToList.ForEach(Sub(u) u.InvalidateUserPermissions())
	End Sub

	Public Function GetSupervisorRole() As StaffGroup.SupervisorRoleEnum
		' The highest role across all of the user's staff groups wins: ConstructionManager beats
		' Supervisor, which beats None. For example, roles {Supervisor, ConstructionManager} give
		' ConstructionManager in either order, and no staff groups gives None. An enum value not
		' listed throws.
		Dim supervisorRole As StaffGroup.SupervisorRoleEnum = StaffGroup.SupervisorRoleEnum.None
		For Each startRole In (From sgu In StaffGroupUsers
							   Select role = sgu.StaffGroup.SupervisorRole).Distinct
			Select Case startRole
				Case StaffGroup.SupervisorRoleEnum.ConstructionManager
					supervisorRole = StaffGroup.SupervisorRoleEnum.ConstructionManager
				Case StaffGroup.SupervisorRoleEnum.Supervisor
					If supervisorRole = StaffGroup.SupervisorRoleEnum.None Then
						supervisorRole = StaffGroup.SupervisorRoleEnum.Supervisor
					End If
				Case StaffGroup.SupervisorRoleEnum.None
				Case Else
					Throw New NotImplementedException(String.Format("{0} value ""{1}"" not implemented.",
NameOf(StaffGroup.SupervisorRoleEnum), startRole))
			End Select
		Next startRole
		Return supervisorRole
	End Function

	Public Function GetSalespersonRole() As StaffGroup.SalespersonRoleEnum
		' Same ranking as GetSupervisorRole: AreaManager beats Salesperson, which beats None. An
		' unlisted role value throws NotImplementedException.
		Dim salespersonRole As StaffGroup.SalespersonRoleEnum = StaffGroup.SalespersonRoleEnum.None
		For Each startRole In (From sgu In StaffGroupUsers
							 Select role = sgu.StaffGroup.SalespersonRole).Distinct
			Select Case startRole
				Case StaffGroup.SalespersonRoleEnum.AreaManager
					salespersonRole = StaffGroup.SalespersonRoleEnum.AreaManager
				Case StaffGroup.SalespersonRoleEnum.Salesperson
					If salespersonRole = StaffGroup.SalespersonRoleEnum.None Then
						salespersonRole = StaffGroup.SalespersonRoleEnum.Salesperson
					End If
				Case StaffGroup.SalespersonRoleEnum.None
				Case Else
					Throw New NotImplementedException(String.Format("{0} value ""{1}"" not implemented.",
					   NameOf(StaffGroup.SalespersonRoleEnum), startRole))
			End Select
		Next startRole
		Return salespersonRole
	End Function


	Public Sub InvalidateUserPermissions()
		' Clearing the field makes the next PermissionGroup read go back through LateLoadHelper.
		' SaveDependencies and EndSaveEntityInternal skip the group while it is Nothing.
		m_PermissionGroup = Nothing
	End Sub

	Public Sub InvalidateUserStaffGroups()
		m_StaffGroupUsers = Nothing
	End Sub

	Public Shared Function GetUserReloadSuppressor() As Suppressor
		' While the returned suppressor is held, Load does not reload after InvalidateUsers. It
		' still fills an empty collection.
		Return s_UserReloadSuppressor.GetSuppressor
	End Function

	Public Overrides Function CalculateEmailRecipientRelationshipType(ByVal emailRecipientContainer As EmailRecipientWithContainer) As EmailRecipient.EmailSource
		' A user is always reported as a User recipient; the container argument is not consulted.
		Return EmailRecipient.EmailSource.User
	End Function

	Public Function GetQuickFilters(formName As String) As List(Of CsQuickFilter)
		' Quick filters are loaded from the database once, on the first call. Later calls filter
		' the in-memory collection, including unsaved additions and removals.
		If m_QuickFilters Is Nothing Then
			m_QuickFilters = New BusinessEntityCollection(Of CsQuickFilter)
			LoadQuickFilters(m_QuickFilters, Me)
		End If

		' A null or empty form name returns every quick filter. Either way the result is a new
		' list, so changing it does not change m_QuickFilters.
		If String.IsNullOrEmpty(formName) Then
			Return m_QuickFilters.ToList
		Else
			Return (From qf In m_QuickFilters
					Where qf.FormName = formName).ToList
		End If
	End Function

	Public Sub AddQuickFilter(storedFilter As CsStoredFilter)
		If Not GetQuickFilters(storedFilter.FormName).Any(Function(qf) qf.StoredFilterID = storedFilter.StoredFilterID) Then
			' A filter removed earlier in the session is reused from DeletedObjects instead of
			' being recreated, so the same stored filter is not held by two objects.
			Dim quickFilter As CsQuickFilter = m_QuickFilters.DeletedObjects.FirstOrDefault(Function(qf) qf.StoredFilterID = storedFilter.StoredFilterID)
			If quickFilter Is Nothing Then
				quickFilter = New CsQuickFilter With {
					.StoredFilterID = storedFilter.StoredFilterID,
					.QuickFilterOwnerID = Me.UserID,
					.FilterName = storedFilter.FilterName,
					.FormName = storedFilter.FormName
				}
			End If
			m_QuickFilters.Add(quickFilter)
		End If
	End Sub

	Public Sub DeleteQuickFilter(storedFilter As CsStoredFilter)
		' GetQuickFilters loads the collection before Remove is called. If the stored filter is
		' not a quick filter for its form, nothing happens. The row is only deleted when the quick
		' filters are saved.
		Dim quickFilter As CsQuickFilter = GetQuickFilters(storedFilter.FormName).FirstOrDefault(Function(qf) qf.StoredFilterID = storedFilter.StoredFilterID)
		If Not quickFilter Is Nothing Then
			m_QuickFilters.Remove(quickFilter)
		End If
	End Sub


	Public Function GetManagedUsers() As CsBindingList(Of User)
		' Compares by reference. This works because Manager and every user here come from the
		' shared AllUsers collection.
		Return (From u In AllUsers
				Where u.Manager Is Me).ToCsBindingList
	End Function

	''' <summary>
	''' User has been authorised by the WHS administrator of the business entity to manage and represent the business entity in all
	''' dealings with relevant public authorities.   This includes ensuring compliance with statutory safety and regulations,
	''' evidence retention, best practice industry procedures, and compilation of audits and work health and safety reports.   
	''' </summary>
	''' <remarks>At this stage we are defining where a user has an explicit permission to manage compliance documentation (warrants etc).</remarks>
	Public Function IsResponsibleForServiceProviderCompliance() As Boolean
		Return PermissionGroup.HasPermission(PermissionCodeEnum.ManageServiceProviderCompliance)
	End Function

	Public Function GetSyncLogInformation(Optional dateWhereFilter As SqlStringWithParameters = Nothing) As List(Of OfflineSyncEvent)
		' Opens its own connection and passes no transaction. The optional date filter goes to
		' OfflineSyncEvent.Load unchanged.
		Using sqlCon = OnSiteBusinessEntityBase.Connectivity.GetSqlConnection
			sqlCon.Open()
			Return OfflineSyncEvent.Load(Me, sqlCon, Nothing, dateWhereFilter)
		End Using
	End Function

	Public Sub PopulateStaffGroupUsers(sgu As IEnumerable(Of StaffGroupUser))
		' Lets a caller that loaded staff groups in bulk skip the per-user query:
		' EnsureStaffGroupUsersIsLateLoaded only queries when this field is Nothing.
		m_StaffGroupUsers = New BusinessEntityCollection(Of StaffGroupUser)
		m_StaffGroupUsers.AddRangeFromDatabase(sgu)
	End Sub

	Protected Overrides Function GetNewWorkAddress() As Address
		' The address and workflow factories return the private nested types below, whose
		' ShouldPersistEntityToDatabase returns False.
		Return New UserAddress()
	End Function

	Protected Overrides Function GetNewPersonalAddress() As Address
		Return New UserAddress()
	End Function

	Protected Overrides Function GetNewPostalAddress() As Address
		Return New UserAddress()
	End Function

	Protected Overrides Function GetNewWorkflow() As ContactWorkflow
		Return New UserWorkflow()
	End Function

#End Region ' Public functions


#Region " Static Shared properties "

	Public Shared ReadOnly Property AllUsers As BusinessEntityCollection(Of User)
		Get
			' CompareExchange installs a new collection only if the field is still Nothing. The
			' handler is therefore attached to the one collection that won, exactly once, even
			' when threads race. Load then runs on every read, but returns at once when no reload
			' is due.
			If Interlocked.CompareExchange(s_AllUsers, New BusinessEntityCollection(Of User), Nothing) Is Nothing Then
				AddHandler s_AllUsers.ListChanged, AddressOf s_AllUsers_ListChanged
			End If
			Load()
			Return s_AllUsers
		End Get
	End Property

	Public Shared ReadOnly Property UsersWithController As IQueryable(Of User)
		Get
			' Includes the Controller and ClientPortalUser; Users filters both out.
			Return AllUsers.AsQueryable
		End Get
	End Property

	Public Shared ReadOnly Property Users As IQueryable(Of User)
		Get
			' Both are excluded by reference, which relies on those two static lookups returning
			' instances from AllUsers.
			Return (From u In UsersWithController
					Where u IsNot Controller And u IsNot ClientPortalUser)
		End Get
	End Property

	Public Shared ReadOnly Property ActiveUsers As IQueryable(Of User)
		Get
			Return (From u In Users
					Where u.IsActive)
		End Get
	End Property

	Public Shared ReadOnly Property AutoAssignLoggedInUser As User
		Get
			' A Static local is initialised on the first read only. If no user matches then, this
			' stays Nothing for the rest of the process. Because Load refills users in place, the
			' cached reference stays current after reloads.
			Static result As User = (From u In Users
									 Where u.UserID.Equals(Guid.Parse("7672F3AA-FC86-4695-B567-F149F7EADDDA"))).FirstOrDefault
			Return result
		End Get
	End Property

	Public Shared ReadOnly Property ClientPortalUser As User
		Get
			' Searches AllUsers rather than Users, because Users itself excludes this user by
			' reference.
			Static result As User = (From u In AllUsers
									 Where u.UserID.Equals(Guid.Parse("CC133B68-AE34-4561-95D2-C9AE3DB8AB9C"))).FirstOrDefault
			Return result
		End Get
	End Property

	''' <summary>
	''' The Controller's logon name, lower-case (as the schema's logon checks spell it).
	''' </summary>
	Public Const CONTROLLER_LOGON_NAME As String = "controller"

	Public Shared ReadOnly Property Controller As User
		Get
			' Case-insensitive match through ToLower against the lower-case constant; the first
			' match is cached by the Static initialiser.
			Static result As User = (From u In UsersWithController
									 Where u.LogonName.ToLower = CONTROLLER_LOGON_NAME).FirstOrDefault
			Return result
		End Get
	End Property

	Public Shared Property CurrentlyLoggedInUser As User
		Get
			Return s_CurrentlyLoggedInUser
		End Get
		Set(ByVal value As User)
			' Order of the log-off steps: the previous user is marked logged off and their quick
			' filters are saved in a separate transaction. SaveQuickFilters returns 0 if they were
			' never loaded.
			If s_CurrentlyLoggedInUser IsNot Nothing Then
				s_CurrentlyLoggedInUser.LoggedOn = False
				SaveQuickFilters(s_CurrentlyLoggedInUser.m_QuickFilters)
			End If
			If value IsNot Nothing Then
				' The new user is looked up by ID so the stored reference is the AllUsers
				' instance. Save then writes the LoggedOn changes for all users in one
				' transaction.
				s_CurrentlyLoggedInUser = (From u In UsersWithController
										   Where u.UserID = value.UserID).FirstOrDefault
				s_CurrentlyLoggedInUser.LoggedOn = True
			Else
				s_CurrentlyLoggedInUser = Nothing
			End If
			Save()
		End Set
	End Property

	Public Shared ReadOnly Property DefaultManager As User
		Get
			' Nothing when no user is flagged as default manager; the first flagged user wins if
			' there are several.
			Return (From u In AllUsers
					Where u.IsDefaultManager).FirstOrDefault
		End Get
	End Property

	Public Shared ReadOnly Property EmptyUser As User
		Get
			If s_EmptyUser Is Nothing Then
				' Only the display name is set beyond the key. FullName skips the uniqueness check
				' for this user through IsSystemUser.
				s_EmptyUser = New User With {.DataKey = New DataKey(Of Guid) With {.Element1 = .GetNewElement(Of Guid)(UserIDDescriptor, Guid.Empty)}, .FirstName = "- - - No User - - -"}
			End If
			Return s_EmptyUser
		End Get
	End Property

	Public Shared ReadOnly Property AllUser As User
		Get
			' Runs on every read, but only the first read's key is used, because the Static
			' initialiser on the next line runs once.
			Dim allUserKey As New DataKey(Of Guid) With {.Element1 = .GetNewElement(Of Guid)(UserIDDescriptor, Guid.Parse("ffffffff-ffff-ffff-ffff-ffffffffffff"))}
			Static result As User = New User With {.DataKey = allUserKey, .FirstName = " - - - All Users - - - "}
			Return result
		End Get
	End Property


#End Region ' Static Shared properties


#Region " Static Shared public functions "

	Public Function IsPasswordCorrect(unencryptedPassword As String) As Boolean
		' Hashes the candidate and compares ordinally with the stored Password value, so the plain
		' text is never compared directly.
		Return String.Equals(ComputePasswordHash(unencryptedPassword), Password)
	End Function

	Public Shared Function WindowsLogon() As String
		' In Visual Basic, a string compared with = Nothing is also True for an empty string. An
		' empty cached value is therefore recomputed too.
		If s_WindowsLogon = Nothing Then
			s_WindowsLogon = System.Security.Principal.WindowsIdentity.GetCurrent.Name
		End If
		Return s_WindowsLogon
	End Function

	Public Shared Sub InvalidateUsers()
		' Only the current user's sync groups are handled here. The keys are copied from the
		' loaded objects before those are cleared, because the sync group setters do not update
		' the ID fields.
		If CurrentlyLoggedInUser IsNot Nothing Then
			With CurrentlyLoggedInUser
				If .PrimarySyncGroup IsNot Nothing Then
					.m_PrimarySyncGroupID = .PrimarySyncGroup.SyncGroupId
				End If
				If .SecondarySyncGroup IsNot Nothing Then
					.m_SecondarySyncGroupID = .SecondarySyncGroup.SyncGroupId
				End If
				.m_PrimarySyncGroup = Nothing
				.m_SecondarySyncGroup = Nothing
			End With
		End If
		' The reload itself is deferred to the next AllUsers read, where Load also applies the
		' one-second throttle and the suppressor.
		DoUsersRequireReload = True
	End Sub

#End Region ' Static Shared public functions


#Region " Private shared properties "

	Private Shared Property DoUsersRequireReload As Boolean
		Get
			Return _DoUsersRequireReload
		End Get
		Set(ByVal value As Boolean)
			_DoUsersRequireReload = value
		End Set
	End Property

#End Region


#Region " Private shared functions "

	''' <summary>
	''' Fills AllUsers from the User table when it is empty, and again after InvalidateUsers (at
	''' most once a second, and not while a reload suppressor is held). A user already held is
	''' refilled in place, so references to it (Controller, CurrentlyLoggedInUser) stay valid.
	''' </summary>
	Private Shared Sub Load()
		' Returns early when users are present, unless all three hold: a reload was requested,
		' more than a second has passed, and no suppressor is held. An empty collection always
		' loads. Example: InvalidateUsers half a second after a reload leaves reads stale until
		' the second has passed, and the flag stays set until then.
		If s_AllUsers.Any AndAlso Not (DoUsersRequireReload AndAlso HasEnoughTimeElapsedFromPreviousReload() AndAlso Not s_UserReloadSuppressor.IsSuppressed) Then Return
		' The flag and timestamp are updated before the query runs, so re-entrant reads during the
		' load take the early return.
		DoUsersRequireReload = False
		s_LastReloadTime = Date.Now

		' Snapshot of the users already held, keyed by ID. It is used both to reuse instances
		' during the load and to avoid adding them again.
		Dim heldUsers = s_AllUsers.ToDictionary(Function(u) u.UserID)
		Using sqlConn = OnSiteBusinessEntityBase.Connectivity.GetSqlConnection
			sqlConn.Open()
			Dim lb = Person.GetLoadBuilder(Of User)(sqlConn)
			lb.SqlTable = USER_DATABASE_TABLE
			' For IDs already held, the existing instance is returned so that row values are
			' written into it. Only unknown IDs get a new User.
			lb.SetBusinessEntityConstructorFunction(UserIDDescriptor, Function(id) If(heldUsers.ContainsKey(id), heldUsers(id), New User With {.DataKey = New DataKey(Of Guid)(UserIDDescriptor, id)}))
			' Each foreign-key column stores the ID and drops the loaded object, so the next
			' property read late-loads the current row.
			lb.AddColumn(Of User, Guid?)(PrimarySyncGroupDescriptor, Sub(u, g)
																		 u.m_PrimarySyncGroupID = g
																		 u.m_PrimarySyncGroup = Nothing
																	 End Sub)
			lb.AddColumn(Of User, Guid?)(SecondarySyncGroupDescriptor, Sub(u, g)
																		   u.m_SecondarySyncGroupID = g
																		   u.m_SecondarySyncGroup = Nothing
																	   End Sub)
			lb.AddColumn(Of User, Guid?)(HiaAccountDescriptor, Sub(u, g)
																   u.m_HiaAccountID = g
																   u.m_HiaAccount = Nothing
															   End Sub)
			lb.AddColumn(Of User, Boolean)(CanAccessInspectionsDescriptor, Sub(u, b) u.m_CanAccessInspections = b)
			' Held users were refreshed in place, so only users that were not held before are
			' added. Adding them raises ListChanged, which clears the full-name cache.
			s_AllUsers.AddRangeFromDatabase(lb.Load(sqlConn).Where(Function(u) Not heldUsers.ContainsKey(u.UserID)).ToList)
		End Using
	End Sub

	Private Shared Function HasEnoughTimeElapsedFromPreviousReload() As Boolean
		' The comparison is strict. For a reload stamped at 10:00:00.000, this is False at exactly
		' 10:00:01.000 and True just after.
		Return s_LastReloadTime.AddSeconds(1) < Date.Now
	End Function

	Private Shared Function IsUserFullNameUnique(nameToCheck As String) As Boolean
		' A write lock is taken even for lookups, because the first call also builds the cache.
		s_UserFullNameCacheLock.EnterWriteLock()
		Try
			If s_IsUserFullNameUniqueCache Is Nothing Then
				' The field is used when it already exists, which avoids calling Load. AllUsers is
				' only read when the collection was never created.
				Dim existingUsers = If(s_AllUsers, AllUsers)
				' Groups by CalculateFullName and drops empty names. Example: users "Ann Lee",
				' "Ann Lee" and "Bo Chan" give {"Ann Lee": False, "Bo Chan": True}.
				s_IsUserFullNameUniqueCache = existingUsers.GroupBy(Function(x) x.CalculateFullName).
											  Where(Function(x) Not String.IsNullOrEmpty(x.Key)).
											  ToDictionary(Function(x) x.Key, Function(x) x.Count = 1)
			End If

			' A name missing from the cache, such as an empty one, counts as unique.
			If s_IsUserFullNameUniqueCache.ContainsKey(nameToCheck) Then
				Return s_IsUserFullNameUniqueCache(nameToCheck)
			Else
				Return True
			End If
		Finally
			s_UserFullNameCacheLock.ExitWriteLock()
		End Try
	End Function

	Private Shared Sub InvalidateUserFullNameCache()
		' Taking the same lock means a reset waits for a cache build on another thread. The next
		' IsUserFullNameUnique call rebuilds the cache.
		s_UserFullNameCacheLock.EnterWriteLock()
		Try
			s_IsUserFullNameUniqueCache = Nothing
		Finally
			s_UserFullNameCacheLock.ExitWriteLock()
		End Try
	End Sub

#End Region


#Region " Overrides of BusinessEntityBase "

	Protected Overrides ReadOnly Property DatabaseTableName As String
		Get
			Return USER_DATABASE_TABLE
		End Get
	End Property


	''' <summary>
	''' Each check reuses one connection. OrElse stops at the first table that references this
	''' user's ID, so the order only affects cost. The checks cover the manager column of users,
	''' messages, alert recipients, activities, salesperson columns, stored filters and client
	''' portal acknowledgements.
	''' </summary>
	Public Function HasDependencies() As Boolean
		Using sqlCon = OnSiteBusinessEntityBase.Connectivity.GetSqlConnection
			sqlCon.Open()
			Return DependencyInTable(sqlCon, USER_DATABASE_TABLE, ManagerDescriptor.DatabaseColumnName) OrElse
			  DependencyInTable(sqlCon, "[Message]", Message.FromUserDescriptor.DatabaseColumnName) OrElse
			  DependencyInTable(sqlCon, "MessageAlertRecipient", MessageRecipient.MessageRecipientDescriptor.DatabaseColumnName) OrElse
			  DependencyInTable(sqlCon, "WorkflowTemplateActivity") OrElse
			  DependencyInTable(sqlCon, "JobActivity") OrElse
			  DependencyInTable(sqlCon, "PersonActivity") OrElse
			  DependencyInTable(sqlCon, "ClientActivity") OrElse
			  DependencyInTable(sqlCon, "Client", SalespersonDescriptor.DatabaseColumnName) OrElse
			  DependencyInTable(sqlCon, PERSON_DATABASE_TABLE, SalespersonDescriptor.DatabaseColumnName) OrElse
			  DependencyInTable(sqlCon, "StoredFilter", "FilterOwnerID") OrElse
			  DependencyInTable(sqlCon, "StoredSearchFilter", StoredSearchFilter.FilterOwnerDescriptor.DatabaseColumnName) OrElse
			  DependencyInTable(sqlCon, "[Message]", "ClientPortalAcknowledgedByID")
		End Using
	End Function

	''' <summary>
	''' Columns default to UserID; the other call sites pass a descriptor's column name instead.
	''' </summary>
	Private Function DependencyInTable(ByVal sqlConn As SqlConnection,
	 ByVal tableName As String, Optional fieldName As String = "UserID") As Boolean
		Return OnSiteBusinessEntityBase.DoesValueOccurInTable(tableName, fieldName,
		 UserID, sqlConn)
	End Function

#End Region ' Overrides of BusinessEntityBase


#Region " Shared functions "

	''' <summary>
	''' Builds one SQL batch from placeholders. Each block's tokens are replaced right after it is
	''' appended, so reused tokens such as &lt;userID&gt; can resolve to different columns in later
	''' blocks. Open job activities, all workflow template activities, salesperson links and open
	''' person and client activities move to the new user. Open alerts are then copied to the new
	''' user, while the old user's recipient rows stay.
	''' </summary>
	<MethodPermissionTokenAttribute(PermissionCodeEnum.MaintainUserSystemAccessRights)>
	Public Shared Sub ChangeUserTo(oldUser As User, newUser As User, sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing)

		Dim sql As New System.Text.StringBuilder(512)
		sql.AppendLine("UPDATE <jobActivityTable> SET <userID> = <newUser> WHERE <userID> = <oldUser> AND <completionDate> IS NULL;")
		sql.Replace("<jobActivityTable>", "JobActivity")
		sql.Replace("<userID>", UserIDDescriptor.DatabaseColumnName)
		sql.Replace("<newUser>", "@NewUser")
		sql.Replace("<oldUser>", "@OldUser")
		sql.Replace("<completionDate>", Activity.CompletionDateDescriptor.DatabaseColumnName)

		sql.AppendLine("UPDATE <workflowTemplateTable> SET <userID> = <newUser> WHERE <userID> = <oldUser>;")
		sql.Replace("<workflowTemplateTable>", "WorkflowTemplateActivity")
		sql.Replace("<userID>", UserIDDescriptor.DatabaseColumnName)
		sql.Replace("<newUser>", "@NewUser")
		sql.Replace("<oldUser>", "@OldUser")

		sql.AppendLine("UPDATE <PersonTable> SET <salespersonID> = <newUser> WHERE <salespersonID> = <oldUser>;")
		sql.Replace("<PersonTable>", PERSON_DATABASE_TABLE)
		sql.Replace("<salespersonID>", SalespersonDescriptor.DatabaseColumnName)
		sql.Replace("<newUser>", "@NewUser")
		sql.Replace("<oldUser>", "@OldUser")

		sql.AppendLine("UPDATE <PersonActivityTable>")
		sql.AppendLine("SET <userID> = <newUser>")
		sql.AppendLine("FROM <PersonActivityTable> pa ")
		sql.AppendLine("     INNER JOIN <PersonWorkflowTable> <pw> ON pa.<PersonWorkflow> = <pw>.<PersonWorkflowID>")
		sql.AppendLine("WHERE <pw>.<createdJobContractNo> IS NULL AND")
		sql.AppendLine("      pa.<completionDate> IS NULL AND")
		sql.AppendLine("      pa.<userID> = <oldUser>;")

		sql.Replace("<PersonActivityTable>", "PersonActivity")
		sql.Replace("<userID>", Activity.UserDescriptor.DatabaseColumnName)
		sql.Replace("<newUser>", "@NewUser")
		sql.Replace("<PersonWorkflowTable>", "PersonWorkflow")
		sql.Replace("<pw>", "pw")
		sql.Replace("<PersonWorkflow>", PersonActivity.PersonWorkflowDescriptor.DatabaseColumnName)
		sql.Replace("<PersonWorkflowID>", ContactWorkflow.WorkflowIDDescriptor.DatabaseColumnName)
		sql.Replace("<createdJobContractNo>", ContactWorkflow.CreatedJobContractNoDescriptor.DatabaseColumnName)
		sql.Replace("<completionDate>", Activity.CompletionDateDescriptor.DatabaseColumnName)
		sql.Replace("<oldUser>", "@OldUser")

		sql.AppendLine("UPDATE <ClientActivityTable>")
		sql.AppendLine("SET <UserID> = <NewUser>")
		sql.AppendLine("FROM <ClientActivityTable> ca")
		sql.AppendLine("     INNER JOIN <ClientWorkflowTable> cw ON ca.<ClientWorkflow> = cw.<ClientWorkflowID>")
		sql.AppendLine("WHERE cw.<CreatedJobContractNo> IS NULL AND")
		sql.AppendLine("      ca.<CompletionDate> IS NULL AND")
		sql.AppendLine("      ca.<UserID> = <OldUser>;")

		sql.Replace("<ClientActivityTable>", "ClientActivity")
		sql.Replace("<UserID>", Activity.UserDescriptor.DatabaseColumnName)
		sql.Replace("<NewUser>", "@NewUser")
		sql.Replace("<ClientWorkflowTable>", "ClientWorkflow")
		sql.Replace("<ClientWorkflow>", ClientActivity.ClientWorkflowDescriptor.DatabaseColumnName)
		sql.Replace("<ClientWorkflowID>", ContactWorkflow.WorkflowIDDescriptor.DatabaseColumnName)
		sql.Replace("<CreatedJobContractNo>", ContactWorkflow.CreatedJobContractNoDescriptor.DatabaseColumnName)
		sql.Replace("<CompletionDate>", Activity.CompletionDateDescriptor.DatabaseColumnName)
		sql.Replace("<OldUser>", "@OldUser")

		' The first CTE collects the old user's alert rows on open job activities, on jobs whose
		' status has no system code, on person and client messages, and on open activities of
		' workflows without a created job contract number.
		sql.AppendLine("With cte_UnfilteredAlertMessagesToAdd AS")
		sql.AppendLine("(")
		sql.AppendLine("    SELECT DISTINCT <mar>.<messageID>, <mar>.<messageRecipient>")
		sql.AppendLine("    FROM <messageAlertRecipientTable> <mar>")
		sql.AppendLine("         INNER JOIN <jobActivityTableMessage> <jam> ON <mar>.<messageID> = <jam>.<messageID>")
		sql.AppendLine("         INNER JOIN <jobActivityTable> <ja> ON <jam>.<jobActivityID> = <ja>.<jobActivityID>")
		sql.AppendLine("    WHERE <ja>.<CompletionDate> IS NULL AND")
		sql.AppendLine("          <messageRecipient> = <oldUser>")
		sql.AppendLine("    UNION")
		sql.AppendLine("    SELECT DISTINCT <mar>.<messageID>, <mar>.<messageRecipient>")
		sql.AppendLine("    FROM <messageAlertRecipientTable> <mar>")
		sql.AppendLine("         INNER JOIN <jobMessageTable> <jm> ON <jm>.<messageID> = <mar>.<messageID>")
		sql.AppendLine("         INNER JOIN <jobTable> <j> ON <j>.<jobID> = <jm>.<jobID>")
		sql.AppendLine("         INNER JOIN <JobWorkflowStatusTable> <ws> ON <j>.<JobWorkflowStatus> = <ws>.<JobWorkflowStatusID>")
		sql.AppendLine("    WHERE <ws>.<WorkflowStatusSystemCode> IS NULL AND")
		sql.AppendLine("          <mar>.<messageRecipient> = <oldUser>")
		sql.AppendLine("    UNION")
		sql.AppendLine("    SELECT DISTINCT <mar>.<messageID>, <mar>.<messageRecipient>")
		sql.AppendLine("    FROM <messageAlertRecipientTable> <mar>")
		sql.AppendLine("         INNER JOIN <personMessageTable> <pm> ON <mar>.<messageID> = <pm>.<messageID>")
		sql.AppendLine("    WHERE <mar>.<messageRecipient> = <oldUser>")
		sql.AppendLine("    UNION")
		sql.AppendLine("    SELECT DISTINCT <mar>.<messageID>, <mar>.<messageRecipient>")
		sql.AppendLine("    FROM <messageAlertRecipientTable> <mar>")
		sql.AppendLine("         INNER JOIN <PersonActivityMessageTable> pam ON <mar>.<messageID> = pam.<messageID>")
		sql.AppendLine("         INNER JOIN <PersonActivityTable> pa ON pa.<ActivityID> = pam.<PersonActivity>")
		sql.AppendLine("         INNER JOIN <PersonWorkflowTable> <pw> ON pa.<PersonWorkflow> = <pw>.<WorkflowID>")
		sql.AppendLine("    WHERE <pw>.<createdJobContractNo> IS NULL AND")
		sql.AppendLine("          pa.<CompletionDate> IS NULL AND")
		sql.AppendLine("          <mar>.<messageRecipient> = <oldUser>")
		sql.AppendLine("    UNION")
		sql.AppendLine("    SELECT DISTINCT mar.<messageID>, mar.<messageRecipient>")
		sql.AppendLine("    FROM <messageAlertRecipientTable> mar")
		sql.AppendLine("         INNER JOIN <ClientMessageTable> cm ON mar.<messageID> = cm.<messageID>")
		sql.AppendLine("    WHERE mar.<messageRecipient> = <oldUser>")
		sql.AppendLine("    UNION")
		sql.AppendLine("    SELECT DISTINCT mar.<messageID>, mar.<messageRecipient>")
		sql.AppendLine("    FROM <messageAlertRecipientTable> mar")
		sql.AppendLine("         INNER JOIN <ClientActivityMessageTable> cam ON mar.<messageID> = cam.<messageID>")
		sql.AppendLine("         INNER JOIN <ClientActivityTable> ca ON ca.<ActivityID> = cam.<ClientActivity>")
		sql.AppendLine("         INNER JOIN <ClientWorkflowTable> cw ON ca.<ClientWorkflow> = cw.<WorkflowID>")
		sql.AppendLine("    WHERE cw.<createdJobContractNo> IS NULL AND")
		sql.AppendLine("          ca.<CompletionDate> IS NULL AND")
		sql.AppendLine("          mar.<messageRecipient> = <oldUser>")
		sql.AppendLine("),")
		' Drops messages the new user already receives before inserting, so no duplicate recipient
		' rows are created. Example: if messages A and B alert the old user and the new user
		' already has B, only A is inserted.
		sql.AppendLine("cte_FilteredAlertMessagesToAdd AS")
		sql.AppendLine("(")
		sql.AppendLine("    SELECT DISTINCT <ua>.<messageID>, <ua>.<messageRecipient>")
		sql.AppendLine("    FROM cte_UnfilteredAlertMessagesToAdd <ua>")
		sql.AppendLine("    WHERE <ua>.<messageID> NOT IN (SELECT <messageID>")
		sql.AppendLine("                               FROM <messageAlertRecipientTable> <mar>")
		sql.AppendLine("                               WHERE <mar>.<messageRecipient> = <newUser>)")
		sql.AppendLine(")")
		sql.AppendLine("INSERT INTO <messageAlertRecipientTable> (<messageID>, <messageRecipient>)")
		sql.AppendLine("SELECT <ua>.<messageID>, <newUser> FROM  cte_FilteredAlertMessagesToAdd <ua>")

		sql.Replace("<mar>", "mar")
		sql.Replace("<messageID>", Message.MessageIDDescriptor.DatabaseColumnName)
		sql.Replace("<messageRecipient>", MessageRecipient.MessageRecipientDescriptor.DatabaseColumnName)
		sql.Replace("<messageAlertRecipientTable>", "MessageAlertRecipient")
		sql.Replace("<jobActivityTableMessage>", "JobActivityMessage")
		sql.Replace("<jam>", "jam")
		sql.Replace("<jobActivityTable>", "JobActivity")
		sql.Replace("<ja>", "ja")
		sql.Replace("<jobActivityID>", Activity.ActivityIDDescriptor.DatabaseColumnName)
		sql.Replace("<oldUser>", "@OldUser")
		sql.Replace("<jobMessageTable>", "JobMessage")
		sql.Replace("<jm>", "jm")
		sql.Replace("<j>", "j")
		sql.Replace("<jobTable>", "Jobs")
		sql.Replace("<jobID>", Job.JobIDDescriptor.DatabaseColumnName)
		sql.Replace("<JobWorkflowStatusTable>", "WorkflowStatus")
		sql.Replace("<JobWorkflowStatus>", Workflow.WorkflowStatusDescriptor.DatabaseColumnName)
		sql.Replace("<JobWorkflowStatusID>", WorkflowStatus.WorkflowStatusIDDescriptor.DatabaseColumnName)
		sql.Replace("<personMessageTable>", "PersonMessage")
		sql.Replace("<PersonActivityMessageTable>", "PersonActivityMessage")
		sql.Replace("<PersonActivityTable>", "PersonActivity")
		sql.Replace("<ActivityID>", Activity.ActivityIDDescriptor.DatabaseColumnName)
		' Both activity-message link columns, and <ClientActivity> below, resolve to the activity
		' ID column name.
		sql.Replace("<PersonActivity>", Activity.ActivityIDDescriptor.DatabaseColumnName)
		sql.Replace("<PersonWorkflowTable>", "PersonWorkflow")
		sql.Replace("<pw>", "pw")
		sql.Replace("<PersonWorkflow>", PersonActivity.PersonWorkflowDescriptor.DatabaseColumnName)
		sql.Replace("<WorkflowID>", ContactWorkflow.WorkflowIDDescriptor.DatabaseColumnName)
		sql.Replace("<createdJobContractNo>", ContactWorkflow.CreatedJobContractNoDescriptor.DatabaseColumnName)
		sql.Replace("<CompletionDate>", Activity.CompletionDateDescriptor.DatabaseColumnName)
		sql.Replace("<ClientActivityMessageTable>", "ClientActivityMessage")
		sql.Replace("<ClientActivityTable>", "ClientActivity")
		sql.Replace("<ClientMessageTable>", "ClientMessage")
		sql.Replace("<ClientWorkflowTable>", "ClientWorkflow")
		sql.Replace("<ClientActivity>", Activity.ActivityIDDescriptor.DatabaseColumnName)
		sql.Replace("<ClientWorkflow>", ClientActivity.ClientWorkflowDescriptor.DatabaseColumnName)
		sql.Replace("<pm>", "pm")
		sql.Replace("<ws>", "ws")
		sql.Replace("<WorkflowStatusSystemCode>", WorkflowStatus.SystemCodeDescriptor.DatabaseColumnName)
		sql.Replace("<ua>", "ua")
		sql.Replace("<newUser>", "@NewUser")

		' As we're making updates for every activity ever assigned to a user, the default timeout of 30s is insufficient.
		Dim ownTransaction = If(sqlTrans Is Nothing, sqlConn.BeginTransaction, Nothing)
		' Only a transaction begun here is committed here. A caller's transaction is used as
		' passed and is left for the caller to commit or roll back.
		Try
		Using sqlComm As New SqlCommand(sql.ToString, sqlConn, If(sqlTrans, ownTransaction))
			sqlComm.CommandTimeout *= 2 '60s
			' Each parameter is declared once, although the batch refers to it many times.
			sqlComm.Parameters.Add("@NewUser", SqlDbType.UniqueIdentifier).Value = newUser.UserID
			sqlComm.Parameters.Add("@OldUser", SqlDbType.UniqueIdentifier).Value = oldUser.UserID
			sqlComm.ExecuteNonQuery()
		End Using
		If ownTransaction IsNot Nothing Then
			ownTransaction.Commit()
		End If
		Finally
			' Disposing an uncommitted transaction rolls it back.
			If ownTransaction IsNot Nothing Then
				ownTransaction.Dispose()
			End If
		End Try
	End Sub

#End Region ' Shared functions


#Region " Late loading "

	Public Sub EnsureHiaAccountIsLateLoaded(Optional ByVal sqlConn As SqlConnection = Nothing,
	 Optional ByVal sqlTrans As SqlTransaction = Nothing)
		' No query is made when the account key is Nothing. The optional connection and
		' transaction let a caller load inside its own transaction; otherwise the helper uses the
		' Connectivity connection source.
		If m_HiaAccountID IsNot Nothing Then LateLoadHelper.EnsureObjectIsLateLoaded(Me, Function(sqlCon As SqlConnection,
		 sqlTran As SqlTransaction, token As CancellationToken) Global.FenvoRix.OnSiteBusinessEntities.HiaAccount.GetHiaAccount(m_HiaAccountID.Value, sqlCon, sqlTran), m_HiaAccount,
		 HiaAccountDescriptor, OnSiteBusinessEntityBase.Connectivity.GetConnection, sqlConn, sqlTrans)
	End Sub

	Public Sub EnsurePrimarySyncGroupIsLateLoaded(Optional ByVal sqlConn As SqlConnection = Nothing,
	 Optional ByVal sqlTrans As SqlTransaction = Nothing)
		' Same late-load pattern as the HIA account, keyed on the stored primary sync group ID.
		If m_PrimarySyncGroupID IsNot Nothing Then LateLoadHelper.EnsureObjectIsLateLoaded(Me, Function(sqlCon As SqlConnection,
		 sqlTran As SqlTransaction, token As CancellationToken) SyncGroup.GetSyncGroup(m_PrimarySyncGroupID.Value,
		 sqlCon, sqlTran), m_PrimarySyncGroup,
		 PrimarySyncGroupDescriptor, OnSiteBusinessEntityBase.Connectivity.GetConnection, sqlConn, sqlTrans)
	End Sub

	Public Sub EnsureSecondarySyncGroupIsLateLoaded(Optional ByVal sqlConn As SqlConnection = Nothing,
	 Optional ByVal sqlTrans As SqlTransaction = Nothing)
		' Same late-load pattern as the HIA account, keyed on the stored secondary sync group ID.
		If m_SecondarySyncGroupID IsNot Nothing Then LateLoadHelper.EnsureObjectIsLateLoaded(Me, Function(sqlCon As SqlConnection,
		 sqlTran As SqlTransaction, token As CancellationToken) SyncGroup.GetSyncGroup(m_SecondarySyncGroupID.Value,
		 sqlCon, sqlTran), m_SecondarySyncGroup,
		 SecondarySyncGroupDescriptor, OnSiteBusinessEntityBase.Connectivity.GetConnection, sqlConn, sqlTrans)
	End Sub

	Public Sub EnsurePermissionGroupIsLateLoaded(Optional ByVal sqlConn As SqlConnection = Nothing,
	 Optional ByVal sqlTrans As SqlTransaction = Nothing,
	 Optional ByVal reloadPermissionGroups As Boolean = False)
		' reloadPermissionGroups is passed straight to LoadSingleUserPermissions. The last
		' argument supplies a factory that builds a UserPermissionGroup for this user.
		LateLoadHelper.EnsureObjectIsLateLoaded(Me, Function(sqlCon As SqlConnection,
		 sqlTran As SqlTransaction, token As CancellationToken) OscPermissionGroup.LoadSingleUserPermissions(Me,
		 sqlCon, sqlTran, reloadPermissionGroups),
		 m_PermissionGroup, PermissionGroupDescriptor, OnSiteBusinessEntityBase.Connectivity.GetConnection, sqlConn, sqlTrans,
		 Nothing, Function() New UserPermissionGroup(Me))
	End Sub

	Public Sub EnsureQuickStoredSearchFiltersAreLateLoaded(Optional ByVal sqlConn As SqlConnection = Nothing,
	 Optional ByVal sqlTrans As SqlTransaction = Nothing)
		' The filters are loaded for just this user through the load options.
		If LateLoadHelper.EnsureCollectionIsLateLoaded(Me,
			Function(sqlcon As SqlConnection, sqlTran As SqlTransaction, token As CancellationToken)
				Dim loadOptions As New UserQuickStoredSearchFilterLoadOptions
				loadOptions.Users.Add(Me)
				Return UserQuickStoredSearchFilter.Load(loadOptions, sqlcon, sqlTran)
			End Function,
		   m_QuickStoredSearchFilters, QuickStoredSearchFiltersDescriptor, OnSiteBusinessEntityBase.Connectivity.GetConnection,
		   sqlConn, sqlTrans) Then
			' The handler is attached only when the helper returns True; reads that return False
			' add no handler.
			AddHandler m_QuickStoredSearchFilters.ListChanged, AddressOf m_QuickStoredSearchFilters_ListChanged
		End If
	End Sub

	Public Sub EnsureStaffGroupUsersIsLateLoaded(Optional ByVal sqlConn As SqlConnection = Nothing,
	 Optional ByVal sqlTrans As SqlTransaction = Nothing)
		' The field check means an already loaded or pre-populated collection is never replaced
		' here.
		If m_StaffGroupUsers Is Nothing Then
			LateLoadHelper.EnsureCollectionIsLateLoaded(Me, Function(sqlCon As SqlConnection, sqlTran As SqlTransaction, token As CancellationToken)
															   Dim sgLoadOptions As New StaffGroup.StaffGroupLoadOptions
															   sgLoadOptions.UserIDs = {UserID}
															   sgLoadOptions.LoadStaffGroupUsers = True
															   Dim staffGroups = StaffGroup.Load(sgLoadOptions, sqlCon, sqlTran)
															   ' Loading staff groups by user ID also brings every
															   ' member of those groups, so only this user's rows
															   ' are kept.
															   Return staffGroups.SelectMany(Function(sg) sg.StaffGroupUsers).
																Where(Function(sgu) Object.Equals(sgu.UserID, UserID)).ToList
														   End Function,
															m_StaffGroupUsers, StaffGroupUser.FullNameDescriptor,
															OnSiteBusinessEntityBase.Connectivity.GetConnection, sqlConn, sqlTrans)
		End If
	End Sub

#End Region ' Late loading


#Region " Save Operations "

	''' <summary>
	''' Saves the entire shared collection, not a single user, in one transaction. On success the
	''' entities end their save state. On failure the transaction is rolled back, save state is
	''' cancelled, the error is logged and the exception is rethrown. The field is read directly, so
	''' no reload is triggered.
	''' </summary>
	Public Shared Function Save() As Integer
		Using sqlConn = OnSiteBusinessEntityBase.Connectivity.GetSqlConnection
			sqlConn.Open()
			Using sqlTrans = sqlConn.BeginTransaction
				Try
					OnSiteBusinessEntityBaseWithSavePattern.Save(s_AllUsers, sqlConn, sqlTrans)
					sqlTrans.Commit()
					s_AllUsers.EndSaveEntities()
				Catch ex As Exception
					sqlTrans.Rollback()
					s_AllUsers.CancelSaveEntities()
					LogFile.EnterException("User.Save", ex, "Attempted to save Users.")
					Throw
				End Try
			End Using
		End Using
	End Function


	Protected Overrides Function GetSaveBuilder() As SqlBuilder
		Dim builder As SqlBuilder = MyBase.GetSaveBuilder()
		builder.AddColumn(UserIDDescriptor, UserID).IsPrimaryKeyColumn = True
		' The loaded object's key wins; otherwise the stored ID is used. A Nothing ID falls back
		' to GetValueOrDefault and, with SaveGuidEmptyAsNull set, is written as NULL.
		builder.AddColumn(PrimarySyncGroupDescriptor, If(m_PrimarySyncGroup Is Nothing, m_PrimarySyncGroupID.GetValueOrDefault, PrimarySyncGroup.SyncGroupId)).SaveGuidEmptyAsNull = True
		builder.AddColumn(SecondarySyncGroupDescriptor, If(m_SecondarySyncGroup Is Nothing, m_SecondarySyncGroupID.GetValueOrDefault, SecondarySyncGroup.SyncGroupId)).SaveGuidEmptyAsNull = True
		builder.AddColumn(HiaAccountDescriptor, If(m_HiaAccount Is Nothing, m_HiaAccountID.GetValueOrDefault, HiaAccount.AccountID)).SaveGuidEmptyAsNull = True
		builder.AddColumn(CanAccessInspectionsDescriptor, m_CanAccessInspections)

		Return builder.GetSelf
	End Function

	Protected Overrides Function SaveDeleted(ByVal sqlConn As SqlConnection,
	 Optional ByVal sqlTrans As SqlTransaction = Nothing) As Integer

		Dim rowsAffected As Integer = 0

		' Rows referencing the user are deleted before the User row itself, which is deleted last
		' in this method. All commands share the caller's connection and transaction.
		Using command As New SqlCommand
			command.Connection = sqlConn
			command.Transaction = sqlTrans
			command.Parameters.AddDescriptor(UserIDDescriptor).Value = UserID
			command.CommandText = "DELETE FROM [ControlState] WHERE UserID = @UserID"
			rowsAffected += command.ExecuteNonQuery()
		End Using

		' Called only to make sure m_QuickFilters is loaded; it reads through a separate
		' connection, outside the transaction.
		GetQuickFilters(String.Empty)
		' Every quick filter is removed, so the save below deletes all of this user's QuickFilter
		' rows within the transaction.
		m_QuickFilters.RemoveAll()
		rowsAffected += SaveQuickFilters(m_QuickFilters, sqlTrans)

		' The group is added as if loaded from the database and then removed, so that saving the
		' collection deletes it. The late load uses the same connection and transaction.
		Dim ppgList As New BusinessEntityCollection(Of OscPermissionGroup)
		EnsurePermissionGroupIsLateLoaded(sqlConn, sqlTrans)
		ppgList.AddFromDataBase(PermissionGroup)
		ppgList.Remove(PermissionGroup)
		rowsAffected += BusinessEntityBaseWithSavePattern.Save(ppgList, sqlConn, sqlTrans)

		Using command As New SqlCommand
			command.Connection = sqlConn
			command.Transaction = sqlTrans
			command.Parameters.AddDescriptor(UserIDDescriptor).Value = UserID
			command.CommandText = "DELETE FROM [StaffGroupUser] WHERE UserID = @UserID"
			rowsAffected += command.ExecuteNonQuery()
		End Using

		Using command As New SqlCommand
			command.Connection = sqlConn
			command.Transaction = sqlTrans
			command.Parameters.AddDescriptor(UserIDDescriptor).Value = UserID
			command.CommandText = "DELETE FROM [DocumentTypeRevisionAlertUser] WHERE UserID = @UserID"
			rowsAffected += command.ExecuteNonQuery()
		End Using

		Using command As New SqlCommand
			command.Connection = sqlConn
			command.Transaction = sqlTrans
			command.Parameters.AddDescriptor(UserIDDescriptor).Value = UserID
			' {1} supplies both the column and the parameter name. With a UserID column this
			' becomes DELETE FROM [User] WHERE UserID = @UserID.
			command.CommandText = String.Format("DELETE FROM {0} WHERE {1} = @{1}", USER_DATABASE_TABLE, UserIDDescriptor.DatabaseColumnName)
			rowsAffected += command.ExecuteNonQuery()
		End Using

		Return rowsAffected
	End Function

	Protected Overrides Function SaveDependencies(sqlConn As SqlConnection,
	  Optional sqlTrans As SqlTransaction = Nothing) As Integer
		Dim returnValue As Integer = MyBase.SaveDependencies(sqlConn, sqlTrans)

		' Only children that were loaded are saved. The fields are checked rather than the
		' properties, so nothing is late-loaded just to be saved.
		If m_PermissionGroup IsNot Nothing Then
			returnValue += PermissionGroup.SaveEntity(sqlConn, sqlTrans)
		End If

		If m_StaffGroupUsers IsNot Nothing Then
			returnValue += OnSiteBusinessEntityBaseWithSavePattern.Save(StaffGroupUsers, sqlConn, sqlTrans)
		End If

		Return returnValue
	End Function

	Protected Overrides Function SaveAntecedences(sqlConn As SqlConnection,
	  Optional sqlTrans As SqlTransaction = Nothing) As Integer
		Dim returnValue As Integer = MyBase.SaveAntecedences(sqlConn, sqlTrans)

		' The manager is saved before this user, so the row this user's manager column points to
		' is written first.
		If Manager IsNot Nothing Then
			Manager.SaveEntity(sqlConn, sqlTrans)
		End If

		Return returnValue
	End Function


	''' <summary>
	''' Merges QuickFilter rows into an existing collection instead of replacing it. Filters pending
	''' deletion are skipped, existing ones are reloaded, and new ones are created in a loading
	''' state. Locally renamed FilterName values are kept, and items the database no longer returns
	''' are dropped. It opens its own connection.
	''' </summary>
	Private Shared Sub LoadQuickFilters(ByVal existingQuickFilters As BusinessEntityCollection(Of CsQuickFilter), filterOwner As User)
		Dim sql As New StringBuilder(250)
		sql.AppendLine("SELECT qf.StoredFilterID, sf.FilterName, sf.FormName ")
		sql.AppendLine("FROM   QuickFilter qf INNER JOIN ")
		sql.AppendLine("       StoredFilter sf ON qf.StoredFilterID = sf.StoredFilterID ")
		sql.AppendLine("WHERE  (qf.QuickFilterOwnerID = @QuickFilterOwnerID) ")

		Using sqlConn = OnSiteBusinessEntityBase.Connectivity.GetSqlConnection
			Using sqlComm As New SqlCommand(sql.ToString, sqlConn)
				sqlComm.Parameters.AddDescriptor(Of CsQuickFilter, Guid)(Function(x) x.QuickFilterOwnerID).Value = filterOwner.UserID
				sqlComm.Connection.Open()
				Using sqlDR As SqlDataReader = sqlComm.ExecuteReader
					Dim existingQuickFilter As Dictionary(Of Guid, CsQuickFilter) = existingQuickFilters.ToDictionary(Function(qf) qf.StoredFilterID, Function(qf) qf)
					If sqlDR.HasRows Then
						Dim idOrdinal As Integer = sqlDR.GetOrdinal(CsQuickFilter.StoredFilterIDDescriptor)
						Dim filterNameOrdinal As Integer = sqlDR.GetOrdinal(CsQuickFilter.FilterNameDescriptor)
						Dim formNameOrdinal = sqlDR.GetOrdinal(CsQuickFilter.FormNameDescriptor)
						Do While sqlDR.Read
							Dim quickFilter As CsQuickFilter = Nothing
							Dim id As Guid = sqlDR.GetGuid(idOrdinal)
							Dim formName As String = sqlDR.GetString(formNameOrdinal)

							' Skipping filters in DeletedObjects keeps a reload from bringing back
							' a filter whose deletion has not been saved yet.
							If Not existingQuickFilters.DeletedObjects.Any(Function(qf) qf.StoredFilterID = id) Then
								If existingQuickFilter.TryGetValue(id, quickFilter) Then
									quickFilter.BeginReloadEntity()
								Else
									quickFilter = New CsQuickFilter
									quickFilter.BeginLoadEntity()
									quickFilter.StoredFilterID = id
									quickFilter.QuickFilterOwnerID = filterOwner.UserID
									quickFilter.FormName = formName
								End If

								' The database name is applied only when FilterName has not been
								' changed locally, so an unsaved rename survives a reload.
								If Not quickFilter.HasPropertyChanged(BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of String)(Function() quickFilter.FilterName)) Then
									quickFilter.FilterName = sqlDR.GetString(filterNameOrdinal)
								End If

								' Only newly created filters are still loading; reloaded ones are
								' already in the collection.
								If quickFilter.IsLoading Then
									existingQuickFilters.AddFromDataBase(quickFilter)
								End If
							End If
						Loop
					End If
					' Anything neither created locally nor touched by this pass is no longer in
					' the database, so it is removed from the collection.
					For Each toRemove In (From qf In existingQuickFilters
										  Where qf.PersistenceState <> IPersistenceState.PersistenceStateEnum.Created And
													Not qf.IsLoading And Not qf.IsReloading).ToList
						existingQuickFilters.Remove(toRemove)
					Next

					' Load state is ended per item and then for the collection, after removals, so
					' ending the load does not affect removed items.
					For Each loadingFilter In (From qf In existingQuickFilters Where qf.IsLoading)
						loadingFilter.EndLoadEntity()
					Next
					existingQuickFilters.EndLoadEntities()
				End Using
			End Using
		End Using
	End Sub

	Public Function SaveQuickFilters() As Integer
		Return SaveQuickFilters(m_QuickFilters)
	End Function

	Private Shared Function SaveQuickFilters(filtersToSave As BusinessEntityCollection(Of CsQuickFilter)) As Integer
		Dim returnValue As Integer
		' Nothing means the filters were never loaded and nothing can have changed, so 0 rows is
		' returned without opening a connection.
		If filtersToSave Is Nothing Then
			returnValue = 0
		Else
			Dim rowsAffected As Integer = 0
			Using sqlConn = OnSiteBusinessEntityBase.Connectivity.GetSqlConnection
				sqlConn.Open()
				Using transaction = sqlConn.BeginTransaction
					Try
						' Uses the transaction overload, then commits and ends save state only on
						' success. On failure it rolls back, cancels save state, logs and
						' rethrows.
						rowsAffected = SaveQuickFilters(filtersToSave, transaction)
						transaction.Commit()
						filtersToSave.EndSaveEntities()
					Catch ex As Exception
						If transaction IsNot Nothing Then transaction.Rollback()
						filtersToSave.CancelSaveEntities()
						LogFile.EnterException("User.SaveQuickFilter", ex, "Attempting to save CsQuickFilter Collection.")
						Throw
					End Try
				End Using
			End Using
			returnValue = rowsAffected
		End If
		Return returnValue
	End Function

	Private Shared Function SaveQuickFilters(filtersToSave As BusinessEntityCollection(Of CsQuickFilter),
		transaction As SqlTransaction) As Integer
		Dim workOrdersAffected As Integer = 0

		' Only insertions and deletions are written; a QuickFilter row holds just the stored
		' filter and owner IDs.
		For Each qf As CsQuickFilter In filtersToSave
			If qf.PersistenceState = IPersistenceState.PersistenceStateEnum.Created Then
				qf.BeginSaveEntity()
				workOrdersAffected += SaveCreatedQuickFilter(qf, transaction)
			End If
		Next

		For Each workOrderRick As CsQuickFilter In filtersToSave.DeletedObjects
			workOrdersAffected += SaveDeletedQuickFilter(workOrderRick, transaction)
		Next
		Return workOrdersAffected
	End Function

	Private Shared Function SaveCreatedQuickFilter(quickFilter As CsQuickFilter, transaction As SqlTransaction) As Integer
		Dim rowsAffected As Integer = 0
		If quickFilter.PersistenceState = IPersistenceState.PersistenceStateEnum.Created Then
			Dim preConditionSql As New StringBuilder(512)
			' The PreCondition text requires that the user and stored filter exist and that the
			' pair is not already present.
			preConditionSql.AppendLine("EXISTS (SELECT NULL FROM [User] WHERE UserID = @UserID) AND ")
			preConditionSql.AppendLine("EXISTS (SELECT NULL FROM [StoredFilter] WHERE StoredFilter.StoredFilterID = @StoredFilterID) AND ")
			preConditionSql.AppendLine("NOT EXISTS (SELECT NULL FROM [QuickFilter] WHERE QuickFilter.StoredFilterID = @StoredFilterID AND ")
			preConditionSql.AppendLine("                                                 QuickFilterOwnerID = @UserID) ")

			Dim builder As New OnSiteSaveCreatedSqlBuilder(quickFilter) With {.PreCondition = preConditionSql.ToString}
			builder.AddParameter(UserIDDescriptor, quickFilter.QuickFilterOwnerID)
			builder.AddColumn(CsQuickFilter.StoredFilterIDDescriptor, quickFilter.StoredFilterID)
			builder.AddColumn(CsQuickFilter.QuickFilterOwnerIDDescriptor, quickFilter.QuickFilterOwnerID)
			rowsAffected = builder.UpdateDatabase(transaction, QUICK_FILTER_DATABASE_TABLE)
			' Each insert also writes an offline sync log entry, with its rows added to the count.
			rowsAffected += OfflineSyncLog.InsertQuickFilter(quickFilter, OfflineSyncLog.ActionEnum.Insert, transaction.Connection, transaction)
		End If
		Return rowsAffected
	End Function

	Private Shared Function SaveDeletedQuickFilter(quickFilter As CsQuickFilter, transaction As SqlTransaction) As Integer
		Dim rows As Integer = 0
		' Deletes by the stored filter and owner pair, matching how SaveCreatedQuickFilter checks
		' for an existing row.
		Dim sql As String = String.Format("DELETE FROM {0} WHERE {1} = @{1} AND {2} = @{2}",
		QUICK_FILTER_DATABASE_TABLE, CsQuickFilter.StoredFilterIDDescriptor.DatabaseColumnName,
		CsQuickFilter.QuickFilterOwnerIDDescriptor.DatabaseColumnName)
		Using cmd As New SqlCommand(sql, transaction.Connection, transaction)
			cmd.CommandTimeout = OnSiteBusinessEntityBase.Connectivity.QueryTimeout
			cmd.Parameters.AddDescriptor(CsQuickFilter.StoredFilterIDDescriptor).Value = quickFilter.StoredFilterID
			cmd.Parameters.AddDescriptor(CsQuickFilter.QuickFilterOwnerIDDescriptor).Value = quickFilter.QuickFilterOwnerID
			rows += cmd.ExecuteNonQuery()
		End Using
		' The delete is also recorded in the offline sync log within the same transaction.
		rows += OfflineSyncLog.InsertQuickFilter(quickFilter, OfflineSyncLog.ActionEnum.Delete, transaction.Connection, transaction)
		Return rows
	End Function

#End Region 'Save Operations


#Region " Validation "

	Public Overrides Sub Validate()
		MyBase.Validate()
		' Both groups are re-checked, and change is raised for both, so listeners see the error
		' state left by SetError.
		ValidateSyncGroup(PrimarySyncGroup, PrimarySyncGroupDescriptor)
		ValidateSyncGroup(SecondarySyncGroup, SecondarySyncGroupDescriptor)
		OnPropertyChanged(PrimarySyncGroupDescriptor)
		OnPropertyChanged(SecondarySyncGroupDescriptor)
	End Sub

	Private Sub ValidateSyncGroup(ByVal syncGroupValue As SyncGroup, ByVal propertyDescriptor As BusinessEntityPropertyDescriptor)
		Dim errorMessage As String = Nothing
		' Only offline-capable users need a sync group. Passing Nothing to SetError clears a
		' previous error.
		If Me.CanSyncOffline And syncGroupValue Is Nothing Then
			errorMessage = "Sync Group must have a value."
		End If
		SetError(propertyDescriptor, errorMessage)
	End Sub

#End Region ' Validation


#Region " End Save Operations "

	Protected Overrides Sub EndSaveEntityInternal()
		MyBase.EndSaveEntityInternal()
		' Mirrors SaveDependencies: only children that were loaded, and so possibly saved, have
		' their save state ended.
		If Me.m_PermissionGroup IsNot Nothing Then
			Me.PermissionGroup.EndSaveEntity()
		End If
		If Me.m_StaffGroupUsers IsNot Nothing Then
			Me.StaffGroupUsers.EndSaveEntities()
		End If
	End Sub

#End Region


#Region " IsPropertyUsedInClass support"

	''' <summary>
	''' Hides Person's version. It reports Person properties a user never uses as False and forces
	''' some, such as logon, sync dates and manager, to True. Every other descriptor falls through
	''' to Person.IsPropertyUsedInClass.
	''' </summary>
	Protected Shared Function IsPropertyUsedInClass(ByVal propertyDescriptor As BusinessEntityPropertyDescriptor,
	  ByVal intent As BusinessEntityBase.IsPropertyUsedIntentEnum) As Boolean

		If propertyDescriptor Is PersonalAddressDescriptor Then
			Return False
		ElseIf propertyDescriptor Is PersonalEmailDescriptor Then
			Return False
		ElseIf propertyDescriptor Is PersonalFaxDescriptor Then
			Return False
		ElseIf propertyDescriptor Is PersonalMobileDescriptor Then
			Return False
		ElseIf propertyDescriptor Is PersonalPhoneDescriptor Then
			Return False
		ElseIf propertyDescriptor Is PersonalPrimaryCommunicationMethodDescriptor Then
			Return False
		ElseIf propertyDescriptor Is ReferralSourceDescriptor Then
			Return False
		ElseIf propertyDescriptor Is ReferralSourceDomainNumberDescriptor Then
			Return False
		ElseIf propertyDescriptor Is DateOfBirthDescriptor Then
			Return False
		ElseIf propertyDescriptor Is IsOnSiteUserDescriptor Then
			Return False
		ElseIf propertyDescriptor Is CompanyNameDescriptor Then
			Return False
		ElseIf propertyDescriptor Is SalespersonDescriptor Then
			Return False
		ElseIf propertyDescriptor Is LastStatusChangedStatusWorkflowNameDescriptor Then
			Return False
		ElseIf propertyDescriptor Is LastStatusChangedWorkflowChangedOnDescriptor Then
			Return False
		ElseIf propertyDescriptor Is LastStatusChangedWorkflowChangedByDescriptor Then
			Return False
		ElseIf propertyDescriptor Is LastStatusChangedWorkflowWorkflowStatusDescriptor Then
			Return False
		ElseIf propertyDescriptor Is SynchronisedByGatewayDescriptor Then
			Return False
		ElseIf propertyDescriptor Is PersonIDDescriptor Then
			Return False
		ElseIf propertyDescriptor Is LastLogonDescriptor Then
			Return True
		ElseIf propertyDescriptor Is LastSyncDataToOfflineDescriptor Then
			Return True
		ElseIf propertyDescriptor Is LastSyncDataToServerDescriptor Then
			Return True
		ElseIf propertyDescriptor Is LastSyncFilesToOfflineDescriptor Then
			Return True
		ElseIf propertyDescriptor Is LastSyncFilesToServerDescriptor Then
			Return True
		ElseIf propertyDescriptor Is ManagerDescriptor Then
			Return True
		ElseIf propertyDescriptor Is PostalAddressDescriptor Then
			Return False
		ElseIf propertyDescriptor Is WorkAddressDescriptor Then
			Return False
		ElseIf propertyDescriptor Is WorkFaxDescriptor Then
			Return False ' Fax handled by Contact Method
		ElseIf propertyDescriptor Is CreatedByDescriptor Then
			Return False
		ElseIf propertyDescriptor Is CreatedOnDescriptor Then
			Return False
		ElseIf propertyDescriptor Is ProblemStateDescriptor Then
			Return False
		ElseIf propertyDescriptor Is ProblemStateDomainNumberDescriptor Then
			Return False
		ElseIf propertyDescriptor Is ProblemStateLastUpdatedByDescriptor Then
			Return False
		ElseIf propertyDescriptor Is ProblemStateLastUpdatedOnDescriptor Then
			Return False
		ElseIf propertyDescriptor Is DocumentDirectoryNumberDescriptor Then
			Return False
		ElseIf propertyDescriptor Is WorkUrlDescriptor Then
			Return False
		ElseIf propertyDescriptor Is CustomControlValuesDescriptor Then
			Return False
		ElseIf propertyDescriptor Is CommentDescriptor Then
			Return False
		ElseIf propertyDescriptor Is LogonNameDescriptor Then
			Return True
		Else
			Return Person.IsPropertyUsedInClass(propertyDescriptor, intent)
		End If

	End Function

#End Region

#Region " Event Handlers "

	''' <summary>
	''' Possible because m_QuickFilters is declared WithEvents; both insertion and removal raise
	''' QuickFilterChanged.
	''' </summary>
	Private Sub m_QuickFilters_ItemInsertedOrRemoved(item As CsQuickFilter) Handles m_QuickFilters.ItemInserted, m_QuickFilters.ItemRemoved
		OnQuickFilterChanged()
	End Sub

	Private Sub m_QuickStoredSearchFilters_ListChanged(sender As Object, e As ListChangedEventArgs)
		' Changes to existing items do not raise QuickFilterChanged.
		If e.ListChangedType = ListChangedType.ItemAdded Or e.ListChangedType = ListChangedType.ItemDeleted Then
			OnQuickFilterChanged()
		End If
	End Sub

	Private Shared Sub s_AllUsers_ListChanged(sender As Object, e As ListChangedEventArgs)
		' Adding or removing a user, or changing any part of a name, can change which names are
		' unique. PropertyDescriptor is Nothing for add and delete, and the ?. operator turns that
		' into a False comparison. Example: renaming one of two "Ann Lee" users clears the cache,
		' and the next FullName read rebuilds it.
		If e.ListChangedType = ListChangedType.ItemAdded Or e.ListChangedType = ListChangedType.ItemDeleted Or
		   String.Equals(e.PropertyDescriptor?.Name, HonorificDescriptor.Name) Or
		   String.Equals(e.PropertyDescriptor?.Name, FirstNameDescriptor.Name) Or
		   String.Equals(e.PropertyDescriptor?.Name, MiddleNamesDescriptor.Name) Or
		   String.Equals(e.PropertyDescriptor?.Name, LastNameDescriptor.Name) Then
			InvalidateUserFullNameCache()
		End If
	End Sub

#End Region ' Event Handlers

#Region " Permissions "

	Protected Overrides Function IsPermissionRelevant(permissionAssister As PermissionAssister) As Boolean
		Dim relevantPermission As PermissionCodeEnum? = ContactPermissions.GetRelevantPermission_User(Me, permissionAssister)
		' A permission is relevant only when ContactPermissions returns a code and its enum name
		' equals the request's PermissionId. A Nothing code is never relevant.
		Return relevantPermission.HasValue AndAlso String.Equals(permissionAssister.Permission.PermissionId, relevantPermission.ToString)
	End Function

	Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean
		If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then Return False
		' When offline, any request that changes data (Change, Add, Delete or Suspend) is refused
		' for users.
		If OnSiteBusinessEntityBase.Connectivity.IsOffline Then
			If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Change) OrElse
				permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Add) OrElse
				permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Delete) OrElse
				permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Suspend) Then Return False
		End If
		' The Controller can never be added. Some of its identity and management properties cannot
		' be suspended. Delete, Suspend and Execute on it are allowed only while the Controller
		' itself is logged in.
		If Me Is Controller Then
			If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Add) Then Return False
			If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Suspend) Then
				If permissionAssister.Name = IsDefaultManagerDescriptor.Name Then Return False
				If permissionAssister.Name = LogonNameDescriptor.Name Then Return False
				If permissionAssister.Name = WindowsLogonNameDescriptor.Name Then Return False
				If permissionAssister.Name = ManagerDescriptor.Name Then Return False
				If permissionAssister.Name = IsActiveDescriptor.Name Then Return False
				If permissionAssister.Name = IsManagerDescriptor.Name Then Return False
			End If
			If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Delete) Then Return CurrentlyLoggedInUser Is Controller
			If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Suspend) Then Return CurrentlyLoggedInUser Is Controller
			If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Execute) Then Return CurrentlyLoggedInUser Is Controller
		End If

		' Users cannot perform an Add request on themselves.
		If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Add) Then
			Return Me IsNot CurrentlyLoggedInUser
		End If
		If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Suspend) Then
			' Suspend rules per property: the default-manager flag only on managers; IsActive and
			' IsPlaceholder not on oneself; sync groups not on users who cannot sync offline.
			If permissionAssister.Name = IsDefaultManagerDescriptor.Name Then Return IsManager
			If permissionAssister.Name = IsActiveDescriptor.Name Then Return Me IsNot CurrentlyLoggedInUser
			If permissionAssister.Name = IsPlaceholderDescriptor.Name And CurrentlyLoggedInUser Is Me Then Return False
			If String.Equals(permissionAssister.Name, PrimarySyncGroupDescriptor.Name) And Not CanSyncOffline Then Return False
			If String.Equals(permissionAssister.Name, SecondarySyncGroupDescriptor.Name) And Not CanSyncOffline Then Return False
		End If
		If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Read) Then
			' Reading GetManagedUsers is granted only to managers.
			If permissionAssister.Name = GetManagedUsersDescriptor.Name Then Return IsManager
		End If
		Return True
	End Function

#End Region ' Permissions

#Region " User Calendar override classes "

	''' <summary>
	''' The nested types below back a user's calendar, activities, addresses and workflow; each
	''' returns False from ShouldPersistEntityToDatabase.
	''' </summary>
	Private Class NonWorkDayUserCalendar
		Inherits NonWorkDayWorkflowCalendar

		Public Overrides Function GetNewEvent() As NonWorkDayEvent
			Return New NonWorkDayUserEvent()
		End Function

		Protected Overrides Function ShouldPersistEntityToDatabase() As Boolean
			Return False
		End Function

	End Class

	Private Class NonWorkDayUserEvent
		Inherits NonWorkDayEvent

		Protected Overrides Function ShouldPersistEntityToDatabase() As Boolean
			Return False
		End Function
	End Class

	Private Class UserActivity
		Inherits ContactActivity

		Protected Overrides Function ShouldPersistEntityToDatabase() As Boolean
			Return False
		End Function
	End Class

	Private Class UserAddress
		Inherits Address


		Public Sub New()
			MyBase.New(False)
		End Sub

		Protected Overrides Function ShouldPersistEntityToDatabase() As Boolean
			Return False
		End Function
	End Class

	''' <summary>
	''' Returned by GetNewWorkflow as a Contact-type workflow. Its calendar and activity factories
	''' return the non-persisting nested types, and it does not persist itself either.
	''' </summary>
	Private Class UserWorkflow
		Inherits ContactWorkflow

#Region " Overrides of IDocumentContainer "

		Public Overrides ReadOnly Property DocumentContainerDescription As String
			Get
				Throw New NotImplementedException(String.Concat("This feature has not been implemented for class ", Me.GetType.Name, "."))
			End Get
		End Property

		Public Overrides ReadOnly Property DocumentContainerId As String
			Get
				Throw New NotImplementedException(String.Concat("This feature has not been implemented for class ", Me.GetType.Name, "."))
			End Get
		End Property

		Public Overrides ReadOnly Property DocumentContainerPrefix As String
			Get
				Throw New NotImplementedException(String.Concat("This feature has not been implemented for class ", Me.GetType.Name, "."))
			End Get
		End Property

		Public Overrides ReadOnly Property DocumentReferenceTable As String
			Get
				Throw New NotImplementedException(String.Concat("This feature has not been implemented for class ", Me.GetType.Name, "."))
			End Get
		End Property

		Public Overrides Function GetDocumentDirectory() As String
			Throw New NotImplementedException(String.Concat("This feature has not been implemented for class ", Me.GetType.Name, "."))
		End Function

		Public Overrides Function GetPermissionAssister() As IDocumentContainer.DocumentPermissionAssister
			Throw New NotImplementedException(String.Concat("This feature has not been implemented for class ", Me.GetType.Name, "."))
		End Function

		Public Overrides ReadOnly Property CustomControlValueDatabaseTable As String
			Get
				Throw New NotImplementedException(String.Concat("This feature has not been implemented for class ", Me.GetType.Name, "."))
			End Get
		End Property

#End Region

#Region " Overrides of ContactWorkflow "

		Public Overrides Function GetWorkflowType() As Workflow.WorkflowTypeEnum
			Return Workflow.WorkflowTypeEnum.Contact
		End Function

		Protected Overrides Function GetNewNonWorkDayCalendar() As NonWorkDayWorkflowCalendar
			Return New NonWorkDayUserCalendar()
		End Function

		Protected Overrides Function GetNewWorkflowActivity() As ContactActivity
			' Each activity is linked back to this workflow when it is created.
			Return New UserActivity() With {.Workflow = Me}
		End Function

		Protected Overrides Function ShouldPersistEntityToDatabase() As Boolean
			Return False
		End Function

#End Region ' Overrides of ContactWorkflow

	End Class

#End Region ' User Calendar override classes

End Class
