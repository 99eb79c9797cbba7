' Stand-in for FenvoRix.Foundation (the maker's framework, which can't be had): LogFile, the application's text log.
Imports System.IO

Namespace FenvoRix.Foundation

    ''' <summary>
    ''' Appends timestamped lines to the application log (one line per entry: time, level, source, text).
    ''' Writing never throws: a log that cannot be written is skipped.
    ''' </summary>
    Public NotInheritable Class LogFile

        Private Shared ReadOnly s_Lock As New Object

        Private Sub New()
        End Sub

        ''' <summary>The log file's path; by default OnSite.log in the application temporary directory.</summary>
        Private Shared ReadOnly FilePath As String = Path.Combine(Path.GetTempPath(), "OnSiteTemp", "OnSite.log")

        Public Shared Sub EnterException(source As String, ex As Exception, message As String)
            Write("EXCEPTION", source, If(String.IsNullOrEmpty(message), "", message & " - ") & If(ex Is Nothing, "", ex.ToString()))
        End Sub

        Public Shared Sub EnterError(source As String, message As String)
            Write("ERROR", source, message)
        End Sub

        Public Shared Sub EnterWarning(source As String, message As String)
            Write("WARNING", source, message)
        End Sub

        Public Shared Sub EnterInformation(source As String, message As String)
            Write("INFO", source, message)
        End Sub

        Public Shared Sub EnterTrace(source As String, message As String)
            Write("TRACE", source, message)
        End Sub

        Public Shared Sub EnterBlankLine()
            WriteLine(String.Empty)
        End Sub

        Private Shared Sub Write(level As String, source As String, message As String)
            WriteLine(String.Format("{0:yyyy-MM-dd HH:mm:ss.fff}  {1,-9}  {2}: {3}", Date.Now, level, source, message))
        End Sub

        Private Shared Sub WriteLine(line As String)
            SyncLock s_Lock
                Try
                    Directory.CreateDirectory(Path.GetDirectoryName(FilePath))
                    File.AppendAllText(FilePath, line & Environment.NewLine)
                Catch ex As IOException
                Catch ex As UnauthorizedAccessException
                End Try
            End SyncLock
        End Sub

    End Class

End Namespace
