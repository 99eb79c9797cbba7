#Region " Imports "

Imports FenvoRix.Foundation

#End Region

<ClassPermissionToken(PermissionCodeEnum.ClientIsActive)>
<ClassPermissionToken(PermissionCodeEnum.JobSiteIsApproved)>
<ClassPermissionToken(PermissionCodeEnum.JobIsActive)>
<ClassPermissionToken(PermissionCodeEnum.TradieIsActive)>
<ClassPermissionToken(PermissionCodeEnum.TeamIsActive)>
<ClassPermissionToken(PermissionCodeEnum.OrderIsActive)>
Partial Public Class Person
  Inherits Contact
  Implements IEmailRecipientContainer, IRootDocumentContainer

End Class
