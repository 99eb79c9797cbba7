' Holds the single shared connectivity object for the on-site entities and a SQL load builder
' bound to it. The connectivity object owns an online and an offline database connection and
' tracks whether the application is online. GetConnection, GetSqlConnection and
' GetFilesWorkingDirectory use that state to choose the connection and the file location.
' InitialiseFromXml fills the connections, timeouts and paths from a settings file and records
' every problem in an error list, which callers check with DoErrorsExist and GetErrors instead of
' catching exceptions.
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports FenvoRix.Foundation

Partial Public MustInherit Class OnSiteBusinessEntityBase
    Inherits BusinessEntityBase

    ''' <summary>
    ''' This is a Shared field, so every entity, the options cache and the load builders below all
    ''' see the same connectivity state and the same online or offline choice.
    ''' </summary>
    Public Shared Connectivity As New OnSiteConnectivityClass

    Public Class OnSiteConnectivityClass

        Public Const DEFAULT_APPLICATION_NAME As String = "OnSite Companion Application"
        Private Const ONLINE_CONNECTION_ALIAS As String = "Online OnSite Connection"
        Private Const OFFLINE_CONNECTION_ALIAS As String = "Offline OnSite Connection"

        Public Event IsOnlineChanged As EventHandler
        ''' <summary>
        ''' The application starts in online mode until SetIsOnline changes it.
        ''' </summary>
        Private m_IsOnline As Boolean = True
        ''' <summary>
        ''' Both connections exist from construction but cannot be used until Initialise is called
        ''' on them. The offline connection is optional and counts as specified only once it has
        ''' been initialised.
        ''' </summary>
        Private m_OnLineConnectivitySqlConnection As New ConnectivitySqlConnection(ONLINE_CONNECTION_ALIAS, DEFAULT_APPLICATION_NAME)
        Public ReadOnly Property OnlineConnection As ConnectivitySqlConnection
            <DebuggerStepThrough()>
            Get
                Return m_OnLineConnectivitySqlConnection
            End Get
        End Property
        Private m_OfflineConnectivitySqlConnection As New ConnectivitySqlConnection(OFFLINE_CONNECTION_ALIAS, DEFAULT_APPLICATION_NAME)
        Public ReadOnly Property OfflineConnection As ConnectivitySqlConnection
            <DebuggerStepThrough()>
            Get
                Return m_OfflineConnectivitySqlConnection
            End Get
        End Property
        ''' <summary>
        ''' This value is in seconds and is copied onto every command created by
        ''' OnSiteSqlLoadBuilder.GetCommand, so a change affects only commands created afterwards.
        ''' </summary>
        Public Property QueryTimeout As Integer = 30

        ''' <summary>
        ''' The location on the same computer network as the Database Server where Oscfiles (Photos, etc...) can be stored. 
        ''' This file storage location should be directly accessible by sharing the drive which contains the OscFiles folder.
        ''' Sharing the drive is the prefered method rather than sharing the OscFiles folder directly. Directories may appear off the end of the shared root drive and are capable of working correctly.
        ''' OSCFiles is not stored under the instance root because it would not make sense to backup the same thing more than once, everytime the instance is backed up.
        ''' </summary>
        Public Property OnlineFilesWorkingDirectory As String

        ''' <summary>
        ''' Reads the shared Connectivity instance rather than Me. For example,
        ''' "\\FS01\Share\OscFiles" matches "\\FS01\", and trimming the backslashes leaves "FS01". A
        ''' drive path such as "D:\OscFiles" gives "D:", and a path with no backslash gives an empty
        ''' string.
        ''' </summary>
        Public ReadOnly Property OnlineFilesWorkingServerName As String
            Get
                Return Regex.Match(Connectivity.OnlineFilesWorkingDirectory, "^(\\\\)?[^\\]+\\").Value.Trim("\"c)
            End Get
        End Property

        Public ReadOnly Property OnlineDatabaseServerName As String
            Get
                ' Takes the text up to any instance suffix, so "SQL01\ONSITE" gives "SQL01". A
                ' server given without an instance name is returned as it is.
                Return Regex.Match(Connectivity.OnlineConnection.Server, "^(\\\\)?[^\\]+").Value.Trim("\"c)
            End Get
        End Property

        ''' <summary>
        ''' Holds the folder name or path that the getter combines under the local application data
        ''' folder.
        ''' </summary>
        Private m_OfflineFilesWorkingDirectory_Partial As String = "OscFiles"

        ''' <summary>
        ''' The location on the computer running the application, where OSCFiles (Photos, etc...) can be stored. 
        ''' Foundation DataHelper.GetStoragePath returns Full OSC Files path
        ''' OS Directoires uses OfflineFilesWorkingDirectory to get OSC FIles Path
        ''' Also used by Offline Detail Form when backing up and restoring
        ''' Defaults to Application Data/FenvoRix/OSCFiles
        ''' </summary>
        Public Property OfflineFilesWorkingDirectory As String
            Get
                ' Builds LocalApplicationData\<company>\<partial>. Path.Combine discards the
                ' earlier parts when the last part is rooted, so setting "C:\Data\Osc" yields that
                ' path unchanged, while setting "Files" yields a path ending in \<company>\Files.
                If String.IsNullOrWhiteSpace(m_OfflineFilesWorkingDirectory_Full) Then
                    Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), My.Application.Info.CompanyName, m_OfflineFilesWorkingDirectory_Partial)
                Else
                    Return m_OfflineFilesWorkingDirectory_Full
                End If
            End Get
            Set(ByVal value As String)
                ' Blank values are ignored, so the previous folder name is kept. Values are
                ' trimmed before they are stored.
                If String.IsNullOrWhiteSpace(value) = False Then
                    m_OfflineFilesWorkingDirectory_Partial = value.Trim()
                    m_OfflineFilesWorkingDirectory_Full = Nothing
                End If
            End Set
        End Property
        Private m_OfflineFilesWorkingDirectory_Full As String

        ''' <summary>
        ''' The SQL connection comes from whichever connection GetConnection picks for the current
        ''' mode.
        ''' </summary>
        Public Function GetSqlConnection() As SqlConnection
            Return GetConnection.GetSqlConnection()
        End Function

        ''' <summary>
        ''' In online mode the online connection is always returned. In offline mode an
        ''' InvalidOperationException is thrown unless an offline connection has been initialised.
        ''' </summary>
        Public Function GetConnection() As ConnectivitySqlConnection
            If IsOnline() Then
                Return OnlineConnection
            Else
                If IsOfflineConnectionSpecified() Then
                    Return OfflineConnection
                Else
                    Throw New InvalidOperationException("Call to Offline database when Offline connection is not specified.")
                End If
            End If
        End Function

        Public Function IsOfflineConnectionSpecified() As Boolean
            Return OfflineConnection.IsInitialised
        End Function

        Public Function IsOnline() As Boolean
            Return m_IsOnline
        End Function

        Public Function IsOffline() As Boolean
            Return Not m_IsOnline
        End Function

        Public Sub SetIsOnline(ByVal newIsOnline As Boolean)
            ' The event is raised only on an actual change, so setting the current mode again
            ' notifies no one.
            If newIsOnline <> m_IsOnline Then
                m_IsOnline = newIsOnline
                'Fire Event
                RaiseEvent IsOnlineChanged(Me, EventArgs.Empty)
            End If
        End Sub

        ''' <summary>
        ''' Determines whether to use the Online FileWorking Directory or the Offline FileWorking Directory and returns the appropriate one.
        ''' If actually online, uses the Online FileWorking Directory.
        ''' If actually offline, uses the Offline FileWorking Directory.
        ''' </summary>
        Public Function GetFilesWorkingDirectory() As String

            ' In online mode the online directory is returned as it is, which is Nothing unless it
            ' was set, for example from the XML file.
            If IsOnline() = False Then
                Return OfflineFilesWorkingDirectory
            End If

            Return OnlineFilesWorkingDirectory

        End Function

        Public Property FileSystemTimeout As Integer = 5

        ''' <summary>
        ''' This is the directory under the FileWorkingDirectory where the inspection.ims file exists
        ''' </summary>
        Public Property InspectionsManagementLocation As String

        ''' <summary>
        ''' Every setting is read as a string, so a malformed value does not fail deserialisation.
        ''' Each field is validated separately in InitialiseFromXml.
        ''' </summary>
        <System.Serializable()> Public Class OscConnectionXML
            Public OnlineConnectionString As String
            Public OfflineConnectionString As String
            Public InspectionsManagementLocation As String
            Public ConnectionTimeout As String
            Public QueryTimeout As String
            Public OnSiteReportDirectoryPath As String
            Public OnlineFileLocation As String
            Public OfflineFileLocation As String
            Public FileSystemTimeout As String
            Public DisplayBackgroundImage As String
            Public InstanceLocation As String
        End Class

        ''' <summary>
        ''' Errors are keyed by item name. Dictionary.Add throws if the same item is recorded twice,
        ''' for example when InitialiseFromXml runs a second time and finds the same problem.
        ''' </summary>
        Private m_Errors As New Dictionary(Of String, String)

        ''' <summary>
        ''' A file that cannot be read records a single error and leaves every setting untouched.
        ''' Otherwise, each blank value keeps its current default, and each invalid value records an
        ''' error and is skipped, without stopping the remaining settings.
        ''' </summary>
        Public Sub InitialiseFromXml(ByVal xmlPath As String)

            Dim connectionXml As OscConnectionXML
            Try
                connectionXml = XmlIo.DeserialiseObjectFromXml(Of OscConnectionXML)(xmlPath)
            Catch ex As Exception
                AddError("OscConnectionXML", ex.Message)
                Exit Sub
            End Try

            ' The connection timeout is parsed first because both connection Initialise calls
            ' below take it. It stays Nothing when blank or invalid.
            Dim iConnectionTimeout As Integer?
            If String.IsNullOrWhiteSpace(connectionXml.ConnectionTimeout) = False Then
                ' IsNumeric accepts decimals, and CInt rounds them to even. For example, "30.5"
                ' gives 30 and "31.5" gives 32.
                If IsNumeric(connectionXml.ConnectionTimeout) Then
                    iConnectionTimeout = CInt(connectionXml.ConnectionTimeout)
                Else
                    AddError("ConnectionTimeout", "Not Numeric")
                End If
            End If

            With OnlineConnection
                ' The online connection string is required. The offline string is optional, but
                ' when present it is validated immediately and any failure message is recorded.
                If String.IsNullOrWhiteSpace(connectionXml.OnlineConnectionString) Then
                    AddError(.DatabaseAlias, "Not Specified")
                Else
                    .Initialise(connectionXml.OnlineConnectionString, iConnectionTimeout)
                End If
            End With
            With OfflineConnection
                If Not String.IsNullOrWhiteSpace(connectionXml.OfflineConnectionString) Then
                    .Initialise(connectionXml.OfflineConnectionString, iConnectionTimeout)
                    .Validate()
                    If Not .IsValid Then
                        AddError(.DatabaseAlias, .Exception.Message)
                    End If
                End If
            End With

            If String.IsNullOrWhiteSpace(connectionXml.QueryTimeout) = False Then
                If IsNumeric(connectionXml.QueryTimeout) Then
                    QueryTimeout = CInt(connectionXml.QueryTimeout)
                Else
                    AddError("QueryTimeout", "Not Numeric")
                End If
            End If

            ' OnlineFileLocation takes precedence, and OnSiteReportDirectoryPath is used only when
            ' OnlineFileLocation is blank.
            If String.IsNullOrWhiteSpace(connectionXml.OnlineFileLocation) = False Then
                OnlineFilesWorkingDirectory = connectionXml.OnlineFileLocation
            ElseIf String.IsNullOrWhiteSpace(connectionXml.OnSiteReportDirectoryPath) = False Then
                OnlineFilesWorkingDirectory = connectionXml.OnSiteReportDirectoryPath
            End If

            If String.IsNullOrWhiteSpace(connectionXml.OfflineFileLocation) = False Then
                ' This check depends on the online directory already being set above. The
                ' comparison ignores case, so "\\FS01\OscFiles" and "\\fs01\oscfiles" are rejected
                ' as the same location.
                If OnlineFilesWorkingDirectory IsNot Nothing AndAlso connectionXml.OfflineFileLocation.ToUpper() = OnlineFilesWorkingDirectory.ToUpper() Then
                    AddError("OfflineFileLocation", "Is the same as the OnlineFileLocation")
                Else
                    OfflineFilesWorkingDirectory = connectionXml.OfflineFileLocation
                End If
            End If

            If String.IsNullOrWhiteSpace(connectionXml.FileSystemTimeout) = False Then
                If IsNumeric(connectionXml.FileSystemTimeout) Then
                    FileSystemTimeout = CInt(connectionXml.FileSystemTimeout)
                Else
                    AddError("FileSystemTimeout", "Not Numeric")
                End If
            End If

            If String.IsNullOrWhiteSpace(connectionXml.InspectionsManagementLocation) = False Then
                InspectionsManagementLocation = connectionXml.InspectionsManagementLocation
            End If

            If String.IsNullOrWhiteSpace(connectionXml.DisplayBackgroundImage) = False Then
                ' Accepts "1" or "0" first, then anything Boolean.TryParse takes, such as "true"
                ' or "FALSE" in any case.
                If connectionXml.DisplayBackgroundImage = "1" Then
                    DisplayBackgroundImage = True
                ElseIf connectionXml.DisplayBackgroundImage = "0" Then
                    DisplayBackgroundImage = False
                Else
                    Dim boolValue As Boolean
                    If Boolean.TryParse(connectionXml.DisplayBackgroundImage, boolValue) Then
                        DisplayBackgroundImage = boolValue
                    Else
                        AddError("DisplayBackgroundImage", "Not Boolean")
                    End If
                End If
            End If

            If String.IsNullOrWhiteSpace(connectionXml.InstanceLocation) = False Then
                InstanceLocation = connectionXml.InstanceLocation
            End If

        End Sub

        Public Property DisplayBackgroundImage As Boolean = True

        Public Property InstanceLocation As String

        ''' <summary>
        ''' Adds the problem to the shared error list and never throws for a new item, which lets
        ''' InitialiseFromXml keep going after a bad value.
        ''' </summary>
        Public Sub AddError(ByVal errorItem As String, ByVal errorMessage As String)
            m_Errors.Add(errorItem, errorMessage)
        End Sub

        Public Function DoErrorsExist() As Boolean
            Return m_Errors.Any
        End Function

        ''' <summary>
        ''' Produces one line per error in the form "Item - message". The result is empty when no
        ''' errors were recorded.
        ''' </summary>
        Public Function GetErrors() As String
            Dim sb As New Text.StringBuilder(64)
            For Each kvp As KeyValuePair(Of String, String) In m_Errors
                sb.Append(kvp.Key)
                sb.Append(" - ")
                sb.AppendLine(kvp.Value)
            Next kvp
            Return sb.ToString
        End Function

        ''' <summary>
        ''' Clears the cached users and sync groups and then the base entity data, so the next reads
        ''' go back to the database.
        ''' </summary>
        Public Sub InvalidatePersistedData()
            User.InvalidateUsers()
            SyncGroup.InvalidateSyncGroups()
            BusinessEntityBase.InvalidatePersistedData()
        End Sub

    End Class

    ''' <summary>
    ''' A load builder for on-site entities that reads through the shared Connectivity connection
    ''' and applies the configured query timeout.
    ''' </summary>
    Protected Class OnSiteSqlLoadBuilder(Of TBusinessEntity As BusinessEntityBase)
        Inherits BusinessEntityBase.SqlLoadBuilder(Of TBusinessEntity)

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Runs the parameterless constructor first, then records the factory used to create each
        ''' loaded entity.
        ''' </summary>
        Public Sub New(ByVal businessEntityConstructorFunction As Func(Of TBusinessEntity))
            Me.New()
            Me.BusinessEntityConstructorFunction = businessEntityConstructorFunction
        End Sub

        Protected Overrides ReadOnly Property SqlConnection As SqlConnection
            Get
                ' The property is an instance member, so this Static local is held per builder
                ' instance. The first read takes a connection from Connectivity for the mode in
                ' force at that moment, and every later read on the same builder returns that same
                ' object.
                Static s_OscSqlConnection As SqlConnection = Connectivity.GetSqlConnection
                Return s_OscSqlConnection
            End Get
        End Property

        ''' <summary>
        ''' The command is built by the base class and is then given the QueryTimeout current at
        ''' creation time.
        ''' </summary>
        Protected Overrides Function GetCommand() As SqlCommand
            Dim sqlCmd As SqlCommand = MyBase.GetCommand()
            'Set timeout
            sqlCmd.CommandTimeout = Connectivity.QueryTimeout
            Return sqlCmd
        End Function

    End Class


End Class
