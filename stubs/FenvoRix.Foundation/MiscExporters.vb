' Stand-in for FenvoRix.Foundation (the maker's framework, which can't be had): the grid-row exporters' cell, column and row formatting, as src builds them.
Imports System.Drawing
Imports OfficeOpenXml.Style

Namespace FenvoRix.Foundation

    Public Class DataGridViewRowsExporter

        Public Class ExcelColumnFormatting
            Public Sub New(stringFormat As String, dataType As Type, horizontalAlignment As Object, verticalAlignment As Object)
            End Sub
        End Class

        Public Class ExcelRowFormatting
            Public Sub New(isItalic As Boolean, isBold As Boolean, foreColour As Color, backColour As Color)
            End Sub
        End Class

        Public Class ExcelCell(Of T)
            Public Sub New(rowItem As T, columnFormatting As ExcelColumnFormatting, rowFormatting As ExcelRowFormatting, rowIndex As Integer, columnSequence As Integer)
            End Sub
        End Class

    End Class

    Public Class DataGridViewRowsExporterEPPlus

        Public Class ExcelColumnFormattingEPPlus
            Public Sub New(stringFormat As String, dataType As Type, horizontalAlignment As ExcelHorizontalAlignment?, verticalAlignment As ExcelVerticalAlignment?)
            End Sub
        End Class

        Public Class ExcelRowFormattingEPPlus
            Public Sub New(isItalic As Boolean, isBold As Boolean, foreColour As Color, backColour As Color)
            End Sub
        End Class

        Public MustInherit Class ExcelColumnEPPlus
        End Class

        Public Class DataPropertyNameExcelColumnEPPlus
            Inherits ExcelColumnEPPlus
            Public Sub New(header As String, dataType As Type, dataFormatting As ExcelColumnFormattingEPPlus, headerFormatting As ExcelColumnFormattingEPPlus, sequence As Integer, dataPropertyName As String, width As Integer, isHidden As Boolean)
            End Sub
        End Class

        Public Class ExcelCellEPPlus(Of T)
            Public Sub New(rowItem As T, columnFormatting As ExcelColumnFormattingEPPlus, rowFormatting As ExcelRowFormattingEPPlus, rowIndex As Integer, columnSequence As Integer)
            End Sub
        End Class

    End Class

End Namespace
