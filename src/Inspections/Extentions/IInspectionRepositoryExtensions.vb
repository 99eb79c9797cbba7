' Finds a job's latest completed inspection with a given name, optionally only among those
' completed strictly before a given time.
Imports System.Runtime.CompilerServices

Namespace Inspections.Extentions

  Public Module IInspectionRepositoryExtensions

    <Extension>
    Public Function GetLastCompletedBeforeDateInspectionByNameAndJob(Of TIInspectionRepository As IInspectionRepository)(thisIInspectionRepository As TIInspectionRepository, name As String, jobID As Guid, completionDate As Date?) As Inspection

      ' Each null-conditional step passes Nothing on, so a repository returning no entities yields
      ' Nothing; the name match is exact and case-sensitive.
      Dim result As IEnumerable(Of Inspection) = thisIInspectionRepository.GetEntities _
          ?.Where(Function(i) i.Complete) _
          ?.Where(Function(i) Object.Equals(i.Job.JobID, jobID)) _
          ?.Where(Function(i) String.Equals(i.Name, name))

      If completionDate.HasValue Then result = result?.Where(Function(i) i.CompletedOn.Value < completionDate.Value)

      ' Latest first: completions at 10:00 and 14:00 with a cut-off of 14:00 leave only 10:00.
      result = result?.OrderByDescending(Function(i) i.CompletedOn)

      Return result?.FirstOrDefault

    End Function

  End Module

End Namespace
