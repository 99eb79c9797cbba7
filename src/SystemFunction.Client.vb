Imports System.Linq.Expressions
Imports FenvoRix.Foundation
Imports OnSiteBusinessEntities
Imports FenvoRix.OnSiteBusinessEntities.JobStockCalculation

Partial Public Class SystemFunction

End Class
