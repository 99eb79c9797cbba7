Imports System.Linq.Expressions
Imports FenvoRix.Foundation
Imports OnSiteBusinessEntities

Partial Public Class SystemFunction
#Region "ServiceProvider"
#End Region
End Class
