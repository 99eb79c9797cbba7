' Stand-in for FenvoRix.Foundation (the maker's framework, which can't be had): CsDirectory, TempFolderCleanup and XmlIo file helpers.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Xml.Serialization

Namespace FenvoRix.Foundation

    ''' <summary>Directory and file helpers that don't throw or hang on a slow share.</summary>
    Public NotInheritable Class CsDirectory

        Private Sub New()
        End Sub

        ''' <summary>The system temporary path; the current directory when it can't be had.</summary>
        Public Shared Function TryGetTempPath() As String
            Try
                Return Path.GetTempPath()
            Catch ex As Exception
                Return Environment.CurrentDirectory
            End Try
        End Function

        ''' <summary>The application's own temporary directory ("OnSiteTemp" under the temporary path), created when missing.</summary>
        Public Shared Function GetApplicationTemporaryDirectory() As DirectoryInfo
            Return EnsureDirectoryExists(Path.Combine(TryGetTempPath(), "OnSiteTemp"))
        End Function

        Public Shared Function EnsureDirectoryExists(directoryPath As String) As DirectoryInfo
            Return Directory.CreateDirectory(directoryPath)
        End Function

        ''' <summary>Whether the directory exists, giving up (False) after <paramref name="timeoutSeconds"/> seconds.</summary>
        Public Shared Function PathExists(directoryPath As String, timeoutSeconds As Integer) As Boolean
            Dim check = Task.Run(Function() Directory.Exists(directoryPath))
            Return check.Wait(TimeSpan.FromSeconds(Math.Max(timeoutSeconds, 0))) AndAlso check.Result
        End Function

        ''' <summary>Deletes the file if it is there; True when it is gone afterwards. Failures are logged, not thrown.</summary>
        Public Shared Function SafeDeleteFile(filePath As String) As Boolean
            If String.IsNullOrEmpty(filePath) Then Return True
            Try
                If File.Exists(filePath) Then
                    File.SetAttributes(filePath, FileAttributes.Normal)
                    File.Delete(filePath)
                End If
                Return True
            Catch ex As Exception
                LogFile.EnterWarning("CsDirectory.SafeDeleteFile", "Could not delete '" & filePath & "': " & ex.Message)
                Return False
            End Try
        End Function

    End Class

    ''' <summary>Temporary directories whose files are removed once older than their retention.</summary>
    Public NotInheritable Class TempFolderCleanup

        Private Sub New()
        End Sub

        ''' <summary>A temporary directory kept for one day: getting it removes the files older than that.</summary>
        Public Shared Function Get01DayRetentionTemporaryDirectory() As DirectoryInfo
            Return GetRetentionDirectory("Retention01Day", TimeSpan.FromDays(1))
        End Function

        Private Shared Function GetRetentionDirectory(name As String, retention As TimeSpan) As DirectoryInfo
            Dim dir = CsDirectory.EnsureDirectoryExists(Path.Combine(CsDirectory.GetApplicationTemporaryDirectory().FullName, name))
            For Each oldFile In dir.GetFiles().Where(Function(f) Date.UtcNow - f.LastWriteTimeUtc > retention)
                CsDirectory.SafeDeleteFile(oldFile.FullName)
            Next
            Return dir
        End Function

    End Class

    Public Module DirectoryInfoExtensions

        ''' <summary>The directory's full path as the file system has it (without a long-path prefix).</summary>
        <Extension()>
        Public Function GetRawFullPath(directory As DirectoryInfo) As String
            Dim fullName = directory.FullName
            Return If(fullName.StartsWith("\\?\"), fullName.Substring(4), fullName)
        End Function

    End Module

    ''' <summary>Reads objects from XML files with the XmlSerializer.</summary>
    Public NotInheritable Class XmlIo

        Private Sub New()
        End Sub

        Public Shared Function DeserialiseObjectFromXml(Of T)(xmlPath As String) As T
            Using reader = File.OpenRead(xmlPath)
                Return DirectCast(New XmlSerializer(GetType(T)).Deserialize(reader), T)
            End Using
        End Function

    End Class

End Namespace
