Imports System.Linq.Expressions
Imports OnSiteBusinessEntities
Imports FenvoRix.Foundation

Partial Public Class SystemFunction

#Region "L1 Migration Invoice Number"
#End Region

#Region "Date Validations"
#End Region

#Region "Activity Extensions"
#End Region

End Class
