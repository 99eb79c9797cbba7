' Represents a stored account whose password is held in memory as plain text and written to the
' [HiaAccount] table as AES cipher text in Base64. Loading runs through a shared load builder that
' decrypts each row's password and flags the entity, rather than failing, when decryption throws a
' CryptographicException. Saving goes through the save builder, which encrypts the current
' password. Setting Password stamps who changed it and when, and the two audit properties can only
' be assigned while loading or between BeginReverting and EndReverting. Deleting an account first
' clears it from every user that references it and saves those users.
Imports System.Data.SqlClient
Imports System.Text
Imports System.Security.Cryptography
Imports System.IO
Imports FenvoRix.Foundation

Public Class HiaAccount
  Inherits OnSiteBusinessEntityBaseWithSavePattern

  Public Const HIA_ACCOUNT_DATABASE_TABLE As String = "[HiaAccount]"

#Region "Private Variables and Fields"

  ''' <summary>
  ''' Encryption key. Brought in directly from HIA Dashboard for consistency.
  ''' DO NOT CHANGE.
  ''' </summary>
  Private Const ENCRYPTION_KEY As String = "<ENCRYPTION-KEY>"

  ''' <summary>
  ''' Set by BeginReverting and cleared by EndReverting. While it is True, the PasswordLastChanged
  ''' setters accept values outside loading.
  ''' </summary>
  Private m_IsReverting As Boolean

  ''' <summary>
  ''' Nothing until AccountID is first read. After that it holds either the loaded key's value or a
  ''' newly generated Guid, so a new entity keeps the same ID on every later read.
  ''' </summary>
  Private m_AccountID As Guid?
  Private m_Username As String
  Private m_Password As String
  ''' <summary>
  ''' Set when a stored password could not be decrypted during load. Validate then reports an error
  ''' on Password until a different password is assigned, because the Password setter clears this
  ''' flag.
  ''' </summary>
  Private m_PasswordDecryptionFailed As Boolean
  Private m_Description As String
  Private m_PasswordLastChangedBy As String
  Private m_PasswordLastChangedOn As Date?

#End Region

#Region "Public Variables and Fields"

  ''' <summary>
  ''' These descriptors are built from property lambdas. The load builder, the save builder and the
  ''' validation helpers use them to identify each column and its limits.
  ''' </summary>
  Public Shared ReadOnly AccountIDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of HiaAccount, Guid)(Function(h) h.AccountID)
  Public Shared ReadOnly UsernameDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of HiaAccount, String)(Function(h) h.Username)
  Public Shared ReadOnly PasswordDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of HiaAccount, String)(Function(h) h.Password)
  Public Shared ReadOnly DescriptionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of HiaAccount, String)(Function(h) h.Description)
  Public Shared ReadOnly PasswordLastChangedByDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of HiaAccount, String)(Function(h) h.PasswordLastChangedBy)
  Public Shared ReadOnly PasswordLastChangedOnDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of HiaAccount, Date)(Function(h) h.PasswordLastChangedOn)

  ''' <summary>
  ''' Used only within the save builder. We actually need to save a Hash (ie. Encrypted) value.
  ''' </summary>
  Private Shared PasswordColumnDescriptor As New BusinessEntityPropertyDescriptor("Password", SqlDbType.VarChar) With {.MaxLength = 250, .IsNullable = False}

#End Region

#Region "Constructors"

#End Region

#Region "Data Key"

  ''' <summary>
  ''' Define the Data Key for this class
  ''' </summary>
  Protected Overrides Function GetNewDataKey() As DataKey
    ' The key has one Guid element taken from AccountID, which generates and caches a Guid for an
    ' entity that has none yet.
    Dim dataKey As New DataKey(Of Guid)
    dataKey.Element1 = dataKey.GetNewElement(AccountIDDescriptor, AccountID)
    Return dataKey
  End Function

#End Region

#Region "Properties"

  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
  Public ReadOnly Property AccountID As Guid
    Get
      If Not m_AccountID.HasValue Then
        ' A loaded entity takes its ID from the data key. Otherwise a fresh Guid is generated once
        ' and reused from then on.
        m_AccountID = If(IsDataKeyInitialised, GetDataKey(Of Guid)().Element1.Value, Guid.NewGuid)
      End If
      Return m_AccountID.Value
    End Get
  End Property

  <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=250, IsNullable:=False)>
  Public Property Username As String
    Get
      Return m_Username
    End Get
    Set(value As String)
      ' Non-empty values are trimmed before the comparison. For example, assigning " bob " when
      ' the name is already "bob" raises no change events.
      If Not String.IsNullOrEmpty(value) Then value = value.Trim
      If Not String.Equals(value, m_Username) Then
        OnPropertyChanging()
        m_Username = value
        ' Validation runs after the field is set, so any error reflects the new value. Uniqueness
        ' is checked only in Validate.
        ValidateStringProperty(UsernameDescriptor, Username)
        OnPropertyChanged(UsernameDescriptor)
      End If
    End Set
  End Property

  <BusinessEntityPropertyDescriptor(SqlDbType.VarChar, MaxLength:=50)>
  Public Property Password As String
    Get
      Return m_Password
    End Get
    Set(value As String)
      If Not String.IsNullOrEmpty(value) Then value = value.Trim
      If Not String.Equals(value, m_Password) Then
        OnPropertyChanging()
        m_Password = value
        ' A new password clears the decryption-failed flag, so Validate goes back to the normal
        ' string check for Password.
        m_PasswordDecryptionFailed = False
        ValidateStringProperty(PasswordDescriptor, Password)
        ' Records the current user's full name, cut to the 50-character limit of
        ' PasswordLastChangedBy, so a 60-character name keeps its first 50. The local time is also
        ' recorded, and each of the three changed values gets its own change notification below.
        m_PasswordLastChangedBy = Left(User.CurrentlyLoggedInUser.FullName, PasswordLastChangedByDescriptor.MaxLength)
        m_PasswordLastChangedOn = Date.Now
        OnPropertyChanged(PasswordDescriptor)
        OnPropertyChanged(PasswordLastChangedByDescriptor)
        OnPropertyChanged(PasswordLastChangedOnDescriptor)
      End If
    End Set
  End Property

  <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=250, IsNullable:=True)>
  Public Property Description As String
    Get
      Return m_Description
    End Get
    Set(value As String)
      If Not String.IsNullOrEmpty(value) Then value = value.Trim
      If Not String.Equals(value, m_Description) Then
        OnPropertyChanging()
        m_Description = value
        ValidateStringProperty(DescriptionDescriptor, Description)
        OnPropertyChanged(DescriptionDescriptor)
      End If
    End Set
  End Property

  <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=50, IsNullable:=False)>
  Public Property PasswordLastChangedBy As String
    Get
      Return m_PasswordLastChangedBy
    End Get
    Set(value As String)
      ' Outside loading and reverting this setter always throws. In normal use the value changes
      ' only as a side effect of the Password setter.
      If Not IsLoading = True AndAlso Not m_IsReverting Then Throw New Exception("Can only set Password Last Changed By while Loading or Reverting.")
      If Not String.Equals(value, m_PasswordLastChangedBy) Then
        OnPropertyChanging()
        m_PasswordLastChangedBy = value
        OnPropertyChanged(PasswordLastChangedByDescriptor)
      End If
    End Set
  End Property

  ''' <summary>
  ''' Stored in the PasswordLastChangedOnUTC column. Load and save register it through the builders'
  ''' UTC date column methods.
  ''' </summary>
  <BusinessEntityPropertyDescriptor(SqlDbType.DateTime, DatabaseColumnName:="PasswordLastChangedOnUTC", IsNullable:=False)>
  Public Property PasswordLastChangedOn As Date
    Get
      Return m_PasswordLastChangedOn.Value
    End Get
    Set(value As Date)
      If Not IsLoading = True AndAlso Not m_IsReverting Then Throw New Exception("Can only set Password Last Changed On while Loading or Reverting.")
      ' Nullable.Equals compares the new Date with the nullable field, so the first assignment
      ' onto an empty field always counts as a change.
      If Not Nullable.Equals(value, m_PasswordLastChangedOn) Then
        OnPropertyChanging()
        m_PasswordLastChangedOn = value
        OnPropertyChanged(PasswordLastChangedOnDescriptor)
      End If
    End Set
  End Property

#End Region

#Region "Methods"

  ''' <summary>
  ''' Loads every account and returns the one with the given ID, or Nothing when none matches.
  ''' SingleOrDefault throws if more than one matches. When no connection is passed, the method
  ''' opens and disposes its own and does not use sqlTrans.
  ''' </summary>
  Public Shared Function GetHiaAccount(identifier As Guid, Optional sqlConn As SqlConnection = Nothing, Optional sqlTrans As SqlTransaction = Nothing) As HiaAccount
    Dim hiaAccounts As List(Of HiaAccount) = Nothing
    Dim account As HiaAccount = Nothing

    If sqlConn Is Nothing Then
      Using newConn As SqlConnection = Connectivity.GetSqlConnection()
        newConn.Open()
        hiaAccounts = Load(newConn, Nothing)
      End Using
    Else
      hiaAccounts = Load(sqlConn, sqlTrans)
    End If

    If Not hiaAccounts.IsNullOrEmpty() Then
      account = hiaAccounts.SingleOrDefault(Function(h) Object.Equals(h.AccountID, identifier))
    End If

    Return account
  End Function

  ''' <summary>
  ''' Pair this with EndReverting. Between the two calls, PasswordLastChangedBy and
  ''' PasswordLastChangedOn can be assigned directly.
  ''' </summary>
  Public Sub BeginReverting()
    m_IsReverting = True
  End Sub

  Public Sub EndReverting()
    m_IsReverting = False
  End Sub

#End Region

#Region "Database"

  Protected Overrides ReadOnly Property DatabaseTableName As String
    Get
      Return HIA_ACCOUNT_DATABASE_TABLE
    End Get
  End Property

  Private Shared Function GetLoadBuilder() As SqlLoadBuilderWithContext(Of HiaAccount)
    Dim loadBuilder As SqlLoadBuilderWithContext(Of HiaAccount) = GetLoadBuilder3G(Of HiaAccount)()
    loadBuilder.DatabaseTable = HIA_ACCOUNT_DATABASE_TABLE

    ' The factory creates a blank entity for each row and fills its data key from the AccountID
    ' column.
    Dim entityFactory As LoadBuilderEntityFactory(Of DataKey(Of Guid), HiaAccount) = loadBuilder.GetAndSetEntityFactory(Of Guid)(Function() New HiaAccount, False)
    entityFactory.AddDataKeyElement(Of Guid)(AccountIDDescriptor, Sub(dataKey As DataKey(Of Guid), valueFromDatabase As DataKeyElement(Of Guid)) dataKey.Element1 = valueFromDatabase)

    ' Column setters write the private fields directly. This bypasses the property setters, so
    ' loading raises no change events and does not trigger the audit stamping done by Password.
    loadBuilder.AddColumn(UsernameDescriptor, Sub(e As HiaAccount, valueFromDatabase As String) e.m_Username = valueFromDatabase)
    loadBuilder.AddColumn(DescriptionDescriptor, Sub(e As HiaAccount, valueFromDatabase As String) e.m_Description = valueFromDatabase)
    loadBuilder.AddColumn(PasswordLastChangedByDescriptor, Sub(e As HiaAccount, valueFromDatabase As String) e.m_PasswordLastChangedBy = valueFromDatabase)
    loadBuilder.AddUtcDateColumn(PasswordLastChangedOnDescriptor, Sub(e As HiaAccount, valueFromDatabase As Date?) e.m_PasswordLastChangedOn = valueFromDatabase)
    ' The password column holds cipher text. Only CryptographicException is caught: it leaves
    ' Password as Nothing and sets the failure flag so loading continues. An empty stored value
    ' makes Decrypt throw ArgumentNullException, which propagates.
    loadBuilder.AddColumn(PasswordColumnDescriptor, Sub(e As HiaAccount, valueFromDatabase As String)
                                                      Try
                                                        e.m_Password = Decrypt(valueFromDatabase)
                                                      Catch ex As CryptographicException
                                                        e.m_Password = Nothing
                                                        e.m_PasswordDecryptionFailed = True
                                                      End Try
                                                    End Sub)

    Return loadBuilder.GetSelf()
  End Function

  Protected Overrides Function GetSaveBuilder() As SqlBuilder
    Dim sqlBuilder As SqlBuilder = MyBase.GetSaveBuilder
    sqlBuilder.AddColumn(AccountIDDescriptor, AccountID).IsPrimaryKeyColumn = True
    sqlBuilder.AddColumn(UsernameDescriptor, Username)
    ' Writes through PasswordColumnDescriptor (VarChar 250, not nullable) rather than
    ' PasswordDescriptor, because the Base64 cipher text is longer than the plain password's
    ' 50-character limit. Encrypt throws on a null or blank password, so saving needs a password.
    sqlBuilder.AddColumn(PasswordColumnDescriptor, Encrypt(Password))
    sqlBuilder.AddColumn(DescriptionDescriptor, Description)
    sqlBuilder.AddColumn(PasswordLastChangedByDescriptor, PasswordLastChangedBy)
    sqlBuilder.AddUtcDateColumn(PasswordLastChangedOnDescriptor, PasswordLastChangedOn)
    Return sqlBuilder.GetSelf()
  End Function

  Public Shared Function Load(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As List(Of HiaAccount)
    Return GetLoadBuilder().Load(sqlConn, sqlTrans)
  End Function

  ''' <summary>
  ''' Every user that references this account has the reference cleared, then all users are saved,
  ''' and then the base delete runs. The result adds the rows affected by both saves.
  ''' </summary>
  Protected Overrides Function SaveDeleted(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
    Dim rowsAffected As Integer = 0

    User.AllUsers.ForEachWithIndex(Sub(u As User, i As Integer)
                                     If u.HiaAccount IsNot Nothing AndAlso Object.Equals(u.HiaAccount.AccountID, AccountID) Then
                                       u.HiaAccount = Nothing
                                     End If
                                   End Sub)

    Return rowsAffected + OnSiteBusinessEntityBaseWithSavePattern.Save(User.AllUsers, sqlConn, sqlTrans) + MyBase.SaveDeleted(sqlConn, sqlTrans)
  End Function

#End Region

#Region "Validation"

  ''' <summary>
  ''' Field checks run first. The uniqueness query reaches the database only when no errors remain,
  ''' and OnEntityChanged is raised at the end either way.
  ''' </summary>
  Public Overrides Sub Validate()
    MyBase.Validate()

    ValidateStringProperty(UsernameDescriptor, Username)
    ' A failed decryption replaces the normal password check, because Password is Nothing in that
    ' case.
    If m_PasswordDecryptionFailed Then
      SetError(PasswordDescriptor, "Password decryption failed. Please re-enter the password.")
    Else
      ValidateStringProperty(PasswordDescriptor, Password)
    End If
    ValidateStringProperty(DescriptionDescriptor, Description)

    If Not HasErrors Then
      ValidateUnique(UsernameDescriptor, Username)
    End If

    OnEntityChanged()
  End Sub

  ''' <summary>
  ''' Counts rows that have the same value in the column but a different AccountID, so the entity's
  ''' own row is never counted. Any match sets an error on the property.
  ''' </summary>
  Private Sub ValidateUnique(propertyDescriptor As BusinessEntityPropertyDescriptor, stringToValidate As String)
    Dim sql As New StringBuilder(256)
    With sql
      .AppendLine("SELECT COUNT(*) ")
      .AppendLine("FROM <DatabaseTable> ")
      .AppendLine("WHERE <UniqueCheckColumnName> = @PropertyToCheck ")
      .AppendLine("AND <ID> != @ID ")
      ' Only table and column names are substituted into the SQL text. The values are passed as
      ' parameters.
      .Replace("<DatabaseTable>", DatabaseTableName)
      .Replace("<UniqueCheckColumnName>", propertyDescriptor.DatabaseColumnName)
      .Replace("<ID>", AccountIDDescriptor.DatabaseColumnName)
    End With

    Dim count As Integer = 0
    ' Opens its own connection, separate from any connection or transaction the caller may hold.
    Using sqlConn As SqlConnection = Connectivity.GetSqlConnection()
      sqlConn.Open()
      Using sqlCmd As New SqlCommand(sql.ToString, sqlConn)
        ' The value is sent lower-cased. Whether "Bob" then matches a stored "Bob" depends on the
        ' column's collation.
        sqlCmd.Parameters.Add(New SqlParameter("@PropertyToCheck", propertyDescriptor.DatabaseType)).Value = stringToValidate.ToLower
        sqlCmd.Parameters.Add(New SqlParameter("@ID", AccountIDDescriptor.DatabaseType)).Value = AccountID
        count = CInt(sqlCmd.ExecuteScalar)
      End Using
    End Using

    If count <> 0 Then
      SetError(propertyDescriptor, "Value already exists in the Database")
    End If
  End Sub

#End Region

#Region "Encryption"

  ''' <summary>
  ''' Encodes the text as UTF-16, encrypts it with AES from GetEncryptionAlgorithm and returns
  ''' Base64. For example, a 5-character password is 10 bytes, which PKCS7 padding fills to one
  ''' 16-byte block, giving 24 Base64 characters.
  ''' </summary>
  Private Shared Function Encrypt(plainText As String) As String
    If String.IsNullOrWhiteSpace(plainText) Then
      Throw New ArgumentNullException("plainText", "The plainText cannot be null or empty.")
    End If

    Dim cipherText As String = Nothing
    Dim plainBytes As Byte() = Encoding.Unicode.GetBytes(plainText)

    Using algorithm As AesManaged = GetEncryptionAlgorithm()
      Using outputStream As New MemoryStream
        Dim encryptor As ICryptoTransform = algorithm.CreateEncryptor(algorithm.Key, algorithm.IV)
        ' The CryptoStream must be disposed before outputStream is read, because disposing it
        ' writes the final padded block.
        Using encryptStream As New CryptoStream(outputStream, encryptor, CryptoStreamMode.Write)
          encryptStream.Write(plainBytes, 0, plainBytes.Length)
        End Using
        cipherText = Convert.ToBase64String(outputStream.ToArray)
      End Using
    End Using

    Return cipherText
  End Function

  ''' <summary>
  ''' Reverses Encrypt: Base64 to bytes, AES decryption with the same derived key and IV, then
  ''' UTF-16 decoding. Wrong key material or corrupted data surfaces as a CryptographicException,
  ''' which the load builder catches.
  ''' </summary>
  Private Shared Function Decrypt(cipherText As String) As String
    If String.IsNullOrWhiteSpace(cipherText) Then
      Throw New ArgumentNullException("cipherText", "The cipherText cannot be null or empty.")
    End If

    Dim cipherBytes As Byte() = Convert.FromBase64String(cipherText)
    ' Padded plain text is never longer than its cipher text, so a buffer sized from the cipher
    ' bytes can hold the result.
    Dim plainBytes(cipherBytes.Length) As Byte
    Dim byteCount As Integer = 0

    Using algorithm As AesManaged = GetEncryptionAlgorithm()
      Dim decryptor As ICryptoTransform = algorithm.CreateDecryptor(algorithm.Key, algorithm.IV)
      Using inputStream As New MemoryStream(cipherBytes)
        Using decryptStream As New CryptoStream(inputStream, decryptor, CryptoStreamMode.Read)
          byteCount = decryptStream.Read(plainBytes, 0, CInt(inputStream.Length))
        End Using
      End Using
    End Using

    ' Only the byteCount bytes actually produced are decoded, so the rest of the buffer is
    ' ignored.
    Return Encoding.Unicode.GetString(plainBytes, 0, byteCount)
  End Function

  ''' <summary>
  ''' Derives the IV and key with Rfc2898DeriveBytes from the fixed passphrase and a salt made of
  ''' the online connection's server and database names, upper-cased. The same inputs always yield
  ''' the same key and IV, so stored values decrypt only under the same server and database pair.
  ''' </summary>
  Private Shared Function GetEncryptionAlgorithm() As AesManaged
    ' Static, so the salt is computed on the first call and reused for the life of the process.
    ' Later changes to the connection do not affect it.
    Static salt As String = Connectivity.OnlineConnection.Server & Connectivity.OnlineConnection.Database
    Dim keyGenerator As Rfc2898DeriveBytes
    Dim algorithm As AesManaged

    salt = salt.ToUpper
    keyGenerator = New Rfc2898DeriveBytes(ENCRYPTION_KEY, Encoding.Unicode.GetBytes(salt))
    algorithm = New AesManaged
    ' The IV is drawn first (a 128-bit block gives 16 bytes), then the key (a 256-bit key gives 32
    ' bytes). Reversing this order would change both values and stop stored passwords from
    ' decrypting.
    algorithm.IV = keyGenerator.GetBytes(CInt(algorithm.BlockSize / 8))
    algorithm.Key = keyGenerator.GetBytes(CInt(algorithm.KeySize / 8))
    Return algorithm
  End Function

#End Region

End Class
