' Represents one archived version of a document's file, stored as a row in the
' DocumentHistoricFile table and as a file under the files working directory, keyed by a relative
' on-site path. The shared Save and Load functions work through a parent Document's
' PreviousVersions collection, sending each entry to SaveDeleted, SaveCreated or SaveModified by
' its persistence state. The overridden begin and end save hooks handle the disk side of a save:
' they copy a source file in before the row is written, and afterwards delete the source on a move
' or delete an orphaned archived file. SaveDeleted and EndSaveEntityInternal share the
' m_SafeToDeleteFile flag, so the file removal depends on SaveDeleted running first in the same
' save cycle.
Option Strict On

Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports FenvoRix.Foundation

Public Class DocumentHistoricFile
    Inherits OnSiteBusinessEntityBase


#Region "Public Constants and shared ReadOnly Property Descriptors"

    Public Const DOCUMENT_HISTORIC_FILE_DATABASE_TABLE As String = "DocumentHistoricFile"

    Public Shared ReadOnly HistoricFileIDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DocumentHistoricFile, Guid)(Function(x) x.HistoricFileID)
    Public Shared ReadOnly VersionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DocumentHistoricFile, Integer)(Function(x) x.Version)
    Public Shared ReadOnly OnSitePathDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DocumentHistoricFile, String)(Function(x) x.OnSitePath)
    Public Shared ReadOnly FullDirectoryDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DocumentHistoricFile, String)(Function(x) x.FullDirectory)
    Public Shared ReadOnly FullPathDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DocumentHistoricFile, String)(Function(x) x.FullPath)
    Public Shared ReadOnly FileNameDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DocumentHistoricFile, String)(Function(x) x.FileName)

    Public Shared ReadOnly CreationTimeDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DocumentHistoricFile, Date)(Function(x) x.CreationTime)
    Public Shared ReadOnly CreatedByDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DocumentHistoricFile, String)(Function(x) x.CreatedBy)
    Public Shared ReadOnly DocumentDescriptionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DocumentHistoricFile, String)(Function(x) x.DocumentDescription)
    Public Shared ReadOnly NoteDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DocumentHistoricFile, String)(Function(x) x.Note)
    Public Shared ReadOnly FileLastWriteTimeUtcCacheDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Document, Date?)(Function(x) x.FileLastWriteTimeUtcCache)
    Public Shared ReadOnly SourceFullPathDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Document, String)(Function(x) x.SourceFullPath)


#End Region

#Region "Events"

#End Region

#Region "Member Variables"

    Private m_SafeToDeleteFile As Boolean
    ''' <summary>
    ''' Each new instance gets its own identifier at construction, so a created entity always has a
    ''' usable non-empty key before anything assigns one.
    ''' </summary>
    Private m_HistoricFileID As Guid = Guid.NewGuid
    Private m_Version As Integer
    Private m_OnSitePath As String = String.Empty
    Private m_CreationTime As Date
    Private m_CreatedBy As String
    Private m_DocumentDescription As String
    Private m_Note As String
    Private m_FileLastWriteTimeUtcCache As Date?

#End Region


#Region "Constructors"


#End Region

#Region "Public  Properties"

    ''' <summary>
    ''' The key can be replaced only while the entity is still in the Created state, and it can
    ''' never be Guid.Empty; assigning the current value again is a no-op and does not check state.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
    Public Property HistoricFileID As Guid
        <DebuggerStepThrough()>
        Get
            Return m_HistoricFileID
        End Get
        Set(value As Guid)
            If value = Guid.Empty Then Throw New ArgumentException("Cannot set " & HistoricFileIDDescriptor.Name & " to Guid.Empty.", HistoricFileIDDescriptor.Name)
            If Not Object.Equals(value, m_HistoricFileID) Then
                If Me.PersistenceState <> Foundation.IPersistenceState.PersistenceStateEnum.Created Then _
                    Throw New InvalidOperationException("Can only set the " & HistoricFileIDDescriptor.Name & " when the PersistanceState = Created.")

                m_HistoricFileID = value
                OnPropertyChanged(HistoricFileIDDescriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' The state check runs before the equality test, so assigning even the same value after the
    ''' entity has been persisted throws. The value is stored first and then checked against the
    ''' descriptor's minimum of 1.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.Int, MinInteger:=1)>
    Public Property Version As Integer
        <DebuggerStepThrough()>
        Get
            Return m_Version
        End Get
        Set(value As Integer)
            If Me.PersistenceState <> Foundation.IPersistenceState.PersistenceStateEnum.Created Then _
                Throw New InvalidOperationException("Can only set the " & HistoricFileIDDescriptor.Name & " when the PersistanceState = Created.")
            If Not Object.Equals(value, m_Version) Then
                m_Version = value
                ValidateIntegerProperty(VersionDescriptor, m_Version)
                OnPropertyChanged(VersionDescriptor)
            End If
        End Set
    End Property


    ''' <summary>
    ''' The path to the document starting in the files working directory
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=250)>
    Public Property OnSitePath As String
        <DebuggerStepThrough()>
        Get
            Return m_OnSitePath
        End Get
        Set(value As String)
            If PersistenceState <> Foundation.IPersistenceState.PersistenceStateEnum.Created Then _
                ThrowCantSetPropertyOnSitePath()
            If Not String.IsNullOrEmpty(value) Then
                value = value.Trim
            End If

            If Not String.Equals(value, m_OnSitePath) Then
                m_OnSitePath = value
                ValidateStringProperty(OnSitePathDescriptor, m_OnSitePath)
                OnPropertyChanged(OnSitePathDescriptor)
                OnPropertyChanged(FullDirectoryDescriptor)
                OnPropertyChanged(FullPathDescriptor)
                OnPropertyChanged(FileNameDescriptor)
            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor>
    Public ReadOnly Property FullDirectory As String
        Get
            Dim output As New StringBuilder(OnSitePath)
            ' Removes the file name text from the end of the on-site path. For example,
            ' "\Docs\A\report.pdf" becomes "\Docs\A\", and the trailing separator is then
            ' trimmed to give "\Docs\A".
            output.Length -= FileName.Length
            Return output.ToString.TrimEnd(Path.DirectorySeparatorChar)
        End Get
    End Property

    <BusinessEntityPropertyDescriptor>
    Public ReadOnly Property FullPath As String
        Get
            Return Path.Combine(OnSiteBusinessEntityBase.Connectivity.GetFilesWorkingDirectory, OnSitePath.TrimStart(Path.DirectorySeparatorChar))
        End Get
    End Property

    <BusinessEntityPropertyDescriptor>
    Public ReadOnly Property FileName As String
        Get
            Return Path.GetFileName(OnSitePath)
        End Get
    End Property

    ''' <summary>
    ''' Time stamp of when the document was archived
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.DateTime)>
    Public Property CreationTime As Date
        <DebuggerStepThrough()>
        Get
            Return m_CreationTime
        End Get
        Set(value As Date)
            If Not Date.Equals(value, m_CreationTime) Then
                m_CreationTime = value
                ValidateDateProperty(CreationTimeDescriptor, m_CreationTime)
                OnPropertyChanged(CreationTimeDescriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Attribution of who created this document
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, maxlength:=50)>
    Public Property CreatedBy As String
        <DebuggerStepThrough()>
        Get
            Return m_CreatedBy
        End Get
        Set(value As String)
            If Not String.IsNullOrEmpty(value) Then
                value = value.Trim
            End If
            If value IsNot Nothing AndAlso value.Length > CreatedByDescriptor.MaxLength Then
                value = value.Substring(0, CreatedByDescriptor.MaxLength)
            End If
            If Not String.Equals(value, m_CreatedBy) Then
                m_CreatedBy = value
                ValidateStringProperty(CreatedByDescriptor, m_CreatedBy)
                OnPropertyChanged(CreatedByDescriptor)

            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, maxlength:=150)>
    Public Property DocumentDescription As String
        Get
            Return m_DocumentDescription
        End Get
        Set(value As String)
            If Not String.IsNullOrEmpty(value) Then
                value = value.Trim
            End If
            If Not String.Equals(value, m_DocumentDescription) Then
                m_DocumentDescription = value
                ValidateStringProperty(DocumentDescriptionDescriptor, m_DocumentDescription)
                OnPropertyChanged(DocumentDescriptionDescriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only this string column is declared nullable; the null or empty check before Trim lets
    ''' Nothing through unchanged.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, isnullable:=True, maxlength:=250)>
    Public Property Note As String
        Get
            Return m_Note
        End Get
        Set(value As String)
            If Not String.IsNullOrEmpty(value) Then
                value = value.Trim
            End If
            If Not String.Equals(value, m_Note) Then
                m_Note = value
                ValidateStringProperty(NoteDescriptor, m_Note)
                OnPropertyChanged(NoteDescriptor)
            End If
        End Set
    End Property


    ''' <summary>
    ''' A cache of last modified time stamp of the file both in the database and locally, in UTC.
    ''' File system time is precise to 100 nanoseconds, while datetime is precise to 3 milliseconds.
    ''' If we save the file system last modified date directly into dateteime of sql, we will lose precision.
    ''' Instead we store the time truncated to whole seconds.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.DateTime, IsNullable:=True, EditableOffline:=False)>
    Public Property FileLastWriteTimeUtcCache As Date?
        <DebuggerStepThrough()>
        Get
            Return m_FileLastWriteTimeUtcCache
        End Get
        Private Set(value As Date?)
            If Not value.Equals(m_FileLastWriteTimeUtcCache) Then
                m_FileLastWriteTimeUtcCache = value
                OnPropertyChanged(Document.FileLastWriteTimeUtcCacheDescriptor)
            End If
        End Set
    End Property


    ''' <summary>
    ''' If set before save the document will either move or copy.
    ''' </summary>
    Public Property MoveOption As DocumentMoveOptionsEnum?

    ''' <summary>
    ''' If a document has been imported for this versions rich text content, this should point to it.
    ''' </summary>
    <BusinessEntityPropertyDescriptor()>
    Public Property SourceFullPath As String

#End Region


#Region "Public Functions and Subs"

    ''' <summary>
    ''' Returns the file that currently holds the content. An entity that has not been saved yet may
    ''' not have its archived copy on disk, so it points at SourceFullPath when one is set;
    ''' otherwise, and for any persisted entity, it points at FullPath.
    ''' </summary>
    Public Function GetPreferredFullFilePath() As String

        If PersistenceState <> Foundation.IPersistenceState.PersistenceStateEnum.Created Then
            Return FullPath
        ElseIf Not String.IsNullOrEmpty(SourceFullPath) Then
            Return SourceFullPath
        Else
            Return FullPath
        End If
    End Function


    ''' <summary>
    ''' Sets FileLastWriteTimeUTCACahce to the file system time.
    ''' </summary>
    Public Sub CalculateFileLastWriteTimeUtcCache()
        ' Refresh makes sure Exists and LastWriteTimeUtc come from the file system as it is now.
        Dim fi As New IO.FileInfo(FullPath)
        fi.Refresh()
        If fi.Exists Then
            Dim was As Date = fi.LastWriteTimeUtc
            ' Removes the sub-second part by subtracting the remainder of the ticks modulo one
            ' second (10,000,000 ticks). For example, a write time of 12:00:05.7 has 7,000,000
            ' ticks removed and becomes 12:00:05.0, which a SQL DateTime column stores without
            ' loss.
            FileLastWriteTimeUtcCache = was.AddTicks(-(was.Ticks Mod TimeSpan.FromSeconds(1).Ticks))
        Else
            ' A missing file clears the cache to Nothing rather than keeping a stale time.
            FileLastWriteTimeUtcCache = Nothing
        End If

    End Sub

#End Region


#Region "Protected Functions and Subs"


    ''' <summary>
    ''' Overridable, so a derived class can change how an attempt to set OnSitePath outside the
    ''' Created state is reported.
    ''' </summary>
    Protected Overridable Sub ThrowCantSetPropertyOnSitePath()
        Throw New InvalidOperationException("Can only set the " & OnSitePathDescriptor.Name & " when the PersistanceState = Created.")
    End Sub

    ''' <summary>
    ''' Copy the file if one exists
    ''' </summary>
    Protected Overrides Sub BeginSaveEntityInternal()
        ' The copy happens only for a new entity that has a source file present and no file yet at
        ' its own destination. An existing destination is never overwritten, and the copy call
        ' itself also refuses to overwrite.
        MyBase.BeginSaveEntityInternal()

        ' If this is a different source file than existing then copy it
        If PersistenceState = Foundation.IPersistenceState.PersistenceStateEnum.Created And
                Not String.IsNullOrEmpty(SourceFullPath) AndAlso
                (IO.File.Exists(SourceFullPath) And
                Not IO.File.Exists(FullPath)) Then
            Try
                Dim destinationDirectory As String = Path.GetDirectoryName(FullPath)
                ' The destination folder is created on demand, so the first version stored under a
                ' new on-site folder does not fail to copy.
                If Not CsDirectory.PathExists(destinationDirectory, Connectivity.FileSystemTimeout) Then Directory.CreateDirectory(destinationDirectory)
                IO.File.Copy(SourceFullPath, FullPath, False)

                ' CreationTime records the local time at which the archive copy was made, so it
                ' reflects the copy rather than the source file's own timestamps.
                CreationTime = Date.Now
            Catch ex As Exception
                ' Any failure in creating the folder or copying is wrapped with the
                ' CopyingSourceFileIntoProgram interaction type, which stops the rest of the save.
                Throw New HistoricDocumentInteractionException(HistoricDocumentInteractionException.InteractionTypeEnum.CopyingSourceFileIntoProgram,
                                                     Me, ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Delete the source file as we are moving.
    ''' </summary>
    Protected Overrides Sub EndSaveEntityInternal()
        MyBase.EndSaveEntityInternal()
        ' Object.Equals returns False when MoveOption is Nothing, so only an explicit Move deletes
        ' the source. The existence check avoids an error when the source file is already gone.
        If Object.Equals(MoveOption, DocumentMoveOptionsEnum.Move) And
            Not String.IsNullOrEmpty(SourceFullPath) AndAlso
            IO.File.Exists(SourceFullPath) Then
            ' If this is a move of a temp file, then clear out the source file.
            Try
                IO.File.Delete(SourceFullPath)
            Catch ex As Exception
                Throw New HistoricDocumentInteractionException(HistoricDocumentInteractionException.InteractionTypeEnum.DeletingSourceFile,
                                        Me, ex)
            End Try
            ' Clearing the source path after the delete prevents a later save from trying to copy
            ' or delete the same file again.
            SourceFullPath = Nothing
        End If

        ' The flag is set only by SaveDeleted when no remaining row references this on-site path.
        ' It is reset after use so a later save of the same instance does not delete the file
        ' again.
        If m_SafeToDeleteFile Then
            Foundation.CsDirectory.SafeDeleteFile(FullPath)
            m_SafeToDeleteFile = False
        End If

    End Sub

    ''' <summary>
    ''' Builds a loader that creates a fresh entity for each row and assigns columns through
    ''' setters. The fresh entities are still in the Created state, which lets the key, version and
    ''' path setters accept their values. Only rows whose DocumentID equals the containing
    ''' document's primary key are read.
    ''' </summary>
    Public Shared Function Load(containingDocument As Document, sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As BusinessEntityCollection(Of DocumentHistoricFile)
        Dim output As New BusinessEntityCollection(Of DocumentHistoricFile)
        Dim lb As New NewOnSiteSqlLoadBuilder(Of DocumentHistoricFile)
        With lb
            .BusinessEntityConstructorFunction = Function()
                                                     Return New DocumentHistoricFile
                                                 End Function
            .SqlTable = DOCUMENT_HISTORIC_FILE_DATABASE_TABLE
            .AddColumn(Of Guid)(DocumentHistoricFile.HistoricFileIDDescriptor, Sub(dhf, ValueFromDatabase) dhf.HistoricFileID = ValueFromDatabase)
            ' The description is written to the field directly, so loaded values bypass trimming,
            ' validation and change notification.
            .AddColumn(Of String)(DocumentHistoricFile.DocumentDescriptionDescriptor, Sub(dhf, valueFromDatabase) dhf.m_DocumentDescription = valueFromDatabase)
            .AddColumn(Of Integer)(DocumentHistoricFile.VersionDescriptor, Sub(dhf, ValueFromDatabase) dhf.Version = ValueFromDatabase)
            .AddColumn(Of String)(DocumentHistoricFile.OnSitePathDescriptor, Sub(dhf, ValueFromDatabase) dhf.OnSitePath = ValueFromDatabase)
            .AddColumn(Of Date)(DocumentHistoricFile.CreationTimeDescriptor, Sub(dhf, ValueFromDatabase) dhf.CreationTime = ValueFromDatabase)
            .AddColumn(Of String)(DocumentHistoricFile.CreatedByDescriptor, Sub(dhf, ValueFromDatabase) dhf.CreatedBy = ValueFromDatabase)
            .AddColumn(Of String)(DocumentHistoricFile.NoteDescriptor, Sub(dhf, ValueFromDatabase) dhf.Note = ValueFromDatabase)
            .AddColumn(Of Date?)(DocumentHistoricFile.FileLastWriteTimeUtcCacheDescriptor, Sub(dhf, valueFromDatabase) dhf.FileLastWriteTimeUtcCache = valueFromDatabase)
            .WhereBuilder.Where(Document.DocumentIDDescriptor, Op.Equals, containingDocument.PrimaryKey)
            .Load(sqlConn, sqlTrans)
            ' AddFromDataBase is used rather than a plain Add, so the collection receives these
            ' entities as loaded from the database and not as newly added ones.
            .LoadedItems.ForEach(Sub(_LoadedHistoricDocument)
                                     output.AddFromDataBase(_LoadedHistoricDocument)
                                 End Sub)
        End With
        Return output
    End Function


    ''' <summary>
    ''' Returns the total number of rows affected across all deletes, inserts and updates. Nothing
    ''' is written when the previous versions were never loaded, since the collection would not
    ''' reflect the database.
    ''' </summary>
    Public Shared Function Save(documentToSave As Document, sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
        If documentToSave Is Nothing Then Throw New ArgumentNullException("documentToSave", "Cannot save entities while the Document is nothing.")
        Dim output As Integer = 0
        ' Return if the previous versions are not loaded
        If Not documentToSave.ArePreviousVersionsLoaded Then Return output
        ' Now delete
        For Each historicFile In documentToSave.PreviousVersions.DeletedObjects.Where(Function(dhf) Not dhf.IsSaving)
            historicFile.BeginSaveEntity()
            output += historicFile.SaveDeleted(sqlConn, sqlTrans)
        Next

        For Each historicFile In documentToSave.PreviousVersions
            ' Entities that are neither Created nor Modified are left untouched. BeginSaveEntity
            ' runs before the SQL call, which is where the source file gets copied into place.
            If historicFile.PersistenceState = Foundation.IPersistenceState.PersistenceStateEnum.Created And Not historicFile.IsSaving Then
                historicFile.BeginSaveEntity()
                output += historicFile.SaveCreated(documentToSave, sqlConn, sqlTrans)
            ElseIf historicFile.PersistenceState = Foundation.IPersistenceState.PersistenceStateEnum.Modified And Not historicFile.IsSaving Then
                historicFile.BeginSaveEntity()
                output += historicFile.SaveModified(sqlConn, sqlTrans)
            End If

        Next


        Return output
    End Function

    ''' <summary>
    ''' Inserts the row with the parent document's ID as its link column. The post-save function
    ''' records an Insert entry in the offline sync log on the same connection and transaction, so
    ''' both writes share the outcome of the transaction. Returns 0 without writing if the entity is
    ''' no longer Created.
    ''' </summary>
    Protected Overridable Function SaveCreated(parentDocument As Document, sqlConn As SqlConnection, sqlTrans As SqlTransaction) As Integer
        Dim output As Integer = 0
        If PersistenceState = Foundation.IPersistenceState.PersistenceStateEnum.Created Then
            Dim sb As SqlBuilder = New OnSiteSaveCreatedSqlBuilder(Me)
            sb.AddColumn(HistoricFileIDDescriptor, HistoricFileID)
            sb.AddColumn(DocumentDescriptionDescriptor, DocumentDescription)
            sb.AddColumn(VersionDescriptor, Version)
            sb.AddColumn(OnSitePathDescriptor, OnSitePath)
            sb.AddColumn(CreationTimeDescriptor, CreationTime)
            sb.AddColumn(CreatedByDescriptor, CreatedBy)
            sb.AddColumn(Document.DocumentIDDescriptor, parentDocument.DocumentID)
            sb.AddColumn(NoteDescriptor, Note)
            sb.AddColumn(FileLastWriteTimeUtcCacheDescriptor, FileLastWriteTimeUtcCache)
            sb.AddPostSaveFunction(Function(sqlCon As SqlConnection, sqlTran As SqlTransaction)
                                       Return OfflineSyncLog.InsertHistoricFileReference(Me, parentDocument.DocumentID, OfflineSyncLog.ActionEnum.Insert, sqlCon, sqlTran)
                                   End Function)
            output = sb.UpdateDatabase(DOCUMENT_HISTORIC_FILE_DATABASE_TABLE, sqlConn, sqlTrans)
        End If
        Return output
    End Function
    ''' <summary>
    ''' Deletes this row by its key, then checks whether any document or any other historic row
    ''' still uses the same on-site path. The result decides whether EndSaveEntityInternal may
    ''' remove the file from disk.
    ''' </summary>
    Protected Function SaveDeleted(sqlConn As SqlConnection, sqlTrans As SqlTransaction) As Integer
        Dim returnValue As Integer = 0
        Using sc As New SqlCommand, scFileCollision As New SqlCommand
            sc.Connection = sqlConn
            sc.Transaction = sqlTrans
            scFileCollision.Connection = sqlConn
            scFileCollision.Transaction = sqlTrans
            Dim commandText As String = String.Format("DELETE FROM {0} WHERE {1} = @{1}", DOCUMENT_HISTORIC_FILE_DATABASE_TABLE, HistoricFileIDDescriptor.DatabaseColumnName)
            sc.CommandText = commandText
            sc.Parameters.AddDescriptor(HistoricFileIDDescriptor).Value = HistoricFileID

            ' Are there document records that can use this file?
            Dim sbCountFiles As New StringBuilder(128)
            sbCountFiles.AppendLine("SELECT COUNT(*) ")
            ' The query has no FROM clause, so it yields exactly one row: 1 when either EXISTS is
            ' true and 0 otherwise. @OnSitePath is compared both with the Documents table's
            ' DocumentPath and with other historic rows.
            sbCountFiles.AppendLine("WHERE EXISTS (SELECT NULL FROM [Documents] WHERE DocumentPath = @OnSitePath) OR ")
            sbCountFiles.AppendLine("      EXISTS (SELECT NULL FROM [DocumentHistoricFile] WHERE OnSitePath = @OnSitePath)")
            scFileCollision.CommandText = sbCountFiles.ToString
            scFileCollision.Parameters.AddDescriptor(OnSitePathDescriptor).Value = OnSitePath

            ' The DELETE runs before the count, so inside the same transaction this row no longer
            ' matches its own path. A count of zero therefore means no other record refers to the
            ' file.
            returnValue += sc.ExecuteNonQuery
            m_SafeToDeleteFile = CType(scFileCollision.ExecuteScalar, Integer) = 0

        End Using

        Return returnValue

    End Function

    ''' <summary>
    ''' Updates every editable column except the parent document link, located by the historic file
    ''' key. An entity that is not in the Modified state is left alone and reports 0 rows.
    ''' </summary>
    Protected Overridable Function SaveModified(sqlConn As SqlConnection, sqlTrans As SqlTransaction) As Integer

        If PersistenceState = Foundation.IPersistenceState.PersistenceStateEnum.Modified Then
            Dim builder As New OnSiteSaveModifiedSqlBuilder(Me)
            With builder
                .AddColumn(DocumentDescriptionDescriptor, DocumentDescription)
                .AddColumn(VersionDescriptor, Version)
                .AddColumn(OnSitePathDescriptor, OnSitePath)
                .AddColumn(CreationTimeDescriptor, CreationTime)
                .AddColumn(CreatedByDescriptor, CreatedBy)
                .AddColumn(NoteDescriptor, Note)
                .AddColumn(FileLastWriteTimeUtcCacheDescriptor, FileLastWriteTimeUtcCache)
                .AddPrimaryKey(HistoricFileIDDescriptor, HistoricFileID)
                Return .UpdateDatabase(DOCUMENT_HISTORIC_FILE_DATABASE_TABLE, sqlConn, sqlTrans)
            End With
        Else
            ' Just return a zero 
            Return 0
        End If
    End Function


    ''' <summary>
    ''' Re-runs every per-property check against the stored fields. This also covers values that
    ''' skipped their setters, such as a description loaded directly into its field.
    ''' </summary>
    Public Overrides Sub Validate()
        MyBase.Validate()
        ValidateIntegerProperty(VersionDescriptor, m_Version)
        ValidateStringProperty(OnSitePathDescriptor, m_OnSitePath)
        ValidateDateProperty(CreationTimeDescriptor, m_CreationTime)
        ValidateStringProperty(CreatedByDescriptor, m_CreatedBy)
        ValidateStringProperty(NoteDescriptor, m_Note)
        ValidateStringProperty(DocumentDescriptionDescriptor, m_DocumentDescription)

    End Sub

#End Region

#Region "Public Classes"

    ''' <summary>
    ''' Carries both the failed interaction type and the entity involved, so a caller can tell a
    ''' failed copy from a failed delete and report which version was affected.
    ''' </summary>
    Public Class HistoricDocumentInteractionException
        Inherits Exception

        Public Enum InteractionTypeEnum
            OpeningFile
            DeletingProgramFile
            DeletingSourceFile
            CopyingSourceFileIntoProgram
            Other
        End Enum
        ''' <summary>
        ''' This exception is thrown when something bad happens interacting with a Historic Document.
        ''' </summary>
        Public Sub New(interactionType As InteractionTypeEnum, historicDocument As DocumentHistoricFile)
            MyClass.New(interactionType, historicDocument, Nothing)
        End Sub
        Public Sub New(interactionType As InteractionTypeEnum, historicDocument As DocumentHistoricFile, innerException As Exception)
            ' The message reads the description and version from the entity, so the historic
            ' document argument must not be Nothing.
            MyBase.New("Historic Document """ & historicDocument.DocumentDescription & """ version number """ & historicDocument.Version.ToString & """ failed doing " & interactionType.ToString.ToSpaceSeperatedPascalCaseString & ".", innerException)
            m_InteractionType = interactionType
            m_HistoricDocument = historicDocument
        End Sub
        Private m_InteractionType As InteractionTypeEnum
        Public ReadOnly Property InteractionType As InteractionTypeEnum
            Get
                Return m_InteractionType
            End Get
        End Property
        Private m_HistoricDocument As DocumentHistoricFile
        Public ReadOnly Property HistoricDocument As DocumentHistoricFile
            Get
                Return m_HistoricDocument
            End Get
        End Property
    End Class

#End Region


End Class
