' Manages database schema upgrades. It reads the current schema version from the Code row with
' DomainNumber 0 and CodeNumber 2, supplies the ordered upgrade scripts 60 to 77, and decides
' whether the person running the upgrader may apply them. Authorization starts in
' IsAuthenticationRequired. It either uses the logged-in user's permission group or finds the
' Windows user's logon name and stored password hash, then checks them against the User table. It
' walks user and permission-group parents until an explicit CanAccess row decides the result. The
' nested OscSqlScript base class writes the version and audit text to that same Code row, and
' keeps the upgrade semaphore either in the GUID1 column or in memory.
Imports System.Text
Imports System.Data.SqlClient
Imports System.Security.Principal
Imports FenvoRix.Foundation

Partial Public NotInheritable Class OscDatabaseSchemaManagement : Inherits DatabaseSchemaManagement

    ''' <summary>
    ''' The single shared instance, created when the class is first used; the private constructor
    ''' below leaves Instance as the only way to get it.
    ''' </summary>
    Private Shared s_OscDatabaseSchemaManagement As OscDatabaseSchemaManagement = New OscDatabaseSchemaManagement()
    Private Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Reads Field1 of the Code row that SetDatabaseVersion writes, on the caller's transaction. If
    ''' the row is absent, ExecuteScalar gives Nothing, the cast keeps Nothing and Convert.ToInt32
    ''' of a null string returns 0. Non-numeric text throws a FormatException, and a non-string
    ''' Field1 throws an InvalidCastException.
    ''' </summary>
    Protected Overrides ReadOnly Property ActualDatabaseSchemaVersion(sqlTransaction As SqlTransaction) As Integer
        Get
            Dim hostDatabaseVersion As Integer
            Dim sql As String = "SELECT Field1 FROM [dbo].[Code] WHERE (DomainNumber = 0) AND (CodeNumber = 2)"

            Using command As New SqlCommand With {.Connection = sqlTransaction.Connection, .Transaction = sqlTransaction, .CommandText = sql}
                hostDatabaseVersion = Convert.ToInt32(DirectCast(command.ExecuteScalar(), String))
            End Using

            Return hostDatabaseVersion
        End Get
    End Property


    ''' <summary>
    ''' Builds a new list with new script instances on every read, so callers never share script
    ''' state between reads.
    ''' </summary>
    Public Overrides ReadOnly Property SqlScripts As List(Of CsSqlScriptBase)
        Get

            Dim orderOfSqlScripts As New List(Of CsSqlScriptBase)
            ' the order of SqlScripts is the order in which the scripts are executed

            orderOfSqlScripts.Add(New OscSqlScript60)
            orderOfSqlScripts.Add(New OscSqlScript61)
            orderOfSqlScripts.Add(New OscSqlScript62)
            orderOfSqlScripts.Add(New OscSqlScript63)
            orderOfSqlScripts.Add(New OscSqlScript64)
            orderOfSqlScripts.Add(New OscSqlScript65)
            orderOfSqlScripts.Add(New OscSqlScript66)
            orderOfSqlScripts.Add(New OscSqlScript67)
            orderOfSqlScripts.Add(New OscSqlScript68)
            orderOfSqlScripts.Add(New OscSqlScript69)
            orderOfSqlScripts.Add(New OscSqlScript70)
            orderOfSqlScripts.Add(New OscSqlScript71)
            orderOfSqlScripts.Add(New OscSqlScript72)
            orderOfSqlScripts.Add(New OscSqlScript73)
            orderOfSqlScripts.Add(New OscSqlScript74)
            orderOfSqlScripts.Add(New OscSqlScript75)
            orderOfSqlScripts.Add(New OscSqlScript76)
            orderOfSqlScripts.Add(New OscSqlScript77)

            Return orderOfSqlScripts
        End Get
    End Property

    ''' <summary>
    ''' Returns False when no further logon is needed. Checks run in order: no logged-in user means
    ''' a single sign-on check, the controller is always accepted, and otherwise the online or
    ''' offline AutoUpgrader permission decides.
    ''' </summary>
    Public Overrides Function IsAuthenticationRequired(ByVal sqlConnection As SqlConnection, isOnlineDatabase As Boolean) As Boolean
        ' Set before any check so that SetDatabaseVersion can later put this name into the audit
        ' text, even when authentication is still required.
        AuthenticationName = Me.GetAuthenticationUserName(sqlConnection)

        If User.CurrentlyLoggedInUser Is Nothing Then
            ' Check if the single sign on logon is permitted
            Return Not Me.CanSingleSignOnUserUpgradeDatabase(sqlConnection, isOnlineDatabase)
        ElseIf User.CurrentlyLoggedInUser Is User.Controller Then
            ' The controller is always permitted
            Return False
        ElseIf isOnlineDatabase AndAlso User.CurrentlyLoggedInUser.PermissionGroup.HasPermission(PermissionCodeEnum.SystemSetup_AutoUpgrader_Online) Then
            Return False
        ElseIf Not isOnlineDatabase AndAlso User.CurrentlyLoggedInUser.PermissionGroup.HasPermission(PermissionCodeEnum.SystemSetup_AutoUpgrader_Offline) Then
            Return False
        End If

        ' Authentication is still required
        Return True
    End Function


    ''' <summary>
    ''' Prefers the logged-in user's identifying string; otherwise looks the name up from the
    ''' Windows identity, opening the connection only if it was closed.
    ''' </summary>
    Public Function GetAuthenticationUserName(ByVal sqlConnection As SqlConnection) As String
        If User.CurrentlyLoggedInUser IsNot Nothing Then
            Return User.CurrentlyLoggedInUser.IdentifyingString
        Else
            Return Me.GetSingleSignOnUserName(sqlConnection)
        End If
    End Function


    ''' <summary>
    ''' Entry point for a typed-in password; passing False makes the overload hash the password
    ''' before comparing it.
    ''' </summary>
    Public Overrides Function CanUserLogonUpgradeDatabase(ByVal logonName As String, ByVal password As String, ByVal sqlConnection As SqlConnection, isOnlineDatabase As Boolean) As DatabaseSchemaManagement.UpdateDatabaseResultEnum
        Return Me.CanUserLogonUpgradeDatabase(logonName, password, sqlConnection, isOnlineDatabase, False)
    End Function


    ''' <summary>
    ''' Returns the first failing result. Null logon name is checked before null password, and both
    ''' before any database access.
    ''' </summary>
    Public Overloads Function CanUserLogonUpgradeDatabase(ByVal logonName As String, ByVal password As String, ByVal sqlConnection As SqlConnection, isOnlineDatabase As Boolean, isPasswordEncrypted As Boolean) As DatabaseSchemaManagement.UpdateDatabaseResultEnum
        If logonName Is Nothing Then
            Return UpdateDatabaseResultEnum.InvalidLogonName
        End If
        If password Is Nothing Then
            Return UpdateDatabaseResultEnum.InvalidPassword
        End If
        ' Stored passwords are compared as Base64 SHA-512 text. Callers that already hold the
        ' stored value, such as the single sign-on path, pass True, because hashing it again would
        ' never match.
        If Not isPasswordEncrypted Then
            password = Me.ComputeHash(password)
        End If

        ' Remembered so the Finally block closes the connection only if this method opened it; a
        ' connection the caller left open stays open.
        Dim initialState = sqlConnection.State
        ' The split point is script 72's version, lowered by one while that script is in
        ' development. For example, if it reports 72 and is in development, the threshold is 71,
        ' so a database at 71 already takes the newer permission rules.
        Dim databaseVersion = (New OscSqlScript72).SqlScriptVersion - (If((New OscSqlScript72).InDevelopment, 1, 0))

        Try
            If initialState = ConnectionState.Closed Then sqlConnection.Open()

            ' Used only for reads; it is disposed without Commit, so it is rolled back and nothing
            ' is written.
            Using transaction = sqlConnection.BeginTransaction()

                ' Below the threshold the older permission codes apply; at or above it the online
                ' and offline codes are checked first.
                Select Case Me.ActualDatabaseSchemaVersion(transaction)
                    Case Is < databaseVersion
                        ' Script 59 -> 71
                        Return CanUserUpgradeDatabase_Script59To71(logonName, password, transaction)

                    Case Is >= databaseVersion
                        ' Script 72 - Current
                        Return CanUserUpgradeDatabase_Script72AndAbove(logonName, password, transaction, isOnlineDatabase)

                    Case Else
                        Throw New Exception("Script Version Error.")

                End Select
            End Using

        Finally
            ' Runs even when a check throws, so a connection opened here is never left open.
            If initialState = ConnectionState.Closed Then sqlConnection.Close()
        End Try
    End Function

    ' Script 59 -> 71
    Private Function CanUserUpgradeDatabase_Script59To71(ByVal logonName As String, ByVal encryptedPassword As String, ByVal transaction As SqlTransaction) As DatabaseSchemaManagement.UpdateDatabaseResultEnum
        ' Three stages: the logon must exist, then logon plus hashed password must match, then
        ' permissions are checked unless the logon is "controller". Keeping the stages separate
        ' lets the caller tell an unknown name from a wrong password.
        If Not Exists("SELECT * FROM [dbo].[User] WHERE LogonName = " + GetSqlValueAsString(logonName), transaction) Then
            ' LogonName does not exist
            Return UpdateDatabaseResultEnum.InvalidLogonName

        ElseIf Not Exists("SELECT * FROM [dbo].[User] WHERE LogonName = " + GetSqlValueAsString(logonName) + " AND Password = " + GetSqlValueAsString(encryptedPassword), transaction) Then
            ' incorrect Password
            Return UpdateDatabaseResultEnum.InvalidPassword

        ElseIf logonName <> "controller" Then
            ' If controller then Permittted

            ' Check the Permissions
            Dim userID As Guid = [Select](Of Guid)("UserID", "FROM [User] WHERE LogonName = " & GetSqlValueAsString(logonName), transaction)
            ' Starts the permission walk at the user itself, with userTables True, so the user's
            ' own permission rows and user-group links are read first.
            If Not CanUserUpgradeDatabase_Script59To71_GroupHasPermission(userID, True, transaction) Then
                ' Not permitted
                Return UpdateDatabaseResultEnum.UserNotPermitted
            End If
        End If

        Return UpdateDatabaseResultEnum.UserPermitted
    End Function


    ' Script 59 -> 71
    Private Function CanUserUpgradeDatabase_Script59To71_GroupHasPermission(ByVal groupID As Guid, ByVal userTables As Boolean, ByVal transaction As SqlTransaction) As Boolean

        ' True selects the user-level tables and column; every recursive call passes False, so
        ' parents are always read from the permission-group tables.
        Dim permissionTableName As String = If(userTables, "UserPermission", "PermissionGroupPermission")
        Dim groupColumnName As String = If(userTables, "UserID", "PermissionGroupID")

        Dim whereBuilder As New StringBuilder(128)
        whereBuilder.Append("FROM ").Append(permissionTableName).AppendLine()
        ' Builds a reusable FROM/WHERE template. The group ID is quoted as a Guid string, and {0}
        ' is filled with a permission code through String.Format for each lookup.
        whereBuilder.Append("WHERE ").Append(groupColumnName).Append(" = '").Append(groupID).Append("' AND permissionID = '{0}'")

        ' If PermissionCode exists for the logon then return its value.
        Dim o As Object = [Select](Of Object)("CanAccess", String.Format(whereBuilder.ToString(), "SystemSetup_AutoUpgrader"), transaction)
        ' The first explicit row found decides, whether it says True or False. So a denying
        ' AutoUpgrader row at this level wins over any SystemSetup row or parent grant.
        If o IsNot Nothing Then Return DirectCast(o, Boolean)

        ' If permission code exists for SystemSetup then return its value
        o = [Select](Of Object)("CanAccess", String.Format(whereBuilder.ToString(), "SystemSetup"), transaction)
        ' SystemSetup is the broader fallback, read only when no AutoUpgrader row exists at this
        ' level.
        If o IsNot Nothing Then Return DirectCast(o, Boolean)

        ' Groups Parent [User/PermissionGroup]
        Dim parentGroupTableName = If(userTables, "UserPermissionGroup", "PermissionGroupParentGroup")
        Dim groupIDColumnname = If(userTables, "UserID", "PermissionGroupID")
        Dim parentPermissionGroupIDList As List(Of Guid) = Nothing

        ' Collect the ParentGroupID(s)
        Dim sb As New StringBuilder(128)
        sb.Append("SELECT [ParentPermissionGroupID] FROM ").AppendLine(parentGroupTableName)
        sb.Append("WHERE ").Append(groupIDColumnname).Append(" = '").Append(groupID).AppendLine("'")
        Using command As New SqlCommand
            command.Connection = transaction.Connection
            command.CommandText = sb.ToString
            command.Transaction = transaction

            Using reader = command.ExecuteReader
                Dim i As Integer = reader.GetOrdinal("ParentPermissionGroupID")
                ' All parent IDs are gathered into a list and the reader is closed before
                ' recursing, because each recursive call runs new commands on the same connection.
                ' With no explicit row and no parents, Any over the empty list gives False.
                ' Otherwise the first permitted parent ends the search.
                parentPermissionGroupIDList = (From record As IDataRecord In reader Select record.GetGuid(i)).ToList
            End Using
        End Using

        ' Is any Parent Group Permitted
        Return parentPermissionGroupIDList.Any(Function(parentPermissionGroupID As Guid) CanUserUpgradeDatabase_Script59To71_GroupHasPermission(parentPermissionGroupID, False, transaction))

    End Function

    ' Script 72 - Current
    Private Function CanUserUpgradeDatabase_Script72AndAbove(ByVal logonName As String, ByVal encryptedPassword As String, ByVal transaction As SqlTransaction, ByVal isOnlineDatabase As Boolean) As DatabaseSchemaManagement.UpdateDatabaseResultEnum
        ' Same three stages as the older path. The only difference is that isOnlineDatabase is
        ' passed on so the permission walk can choose the online or offline code.
        If Not Exists("SELECT * FROM [dbo].[User] WHERE LogonName = " + GetSqlValueAsString(logonName), transaction) Then
            ' LogonName does not exist
            Return UpdateDatabaseResultEnum.InvalidLogonName

        ElseIf Not Exists("SELECT * FROM [dbo].[User] WHERE LogonName = " + GetSqlValueAsString(logonName) + " AND Password = " + GetSqlValueAsString(encryptedPassword), transaction) Then
            ' incorrect Password
            Return UpdateDatabaseResultEnum.InvalidPassword

        ElseIf logonName <> "controller" Then
            ' If controller then Permittted

            ' Check the Permissions
            Dim userID As Guid = [Select](Of Guid)("UserID", "FROM [User] WHERE LogonName = " & GetSqlValueAsString(logonName), transaction)
            ' Begins the walk at the user level, as the older path does, but with the three-level
            ' code precedence.
            If Not CanUserUpgradeDatabase_Script72AndAbove_GroupHasPermission(userID, True, transaction, isOnlineDatabase) Then
                ' Not permitted
                Return UpdateDatabaseResultEnum.UserNotPermitted
            End If
        End If

        Return UpdateDatabaseResultEnum.UserPermitted
    End Function


    ' Script 72 - Current
    Private Function CanUserUpgradeDatabase_Script72AndAbove_GroupHasPermission(ByVal groupID As Guid, ByVal userTables As Boolean, ByVal transaction As SqlTransaction, ByVal isOnlineDatabase As Boolean) As Boolean

        ' Same table choice as the older walk: user tables only for the first call, group tables
        ' for all parents.
        Dim permissionTableName As String = If(userTables, "UserPermission", "PermissionGroupPermission")
        Dim groupColumnName As String = If(userTables, "UserID", "PermissionGroupID")

        Dim whereBuilder As New StringBuilder(128)
        whereBuilder.Append("FROM ").Append(permissionTableName).AppendLine()
        whereBuilder.Append("WHERE ").Append(groupColumnName).Append(" = '").Append(groupID).Append("' AND permissionID = '{0}'")

        ' If the Online/Offline PermissionCode exists for the logon then return its value.
        Dim permissionID = IIf(isOnlineDatabase, "SystemSetup_AutoUpgrader_Online", "SystemSetup_AutoUpgrader_Offline")
        ' Precedence is the online or offline code, then SystemSetup_AutoUpgrader, then
        ' SystemSetup, then parents. For example, a user with no rows whose parent group has
        ' SystemSetup_AutoUpgrader_Online set to 1 gets nothing from the three user-level lookups.
        ' The walk then reaches the parent, which returns True on an online database.
        Dim o As Object = [Select](Of Object)("CanAccess", String.Format(whereBuilder.ToString(), permissionID), transaction)
        If o IsNot Nothing Then Return DirectCast(o, Boolean)

        ' If permission code exists for AutoUpgrader then return its value
        o = [Select](Of Object)("CanAccess", String.Format(whereBuilder.ToString(), "SystemSetup_AutoUpgrader"), transaction)
        ' Applies to both online and offline databases when no mode-specific row exists at this
        ' level.
        If o IsNot Nothing Then Return DirectCast(o, Boolean)

        ' If permission code exists for SystemSetup then return its value
        o = [Select](Of Object)("CanAccess", String.Format(whereBuilder.ToString(), "SystemSetup"), transaction)
        ' Last explicit fallback before the parent groups are searched.
        If o IsNot Nothing Then Return DirectCast(o, Boolean)

        ' Groups Parent [User/PermissionGroup]
        Dim parentGroupTableName = If(userTables, "UserPermissionGroup", "PermissionGroupParentGroup")
        Dim groupIDColumnname = If(userTables, "UserID", "PermissionGroupID")
        Dim parentPermissionGroupIDList As List(Of Guid) = Nothing

        ' Collect the ParentGroupID(s)
        Dim sb As New StringBuilder(128)
        sb.Append("SELECT [ParentPermissionGroupID] FROM ").AppendLine(parentGroupTableName)
        sb.Append("WHERE ").Append(groupIDColumnname).Append(" = '").Append(groupID).AppendLine("'")
        Using command As New SqlCommand
            command.Connection = transaction.Connection
            command.CommandText = sb.ToString
            command.Transaction = transaction

            Using reader = command.ExecuteReader
                Dim i As Integer = reader.GetOrdinal("ParentPermissionGroupID")
                parentPermissionGroupIDList = (From record As IDataRecord In reader Select record.GetGuid(i)).ToList
            End Using
        End Using

        ' Is any Parent Group Permitted
        Return parentPermissionGroupIDList.Any(Function(parentPermissionGroupID As Guid) CanUserUpgradeDatabase_Script72AndAbove_GroupHasPermission(parentPermissionGroupID, False, transaction, isOnlineDatabase))

    End Function


    ''' <summary>
    ''' Finds the User row whose Windows logon column matches the current Windows identity, reads
    ''' its logon name and stored password, and checks them as an already-hashed pair. Concatenating
    ''' String.Empty turns a missing value into an empty string, so the null guards in
    ''' CanUserLogonUpgradeDatabase are not triggered and the database lookups decide.
    ''' </summary>
    Private Function CanSingleSignOnUserUpgradeDatabase(ByVal connection As SqlConnection, isOnlineDatabase As Boolean) As Boolean

        Dim logonName As String = String.Empty
        Dim password As String = String.Empty

        Dim initialState = connection.State
        Try
            If initialState = ConnectionState.Closed Then connection.Open()

            ' This transaction is disposed before the final check because
            ' CanUserLogonUpgradeDatabase begins its own transaction on this connection, and
            ' SqlConnection does not support parallel transactions. The connection is still open
            ' then, so that call leaves closing to this method.
            Using transaction = connection.BeginTransaction
                Using command As New SqlCommand

                    command.Connection = connection
                    command.Transaction = transaction
                    Dim sql As New StringBuilder(64)

                    ' One template serves both reads: the table and Windows column are filled now,
                    ' and <Column> is filled separately for each query.
                    sql.AppendLine("SELECT TOP 1 <Column> FROM [dbo].<UserTable> WHERE <WindowsLogonName> = @<WindowsLogonName>")
                    sql.Replace("<UserTable>", "[User]")
                    sql.Replace("<WindowsLogonName>", Person.WindowsLogonNameDescriptor.DatabaseColumnName)
                    command.Parameters.AddDescriptor(Person.WindowsLogonNameDescriptor).Value = WindowsIdentity.GetCurrent.Name

                    ' Get logonName
                    command.CommandText = sql.ToString.Replace("<Column>", Person.LogonNameDescriptor.DatabaseColumnName)
                    ' The logon name comes from the same matching row lookup as the password
                    ' below, run on the same command and parameter.
                    logonName = CType(command.ExecuteScalar, String) & String.Empty

                    ' Get Password
                    command.CommandText = sql.ToString.Replace("<Column>", Person.PasswordDescriptor.DatabaseColumnName)
                    ' The stored password is already in hashed form, which is why True is passed
                    ' for isPasswordEncrypted below.
                    password = CType(command.ExecuteScalar, String) & String.Empty
                End Using
            End Using

            ' Can User upgrade the database
            Return Me.CanUserLogonUpgradeDatabase(logonName, password, connection, isOnlineDatabase, True) = UpdateDatabaseResultEnum.UserPermitted

        Finally
            If initialState = ConnectionState.Closed Then connection.Close()
        End Try
    End Function


    ''' <summary>
    ''' Same Windows-identity lookup as the single sign-on check, but reads only the logon name. It
    ''' returns an empty string when no row matches, and the read-only transaction is rolled back on
    ''' disposal.
    ''' </summary>
    Public Function GetSingleSignOnUserName(ByVal sqlConnection As SqlConnection) As String
        Dim logonName As String

        Dim initialState = sqlConnection.State
        Try
            If initialState = ConnectionState.Closed Then sqlConnection.Open()

            Using transaction = sqlConnection.BeginTransaction
                Dim sql As New StringBuilder(64)
                sql.AppendLine("SELECT TOP 1 <LogonName> FROM [dbo].<UserTable> WHERE <WindowsLogonName> = @<WindowsLogonName>")
                sql.Replace("<UserTable>", "[User]")
                sql.Replace("<WindowsLogonName>", Person.WindowsLogonNameDescriptor.DatabaseColumnName)
                sql.Replace("<LogonName>", Person.LogonNameDescriptor.DatabaseColumnName)

                Using command As New SqlCommand(sql.ToString, sqlConnection, transaction)
                    command.Parameters.AddDescriptor(Person.WindowsLogonNameDescriptor).Value = WindowsIdentity.GetCurrent.Name
                    ' A missing row gives Nothing, which the concatenation turns into an empty
                    ' string so callers never receive Nothing.
                    logonName = CType(command.ExecuteScalar, String) & String.Empty
                End Using
            End Using

        Finally
            If initialState = ConnectionState.Closed Then sqlConnection.Close()
        End Try

        Return logonName
    End Function


    ''' <summary>
    ''' Computes Hash Value for the specified Message Text.
    '''  <returns>message digest</returns>
    ''' </summary>
    Private Function ComputeHash(ByVal messageText As String) As String
        ' UTF-8 bytes are hashed with SHA-512, and the 64-byte digest becomes an 88-character
        ' Base64 string, the form the stored Password column is compared against.
        Dim messageBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(messageText)
        Dim hash As System.Security.Cryptography.HashAlgorithm = New System.Security.Cryptography.SHA512Managed()
        Dim hashValue = hash.ComputeHash(messageBytes)
        Return Convert.ToBase64String(hashValue)
    End Function


    ''' <summary>
    ''' Returns the shared instance created in the field initializer.
    ''' </summary>
    Public Shared Function Instance() As OscDatabaseSchemaManagement
        Return s_OscDatabaseSchemaManagement
    End Function


    ''' <summary>
    ''' Base for every upgrade script in this class. It keeps the version and audit text in the Code
    ''' row with DomainNumber 0 and CodeNumber 2, and holds the semaphore in the GUID1 column or in
    ''' memory.
    ''' </summary>
    Private MustInherit Class OscSqlScript : Inherits CsSqlScript
        Protected Sub New()

        End Sub

        ''' <summary>
        ''' Held as strings so they can be concatenated straight into the WHERE clauses below.
        ''' </summary>
        Private m_DomainNumber As String = 0.ToString() ' "0"
        Private m_CodeNumber As String = 2.ToString() ' "2"
        ''' <summary>
        ''' In-memory semaphore, used while the GUID1 column is missing or once a value has been
        ''' stored here.
        ''' </summary>
        Private m_PreGUID1Semaphore As Guid? = Nothing

        'SemaphoreID will return null unless the Database Column exists and it has a value for SemaphoreID
        Private Function DoesSemaphoreColumnExist() As Boolean
            ' Queries SysColumns for a GUID1 column on the Code table; it runs on every semaphore
            ' get and set.
            Return Exists("SELECT NULL FROM SysColumns WHERE ID = OBJECT_ID('Code') AND Name = 'GUID1'")
        End Function

        ''' <summary>
        ''' A null semaphore is written as the SQL literal NULL. The in-memory value takes over
        ''' whenever GUID1 is missing or a value is already held. For example, if G is set while
        ''' GUID1 is missing, later reads return G even after the column appears; setting Nothing
        ''' then clears memory, and the next set goes to the column.
        ''' </summary>
        Protected Overrides Sub SetDatabaseSemaphore(ByVal semaphoreID As Guid?)
            Dim semaphoreIDValue As String = "NULL"
            If semaphoreID.HasValue Then semaphoreIDValue = "'" + semaphoreID.Value.ToString + "'"
            If (Me.DoesSemaphoreColumnExist And Not m_PreGUID1Semaphore.HasValue) Then
                ' Retained for backward compatability ...
                Update("Code").Set("GUID1 = " + semaphoreIDValue).Where("DomainNumber = " + m_DomainNumber + " AND CodeNumber = " + m_CodeNumber)
            Else
                m_PreGUID1Semaphore = semaphoreID
            End If
        End Sub


        ''' <summary>
        ''' Mirrors SetDatabaseSemaphore, so a value set in memory is read back from memory and a
        ''' value written to GUID1 is read from GUID1.
        ''' </summary>
        Protected Overrides Function GetDatabaseSemaphore() As Guid?
            If (Me.DoesSemaphoreColumnExist And Not m_PreGUID1Semaphore.HasValue) Then
                ' Retained for backward compatability ...
                Return [Select](Of Guid?)("GUID1", "FROM [dbo].[Code] WHERE DomainNumber = " + m_DomainNumber + " AND CodeNumber = " + m_CodeNumber)
            Else
                Return m_PreGUID1Semaphore
            End If
        End Function


        ''' <summary>
        ''' Works as an upsert: the INSERT creates the version row only if it is absent, and the
        ''' UPDATE always sets the name, description, Field1 to this script's version, Field2 to
        ''' audit text and Date1 to the server's UTC time.
        ''' </summary>
        Protected Overrides Sub SetDatabaseVersion()
            Dim sql As New StringBuilder()

            sql.AppendLine()
            sql.AppendLine("IF NOT EXISTS(SELECT null FROM <Schema>.<CodeTable> WHERE <DomainNumberColumn> = 0 AND <CodeNumberColumn> = 2)")
            sql.AppendLine("INSERT INTO dbo.code (<DomainNumberColumn>, <CodeNumberColumn>, <NameColumn>, <DescriptionColumn>)")
            sql.AppendLine("              VALUES (<DomainNumberValue>,  <CodeNumberValue>,  <NameValue>,  <DescriptionValue>)")
            sql.AppendLine(";")
            sql.AppendLine("UPDATE <Schema>.<CodeTable>")
            sql.AppendLine("SET <NameColumn> = <NameValue>, Description = <DescriptionValue>, <DatabaseVersionColumn> = <DatabaseVersionValue>, <AuditInformationColumn> = <AuditInformationValue>, <Date1Column> = <Date1Value>")
            sql.AppendLine("WHERE <DomainNumberColumn> = 0 AND <CodeNumberColumn> = 2")

            Dim auditInfo As New StringBuilder
            ' The AuthenticationName part appears only when a name was recorded; without it the
            ' text starts with " WindowsUser: ".
            If AuthenticationName IsNot Nothing Then
                auditInfo.Append("AuthenticationName: ")
                auditInfo.Append(AuthenticationName)
            End If
            auditInfo.Append(" WindowsUser: ")
            auditInfo.Append(System.Environment.UserName)
            auditInfo.Append(" Machine: ")
            auditInfo.Append(System.Environment.MachineName)
            auditInfo.Append(" Domain: ")
            auditInfo.Append(System.Environment.UserDomainName)

            sql.Replace("<Schema>", "dbo")
            sql.Replace("<CodeTable>", "Code")
            sql.Replace("<DomainNumberColumn>", "DomainNumber")
            sql.Replace("<CodeNumberColumn>", "CodeNumber")
            sql.Replace("<NameColumn>", "Name")
            sql.Replace("<DescriptionColumn>", "Description")
            sql.Replace("<DatabaseVersionColumn>", "Field1")
            sql.Replace("<AuditInformationColumn>", "Field2")
            sql.Replace("<Date1Column>", "Date1")

            sql.Replace("<DomainNumberValue>", "0")
            sql.Replace("<CodeNumberValue>", "2")
            sql.Replace("<NameValue>", "'DatabaseVersion'")
            sql.Replace("<DescriptionValue>", "'Used by update scripts. DO NOT CHANGE. Field 1 contains the current Database Version. Field 2 contains Audit Information for the last Database Version Update. Date 1 is the Time that the Database Version was updated last in UTC Time.'")
            sql.Replace("<DatabaseVersionValue>", Me.SqlScriptVersion.ToString)
            ' Single quotes are doubled for the T-SQL literal, so a'b is stored from 'a''b'.
            sql.Replace("<AuditInformationValue>", ("'" + auditInfo.ToString.Replace("'", "''") + "'"))
            sql.Replace("<Date1Value>", "GETUTCDATE()")

            Dim customOperation As New CsSqlScript.SQLCustomOperation
            customOperation.ExecuteCommand(sql.ToString)
        End Sub


        ''' <summary>
        ''' Reads the version through the script's own Select; it uses the same Field1
        ''' text-to-integer conversion as ActualDatabaseSchemaVersion.
        ''' </summary>
        Protected Overrides Function GetDatabaseVersion() As Integer

            Return Convert.ToInt32([Select](Of String)("Field1", "FROM [dbo].[Code] WHERE DomainNumber = " + m_DomainNumber + " AND CodeNumber = " + m_CodeNumber))

        End Function


        ''' <summary>
        ''' Deletes every ControlState row for the form, because the control name filter is skipped
        ''' when it is Nothing.
        ''' </summary>
        Protected Sub DeleteControlStates(ByVal formName As String)
            DeleteControlStates(formName, Nothing)
        End Sub

        ''' <summary>
        ''' A null form name becomes an empty string. A non-empty control name is matched anywhere
        ''' inside ControlName with LIKE '%...%', and quotes in both names are doubled.
        ''' </summary>
        Protected Sub DeleteControlStates(ByVal formName As String, ByVal controlName As String)
            Dim sb As New StringBuilder()
            sb.Append("FormName = '").Append(If(formName, String.Empty).Replace("'", "''")).Append("'")
            If Not String.IsNullOrEmpty(controlName) Then
                sb.Append(" AND ControlName LIKE '%").Append(controlName.Replace("'", "''")).Append("%'")
            End If
            DeleteFrom("ControlState").Where(sb.ToString)
        End Sub


    End Class ' OscSqlScript

    Partial Private NotInheritable Class OscSqlScript60 : Inherits OscSqlScript
        Private Const SCHEMA As String = "dbo"

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The version this script writes to Field1 and by which it is placed in the upgrade order.
        ''' </summary>
        Public Overrides ReadOnly Property SqlScriptVersion() As Integer
            Get
                Return 60
            End Get
        End Property

        ''' <summary>
        ''' Steps run in the listed order, with ResetControlStates last after all schema changes.
        ''' </summary>
        Protected Overrides Sub ExecuteSQLScriptStub()
            ModifyRegionsToBeHierarcical_OSC_4595()
            AddMeetingRequestIdentifiers_OSC_4644()
            AddSyncReminderFunctionalityToSyncReminderCode_OSC_4576()
            AddSupportForClientSynchronisation_OSC_4496()
            MakeJobRegionsMandatory_OSC_4596()
            ApplyBackChargedForeignKeyConstraint_OSC_4627()
            LinkServiceProviderstoRegions_OSC_1933()
            ServiceProviderOfflineSync_OSC_4599()

            ResetControlStates()
        End Sub

        ''' <summary>
        ''' Adds two nullable int columns to SyncEvent with default 0, copies the SyncGroup file
        ''' flags into new entity-type rows, then drops those flags.
        ''' </summary>
        Private Sub ServiceProviderOfflineSync_OSC_4599()
            Dim table As New CsSqlScript.SqlTable
            table.TableName = "SyncEvent"

            table.DefineColumn("ServiceProviderFileSync", SqlDbType.Int, CsSqlScript.NullableEnum.NullableColumn).DefaultConstraintValue = "0"
            table.DefineColumn("ServiceProviderDataSync", SqlDbType.Int, CsSqlScript.NullableEnum.NullableColumn).DefaultConstraintValue = "0"
            table.AddColumns()
            m_PossibleChanges += 1

            ' Runs only while the source flag exists, and the drop at the end removes it, so
            ' running this step again skips the copy.
            If ColumnExists("OnlySyncDocumentsForActiveServiceProviders", "SyncGroup") Then
                OnPrint("Updating values for Service Provider Synchronisation.")
                Dim cmd As New CsSqlScript.SQLCustomOperation
                Dim sb As New StringBuilder(128)
                ' Inserts one ServiceProvider row for each SyncGroup that has a Job entity-type
                ' row. By the CASE order, a Job FileSyncFilter of 0 gives 0 whatever the flags
                ' are; otherwise the relevant-providers flag '1' gives 1, then the active flag '1'
                ' gives 2, and anything else gives 3.
                sb.AppendLine("INSERT INTO SyncGroupEntityType (ParentSyncGroupID, EntityType, DataSyncFilter, FileSyncFilter)")
                sb.AppendLine("SELECT sg.SyncGroupID, <ServiceProvider>, <AllData>, CASE ")
                sb.AppendLine("                                                      WHEN sget.FileSyncFilter = <NoneFiles> THEN <NoneFiles>")
                sb.AppendLine("                                                      WHEN sg.[OnlySyncDocumentsForRelevantServiceProvidersWhenSyncingMyFiles] = '1' THEN <MyFiles>")
                sb.AppendLine("                                                      WHEN sg.[OnlySyncDocumentsForActiveServiceProviders] = '1' THEN <ActiveFiles>")
                sb.AppendLine("                                                      ELSE <AllFiles>")
                sb.AppendLine("                                                  END")
                sb.AppendLine("FROM SyncGroup sg")
                sb.AppendLine("     INNER JOIN SyncGroupEntityType sget ON sg.SyncGroupID = sget.[ParentSyncGroupID] AND EntityType = <Job>")
                ' Sets every SyncEvent row: data sync becomes 2, and file sync becomes 0 where
                ' JobFileSync is 0, otherwise 3.
                sb.AppendLine("UPDATE SyncEvent")
                sb.AppendLine("SET ServiceProviderDataSync = <AllData>,")
                sb.AppendLine("    ServiceProviderFileSync = CASE")
                sb.AppendLine("                                 WHEN JobFileSync = <NoneFiles> THEN <NoneFiles>")
                sb.AppendLine("                                 ELSE <AllFiles>")
                sb.AppendLine("                               END")
                sb.AppendLine("FROM SyncEvent")
                ' Each token is distinct, so the order of these replacements does not matter even
                ' though several tokens share the same value.
                sb.Replace("<ServiceProvider>", 3.ToString)
                sb.Replace("<AllData>", 2.ToString)
                sb.Replace("<MyFiles>", 1.ToString)
                sb.Replace("<ActiveFiles>", 2.ToString)
                sb.Replace("<AllFiles>", 3.ToString)
                sb.Replace("<Job>", 0.ToString)
                sb.Replace("<NoneFiles>", 0.ToString)
                cmd.ExecuteCommand(sb.ToString)
            Else
                OnPrint("SKIPPING: Updating values for Service Provider Synchronisation REASON: Source Columns Missing")
            End If

            ' Reuses the table object for SyncGroup; the drop runs whether or not the copy above
            ' ran.
            table.TableName = "SyncGroup"
            table.DefineColumn("OnlySyncDocumentsForRelevantServiceProvidersWhenSyncingMyFiles")
            table.DefineColumn("OnlySyncDocumentsForActiveServiceProviders")
            table.DropColumns()
        End Sub


        Private Sub ResetControlStates()
        End Sub


    End Class ' OscSqlScript60


End Class ' OscDatabaseSchemaManagement
