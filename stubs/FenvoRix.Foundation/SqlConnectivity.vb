' Stand-in for FenvoRix.Foundation (the maker's framework, which can't be had): ConnectivitySqlConnection, one named SQL Server connection setting.
Imports System.Data.SqlClient

Namespace FenvoRix.Foundation

    ''' <summary>
    ''' A named connection setting: the connection string (with the application name and timeout
    ''' put in), whether it was given, and new SqlConnections made from it.
    ''' </summary>
    Public Class ConnectivitySqlConnection

        Public Sub New(databaseAlias As String, applicationName As String)
            Me.DatabaseAlias = databaseAlias
            Me.ApplicationName = applicationName
        End Sub

        Public ReadOnly Property DatabaseAlias As String
        Public ReadOnly Property ApplicationName As String
        Public Property Schema As String = "dbo"
        Public ReadOnly Property ConnectionString As String
        Public ReadOnly Property IsInitialised As Boolean
        Public ReadOnly Property IsValid As Boolean
        ''' <summary>Why the last Validate failed.</summary>
        Public ReadOnly Property Exception As Exception

        ''' <summary>Takes the connection string; the application name and the timeout (when given) are set in it.</summary>
        Public Sub Initialise(connectionString As String, Optional connectionTimeout As Integer? = Nothing)
            Dim builder As New SqlConnectionStringBuilder(connectionString)
            If Not String.IsNullOrEmpty(ApplicationName) Then builder.ApplicationName = ApplicationName
            If connectionTimeout.HasValue Then builder.ConnectTimeout = connectionTimeout.Value
            _ConnectionString = builder.ConnectionString
            _IsInitialised = True
            _IsValid = False
            _Exception = Nothing
        End Sub

        ''' <summary>Opens and closes a connection to check the setting; IsValid and Exception tell the outcome.</summary>
        Public Sub Validate()
            Try
                Using sqlConn = GetSqlConnection()
                    sqlConn.Open()
                End Using
                _IsValid = True
                _Exception = Nothing
            Catch ex As Exception
                _IsValid = False
                _Exception = ex
            End Try
        End Sub

        Public ReadOnly Property Server As String
            Get
                Return If(IsInitialised, New SqlConnectionStringBuilder(ConnectionString).DataSource, Nothing)
            End Get
        End Property

        Public ReadOnly Property Database As String
            Get
                Return If(IsInitialised, New SqlConnectionStringBuilder(ConnectionString).InitialCatalog, Nothing)
            End Get
        End Property

        ''' <summary>A new, closed connection.</summary>
        Public Function GetSqlConnection() As SqlConnection
            If Not IsInitialised Then Throw New InvalidOperationException("The connection """ & DatabaseAlias & """ is not initialised.")
            Return New SqlConnection(ConnectionString)
        End Function

        Public Overrides Function ToString() As String
            Return DatabaseAlias
        End Function
    End Class

End Namespace
