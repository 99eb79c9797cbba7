Imports FenvoRix.Foundation
Imports FenvoRix.Foundation.BusinessEntityBase

''' <summary>
''' Fixed system report that exists only as the single instance returned by JobAheadBehindReport.
''' Copy and GetReportData always throw. The permission check refuses every Read, ViewInfo,
''' AccessUI and Write request, and execution of Copy.
''' </summary>
Public Class ExecutiveJobAheadBehindReport
  Inherits ExecutiveReport

#Region " CONSTANTS "
  ''' <summary>
  ''' Compared with the requested method name in IsBusinessRuleCompliant. NameOf keeps it matching
  ''' if Copy is renamed.
  ''' </summary>
  Private Shared CopyDescriptor As New BusinessEntityMethodDescriptor(NameOf(Copy))
#End Region '"Constants"

#Region " CONSTRUCTION "
  '***********************************************************************
  ' Constructor()
  '
  ' Only the singleton instance may be created.
  '***********************************************************************
  Private Sub New()
  End Sub
#End Region '"Construction"

#Region " REPORT OVERRIDES "
  '***********************************************************************
  ' Report Type Readonly Property
  '
  ' This method makes the ReportType Always a System Report and cannot be edited.
  '***********************************************************************
  Public Overrides ReadOnly Property ReportType As ReportTypeEnum
    Get
      Return ReportTypeEnum.SystemReport
    End Get
  End Property 'ReportType
#End Region 'Report Overrides

#Region " SINGLETONS "
  '***********************************************************************
  ' Singleton JobAheadBehindReport
  '***********************************************************************
  Public Shared ReadOnly Property JobAheadBehindReport As ExecutiveJobAheadBehindReport
    Get
      ' Static local, so the report is created and named once, on first read. Every later read
      ' returns that same instance.
      Static newJobAheadBehindReport As New ExecutiveJobAheadBehindReport With {
        .Name = "Job Ahead / Behind Report"
      }
      Return newJobAheadBehindReport
    End Get
  End Property 'JobAheadBehindReport
#End Region '"Singletons"

#Region "PUBLIC METHODS"

  '***********************************************************************
  ' Method Copy
  '
  ' This method makes the copy method throw a not implemented exception -
  ' Executive Report Cannot be copied
  '***********************************************************************
  Public Overrides Function Copy() As ExecutiveReport
    ' Always throws. The permission check below reports Copy as not executable for this report.
    Throw New NotImplementedException("Cannot copy a Job Ahead Behind Report")
  End Function

  '***********************************************************************
  ' Method GetReportData
  '
  ' This method makes the getReportData throw a not implemented exception -
  ' Job Ahead Behind Report is not implemented as a Report Class,
  ' it is present purely to fulfill the requirements of the binding
  ' from the Report Form to it's report class which will be generated
  ' by the Report Form
  '***********************************************************************
  Public Overrides Function GetReportData(reportDataSource As IEnumerable) As ExecutiveReportGeneratedData
    Throw New NotImplementedException("Job Ahead Behind Report Form generates Job Ahead Behind Report Data.")
  End Function

  '***********************************************************************
  ' Function: IsBusinessRuleCompliant
  '
  ' Determines if the Entity State conforms to business rules for
  ' the conditions as set by the caller.
  '
  ' When securable objects (properties or methods) are passed into
  ' this function, then the permissionRequest is assumed to be checking
  ' permissions, otherwise no permissions are checked.
  '
  ' This function is simply to handle the complex validation that
  ' determines if it is OK to proceed.
  ' When the function returns false the operation should be reported
  ' to the user as failed, but may not have any more information
  ' than that (e.g. this may not be an error, simply a condition
  ' check return.
  '***********************************************************************
  Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean
    'If parent is not entirely compliant with business rules, then return
    'this class' isBusinessRuleCompliant state as false.
    If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then Return False

    ' If we need to know if the entity can be read
    If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Read) Then Return False
    ' If we need to know if the entity information can be viewed
    If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.ViewInfo) Then Return False
    ' If we need to know if the entity can be accessed from the user interface
    If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.AccessUI) Then Return False
    ' If we need to know only if the property can simply be set
    If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Write) Then Return False
    ' If we need to know if a method can be executed
    If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Execute) Then
      ' Among Execute requests only Copy is refused; any other method name falls through to
      ' True.
      If permissionAssister.Name = CopyDescriptor.Name Then Return False
    End If


    ' Reached only when none of Read, ViewInfo, AccessUI or Write is set. Each flag is tested on
    ' its own, so a combined request such as Write Or Execute is refused by the Write test.
    Return True
  End Function

#End Region '"Public Methods"
End Class 'ExecutiveJobAheadBehindReport
