' Base for system reports that cannot be copied, created or deleted by users. Permission checks
' refuse Delete, Create, CreatedAt and CreatedBy flags, and any request named Copy.
Imports FenvoRix.Foundation

Public MustInherit Class ExecutiveServiceProviderReport
	Inherits ExecutiveReport
	
	''' <summary>
	''' Its Name is compared with a request's Name to recognise a Copy request.
	''' </summary>
	Private Shared CopyDescriptor As New BusinessEntityMethodDescriptor( NameOf(Copy) )
	
	Protected Sub New()
		MyBase.New()
	End Sub
	
	Public Overrides ReadOnly Property ReportType As ExecutiveReport.ReportTypeEnum
		Get
			Return ExecutiveReport.ReportTypeEnum.SystemReport
		End Get
	End Property
	
	Public Overrides Function Copy() As ExecutiveReport
		Throw New NotImplementedException("Cannot copy a Service Provider Compliance Report")
	End Function
	
	Protected Overrides Function IsBusinessRuleCompliant(ByVal permissionAssister As PermissionAssister) As Boolean
		If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then
			Return False
		End If

		' A request can combine several flags, so any request that includes a refused flag is
		' refused as a whole.
		If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Delete) Then
			Return False
		End If
    
		If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Create) Then
			Return False
		End If

		If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.CreatedAt) Then
			Return False
		End If
    
		If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.CreatedBy) Then
			Return False
		End If
		
		' Any request that targets Copy is refused, whatever its flags. Other modifications pass,
		' subject to the base checks.
		If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Modify) OrElse permissionAssister.Name = CopyDescriptor.Name Then
          	If permissionAssister.Name = CopyDescriptor.Name Then
              	Return False
          	End If
		End If
		Return True
	End Function
End Class
