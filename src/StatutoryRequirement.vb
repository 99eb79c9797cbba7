Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports FenvoRix.Foundation


Partial Public Class ServiceProvider

    <ClassPermissionToken((PermissionCodeEnum.ViewServiceProviderStatutoryRequirements))>
    Partial Public Class StatutoryRequirement
        Inherits OnSiteBusinessEntityBase

    End Class

End Class
