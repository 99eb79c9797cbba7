' Launches the separate Inspections Management program to create, edit or complete an inspection.
' It passes a command name and an ID on the program's command line. Each public method first looks
' for an existing process in the current Windows session and otherwise prepares a new one pointing
' at the configured executable location. When the found process has already started, a warning box
' is shown instead of starting a second copy.
Imports System.Windows.Forms
Imports FenvoRix.Foundation.WindowsUI

Public Class InspectionsApplication

  Public Sub CreateInspection(job As Job)
    ' A null argument throws before any process lookup happens.
    If job Is Nothing Then Throw New ArgumentNullException()

    ' Disposing the Process object only releases its handle; the launched program keeps running.
    Using InspectionsProcess As Process = GetInspectionsProcess()
      If HasProcessStarted(InspectionsProcess) Then
        CsMessageBox.Show("Inspections Management is already open", "Inspections Management already open", MessageBoxButtons.OK, MessageBoxIcon.Warning)
      Else
        ' The arguments are "<command> <id>", for example the text CreateInspection, then a space,
        ' then the job ID.
        InspectionsProcess.StartInfo.Arguments = String.Format("{0} {1}", Inspections.InspectionsExternalCommandsEnum.CreateInspection.ToString, job.JobID)
        InspectionsProcess.Start()
      End If
    End Using

  End Sub

  Public Sub EditInspection(inspection As Inspections.Inspection)
    If inspection Is Nothing Then Throw New ArgumentNullException()

    Using InspectionsProcess As Process = GetInspectionsProcess()
      If HasProcessStarted(InspectionsProcess) Then
        CsMessageBox.Show(String.Format("Cannot edit Inspection {0} because Inspections Management is already open", inspection.Name), "Inspections Management already open", MessageBoxButtons.OK, MessageBoxIcon.Warning)
      Else
        InspectionsProcess.StartInfo.Arguments = String.Format("{0} {1}", Inspections.InspectionsExternalCommandsEnum.EditInspection.ToString, inspection.PrimaryKey)
        InspectionsProcess.Start()
      End If
    End Using

  End Sub

  Public Sub CompleteInspection(inspection As Inspections.Inspection)
    If inspection Is Nothing Then Throw New ArgumentNullException()

    Using InspectionsProcess As Process = GetInspectionsProcess()
      If HasProcessStarted(InspectionsProcess) Then
        CsMessageBox.Show("Inspections Management is already open", "Inspections Management already open", MessageBoxButtons.OK, MessageBoxIcon.Warning)
      Else
        InspectionsProcess.StartInfo.Arguments = String.Format("{0} {1}", Inspections.InspectionsExternalCommandsEnum.CompleteInspection.ToString, inspection.PrimaryKey)
        InspectionsProcess.Start()
      End If
    End Using

  End Sub

  Private Function GetInspectionsProcess() As Process
    Dim InspectionsProcess As Process
    Dim CurrentSessionId As Integer = Process.GetCurrentProcess.SessionId
    ' Matching on both the process name and the current session means an instance belonging to
    ' another user on the same machine does not block this user's launch.
    InspectionsProcess = Process.GetProcessesByName("Inspections Management").FirstOrDefault(Function(x) x.SessionId = CurrentSessionId)
    If InspectionsProcess Is Nothing Then
      InspectionsProcess = New Process()
      InspectionsProcess.StartInfo.FileName = OnSiteBusinessEntityBase.Connectivity.InspectionsManagementLocation
    End If
    Return InspectionsProcess
  End Function

  ''' <summary>
  ''' Reading StartTime throws for a Process object that was never started, so a newly built Process
  ''' reports False and a found running one reports True. Any exception counts as not started.
  ''' </summary>
  Private Function HasProcessStarted(proc As Process) As Boolean
    Try
      Dim dummy = proc.StartTime
      Return True
    Catch ex As Exception
      Return False
    End Try
  End Function

End Class
