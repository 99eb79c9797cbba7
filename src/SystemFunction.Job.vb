Imports System.Linq.Expressions
Imports FenvoRix.Foundation

Partial Public Class SystemFunction

#Region "JobIds"
#End Region

#Region "WorkInProgress"
#End Region

#Region "Repair Item"
#End Region

#Region "JobVariation"
#End Region


End Class
