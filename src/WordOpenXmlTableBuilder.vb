''' <summary>
''' Builds an Open XML WordprocessingML table element in memory and returns it for the caller to
''' place in a document. GenerateTable sets the TableGrid style, full width and thin borders on
''' every edge, and adds one grid column per column entry. It then adds a header row of titles and
''' one data row per item, with each cell's text coming from that column's function.
''' CreateHeaderCell and CreateCell both take their run formatting from the optional RunProperties
''' property and copy it into each cell, while header cells also get bold text and vertical
''' centering.
''' </summary>
Public Class WordOpenXmlTableBuilder(Of TType)
    Public Property RunProperties As DocumentFormat.OpenXml.Wordprocessing.RunProperties
    Public Function GenerateTable(rowInformation As IEnumerable(Of TType), columnInformation As IEnumerable(Of (String, Func(Of TType, String)))) As DocumentFormat.OpenXml.Wordprocessing.Table
        Dim table As New DocumentFormat.OpenXml.Wordprocessing.Table()
        Dim tableProperties As New DocumentFormat.OpenXml.Wordprocessing.TableProperties({
            New DocumentFormat.OpenXml.Wordprocessing.TableStyle() With {.Val = New DocumentFormat.OpenXml.StringValue("TableGrid")},
            New DocumentFormat.OpenXml.Wordprocessing.TableWidth() With {.Width = "5000", .Type = DocumentFormat.OpenXml.Wordprocessing.TableWidthUnitValues.Pct},
            New DocumentFormat.OpenXml.Wordprocessing.TableBorders() With {
                .TopBorder = New DocumentFormat.OpenXml.Wordprocessing.TopBorder() With {.Val = DocumentFormat.OpenXml.Wordprocessing.BorderValues.BasicThinLines},
                .BottomBorder = New DocumentFormat.OpenXml.Wordprocessing.BottomBorder() With {.Val = DocumentFormat.OpenXml.Wordprocessing.BorderValues.BasicThinLines},
                .LeftBorder = New DocumentFormat.OpenXml.Wordprocessing.LeftBorder() With {.Val = DocumentFormat.OpenXml.Wordprocessing.BorderValues.BasicThinLines},
                .RightBorder = New DocumentFormat.OpenXml.Wordprocessing.RightBorder() With {.Val = DocumentFormat.OpenXml.Wordprocessing.BorderValues.BasicThinLines},
                .InsideHorizontalBorder = New DocumentFormat.OpenXml.Wordprocessing.InsideHorizontalBorder() With {.Val = DocumentFormat.OpenXml.Wordprocessing.BorderValues.BasicThinLines},
                .InsideVerticalBorder = New DocumentFormat.OpenXml.Wordprocessing.InsideVerticalBorder() With {.Val = DocumentFormat.OpenXml.Wordprocessing.BorderValues.BasicThinLines}
            }
        })
        ' columnInformation is enumerated here, again for the header and again for every data row,
        ' so it must yield the same entries in the same order each time.
        Dim tableGrid As New DocumentFormat.OpenXml.Wordprocessing.TableGrid(columnInformation.Select(Function(x) New DocumentFormat.OpenXml.Wordprocessing.GridColumn()))
        ' Table properties and the grid are appended before any row, which is the order the schema
        ' requires.
        table.AppendChild(tableProperties)
        table.AppendChild(tableGrid)
        Dim headerRow As New DocumentFormat.OpenXml.Wordprocessing.TableRow()
        headerRow.Append(columnInformation.Select(Function(x) x.Item1).Select(Function(x) CreateHeaderCell(x)))
        table.Append(headerRow)
        For Each rowDatum In rowInformation
            Dim dataRow As New DocumentFormat.OpenXml.Wordprocessing.TableRow()
            dataRow.Append(columnInformation.Select(Function(x) x.Item2(rowDatum)).Select(Function(x) CreateCell(x)))
            table.Append(dataRow)
        Next

        Return table
    End Function
    Private Function CreateHeaderCell(text As String) As DocumentFormat.OpenXml.Wordprocessing.TableCell
        ' An Auto width type with a zero value leaves cell sizing to the table layout.
        Dim cellProperties As New DocumentFormat.OpenXml.Wordprocessing.TableCellWidth() With {
            .Type = DocumentFormat.OpenXml.Wordprocessing.TableWidthUnitValues.Auto,
            .Width = "0"
        }
        Dim paragraph As New DocumentFormat.OpenXml.Wordprocessing.Paragraph()
        ' This alignment sets the vertical placement of text within the line, not horizontal
        ' centering.
        paragraph.AppendChild(New DocumentFormat.OpenXml.Wordprocessing.ParagraphProperties() With {
            .TextAlignment = New DocumentFormat.OpenXml.Wordprocessing.TextAlignment() With {
                .Val = DocumentFormat.OpenXml.Wordprocessing.VerticalTextAlignmentValues.Center
            }
        })
        ' The shared RunProperties is deep-cloned per cell because an Open XML element can have
        ' only one parent, so three header cells get three separate copies.
        Dim cellRunProperties As DocumentFormat.OpenXml.Wordprocessing.RunProperties = If(RunProperties IsNot Nothing, DirectCast(RunProperties.CloneNode(True), DocumentFormat.OpenXml.Wordprocessing.RunProperties), New DocumentFormat.OpenXml.Wordprocessing.RunProperties)
        ' Bold is set on the copy only, so the caller's RunProperties stays unchanged and data
        ' cells stay non-bold unless it already carries bold.
        cellRunProperties.Bold = New DocumentFormat.OpenXml.Wordprocessing.Bold()

        paragraph.AppendChild(New DocumentFormat.OpenXml.Wordprocessing.Run({
            cellRunProperties,
            New DocumentFormat.OpenXml.Wordprocessing.Text(text)
        }))

        Return New DocumentFormat.OpenXml.Wordprocessing.TableCell({
            New DocumentFormat.OpenXml.Wordprocessing.TableCellProperties({cellProperties}),
            paragraph
        })
    End Function
    Private Function CreateCell(text As String) As DocumentFormat.OpenXml.Wordprocessing.TableCell
        Dim cellProperties As New DocumentFormat.OpenXml.Wordprocessing.TableCellWidth() With {
            .Type = DocumentFormat.OpenXml.Wordprocessing.TableWidthUnitValues.Auto,
            .Width = "0"
        }
        ' This is cloned for the same reason as in header cells, and without RunProperties the run
        ' gets empty properties and takes the document's defaults.
        Dim cellRunProperties As DocumentFormat.OpenXml.Wordprocessing.RunProperties = If(RunProperties IsNot Nothing, DirectCast(RunProperties.CloneNode(True), DocumentFormat.OpenXml.Wordprocessing.RunProperties), New DocumentFormat.OpenXml.Wordprocessing.RunProperties)
        Return New DocumentFormat.OpenXml.Wordprocessing.TableCell({
            New DocumentFormat.OpenXml.Wordprocessing.TableCellProperties({cellProperties}),
            New DocumentFormat.OpenXml.Wordprocessing.Paragraph({
                New DocumentFormat.OpenXml.Wordprocessing.Run({
                    cellRunProperties,
                    New DocumentFormat.OpenXml.Wordprocessing.Text(text)
                })
            })
        })
    End Function
End Class
