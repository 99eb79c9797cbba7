Imports System.Linq.Expressions
Imports ADODB

Partial Public Class SystemFunction

#Region "Baseline Activity Workflow"
#End Region

End Class
