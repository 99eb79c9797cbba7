' Holds a DataTable and a lookup from DataColumn objects to ExecutiveReportColumn entries.
Imports System.Data

Public Class ExecutiveReportGeneratedData

#Region "Properties"

    Public Property DataTable As DataTable

    Public Property ColumnDictionary As Dictionary(Of DataColumn, ExecutiveReportColumn)


#End Region 'Properties

End Class
