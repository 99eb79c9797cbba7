Imports System.Collections.Concurrent
Imports System.Data.SqlClient
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Security
Imports System.Security.Permissions
Imports System.Text
Imports FenvoRix.Foundation
Imports Svg.DataTypes

Partial Public Class Document

#Region " Shared Values "

#Region " Options "


  ''' <summary>
  ''' Defines the various options one has with regards to moving a file into an enclosing <see cref="IDocumentContainer">document container</see>.
  ''' </summary>
  Public Class DocumentOptions
    Inherits OnSiteBusinessEntityBaseOptions

    ''' <summary>
    ''' Instances come from Document.Options, which keeps a single one.
    ''' </summary>
    Protected Friend Sub New()
      MyBase.New()
    End Sub

    Public ReadOnly Property DocumentDirectoryMultipleRoot() As String
      Get
        Return "Docs"
      End Get
    End Property

    Public ReadOnly Property DocumentDirectoryPadding As Integer
      Get
        ' Falls back to 5 digits when the option has no integer.
        ' CalculateDocumentContainerDirectory pads with this value, so prefix "C" and number 42
        ' give "C00042".
        Return If(GetCode(DomainEnum.DocumentOptions, DocumentOptionsDomainCodesEnum.DocumentDirectoryPadding).Integer1, 5)
      End Get
    End Property

    Private ReadOnly Property GetShowAllDocumentTypesCode As Code
      Get
        ' Codes are read by their position in the DocumentOptions domain. Reordering that domain
        ' changes which option each property returns.
        Return GetDomain(DomainEnum.DocumentOptions)(3)
      End Get
    End Property

    Public ReadOnly Property ShowAllDocumentTypes As Boolean
      Get
        Return GetShowAllDocumentTypesCode.Boolean1.GetValueOrDefault
      End Get
    End Property

    Private ReadOnly Property GetExpandAllDocumentTypesCode As Code
      Get
        Return GetDomain(DomainEnum.DocumentOptions)(5)
      End Get
    End Property

    Public ReadOnly Property ExpandAllDocumentTypes As Boolean
      Get
        Return GetExpandAllDocumentTypesCode.Boolean1.GetValueOrDefault
      End Get
    End Property

    Private ReadOnly Property DefaultDocumentMoveOptionCode As Code
      Get
        Return GetDomain(DomainEnum.DocumentOptions)(0)
      End Get
    End Property

    ''' <summary>
    ''' When a <see cref="Document">Document</see> is being imported into the system, how is it handled?
    ''' Copy? Move?
    ''' </summary>
    Public ReadOnly Property DefaultDocumentMoveOption As DocumentMoveOptionsEnum
      Get
        ' When no integer is set, this returns the enum member with value 0.
        Return CType(DefaultDocumentMoveOptionCode.Integer1.GetValueOrDefault, DocumentMoveOptionsEnum)
      End Get
    End Property

    Public ReadOnly Property DefaultDocumentTypeForDownloadedHiaContracts As DocumentType
      Get
        Dim docTypeId = GetCode(DomainEnum.DocumentOptions, DocumentOptionsDomainCodesEnum.DefaultDocumentTypeForDownloadedHiaContracts).Guid1.GetValueOrDefault
        ' No match gives Nothing. SingleOrDefault throws if two document types share the id.
        Return OnSiteBusinessEntities.DocumentType.AllDocumentTypes.SingleOrDefault(Function(dt) Object.Equals(dt.TypeID, docTypeId))
      End Get
    End Property

  End Class

#End Region

#End Region

  ''' <summary>
  ''' A new list is built on each call. IsUsed checks only these tables, so a new link table must be
  ''' added here, or documents linked only through it can be deleted as unused.
  ''' </summary>
  Public Shared ReadOnly Property DocumentReferenceTables() As IEnumerable(Of String)
    Get
      Dim docRefTables As New List(Of String)
      With docRefTables
        .Add(CLIENT_DOCUMENT_DATABASE_TABLE)
        .Add(CLIENT_WORKFLOW_DOCUMENT_DATABASE_TABLE)
        .Add(PERSON_DOCUMENT_DATABASE_TABLE)
        .Add(PERSON_WORKFLOW_DOCUMENT_DATABASE_TABLE)
        .Add(JOB_DATABUILD_ORDER_DOCUMENT_DATABASE_TABLE)
        .Add(JOB_DOCUMENT_DATABASE_TABLE)
        .Add(JOB_ORDER_DOCUMENT_DATABASE_TABLE)
        .Add(JOB_VARIATION_DOCUMENT_DATABASE_TABLE)
        .Add(MESSAGE_DOCUMENT_DATABASE_TABLE)
        .Add(SERVICE_PROVIDER_DOCUMENT_DATABASE_TABLE)
        .Add(SERVICE_DOCUMENT_DATABASE_TABLE)
        .Add(INSPECTION_DEFECT_DOCUMENT_DATABASE_TABLE)
        .Add(INSPECTION_QUESTION_DOCUMENT_DATABASE_TABLE)
        .Add(INSPECTION_ANSWER_DOCUMENT_DATABASE_TABLE)
      End With
      Return docRefTables
    End Get
  End Property

#Region " Various "

  ''' <summary>
  ''' Returns the <see cref="IO.DirectoryInfo">DirectoryInfo</see> for the OnSite Temporary Files directory.
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function GetDocImportTemporaryDirectory() As IO.DirectoryInfo
    ' The folder is created if it does not exist yet.
    Return CsDirectory.EnsureDirectoryExists(IO.Path.Combine(CsDirectory.GetApplicationTemporaryDirectory.FullName, "Doc Import"))
  End Function

  ''' <summary>
  ''' Given a prefix and an integer, will return the concatenation of the two, where the integer will be padded with zeroes on
  ''' the left to a preset length.
  ''' </summary>
  ''' <param name="prefix">The prefix of the directory name.</param>
  ''' <param name="directoryNumber">The directory number to pad to options standard length and return.</param>
  ''' <remarks></remarks>
  Public Shared Function CalculateDocumentContainerDirectory(ByVal prefix As String, ByVal directoryNumber As Integer) As String
    'Padd out the Integer to some preset.
    Return prefix & directoryNumber.ToString.PadLeft(Options.DocumentDirectoryPadding, "0"c)
  End Function

  ''' <summary>
  ''' Calculates the appropriate path for the given <see cref="Document">Document</see>
  ''' </summary>
  ''' <param name="doc"></param>
  ''' <param name="docContainer"></param>
  ''' <param name="recalculateAttemptCount"></param>
  ''' <returns></returns>
  ''' <remarks>A recalculate attempt count is used to add some time-sensitive differentiation of the file so it is guaranteed 
  ''' to be unique in the case of another file with the same name already existing in the directory.</remarks>
  Public Shared Function CalculatePath(ByVal doc As Document, ByVal docContainer As IDocumentContainer, Optional ByVal recalculateAttemptCount As Integer? = Nothing) As String
    ' The checks run in order, so a missing description is reported before a missing source path
    ' or container.
    If doc Is Nothing Then
      Throw New ArgumentNullException("doc", "doc cannot be Nothing.")
    ElseIf String.IsNullOrWhiteSpace(doc.Description) Then
      Throw New InvalidOperationException("Document Description cannot be empty.")
    ElseIf String.IsNullOrWhiteSpace(doc.SourceFullPath) Then
      Throw New InvalidOperationException("Document SourceFullPath cannot be empty.")
    ElseIf docContainer Is Nothing Then
      Throw New ArgumentNullException("docContainer", "docContainer cannot be Nothing.")
    Else
      ' The extension is taken from the source file, not from Path.
      Return CalculatePath(doc.Description, IO.Path.GetExtension(doc.SourceFullPath), docContainer, recalculateAttemptCount)
    End If
  End Function

  ''' <summary>
  ''' If a <see cref="Document">Document</see> needs to descend from the <see cref="IDocumentContainer.GetDocumentDirectory">document directory</see> of an enclosing <see cref="IDocumentContainer">document container</see>,
  ''' this will returnt he new path.
  ''' </summary>
  ''' <param name="description">The description of a Document.</param>
  ''' <param name="extension">The extension of a Document.</param>
  ''' <param name="docContainer">The IDocumentContainer object into which the Document has been imported.</param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function CalculatePath(ByVal description As String, ByVal extension As String, ByVal docContainer As IDocumentContainer, Optional ByVal recalculateAttemptCount As Integer? = Nothing) As String
    If String.IsNullOrWhiteSpace(description) Then
      Throw New ArgumentNullException("description", "description cannot be empty.")
    ElseIf docContainer Is Nothing Then
      Throw New ArgumentNullException("docContainer", "docContainer cannot be Nothing.")
    Else
      Dim safeFileName As String
      If Not String.IsNullOrWhiteSpace(extension) Then
        ' The timestamp runs to milliseconds, and recalculateAttemptCount is appended directly
        ' after it, so a retry within the same millisecond still gives a different name. Attempt 2
        ' yields the timestamp followed by "2". The leading dot is trimmed, so ".pdf" and "pdf"
        ' both end in ".pdf".
        safeFileName = String.Format("{0} ({1}) {2:yyyyMMddHHmmssfff}{3}.{4}", docContainer.DocumentContainerId, description, Date.Now, recalculateAttemptCount?.ToString, extension.TrimStart("."c)).GetSafeFileName
      Else
        safeFileName = String.Format("{0} ({1}) {2:yyyyMMddHHmmssfff}{3}", docContainer.DocumentContainerId, description, Date.Now, recalculateAttemptCount?.ToString).GetSafeFileName
      End If
      ' The result is a full path inside the container's document directory, named "{container id}
      ' ({description}) {timestamp}{attempt}".
      Return IO.Path.Combine(docContainer.GetDocumentDirectory, safeFileName)
    End If
  End Function

#Region " Document Accessors "

  ''' <summary>
  ''' Generates a new document directory number and stores it on the appropriate table in the given <paramref name="uniqueIdentifer">uniqueIdentifer</paramref>'s record.
  ''' </summary>
  ''' <param name="owningObjectTable">The business entity table on which a document is found.</param>
  ''' <param name="primaryKeyColumnName">The column name of the primary key of this given <paramref name="owningObjectTable">owningObjectTable</paramref>.</param>
  ''' <param name="documentDirectorySequence">The sequence to the next value.</param>
  ''' <param name="documentDirectoryColumnName">The column name of the database column holding the document directory number of the correct record.</param>
  ''' <param name="uniqueIdentifier">The unique identifier of this document.</param>
  ''' <param name="sqlCon">A SqlConnection.</param>
  ''' <param name="sqlTrans">A SqlTransaction.</param>
  ''' <param name="asNegative">Set to make a newly generated number negative.</param>
  ''' <exception cref="ArgumentNullException">Thrown if <paramref name="owningObjectTable">owningObjectTable</paramref> is empty.</exception>
  ''' <exception cref="ArgumentNullException">Thrown if <paramref name="primaryKeyColumnName">primaryKeyColumnName</paramref> is empty.</exception>
  ''' <exception cref="ArgumentNullException">Thrown if <paramref name="documentDirectorySequence">documentDirectorySequence</paramref> is empty.</exception>
  ''' <exception cref="ArgumentNullException">Thrown if <paramref name="documentDirectoryColumnName">documentDirectoryColumnName</paramref> is empty.</exception>
  ''' <exception cref="NullReferenceException">Thrown if <paramref name="sqlTrans">sqlTrans</paramref> is missing.</exception>
  Public Shared Function GenerateNextDocumentDirectoryNumber(ByVal owningObjectTable As String, ByVal primaryKeyColumnName As String, ByVal documentDirectorySequence As String, ByVal documentDirectoryColumnName As String, ByVal uniqueIdentifier As Guid, _
                                                              ByVal sqlCon As SqlConnection, ByVal sqlTrans As SqlTransaction, ByVal asNegative As Boolean) As Integer

#Region " Sanity Check "

    ' Without a transaction the lock above would be released at once, so the method refuses to
    ' run.
    If sqlTrans Is Nothing Then
      Throw New NullReferenceException(String.Format("Process in the function ""{0}"" should be atomic so ""{1}"" cannot be nothing.", NameOf(GenerateNextDocumentDirectoryNumber), NameOf(sqlTrans)))
    End If

#End Region

    Dim generatedNumber As Integer
    Dim tempNumber As Integer? = Nothing 'This will hold a temporary value - because I don't want to create a new number unless I really need to! Get it, really need to?

    With New StringBuilder(128)

      ' XLOCK with ROWLOCK holds an exclusive lock on the owner's row until the transaction ends.
      ' This stops two callers from both reading an empty number and each drawing a new one, which
      ' is why a transaction is required.
      .AppendLine("SELECT <DocumentDirectoryNumber> FROM <OwningObjectTable> WITH (XLOCK, ROWLOCK) WHERE <PrimaryKeyColumn> = @Guid;")
      .Replace("<DocumentDirectoryNumber>", documentDirectoryColumnName)
      .Replace("<OwningObjectTable>", owningObjectTable)
      .Replace("<PrimaryKeyColumn>", primaryKeyColumnName)

      Using sqlCom As New SqlCommand(.ToString, sqlCon, sqlTrans)
        sqlCom.Parameters.Add(New SqlParameter("@Guid", SqlDbType.UniqueIdentifier)).Value = uniqueIdentifier
        Dim docDirectoryNumberObject = sqlCom.ExecuteScalar
        ' Nothing means no row has this key. DBNull means the row exists but has no number yet.
        If docDirectoryNumberObject IsNot Nothing And docDirectoryNumberObject IsNot DBNull.Value Then
          tempNumber = CInt(docDirectoryNumberObject)
        Else
          'Nothing returned. Holds the GUID which has CLIENT's directory number stored against it.
        End If
      End Using

      ' An existing number is returned unchanged and no sequence value is used.
      If tempNumber.HasValue Then
        'A directory already exists for this item. So now the number has to be unchanged, and that number is needed to build the path of the file.
        generatedNumber = tempNumber.Value
      Else
        'No number exists. So a new number is needed for the given parameter.

        'First off, the client has no document directory - this is going to need to be created.
        .Clear()
        .AppendLine("SELECT NEXT VALUE FOR <DocumentDirectorySequence>")
        .Replace("<DocumentDirectorySequence>", documentDirectorySequence)
        Using sqlCom2 As New SqlCommand(.ToString, sqlCon, sqlTrans)
          ' The sign is applied after drawing, so sequence value 17 with asNegative gives -17. A
          ' value outside Integer range makes CInt throw.
          tempNumber = CInt(sqlCom2.ExecuteScalar) * If(asNegative, -1, 1)
        End Using

        'Now the number needs to be asigned to the Client, which was part of the original Insert.
        .Clear()
        ' The new number is written back in the same transaction so later calls for this owner
        ' reuse it. If no row has this key, the UPDATE changes nothing but the number is still
        ' returned.
        .AppendLine("UPDATE <OwningObjectTable> SET <DocumentDirectoryNumber> = @Value WHERE <PrimaryKeyColumn> = @Guid;")
        .Replace("<OwningObjectTable>", owningObjectTable)
        .Replace("<DocumentDirectoryNumber>", documentDirectoryColumnName)
        .Replace("<PrimaryKeyColumn>", primaryKeyColumnName)
        Using sqlCom As New SqlCommand(.ToString, sqlCon, sqlTrans)
          sqlCom.Parameters.Add(New SqlParameter("@Guid", SqlDbType.UniqueIdentifier)).Value = uniqueIdentifier
          sqlCom.Parameters.Add("@Value", SqlDbType.Int).Value = tempNumber
          sqlCom.ExecuteNonQuery()
        End Using
        generatedNumber = tempNumber.Value
      End If
    End With
    Return generatedNumber
  End Function

#End Region

  ''' <summary>
  ''' The class which holds the OnSite/SourceFilePath of a historic file and 
  ''' </summary>
  ''' <remarks></remarks>
  Public Class NewVersionDetails
    Public Property FileSourcePath As String
    Public Property OnSiteFilePath As String
    Public Property OnSiteVersionNumber As Integer
    Public Property DocumentDescription As String

    Public ReadOnly Property OnSiteFullFilePath As String
      Get
        ' The leading separator is trimmed for the same reason as in FullPath: a rooted second
        ' argument makes Combine drop the working directory.
        Return IO.Path.Combine(Connectivity.GetFilesWorkingDirectory(), OnSiteFilePath.TrimStart(IO.Path.DirectorySeparatorChar))
      End Get
    End Property
    Public ReadOnly Property NewVersionString As String
      Get
        ' D2 pads to at least two digits: 7 gives "v07", 12 gives "v12" and 100 gives "v100".
        Return "v" & OnSiteVersionNumber.ToString("D2")
      End Get
    End Property
  End Class

  ''' <summary>
  ''' Finds the next free versioned name inside the current document's folder without changing this
  ''' document. ReversionDocumentTo applies the result.
  ''' </summary>
  Public Function CalculateNewOnSitePathAndVersion(ByVal sourceFileFullPath As String, ByVal documentDescription As String, ByVal sourceDocumentContainer As IDocumentContainer) As NewVersionDetails
    Const MAX_FILE_NAME_LENGTH = 200

    Dim newFileExtension = IO.Path.GetExtension(sourceFileFullPath)
    ' This is the folder part of Path with its trailing separator, so "\A\B\x.pdf" gives "\A\B\".
    Dim onSiteFold As String = Me.Path.Substring(0, Me.Path.Length - IO.Path.GetFileName(Me.Path).Length)
    Dim fileNameFoundation As String
    Dim versionNumberString As String
    Dim lengthCorrection As Integer
    Dim newVersion As New NewVersionDetails
    ' Counting starts from the current version and is increased before the first try, so a version
    ' 1 document first tries "v02".
    newVersion.OnSiteVersionNumber = Me.Version
    newVersion.FileSourcePath = sourceFileFullPath
    newVersion.DocumentDescription = documentDescription

    ' The base name comes from CalculatePath for the new description and extension, so it carries
    ' the container id and a timestamp.
    fileNameFoundation = System.Text.RegularExpressions.Regex.Replace(
                            IO.Path.GetFileNameWithoutExtension(
                                        Document.CalculatePath(
                                                  documentDescription, newFileExtension, sourceDocumentContainer)),
                            "v\d{2}$", String.Empty
                        )

    ' Repeats with the next version number while a file already exists at the candidate full path.
    Do 'Calculate the vNN value and length
      With newVersion

        'Increment Version
        .OnSiteVersionNumber += 1

        'Calculate the 'vNN' as a string
        versionNumberString = "v" & .OnSiteVersionNumber.ToString("D2") 'D2 indicates decimal integer padded to 2 places

        'Calculate the existing length of the filename, with care being taken that the filename is not excessive
        lengthCorrection = MAX_FILE_NAME_LENGTH - (fileNameFoundation.Length + versionNumberString.Length + newFileExtension.Length)

        ' Names over MAX_FILE_NAME_LENGTH lose characters from the end of the base. A
        ' 210-character base with "v02" and ".pdf" is 17 over, so it is cut to 193. The cut base
        ' is kept for later tries.
        If lengthCorrection < 0 Then
          fileNameFoundation = fileNameFoundation.Substring(0, fileNameFoundation.Length + lengthCorrection)
        End If

        .OnSiteFilePath = onSiteFold & fileNameFoundation & versionNumberString & newFileExtension
      End With
    Loop While File.Exists(newVersion.OnSiteFullFilePath)
    Return newVersion
  End Function

  ''' <summary>
  ''' Checks PreferredFullFilePath, so a new document is checked against its source file.
  ''' </summary>
  Public Overridable Function CalculateFileExists() As Boolean
    If Me.FileExists Is Nothing Then
      Me.FileExists = File.Exists(Me.PreferredFullFilePath)
      ' Returns True only when the check ran on this call. When FileExists was already set, it
      ' returns False without checking again. Set FileExists to Nothing to force a new check.
      Return Me.FileExists IsNot Nothing
    Else
      Return False
    End If
  End Function

  Public Function CalculateFileApplicableCreationTime() As Boolean
    ' The time is computed only once. An existing value is kept and the method returns False.
    If FileApplicableCreationTime Is Nothing Then
      If FileExists Is Nothing Then CalculateFileExists()
      ' With no file there is no creation time, and the property stays Nothing.
      If Not FileExists.GetValueOrDefault Then Return False
      If IsLinkedFileAnOutlookFile() Then
        ' Reading a .msg file's received time needs Outlook. Without Outlook nothing is set.
        If MsOffice.IsOutlookInstalled Then
          Try
            Using outlookApp = MsOffice.GetOutlookApplicationInstance.Wrap
              ' The message is opened as a template item only to read ReceivedTime. A failure is
              ' logged as a warning and leaves the property as it was.
              Using templateMail = OutlookObjectWrapper.GetNewOutlookDocumentTemplateGenerationHelper(outlookApp.WrappedObject.CreateItemFromTemplate(PreferredFullFilePath))
                FileApplicableCreationTime = templateMail.ReceivedTime
              End Using
            End Using
          Catch ex As Exception
            LogFile.EnterWarning(NameOf(Document) & "." & NameOf(CalculateFileApplicableCreationTime), "A problem occurred while trying to get an email's received time - " & ex.Message)
          End Try
        Else
          Return False
        End If
      Else
        Dim sourceFileDateTime = New FileInfo(PreferredFullFilePath)
        ' Refresh makes FileInfo read the times from disk instead of using values it read earlier.
        sourceFileDateTime.Refresh() 'This is to ensure that the date of the file is NOT cached.
        ' The file-time zero value is taken to mean that no creation time is known, so the
        ' property is left empty.
        If sourceFileDateTime.CreationTime <> New Date(1601, 1, 1) Then
          FileApplicableCreationTime = sourceFileDateTime.CreationTime
        End If
      End If
      ' Returns True only when a time was found on this call.
      Return FileApplicableCreationTime IsNot Nothing
    Else
      Return False
    End If
  End Function

  Public Sub CalculateFileLastWriteTimeUtcCache()
    If FileExists Is Nothing Then CalculateFileExists()
    ' When the file is missing, the cached time is left as it was.
    If If(FileExists, False) Then
      Dim sourceFileDateTime = New FileInfo(PreferredFullFilePath)
      sourceFileDateTime.Refresh()
      Dim sourceDateUtc = sourceFileDateTime.LastWriteTimeUtc
      ' The time is cut to whole seconds so that a value stored in the DateTime column and a value
      ' recomputed later compare equal. For example, 12:00:05.730 becomes 12:00:05.000.
      FileLastWriteTimeUtcCache = sourceDateUtc.AddTicks(-(sourceDateUtc.Ticks Mod TimeSpan.FromSeconds(1).Ticks))
    End If
  End Sub

  ''' <summary>
  ''' Renames this <see cref="Document">Document</see> to a historic file. It then gives the document new properties, and  and then returns the historic file.
  ''' </summary>
  ''' <param name="reversionedDocument">A temporary Document which holds the information required to reversion this Document.</param>
  ''' <remarks></remarks>
  Public Function ReversionDocumentTo(ByVal reversionedDocument As NewVersionDetails) As DocumentHistoricFile
    ' Outlook messages are detected by the last three letters of the source path, compared
    ' ignoring case.
    Dim isOutlookFile = reversionedDocument.FileSourcePath.EndsWith("msg", StringComparison.CurrentCultureIgnoreCase)
    Dim newFileExists As Boolean = File.Exists(reversionedDocument.FileSourcePath)
    Dim outlookReceiveDateTime As Date? = Nothing

    Dim historicDocumentFile = New DocumentHistoricFile() With {.OnSitePath = Me.Path,
                                                                .DocumentDescription = Me.Description,
                                                                .Version = Me.Version,
                                                                .CreationTime = Me.CreationTime,
                                                                .CreatedBy = Me.CreatedBy,
                                                                .Note = Me.Note,
                                                                .SourceFullPath = Me.SourceFullPath,
                                                                .MoveOption = Me.MoveOption}
    ' The current state is copied into the historic file before the properties below are
    ' overwritten. Adding it reads PreviousVersions, which late-loads the history.
    Me.PreviousVersions.Add(historicDocumentFile)


    With reversionedDocument
      ' From here this document points at the new version. This method does not copy the file at
      ' OnSiteFilePath.
      Me.Version = .OnSiteVersionNumber
      Me.Path = .OnSiteFilePath
      Me.CreationTime = Date.Now
      Me.CreatedBy = User.CurrentlyLoggedInUser.FullName
      Me.Note = Nothing
      ' A blank new description keeps the current one.
      Me.Description = If(String.IsNullOrWhiteSpace(.DocumentDescription), Me.Description, .DocumentDescription)
    End With

    ' Both caches are recomputed after the swap so each one follows its own path.
    Me.CalculateFileLastWriteTimeUtcCache()
    historicDocumentFile.CalculateFileLastWriteTimeUtcCache()

    If newFileExists Then
      If isOutlookFile Then
        'So a little explanation as to WHY we need to delete some properties of the 
        'if the file is an outlook file, we need to get rid of its 
        'file's apparent datetime (which will be updated upon the filemove.)
        If MsOffice.IsOutlookInstalled Then
          Try
            Using outlookApp = MsOffice.GetOutlookApplicationInstance.Wrap
              Using templateMail = CType(outlookApp.WrappedObject.CreateItemFromTemplate(reversionedDocument.FileSourcePath), Microsoft.Office.Interop.Outlook.MailItem).Wrap
                outlookReceiveDateTime = templateMail.WrappedObject.ReceivedTime
              End Using
            End Using
          Catch ex As Exception
            LogFile.EnterWarning(NameOf(Document) & "." & NameOf(CalculateFileApplicableCreationTime), "A problem occurred while trying to get an email's received time - " & ex.Message)
          End Try
        End If
      Else
        'If not an Outlook file, we can tell the date immediately that it was 
        outlookReceiveDateTime = New IO.FileInfo(reversionedDocument.FileSourcePath).CreationTime
      End If
    End If

    ' Holds the e-mail received time for .msg files and the file creation time for other files. It
    ' is Nothing when the new source file is missing, Outlook is not installed, or the read
    ' failed.
    Me.FileApplicableCreationTime = outlookReceiveDateTime

   
    Return historicDocumentFile
  End Function

#End Region

#Region " Shared Properties "

  ''' <summary>
  ''' Created once, on the first call, and shared by all callers.
  ''' </summary>
  Public Shared Function Options() As DocumentOptions
    Static s_Options As New DocumentOptions
    Return s_Options
  End Function

  ''' <summary>
  ''' Equality and the hash use only DocumentID, so two instances of the same record count as equal.
  ''' </summary>
  Public Shared Function GetComparerByDocumentID() As CustomisableEqualityComparer(Of Document)
    Static s_Instance As New CustomisableEqualityComparer(Of Document) With
                              {.ValueEqualsFunction = Function(x, y) x.DocumentID = y.DocumentID,
                               .GetHashCodeFunction = Function(obj) obj.DocumentID.GetHashCode}
    Return s_Instance
  End Function

#End Region

#Region " Shared Record Interaction "

  ''' <summary>
  ''' Summons a temporary file based on the user's App Data folder with the file name provided.
  ''' </summary>
  ''' <remarks></remarks>
  Public Class AttachingDocument
    Inherits Document

    ''' <summary>
    ''' The description comes from the file name without its extension, so "Plan A.pdf" gives "Plan
    ''' A".
    ''' </summary>
    Public Sub New(fileLocation As String)
      MyBase.New()
      Me.Description = IO.Path.GetFileNameWithoutExtension(fileLocation)
      Me.SourceFullPath = fileLocation

      ' A source that is already in a temporary folder takes a suppressor at once. Each suppressor
      ' is released by DecrementTemporaryFileDeletionCounter.
      If Me.IsSourcePathInTemporaryFolder Then Me.IncrementTemporaryFileDeletionCounter()
    End Sub

    Private m_CreatedTemporaryFileSuppressors As new System.Collections.Concurrent.ConcurrentBag(Of Suppressor)
    ''' <summary>
    ''' The delegate deletes SourceFullPath only when it lies in a temporary folder, and it reads
    ''' the path at the moment it runs.
    ''' </summary>
    Private m_TemporaryFileSuppression As New SuppressorGenerator(Nothing,
                                      Sub()
                                        If Not String.IsNullOrEmpty(Me.SourceFullPath) AndAlso IsSourcePathInTemporaryFolder() Then CsDirectory.SafeDeleteFile(Me.SourceFullPath)
                                      End Sub
                                    )

    ''' <summary>
    ''' Returns (imported, sourceDeleted). A missing source gives (False, True). A source already in
    ''' the application temporary folder stays where it is and gives (True, True).
    ''' </summary>
    Public Function MoveFileIntoDocImportTemporaryDirectory(ByVal moveOption As DocumentMoveOptionsEnum) As ValueTuple(Of Boolean, Boolean)

      Dim importFileSuccess = True
      Dim deleteFileSuccess = True

      'Create a copy of the file in the OnSite temporary directory.
      'Now that a copy has been created of the enclosing file in the OnSite temp directory, delete the original?
      ' This should be behaviour dependant on the System.Enum variable.
      If String.IsNullOrWhiteSpace(Me.SourceFullPath) OrElse Not File.Exists(Me.SourceFullPath) Then
        Return (False, deleteFileSuccess)
      ElseIf Me.IsSourcePathInApplicationTempDirectory Then
        'If the file's already in the applcation's temp directory, it's been pre-processed and does not need to be moved in any fashion.
        'Now this document can be added like any other.
        Return (True, deleteFileSuccess)
      Else
        Dim sourceFullPath = Me.SourceFullPath
        ' The copy gets a new GUID name with this document's extension, so copies of the same file
        ' never collide. File.Copy below does not overwrite.
        Dim DocImportTemporaryFileName As String = IO.Path.Combine(GetDocImportTemporaryDirectory.FullName, Guid.NewGuid.ToString.GetSafeFileName & Me.FileExtension)
        Try
          Dim Permission As New FileIOPermission(FileIOPermissionAccess.Read, Me.SourceFullPath)
          Permission.Demand()
        Catch ex As Exception
          importFileSuccess = False
          LogFile.EnterException(NameOf(AttachingDocument) & "." & NameOf(MoveFileIntoDocImportTemporaryDirectory), ex, "Checking if a File can be read")
        End Try

        Select Case moveOption
          Case DocumentMoveOptionsEnum.Move
            If importFileSuccess Then 'No point in trying to move a file you can't read.
              ' The copy is made before the original is deleted, so a failed copy never removes
              ' the source. File.Copy exceptions are not caught here.
              System.IO.File.Copy(sourceFullPath, DocImportTemporaryFileName)
              deleteFileSuccess = CsDirectory.SafeDeleteFile(sourceFullPath)
            End If
          Case DocumentMoveOptionsEnum.Copy
            If importFileSuccess Then 'No point in trying to copy a file you can't read.
              'Copy attaching over into the given temporary directory.
              System.IO.File.Copy(sourceFullPath, DocImportTemporaryFileName)

              'If the file was already in the temp directory (not simply copied there), delete the original file imported.
              If IsSourcePathInUserTemporaryDirectory() Then
                ' In Copy mode the original is deleted only when it was already in the user's
                ' temporary folder.
                System.IO.File.Delete(sourceFullPath)
              End If
            End If
          ' Any other option throws before SourceFullPath is changed.
          Case Else
            Throw New NotImplementedException("Move Option """ & moveOption.ToString & """ not implemented.")
        End Select

        'Copy attaching to the managed documents folder.
        Me.IncrementTemporaryFileDeletionCounter()
        Me.SourceFullPath = DocImportTemporaryFileName
        ' The suppressor is taken before SourceFullPath is repointed to the copy. From then on,
        ' the copy is the file the delegate above would delete.
        Return (importFileSuccess, deleteFileSuccess)
      End If

    End Function

    Public Sub IncrementTemporaryFileDeletionCounter()
      Me.m_CreatedTemporaryFileSuppressors.Add(Me.m_TemporaryFileSuppression.GetSuppressor)
    End Sub

    Public Function DecrementTemporaryFileDeletionCounter() As Boolean
      Dim suppressor As Suppressor = Nothing
      ' An empty bag makes this a no-op. The return value tells whether the generator is still
      ' suppressed.
      If m_CreatedTemporaryFileSuppressors.TryTake(suppressor) Then
        suppressor.Dispose
      End If
      Return m_TemporaryFileSuppression.IsSuppressed
    End Function

    ''' <summary>
    ''' Each completed save releases one suppressor.
    ''' </summary>
    Protected Overrides Sub EndSaveEntityInternal()
      MyBase.EndSaveEntityInternal()
      DecrementTemporaryFileDeletionCounter()
    End Sub

    Public Overrides ReadOnly Property FullPath As String
      Get
        ' Until Path is assigned, these properties fall back to the source file, so an unsaved
        ' attachment never reaches the base FullPath exception.
        If Not String.IsNullOrEmpty(Me.Path) Then
          Return MyBase.FullPath
        Else
          Return Me.SourceFullPath
        End If
      End Get
    End Property

    Public Overrides ReadOnly Property FileExtension As String
      Get
        If Not String.IsNullOrEmpty(Me.Path) Then
          Return MyBase.FileExtension
        Else
          Return IO.Path.GetExtension(Me.SourceFullPath)
        End If
      End Get
    End Property

    Public Overrides ReadOnly Property FileName As String
      Get
        If Not String.IsNullOrEmpty(Me.Path) Then
          Return MyBase.FileName
        Else
          Return IO.Path.GetFileName(Me.SourceFullPath)
        End If
      End Get
    End Property

    ''' <summary>
    ''' Checks the source file rather than PreferredFullFilePath. The return follows the base
    ''' method: True only for a check made on this call.
    ''' </summary>
    Public Overrides Function CalculateFileExists() As Boolean
      If FileExists Is Nothing Then
        Me.FileExists = File.Exists(SourceFullPath)
        Return FileExists IsNot Nothing
      Else
        Return False
      End If
    End Function

    Public Function IsSourcePathInTemporaryFolder() As Boolean
      Return IsSourcePathInApplicationTempDirectory() Or IsSourcePathInUserTemporaryDirectory()
    End Function

    Public Function IsSourcePathInApplicationTempDirectory() As Boolean
      If String.IsNullOrEmpty(Me.SourceFullPath) Then
        Return False
      Else
        ' String.Contains is ordinal and case-sensitive, so a path written in different case is
        ' not recognised.
        Return Me.SourceFullPath.Contains(CsDirectory.GetApplicationTemporaryDirectory.FullName)
      End If
    End Function

    Public Function IsSourcePathInUserTemporaryDirectory() As Boolean
      If String.IsNullOrEmpty(Me.SourceFullPath) Then
        Return False
      Else
        Return Me.SourceFullPath.Contains(CsDirectory.TryGetTempPath)
      End If
    End Function

  End Class

  Public Shared ReadOnly OpenLinkedFileDescriptor As BusinessEntityMethodDescriptor

  ''' <summary>
  ''' Opens the linked file and records who accessed it and when.
  ''' </summary>
  ''' <remarks></remarks>
  Public Sub OpenLinkedFile(ByVal userOpeningDocument As User)
    If File.Exists(PreferredFullFilePath) Then
      Try
        ' Starting a file path opens the file with its associated program.
        Process.Start(PreferredFullFilePath)
        ' Access is stamped only after the start call returns. Any failure, including one in the
        ' stamping, is wrapped as OpeningFile.
        SafeInvoke(Sub()
                     Me.FileLastAccessed = Date.Now
                     Me.FileLastAccessedBy = userOpeningDocument.FullName
                   End Sub)
      Catch ex As Exception
        Throw New DocumentInteractionException(DocumentInteractionException.InteractionTypeEnum.OpeningFile, Me, ex)
      End Try
    Else
      ' A missing file is reported directly and is not wrapped in DocumentInteractionException.
      Throw New FileNotFoundException("The Document """ & Me.Description & """ cannot be found for opening.")
    End If
  End Sub

  Private Function IsLinkedFileAnOutlookFile() As Boolean
    ' ToLower uses the current culture.
    Return Me.FileExtension.ToLower = ".msg"
  End Function

  Protected Overrides Sub CancelSaveEntityInternal()
    MyBase.CancelSaveEntityInternal()
    'Ensure the file has deleted its sins from the program directory if it no longer has a home - and
    'the file is new, because it's the only incantion of the directory.

    If String.IsNullOrEmpty(Me.Path) = False Then
      ' Only a document that was never saved has its copied file removed when the save is
      ' cancelled. A failed delete is wrapped as DeletingProgramFile.
      If Me.PersistenceState = IPersistenceState.PersistenceStateEnum.Created AndAlso
         File.Exists(Me.FullPath) = True Then
        Try
          File.Delete(Me.FullPath)
        Catch ex As Exception
          Throw New DocumentInteractionException(DocumentInteractionException.InteractionTypeEnum.DeletingProgramFile, Me, ex)
        End Try
      End If
    End If
  End Sub

  Protected Overrides Sub EndLoadEntityInternal()
    ' The base end-of-load runs only while loading is in progress, so a call made outside loading
    ' does nothing here.
    If IsLoading Then
      MyBase.EndLoadEntityInternal()
    End If
  End Sub

  ''' <summary>
  ''' The source is copied in only for a new document whose SourceFullPath exists while no file is
  ''' at FullPath yet. A repeated save therefore does not copy twice.
  ''' </summary>
  Protected Overrides Sub BeginSaveEntityInternal()
    MyBase.BeginSaveEntityInternal()
    'When saving a document, we need to copy the document into the OnSiteFiles directory. Thisis IF one exists in the SourceFullPath field.
    'This should only occur on creation.

    If If(Not String.IsNullOrEmpty(Me.SourceFullPath), Me.PersistenceState = IPersistenceState.PersistenceStateEnum.Created, False) AndAlso (IO.File.Exists(SourceFullPath) And Not IO.File.Exists(Me.FullPath)) Then
      Try
        ' Path must already be set, normally by CalculatePath, because FullPath would throw
        ' otherwise.
        If String.IsNullOrWhiteSpace(Me.Path) Then Throw New ArgumentNullException("Path cannot be empty")
        Dim pathFileDirectory As String = IO.Path.GetDirectoryName(Me.FullPath)
        If Not CsDirectory.PathExists(pathFileDirectory, Connectivity.FileSystemTimeout) Then
          Directory.CreateDirectory(pathFileDirectory)
        End If
        ' There is no overwrite: an existing target makes the copy fail, and the save raises
        ' CopyingSourceFileIntoProgram.
        File.Copy(Me.SourceFullPath, Me.FullPath, False) 'Set as false as presumably multiple people can use the source file in various documents.
        ' The creation time becomes the moment the file was copied in.
        Me.CreationTime = Date.Now
      Catch ex As Exception
        Throw New DocumentInteractionException(DocumentInteractionException.InteractionTypeEnum.CopyingSourceFileIntoProgram, Me, ex)
      End Try
    End If
  End Sub


  Protected Overrides Sub EndSaveEntityInternal()
    MyBase.EndSaveEntityInternal()

    ' The history collection is flushed and then dropped, so the next read of PreviousVersions
    ' reloads it.
    If ArePreviousVersionsLoaded() Then
      Me.PreviousVersions.EndSaveEntities()
      Me.PreviousVersions.Clear()
      Me.m_PreviousVersions = Nothing
    End If

    ' For a Move import, the source file is deleted only after the save has ended. The path is
    ' then cleared so the file is not deleted twice.
    If Object.Equals(MoveOption, DocumentMoveOptionsEnum.Move) And Not String.IsNullOrEmpty(SourceFullPath) AndAlso File.Exists(SourceFullPath) Then
      CsDirectory.SafeDeleteFile(SourceFullPath)
      SourceFullPath = Nothing
    End If
    'If the file was deleted then SaveDeleted would have tried to delete the file and raised this flag if it succeeded.
    If m_SafeToDeleteFile Then
      ' The managed file is removed only when SaveDeleted found nothing else using its path.
      CsDirectory.SafeDeleteFile(FullPath)
      m_SafeToDeleteFile = False
    End If
  End Sub

#End Region

#Region " Shared Record Interaction : Late Loading "

  ''' <summary>
  ''' Checks to see if the previous versions is loaded. If not, it will load.
  ''' </summary>
  ''' <remarks></remarks>
  Public Sub EnsurePreviousVersionsAreLateLoaded(Optional ByVal sqlConn As SqlConnection = Nothing, Optional ByVal sqlTrans As SqlTransaction = Nothing)
    ' Inside a save, pass the caller's connection and transaction so the history loads within that
    ' transaction.
    LateLoadHelper.EnsureCollectionIsLateLoaded(Me, Function(sqlcon, sqltran, token) DocumentHistoricFile.Load(Me, sqlcon, sqltran), m_PreviousVersions, PreviousVersionsDescriptor, Connectivity.GetConnection, sqlConn, sqlTrans, Nothing)
  End Sub

#End Region

#Region " Shared Record Interaction : Loading "

  Public Shared Function GetLoadBuilder3g(Of TDocument As {Document, New})() As SqlLoadBuilderWithContext(Of TDocument)
    Dim documentTypes As IDictionary(Of Guid, DocumentType) = Nothing
    ' The type lookup is built only when TDocument loads DocumentType.
    If BusinessEntityBase.IsPropertyUsedInClass(GetType(TDocument), DocumentTypeDescriptor, BusinessEntityBase.IsPropertyUsedIntentEnum.Load) Then
      documentTypes = OnSiteBusinessEntities.DocumentType.AllDocumentTypes.GuidIndex
    End If

    With New SqlLoadBuilderWithContext(Of TDocument) With {.DatabaseTable = DOCUMENT_DATABASE_TABLE}
      .GetAndSetEntityFactory(Of Guid)(Function() New TDocument, False).AddDataKeyElement(Of Guid)(DocumentIDDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element1 = valueFromDatabase)
      .AddColumn(Of Boolean)(AvailableOfflineDescriptor, Sub(d, valueFromDatabase) d.AvailableOffline = valueFromDatabase)
      .AddColumn(Of String)(PathDescriptor, Sub(d, valueFromDatabase) d.Path = valueFromDatabase)
      .AddColumn(Of String)(DescriptionDescriptor, Sub(d, valueFromDatabase) d.Description = valueFromDatabase)
      ' TryGetValue writes the field directly, so the setter's notifications and access stamping
      ' are skipped. An unknown id leaves the type as Nothing.
      .AddColumn(Of Guid)(DocumentTypeDescriptor, Sub(d As Document, valueFromDatabase As Guid) documentTypes.TryGetValue(valueFromDatabase, d.m_DocumentType))
      .AddColumn(Of Boolean)(SendToClientDescriptor, Sub(d, valueFromDatabase) d.SendToClient = valueFromDatabase)
      .AddColumn(Of Boolean)(SendToServiceProviderDescriptor, Sub(d, valueFromDatabase) d.SendToServiceProvider = valueFromDatabase)
      .AddColumn(Of Date)(CreationTimeDescriptor, Sub(d, valueFromDatabase) d.CreationTime = valueFromDatabase)
      .AddColumn(Of String)(CreatedByDescriptor, Sub(d, valueFromDatabase) d.CreatedBy = valueFromDatabase)
      .AddColumn(Of Integer)(VersionDescriptor, Sub(d, valueFromDatabase) d.Version = valueFromDatabase)
      .AddColumn(Of Date)(FileLastAccessedDescriptor, Sub(d, valueFromDatabase) d.FileLastAccessed = valueFromDatabase)
      .AddColumn(Of String)(FileLastAccessedByDescriptor, Sub(d, valueFromDatabase) d.FileLastAccessedBy = valueFromDatabase)
      .AddColumn(Of Date?)(FileApplicableCreationTimeDescriptor, Sub(d, valueFromDatabase) d.FileApplicableCreationTime = valueFromDatabase)
      .AddColumn(Of Date?)(FileLastWriteTimeUtcCacheDescriptor, Sub(d As Document, valueFromDatabase As Date?) d.FileLastWriteTimeUtcCache = valueFromDatabase)
      .AddColumn(Of String)(NoteDescriptor, Sub(d, valueFromDatabase) d.Note = valueFromDatabase)
      Return .GetSelf
    End With
  End Function

  Public Shared Function GetLoadBuilder() As NewOnSiteSqlLoadBuilder(Of Document)
    Dim loadBuilder As New NewOnSiteSqlLoadBuilder(Of Document)
    Dim documentTypes = OnSiteBusinessEntities.DocumentType.AllDocumentTypes.GuidIndex
    With loadBuilder
      .BusinessEntityConstructorFunction = Function() New Document
      .SqlTable = DOCUMENT_DATABASE_TABLE
      ' The ID field is set directly, so DocumentID returns the stored value. The 3g builder sets
      ' the ID through the data key instead.
      .AddColumn(Of Document, Guid)(DocumentIDDescriptor, Sub(d, valueFromDatabase) d.m_DocumentID = valueFromDatabase)
      .AddColumn(Of Document, Boolean)(AvailableOfflineDescriptor, Sub(d, valueFromDatabase) d.AvailableOffline = valueFromDatabase)
      .AddColumn(Of Document, String)(PathDescriptor, Sub(d, valueFromDatabase) d.Path = valueFromDatabase)
      .AddColumn(Of Document, String)(DescriptionDescriptor, Sub(d, valueFromDatabase) d.Description = valueFromDatabase)
      .AddColumn(Of Document, Guid)(DocumentTypeDescriptor, Sub(d, valueFromDatabase) documentTypes.TryGetValue(valueFromDatabase, d.m_DocumentType))
      .AddColumn(Of Document, Boolean)(SendToClientDescriptor, Sub(d, valueFromDatabase) d.SendToClient = valueFromDatabase)
      .AddColumn(Of Document, Boolean)(SendToServiceProviderDescriptor, Sub(d, valueFromDatabase) d.SendToServiceProvider = valueFromDatabase)
      .AddColumn(Of Document, Date)(CreationTimeDescriptor, Sub(d, valueFromDatabase) d.CreationTime = valueFromDatabase)
      .AddColumn(Of Document, String)(CreatedByDescriptor, Sub(d, valueFromDatabase) d.CreatedBy = valueFromDatabase)
      .AddColumn(Of Document, Integer)(VersionDescriptor, Sub(d, valueFromDatabase) d.Version = valueFromDatabase)
      .AddColumn(Of Document, Date)(FileLastAccessedDescriptor, Sub(d, valueFromDatabase) d.FileLastAccessed = valueFromDatabase)
      .AddColumn(Of Document, String)(FileLastAccessedByDescriptor, Sub(d, valueFromDatabase) d.FileLastAccessedBy = valueFromDatabase)
      .AddColumn(Of Document, Date?)(FileApplicableCreationTimeDescriptor, Sub(d, valueFromDatabase) d.FileApplicableCreationTime = valueFromDatabase)
      .AddColumn(Of Document, Date?)(FileLastWriteTimeUtcCacheDescriptor, Sub(d, valueFromDatabase) d.FileLastWriteTimeUtcCache = valueFromDatabase)
      .AddColumn(Of Document, String)(NoteDescriptor, Sub(d, valueFromDatabase) d.Note = valueFromDatabase)
      .AddColumn(Of Document, GatewayApplicationEnum)(BusinessEntityBase.SynchronisedByGatewayDescriptor, Sub(d, valueFromDatabase) d.SynchronisedByGateway = valueFromDatabase)
    End With
    Return loadBuilder
  End Function

  Public Shared Function Load(documentContainer As IDocumentContainer, sqlConn As SqlConnection, Optional ByVal sqlTrans As SqlTransaction = Nothing, Optional joinTable As String = Nothing) As List(Of Document)
    Dim loadBuilder = GetLoadBuilder()
    ' When joinTable is given, it replaces the container's own reference table.
    loadBuilder.SqlTableJoinQuery = "INNER JOIN " & If(joinTable, documentContainer.DocumentReferenceTable) & " DocRef ON t.DocumentID = DocRef.DocumentID"
    loadBuilder.WhereBuilder.Where("DocRef." & documentContainer.DocumentContainerPrimaryKeyName, Op.Equals, documentContainer.PrimaryKey)
    loadBuilder.Load(sqlConn, sqlTrans)
    Return loadBuilder.LoadedItems
  End Function


  ''' <summary>
  ''' Loads a collection of concurrent bags of tuples of items
  ''' </summary>
  ''' <param name="referenceTableName"></param>
  ''' <param name="referenceTableContainerIdColumnName"></param>
  ''' <param name="containerFilterTableName"></param>
  ''' <param name="containerFilterTableContainerIdColumnName"></param>
  ''' <param name="sqlConn"></param>
  ''' <param name="sqlTrans"></param>
  ''' <returns></returns>
  ''' <remarks>If it were a <see cref="Dictionary(Of Guid, List(Of Document))">Dictionary(Of Guid, List(Of Document))</see>,
  ''' you'd have to iterate twice to get all the keys - taking a rather handsome performance hit as the number of keys increases.
  ''' </remarks>
  Public Shared Function BulkLoad(ByVal referenceTableName As String, ByVal referenceTableContainerIdColumnName As String, ByVal containerFilterTableName As String, containerFilterTableContainerIdColumnName As String, ByVal sqlConn As SqlConnection, Optional ByVal sqlTrans As SqlTransaction = Nothing) As IEnumerable(Of ValueTuple(Of Guid, Document))
    Dim loadBuilder = GetLoadBuilder()

    Dim collector As New ConcurrentBagOfValues(Of Guid, Document)
    loadBuilder.SqlTableJoinQuery = $"INNER JOIN {referenceTableName} DocRef ON {loadBuilder.SqlTableAlias}.DocumentID = DocRef.DocumentID" & Environment.NewLine &
                                    $"INNER JOIN {containerFilterTableName} cft ON DocRef.{referenceTableContainerIdColumnName} = cft.{containerFilterTableContainerIdColumnName}"
    ' Each row adds a (container id, document) pair, so a document linked to several filtered
    ' containers appears once per container.
    loadBuilder.AddColumn(Of Document, Guid)(New BusinessEntityPropertyDescriptor(containerFilterTableContainerIdColumnName, SqlDbType.UniqueIdentifier), Sub(x, valueFromDatabase) collector.Add(valueFromDatabase, x)).TableAlias = "cft"


    loadBuilder.Load(sqlConn, sqlTrans)

    ' The result is materialised so it does not read the collector again.
    Return collector.Select(Function(x) (x.Value1, x.Value2)).ToList
  End Function

  ''' <summary>
  ''' Saves all <see cref="Document">Documents</see> in the given <paramref name="documentContainer">documents container</paramref>.
  ''' </summary>
  ''' <param name="documentContainer"></param>
  ''' <param name="sqlTrans"></param>
  ''' <returns></returns>
  ''' <remarks>Also saves any new or updated references to this <paramref name="documentContainer">container</paramref> in the database.</remarks>
  Public Shared Function Save(documentContainer As IDocumentContainer, ByVal sqlTrans As SqlTransaction) As Integer
    ' The connection is taken from the transaction, so this overload requires a transaction.
    If sqlTrans Is Nothing Then Throw New ArgumentNullException("sqlTrans", "Cannot save Documents while the transaction is nothing.")
    Return Save(documentContainer, sqlTrans.Connection, sqlTrans)
  End Function


  ''' <summary>
  ''' Saves all <see cref="Document">Documents</see> in the given <paramref name="documentContainer">documents container</paramref>.
  ''' </summary>
  ''' <param name="documentContainer"></param>
  ''' <param name="sqlTrans"></param>
  ''' <returns></returns>
  ''' <remarks>Also saves any new or updated references to this <paramref name="documentContainer">container</paramref> in the database.</remarks>
  Public Shared Function Save(documentContainer As IDocumentContainer, ByVal sqlConn As SqlConnection, Optional ByVal sqlTrans As SqlTransaction = Nothing) As Integer
    If documentContainer Is Nothing Then
      Throw New ArgumentNullException(NameOf(documentContainer), "Cannot save Documents while the documentContainer is nothing.")
    Else
      Dim saveCount = 0

      ' Deletions go first, each link before its record, so the IsUsed check in SaveDeleted no
      ' longer sees the link being removed.
      For Each document In documentContainer.Documents.DeletedObjects
        saveCount += document.SaveDeletedReference(documentContainer, sqlConn, sqlTrans)
        saveCount += document.SaveDeleted(documentContainer, sqlConn, sqlTrans)
      Next

      ' Document rows are written before the new links, so each Documents row exists by the time a
      ' link row refers to it.
      For Each document In documentContainer.Documents
        document.SaveDocument(sqlConn, sqlTrans)
      Next

      ' Only entities still in the insert bucket get a new link row. Existing links are left as
      ' they are.
      If documentContainer.Documents.HasPendingInsertedEntities Then
        For Each document In documentContainer.Documents.InsertBucket
          saveCount += document.SaveCreatedReference(documentContainer, sqlConn, sqlTrans)
        Next
      End If

      Return saveCount
    End If
  End Function

  Public Function SaveDocument(ByVal sqlConn As SqlConnection, Optional ByVal sqlTrans As SqlTransaction = Nothing) As Integer
    Dim saveCount As Integer = 0
    ' IsSaving stops a second pass from saving the same document again. BeginSaveEntity runs first
    ' so the file is copied in before the row is written.
    If Me.PersistenceState = IPersistenceState.PersistenceStateEnum.Created And Not Me.IsSaving Then
      Me.BeginSaveEntity()
      saveCount += Me.SaveCreated(sqlConn, sqlTrans)
    ElseIf Me.PersistenceState = IPersistenceState.PersistenceStateEnum.Updated And Not Me.IsSaving Then
      Me.BeginSaveEntity()
      saveCount += Me.SaveModified(sqlConn, sqlTrans)
    End If

    ' History is saved in every state, including when the document row itself needs no write.
    saveCount += Me.SaveDependencies(sqlConn, sqlTrans)
    Return saveCount
  End Function

  Private Function SaveCreated(ByVal sqlConn As SqlConnection, ByVal sqlTrans As SqlTransaction) As Integer
    'In this class, these entities are mutually exclusive
    Dim saveCount As Integer = 0
    If Me.PersistenceState = IPersistenceState.PersistenceStateEnum.Created Then
      With New OnSiteSaveCreatedSqlBuilder(Me)
        .AddColumn(DocumentIDDescriptor, DocumentID)
        .AddColumn(AvailableOfflineDescriptor, AvailableOffline)
        .AddColumn(PathDescriptor, Path)
        .AddColumn(DescriptionDescriptor, Description)
        ' A document without a type throws NullReferenceException here. Validate reports a missing
        ' type before this point.
        .AddColumn(DocumentTypeDescriptor, Me.DocumentType().TypeID)
        .AddColumn(SendToClientDescriptor, SendToClient)
        .AddColumn(SendToServiceProviderDescriptor, SendToServiceProvider)
        .AddColumn(CreationTimeDescriptor, CreationTime)
        .AddColumn(CreatedByDescriptor, CreatedBy)
        .AddColumn(VersionDescriptor, Version)
        .AddColumn(FileLastAccessedDescriptor, FileLastAccessed)
        .AddColumn(FileLastAccessedByDescriptor, FileLastAccessedBy)
        .AddColumn(FileApplicableCreationTimeDescriptor, Me.FileApplicableCreationTime)
        .AddColumn(FileLastWriteTimeUtcCacheDescriptor, Me.FileLastWriteTimeUtcCache)
        .AddColumn(NoteDescriptor, Me.Note)
        .AddColumn(BusinessEntityBase.SynchronisedByGatewayDescriptor, MyBase.SynchronisedByGateway)
        saveCount = .UpdateDatabase(DOCUMENT_DATABASE_TABLE, sqlConn, sqlTrans)

        ' The offline sync entry is written in the same transaction as the insert.
        saveCount += OfflineSyncLog.Insert(Me, OfflineSyncLog.ActionEnum.Insert, sqlConn, sqlTrans)
      End With
    End If
    Return saveCount
  End Function

  Protected Function SaveCreatedReference(ByVal documentContainer As IDocumentContainer, ByVal sqlConn As SqlConnection, ByVal sqlTrans As SqlTransaction) As Integer
    Dim saveCount As Integer
    Dim parentIdColumn = New BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier) With {.DatabaseColumnName = documentContainer.DocumentContainerPrimaryKeyName}

    With New OnSiteSaveCreatedReferenceSqlBuilder
      .AddColumn(DocumentIDDescriptor, Me.DocumentID)
      .AddColumn(parentIdColumn, documentContainer.PrimaryKey)
      saveCount = .UpdateDatabase(documentContainer.DocumentReferenceTable, sqlConn, sqlTrans)
    End With

    ' Each link gets its own offline sync entry, separate from the document's entry.
    Return saveCount + OfflineSyncLog.InsertDocumentReference(documentContainer, Me, OfflineSyncLog.ActionEnum.Insert, sqlConn, sqlTrans)
  End Function

  Private Function SaveDeleted(ByVal documentContainer As IDocumentContainer, ByVal sqlConn As SqlConnection, ByVal sqlTrans As SqlTransaction) As Integer
    Dim saveCount As Integer = 0
    Dim sql As New StringBuilder(256)
    'Delete all JobDocumentDatabuildUdf's that correspond to this 
    Dim doc As SqlParameter = DataHelperModule.CreateNewSqlParameter(JobDocumentDatabuildUdf.DocumentDescriptor, Me.DocumentID, Nothing)
    ' These rows are removed whether or not the document itself is deleted below.
    sql.AppendLine(String.Format("DELETE FROM {0}", "JobDocumentDatabuildUdf"))
    sql.Append(String.Format("WHERE {0} = {1}", JobDocumentDatabuildUdf.DocumentDescriptor.DatabaseColumnName, doc.ParameterName))

    Using sqlCom As New SqlCommand(sql.ToString, sqlConn, sqlTrans)
      sqlCom.Parameters.Add(doc)
      saveCount += sqlCom.ExecuteNonQuery
    End Using

    sql = Nothing

    Using sqlCom As New SqlCommand() With {.Connection = sqlConn, .Transaction = sqlTrans},
          sqlComCount As New SqlCommand() With {.Connection = sqlConn, .Transaction = sqlTrans}

      sqlCom.CommandText = String.Format("DELETE FROM {0} WHERE {1} = @{1}", DOCUMENT_DATABASE_TABLE, DocumentIDDescriptor.DatabaseColumnName)
      sqlCom.Parameters.AddDescriptor(DocumentIDDescriptor).Value = Me.DocumentID

      ' This query runs after the DELETE, so the document's own row no longer counts. A result of
      ' 0 means no other document or historic file uses the same path, and only then is the file
      ' scheduled for deletion.
      With New StringBuilder(128)
        .AppendLine("SELECT COUNT(*) ")
        .AppendLine("WHERE EXISTS (SELECT NULL FROM [Documents] WHERE DocumentPath = @DocumentPath) OR ")
        .AppendLine("      EXISTS (SELECT NULL FROM [DocumentHistoricFile] WHERE OnSitePath = @DocumentPath)")
        sqlComCount.CommandText = .ToString
      End With

      sqlComCount.Parameters.AddDescriptor(PathDescriptor).Value = Me.Path

      ' SaveDeletedReference has already removed the link to this container. The record, its
      ' history and possibly its file are therefore dropped only when no other owner links to the
      ' document.
      If Not Me.IsUsed(sqlConn, sqlTrans) Then

        'Old code returned m_PreviousVersions and FORCED the list ;_;
        EnsurePreviousVersionsAreLateLoaded(sqlConn, sqlTrans)
        ' History rows are removed before the Documents row. They are loaded through the caller's
        ' transaction, so pending changes are seen.
        Me.PreviousVersions.RemoveAll()
        saveCount += DocumentHistoricFile.Save(Me, sqlConn, sqlTrans)

        saveCount += sqlCom.ExecuteNonQuery
        saveCount += OfflineSyncLog.Insert(Me, OfflineSyncLog.ActionEnum.Delete, sqlConn, sqlTrans)
        'If the file path is valid for deletion (a FileName is documenting the path). Then we should schedule the file to be deleted.
        m_SafeToDeleteFile = CInt(sqlComCount.ExecuteScalar) = 0
      End If
    End Using

    Return saveCount
  End Function

  Private Function SaveDeletedReference(ByVal documentContainer As IDocumentContainer, ByVal sqlConn As SqlConnection, ByVal sqlTrans As SqlTransaction) As Integer
    Dim saveCount As Integer = 0

    With New StringBuilder(128)
      ' Removes only the link between this document and this container. Links to other owners
      ' remain.
      .Append("DELETE FROM ").AppendLine(documentContainer.DocumentReferenceTable)
      .Append("WHERE  ").Append(documentContainer.DocumentContainerPrimaryKeyName).AppendLine(" = @ParentID AND ")
      .Append("       DocumentID = @DocumentID")

      Using sqlCom As New SqlCommand(.ToString, sqlConn, sqlTrans)
        sqlCom.Parameters.Add("@DocumentID", SqlDbType.UniqueIdentifier).Value = Me.DocumentID
        sqlCom.Parameters.Add("@ParentID", SqlDbType.UniqueIdentifier).Value = documentContainer.PrimaryKey
        saveCount += sqlCom.ExecuteNonQuery
      End Using
    End With

    saveCount += OfflineSyncLog.InsertDocumentReference(documentContainer, Me, OfflineSyncLog.ActionEnum.Delete, sqlConn, sqlTrans)

    Return saveCount
  End Function

  ''' <summary>
  ''' States whether this Document is referenced by any of the <see cref="DocumentReferenceTables">document reference tables</see>.
  ''' </summary>
  Public Function IsUsed(ByVal sqlConn As SqlConnection, Optional ByVal sqlTrans As SqlTransaction = Nothing) As Boolean
    ' Any stops at the first table that references the document, so this runs at most one query
    ' per listed table.
    Return DocumentReferenceTables.Any(Function(dt) DependencyInTable(sqlConn, sqlTrans, dt, "DocumentID"))
  End Function

  Private Function DependencyInTable(ByVal sqlConn As SqlConnection, ByVal sqlTrans As SqlTransaction, ByVal tableName As String, Optional ByVal fieldName As String = "DocumentID") As Boolean
    Return DoesValueOccurInTable(tableName, fieldName, DocumentID, sqlConn, sqlTrans, "dbo")
  End Function

  ''' <summary>
  ''' Saves any dependencies associated with this particular Document.
  ''' </summary>
  ''' <param name="sqlConn"></param>
  ''' <param name="sqlTrans"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Protected Function SaveDependencies(ByVal sqlConn As SqlConnection, ByVal sqlTrans As SqlTransaction) As Integer
    Dim saveCount As Integer = 0
    If ArePreviousVersionsLoaded() Then
      saveCount += DocumentHistoricFile.Save(Me, sqlConn, sqlTrans)
    End If

    Return saveCount
  End Function

  Protected Function SaveModified(ByVal sqlConn As SqlConnection, ByVal sqlTrans As SqlTransaction) As Integer
    Dim saveCount As Integer = 0
    If Me.PersistenceState = IPersistenceState.PersistenceStateEnum.Updated Then

      With New OnSiteSaveModifiedSqlBuilder(Me)

        .AddColumn(AvailableOfflineDescriptor, AvailableOffline)
        .AddColumn(PathDescriptor, Path)
        .AddColumn(DescriptionDescriptor, Description)
        .AddColumn(DocumentTypeDescriptor, Me.DocumentType().TypeID)
        .AddColumn(SendToClientDescriptor, SendToClient)
        .AddColumn(SendToServiceProviderDescriptor, SendToServiceProvider)
        .AddColumn(CreationTimeDescriptor, CreationTime)
        .AddColumn(CreatedByDescriptor, CreatedBy)
        .AddColumn(VersionDescriptor, Version)
        .AddColumn(FileLastAccessedDescriptor, FileLastAccessed)
        .AddColumn(FileLastAccessedByDescriptor, FileLastAccessedBy)
        .AddColumn(FileApplicableCreationTimeDescriptor, Me.FileApplicableCreationTime)
        .AddColumn(FileLastWriteTimeUtcCacheDescriptor, Me.FileLastWriteTimeUtcCache)
        .AddColumn(NoteDescriptor, Me.Note)
        ' After the update runs, the post-save function adds an offline sync entry for the
        ' SynchronisedByGateway change.
        .AddColumn(BusinessEntityBase.SynchronisedByGatewayDescriptor, MyBase.SynchronisedByGateway) _
            .AddPostSaveFunction(Function(conn, trans) OfflineSyncLog.Insert(Me, BusinessEntityBase.SynchronisedByGatewayDescriptor, OfflineSyncLog.ActionEnum.Update, conn, trans))

        ' Rows are matched by DocumentID, which is itself never updated.
        .AddPrimaryKey(DocumentIDDescriptor, Me.DocumentID)
        saveCount += .UpdateDatabase(DOCUMENT_DATABASE_TABLE, sqlConn, sqlTrans)

      End With
    End If

    Return saveCount
  End Function

  Protected Overloads Shared Function IsPropertyUsedInClass(ByVal propertyDescriptor As BusinessEntityPropertyDescriptor,
                                                            ByVal intent As BusinessEntityBase.IsPropertyUsedIntentEnum) As Boolean
    ' SynchronisedByGateway always counts as used, whatever the base class decides.
    If propertyDescriptor Is BusinessEntityBase.SynchronisedByGatewayDescriptor Then
      Return True
    Else
      Return BusinessEntityBase.IsPropertyUsedInClass(propertyDescriptor, intent)
    End If
  End Function

#End Region

#Region " Validation and Permissions "

  Protected Overrides Function IsBusinessRuleCompliant(ByVal permissionAssister As PermissionAssister) As Boolean
    If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then
      Return False
    Else
      ' Creating a document needs a readable source file outside the managed working directory,
      ' tested with a case-insensitive prefix. A file already inside that directory is refused.
      If permissionAssister.PermissionRequest = PermissionRequestEnum.Create Then
        If String.IsNullOrEmpty(SourceFullPath) Then
          Return False
        ElseIf SourceFullPath.StartsWith(Connectivity.GetFilesWorkingDirectory, StringComparison.CurrentCultureIgnoreCase) Then
          Return False
        ElseIf Not File.Exists(SourceFullPath) Then
          Return False
        ElseIf Directory.Exists(SourceFullPath) OrElse File.GetAttributes(SourceFullPath).HasFlag(FileAttributes.Directory) Then
          Return False
        End If
      End If
      Return True
    End If
  End Function

  Protected Overrides Function GetNewPermissionRetriever() As PermissionRetriever
    Return New DocumentPermissionRetriever
  End Function

  Public Overrides Sub Validate()
    MyBase.Validate()
    ValidateStringProperty(DescriptionDescriptor, m_Description)
    ValidateDocumentType()
    ValidateDateProperty(FileLastAccessedDescriptor, m_FileLastAccessed)
    ValidateStringProperty(FileLastAccessedByDescriptor, m_FileLastAccessedBy)
    ValidateSourceFullPath()
    ValidateStringProperty(NoteDescriptor, m_Note)
  End Sub

  Private Sub ValidateDocumentType()
    Dim errorMessage As String = Nothing
    ' Nothing and the EmptyDocumentType placeholder both count as having no type.
    If Me.DocumentType Is Nothing Or Me.DocumentType Is OnSiteBusinessEntities.DocumentType.EmptyDocumentType Then
      errorMessage = "Document Type cannot be nothing."
    End If
    ' The same message, or Nothing to clear it, is set on both the type and its description so
    ' that either bound field shows it.
    SetError(DocumentTypeDescriptor, errorMessage)
    SetError(DocumentTypeDescriptionDescriptor, errorMessage)
  End Sub

  ''' <summary>
  ''' Source path rules apply only to new documents that are not being loaded. In every other case
  ''' the error is cleared.
  ''' </summary>
  Private Sub ValidateSourceFullPath()
    If Me.PersistenceState = IPersistenceState.PersistenceStateEnum.Created And Not IsLoading Then
      If String.IsNullOrWhiteSpace(SourceFullPath) Then
        SetError(SourceFullPathDescriptor, "No source Files selected.")
      ElseIf Not File.Exists(SourceFullPath) Then
        SetError(SourceFullPathDescriptor, "File " & SourceFullPath & " does not exist, or you do not have sufficient permissions to read it.")
      ElseIf SourceFullPath.StartsWith(Connectivity.GetFilesWorkingDirectory, StringComparison.CurrentCultureIgnoreCase) Then
        SetError(SourceFullPathDescriptor, "Invalid source folder. You cannot move files already in OnSite's managed folder.")
      Else
        SetError(SourceFullPathDescriptor, Nothing)
      End If
    Else
      SetError(SourceFullPathDescriptor, Nothing)
    End If
  End Sub

  Private Class DocumentPermissionRetriever
    Inherits PermissionRetriever(Of Document)

    Protected Overrides Function GetViewPermissionId(ByVal businessEntity As Document, ByVal permissionAssister As PermissionAssister) As String
      ' Without a type, no view permission id is returned.
      If businessEntity.DocumentType Is Nothing Then
        Return Nothing
      Else
        Return BusinessEntityBase.GetPermissionRetriever(businessEntity.DocumentType).GetPermissionId(businessEntity.DocumentType, PermissionRequestEnum.View, permissionAssister)
      End If
    End Function

    Protected Overrides Function GetAccessPermissionId(ByVal businessEntity As Document, ByVal permissionAssister As MethodPermissionAssister) As String
      ' Opening the linked file needs the same permission as viewing the document type. Other
      ' methods return no id.
      If String.Equals(permissionAssister.Name, OpenLinkedFileDescriptor.Name) Then
        Return GetViewPermissionId(businessEntity, permissionAssister)
      Else
        Return Nothing
      End If
    End Function
  End Class

#End Region

#Region " Members "

  ''' <summary>
  ''' Never written to the database. Nothing means the file has not been checked yet, which
  ''' CalculateFileExists relies on.
  ''' </summary>
  Private _FileExists As Boolean?
  ''' <summary>
  ''' States if the <see cref="Document">Document</see>'s file exists. Is never to be saved - but a convenient holder of knowledge of a file existing.
  ''' </summary>
  ''' <remarks>Please note that this value represents this document's file's existence in the last instance that this quantity was calculated.
  ''' It is intended to be a fast reference "talking point" for the file's existence.</remarks>
  <BusinessEntityPropertyDescriptor()>
  Public Property FileExists As Boolean?
    Get
      Return Me._FileExists
    End Get
    Set(ByVal value As Boolean?)
      Me._FileExists = value
    End Set
  End Property

  Public Shared ReadOnly FileExistsDescriptor As BusinessEntityPropertyDescriptor

  Private _MoveOption As DocumentMoveOptionsEnum?
  ''' <summary>
  ''' Nothing or Copy keeps the source file. Only Move makes EndSaveEntityInternal delete it.
  ''' </summary>
  Public Property MoveOption As DocumentMoveOptionsEnum?
    Get
      Return Me._MoveOption
    End Get
    Set(ByVal value As DocumentMoveOptionsEnum?)
      Me._MoveOption = value
    End Set
  End Property

  ''' <summary>
  ''' Not a database column. It holds the file's location only between import and save.
  ''' </summary>
  Private _SourceFullPath As String
  ''' <summary>
  ''' The full path of the source <see cref="Document">Document</see>.
  ''' </summary>
  ''' <remarks>This will be the location on the local drive of the document prior to be copied, imported and/or signed into OnSite by the User.</remarks>
  <BusinessEntityPropertyDescriptor()>
  Public Property SourceFullPath As String
    Get
      Return Me._SourceFullPath
    End Get
    Set(ByVal value As String)
      Me._SourceFullPath = value
    End Set
  End Property

  ''' <summary>
  ''' The descriptor for <see cref="SourceFullPath">SourceFullPath</see>
  ''' </summary>
  ''' <remarks></remarks>
  Public Shared ReadOnly SourceFullPathDescriptor As BusinessEntityPropertyDescriptor

  <BusinessEntityPropertyDescriptor()>
  Public Property IsSynchronisedWithClientPortal As Boolean
    Get
      ' Stored as ClientPortal membership in SynchronisedByGateway, so it is saved through that
      ' column.
      Return MyBase.SynchronisedByGateway.Contains(GatewayApplicationEnum.ClientPortal)
    End Get
    Set(ByVal value As Boolean)
      If value <> IsSynchronisedWithClientPortal Then
        If value Then
          MyBase.SynchronisedByGateway.Add(GatewayApplicationEnum.ClientPortal)
        Else
          MyBase.SynchronisedByGateway.Remove(GatewayApplicationEnum.ClientPortal)
        End If
        ' Raises an entity-level change rather than a property change for this descriptor.
        Me.OnEntityChanged()
      End If
    End Set
  End Property
  Public Shared ReadOnly IsSynchronisedWithClientPortalDescriptor As BusinessEntityPropertyDescriptor

#End Region

#Region " Offline Sync "

  ''' <summary>
  ''' Offline sync entries are keyed by DocumentID in the Documents table.
  ''' </summary>
  ReadOnly Property PrimaryKey As Guid Implements IPrimaryKey(Of Guid).PrimaryKey
    Get
      Return DocumentID
    End Get
  End Property

  ReadOnly Property OfflineSyncTableName As String Implements OfflineSyncLog.IOfflineSynchronisable.OfflineSyncTableName
    Get
      Return DOCUMENT_DATABASE_TABLE
    End Get
  End Property

#End Region

End Class
