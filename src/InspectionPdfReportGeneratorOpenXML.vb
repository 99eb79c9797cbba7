' Builds one Word table that lists an inspection's locations with their answered questions, then
' the inspection's ad-hoc defects, and inserts the table after a given paragraph. The entry point
' feeds each location and each defect through PopulateInspectionAnswerOrAdHockDefect, which writes
' a title row, an optional result row, labelled text rows and a bordered attachments box holding
' image thumbnails three to a row. A drawing-id counter is seeded once from the highest wp:docPr
' id in the body, headers and footers, then passed ByRef down every call so each embedded picture
' takes the next number. Full-width rows span IMAGES_PER_ROW grid columns, while image rows use
' one cell per column, and per-column borders line up with the full-width rows to outline each
' attachments box. Each image file is opened twice: once through WPF to measure its aspect ratio,
' and once to copy its bytes into a new image part.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports System.IO
Imports FenvoRix.Foundation
Imports A = DocumentFormat.OpenXml.Drawing
Imports DW = DocumentFormat.OpenXml.Drawing.Wordprocessing
Imports PIC = DocumentFormat.OpenXml.Drawing.Pictures

''' <summary>
''' The module's members are shared, and its public entry points are
''' GenerateInspectionLocationsAndAdHockDefectsReportTable and CreateDrawingElement; every other
''' member is a helper for them.
''' </summary>
Module InspectionPdfReportGeneratorOpenXML

    ''' <summary>
    ''' This value is the GridSpan of the single-column cells and is tied to the column checks for 0 and
    ''' 2 in AddPhotoBordersForColumnNumber, and to the 2505 dxa padding width. Change them
    ''' together.
    ''' </summary>
    Private Const IMAGES_PER_ROW = 3

    ''' <summary>
    ''' Does nothing when inspection is Nothing. Otherwise it builds the whole table in memory and
    ''' inserts it once at the end, so no partial table ever reaches the document. The paragraph
    ''' must be a direct child of body for InsertAfter to place the table.
    ''' </summary>
    Public Sub GenerateInspectionLocationsAndAdHockDefectsReportTable(inspection As Inspections.Inspection,
                                                                      body As Body,
                                                                      mainDocumentPart As MainDocumentPart,
                                                                      paragraph As Paragraph,
                                                                      bookmark As BookmarkStart)

        If inspection Is Nothing Then
            Exit Sub
        End If

        '---------------------- Inspection Locations And Answers

        Dim t As Table = New Table()
        ' Every table-level border is None, so the only lines drawn are the per-cell borders added
        ' later, such as the heading rules and the attachments boxes. Width 0 with type Auto lets
        ' the cell widths decide the table's width.
        t.Append(
            New TableProperties(
                New TableStyle() With {.Val = "TableGrid"},
                New TableWidth() With {.Width = "0", .Type = TableWidthUnitValues.Auto},
                New TableBorders(
                    New TopBorder() With {
                        .Val = New EnumValue(Of BorderValues)(BorderValues.None),
                        .Size = 4,
                        .Space = 0
                    },
                    New LeftBorder() With {
                        .Val = New EnumValue(Of BorderValues)(BorderValues.None),
                        .Size = 4,
                        .Space = 0
                    },
                    New BottomBorder() With {
                        .Val = New EnumValue(Of BorderValues)(BorderValues.None),
                        .Size = 4,
                        .Space = 0
                    },
                    New RightBorder() With {
                        .Val = New EnumValue(Of BorderValues)(BorderValues.None),
                        .Size = 4,
                        .Space = 0
                    },
                    New InsideHorizontalBorder() With {
                        .Val = New EnumValue(Of BorderValues)(BorderValues.None),
                        .Size = 4,
                        .Space = 0
                    },
                    New InsideVerticalBorder() With {
                        .Val = New EnumValue(Of BorderValues)(BorderValues.None),
                        .Size = 4,
                        .Space = 0
                    }
                )
            )
        )

        ' tblPr and tblGrid have to precede the rows in the table element, so both are appended
        ' before any row is added. The grid is left without column definitions.
        t.Append(
            New TableGrid()
        )

        ' The counter is seeded once, before any picture exists. The new table is not yet in the
        ' body, so scanning again for each image would miss the pictures just created, which is
        ' why the same variable is passed ByRef down both calls.
        Dim nextDocPropertyID = GetNextDocPropertyId(mainDocumentPart)
        ' Locations go first and defects after, and both advance the same counter, so the defect
        ' pictures continue the numbering where the location pictures stopped.
        PopulateLocations(inspection, t, mainDocumentPart, nextDocPropertyID)
        PopulateInspectionDefects(inspection, t, mainDocumentPart, nextDocPropertyID)

        ' The table is placed directly after paragraph, so content that already followed the
        ' paragraph now follows the table.
        body.InsertAfter(t, paragraph)

    End Sub

    ''' <summary>
    ''' For each location it writes a heading row, a spacer row, one block per answer and a closing
    ''' spacer row. nextDocPropertyID comes back advanced by one for each embedded picture.
    ''' </summary>
    Private Sub PopulateLocations(inspection As Inspections.Inspection,
                                  table As Table,
                                  mainDocumentPart As MainDocumentPart,
                                  ByRef nextDocPropertyID As UInt32Value)

        ' OrderBy is stable, so locations that share a Sequence keep their collection order.
        For Each inspectionLocation In inspection.InspectionLocations.OrderBy(Function(l) l.Location.Sequence)

            ' With both flags false, these properties have no tcBorders yet, so the one appended
            ' below is the cell's only border set. It is a 3pt top rule (24 eighths of a point) in
            ' the accent colour.
            Dim tableCellPropertiesLocation = GetTableCellPropertiesForSingleColumn(
                greyLine:=False,
                blueBoarderLine:=False
            )

            tableCellPropertiesLocation.Append({
                New TableCellBorders(New TopBorder() With {
                    .Val = New EnumValue(Of BorderValues)(BorderValues.Single),
                    .Color = "4472C4",
                    .ThemeColor = ThemeColorValues.Accent1,
                    .Size = 24,
                    .Space = 0
                })
            })

            table.Append(
                New TableRow(
                    New TableCell(
                        tableCellPropertiesLocation,
                        New Paragraph(
                            New Run({
                                GetFontLocationName(),
                                New Text(inspectionLocation.Location.Name)
                            })
                        )
                    )
                )
            )

            ' An empty full-width row gives some space between the location heading and its first
            ' question.
            table.Append(
                New TableRow(
                    New TableCell(
                        GetTableCellPropertiesForSingleColumn(greyLine:=False, blueBoarderLine:=False),
                        New Paragraph(
                        )
                    )
                )
            )

            ' Answers are sorted by their own Sequence inside each location, independent of the
            ' location order.
            For Each inspectionAnswer In inspectionLocation.InspectionAnswers.OrderBy(Function(x) x.Sequence)
                ' Each (label, value) pair becomes a label row followed by a value row, in list
                ' order, so Detail always appears above Action.
                Dim textSections = New List(Of (String, String))
                textSections.Add(("Detail", inspectionAnswer.Detail))
                textSections.Add(("Action", inspectionAnswer.Action))

                ' Passing Response makes the callee add a Result row, which defect entries don't
                ' get.
                PopulateInspectionAnswerOrAdHockDefect(
                    table,
                    mainDocumentPart,
                    inspectionAnswer.InspectionQuestion.Name,
                    textSections,
                    inspectionAnswer.Documents,
                    nextDocPropertyID,
                    inspectionAnswer.Response
                )
            Next

            ' A trailing spacer row separates this location's last answer block from the next
            ' location's heading.
            table.Append(
                New TableRow(
                    New TableCell(
                        GetTableCellPropertiesForSingleColumn(greyLine:=False, blueBoarderLine:=False),
                        New Paragraph(
                        )
                    )
                )
            )

        Next

    End Sub

    ''' <summary>
    ''' The "Other Identified Issues" heading and its spacer are written even when the inspection
    ''' has no defects, in which case the loop below adds nothing. Defects are listed in collection
    ''' order and are not sorted.
    ''' </summary>
    Private Sub PopulateInspectionDefects(inspection As Inspections.Inspection,
                                          table As Table,
                                          mainDocumentPart As MainDocumentPart,
                                          ByRef nextDocPropertyID As UInt32Value)
        ' Same 3pt accent top rule as a location heading, so this section looks like one more
        ' location.
        Dim tableCellPropertiesLocation = GetTableCellPropertiesForSingleColumn(
            greyLine:=False,
            blueBoarderLine:=False
        )

        tableCellPropertiesLocation.Append({
            New TableCellBorders(New TopBorder() With {
                .Val = New EnumValue(Of BorderValues)(BorderValues.Single),
                .Color = "4472C4",
                .ThemeColor = ThemeColorValues.Accent1,
                .Size = 24,
                .Space = 0
            })
        })

        table.Append(
            New TableRow(
                New TableCell(
                    tableCellPropertiesLocation,
                    New Paragraph(
                        New Run({
                            GetFontLocationName(),
                            New Text("Other Identified Issues")
                        })
                    )
                )
            )
        )

        table.Append(
            New TableRow(
                New TableCell(
                    GetTableCellPropertiesForSingleColumn(greyLine:=False, blueBoarderLine:=False),
                    New Paragraph(
                    )
                )
            )
        )

        ' Each defect gets five label/value pairs, and its attachments box is built the same way
        ' an answer's is.
        For Each inspectionDefect In inspection.InspectionDefects
            Dim textSections = New List(Of (String, String))
            ' Location names are joined in collection order, so a defect in "Kitchen" and "Hall"
            ' shows "Kitchen, Hall". A defect with no locations shows an empty value row.
            textSections.Add(
                ("Location", String.Join(", ", inspectionDefect.Locations.Select(Function(x) x.Name)))
            )
            textSections.Add(("Service Type", inspectionDefect.ServiceType.Description))
            textSections.Add(("Description", inspectionDefect.Description))
            textSections.Add(("Detail", inspectionDefect.Detail))
            textSections.Add(("Action", inspectionDefect.Action))

            ' The title is built from the sequence number; Sequence 4 gives "Ad-Hoc Defect #4". No
            ' response is passed, so the optional parameter stays Nothing and the Result row is
            ' skipped.
            PopulateInspectionAnswerOrAdHockDefect(
                table,
                mainDocumentPart,
                "Ad-Hoc Defect #" & inspectionDefect.Sequence,
                textSections,
                inspectionDefect.Documents,
                nextDocPropertyID
            )

        Next
    End Sub

    ''' <summary>
    ''' Rows are appended in this order: title, Result (only when response has a value), label/value
    ''' pairs, "Attachments" heading, image rows or one empty row, a closing row, and an unstyled
    ''' gap row. The heading, the image rows and the closing row share left and right borders, so
    ''' together they draw one closed box.
    ''' </summary>
    Private Sub PopulateInspectionAnswerOrAdHockDefect(table As Table,
                                                        mainDocumentPart As MainDocumentPart,
                                                        name As String,
                                                        textSections As List(Of (String, String)),
                                                        documents As DocumentCollection_Base,
                                                        ByRef nextDocPropertyID As UInt32Value,
                                                        Optional response As Inspections.InspectionQuestionResponseEnum? = Nothing
    )
        ' The title cell carries a 2pt top rule (sz 16), and the name is set in 16pt bold in
        ' 4472C4.
        table.Append(
            New TableRow(
                New TableCell(
                    GetTableCellPropertiesForSingleColumn(greyLine:=False, blueBoarderLine:=True),
                    New Paragraph(
                        New Run({
                            GetFontInspectionQuestionName(),
                            New Text(name)
                        })
                    )
                )
            )
        )

        'RESULT
        If response.HasValue Then
            ' The label and the coloured verdict run share one paragraph.
            ' SpaceProcessingModeValues.Preserve writes xml:space="preserve", which keeps the
            ' trailing spaces in "Result:    " that separate the label from the verdict.
            table.Append(
            New TableRow(
                New TableCell(
                    GetTableCellPropertiesForSingleColumn(greyLine:=False, blueBoarderLine:=False),
                    New Paragraph(
                         New Run(
                            {
                                GetFontAnswerSmallTitle(),
                                New Text("Result:    "
                                                    ) With {
                                                        .Space = SpaceProcessingModeValues.Preserve
                                                    }
                            }
                         ),
                         GetFontResponceRun(
                             response.Value
                         )
                    )
                )
            )
                    )

        End If

        ' Each label row gets a thin 0.5pt top rule (sz 4) as a divider above its value. The value
        ' row holds plain text with no run properties, so it uses the style's default font.
        For Each textSection In textSections
            table.Append(
                New TableRow(
                    New TableCell(
                        GetTableCellPropertiesForSingleColumn(greyLine:=True, blueBoarderLine:=False),
                        New Paragraph(
                             New Run(
                                {
                                    GetFontAnswerSmallTitle(),
                                    New Text(textSection.Item1)
                                }
                             )
                        )
                    )
                )
            )

            table.Append(
                New TableRow(
                    New TableCell(
                        GetTableCellPropertiesForSingleColumn(greyLine:=False, blueBoarderLine:=False),
                        New Paragraph(
                             New Run(
                                {
                                    New Text(textSection.Item2)
                                }
                             )
                        )
                    )
                )
            )
        Next

        'ADD Attachments
        Dim tcpTitleUpper = GetTableCellPropertiesForSingleColumn(greyLine:=False, blueBoarderLine:=False)
        ' The heading row takes top, left and right borders but no bottom one. This opens the
        ' attachments box, which the image rows continue and the closing row shuts.
        AddPhotoBordersToTableCellProperties(tcpTitleUpper, TopBorder:=True, LeftBorder:=True, RightBorder:=True, BottomBorder:=False)

        ' The "Attachments" label is always written, even when no images follow.
        table.Append(
            New TableRow(
                New TableCell(
                    tcpTitleUpper,
                    New Paragraph(
                         New Run(
                            {
                                GetFontAnswerSmallTitle(),
                                New Text("Attachments")
                            }
                         )
                    )
                )
            )
        )

        ' CalculateFileExists must run on every document before the filter below reads FileExists.
        ' Without it, the filter would use a value that was never refreshed.
        documents.ForEach(
            Sub(d)
                d.CalculateFileExists()
            End Sub
            )


        ' A FileExists of Nothing counts as missing through GetValueOrDefault. Missing files and
        ' non-images are left out without any message, and the list keeps the collection order of
        ' the documents that pass.
        Dim imageDocuments = documents.
            Where(
                Function(d) d.FileExists.GetValueOrDefault
            ).
            Where(
                Function(d) DocumentTemplate.IsDocumentAValidImage(d)
            ).
            ToList

        ' With no images, a single empty row with left and right borders keeps the box's sides
        ' between the heading and the closing row.
        If imageDocuments.Any Then
            ' Each image is paired with its index in imageDocuments and grouped by Floor(index /
            ' 3). Five images with indices 0 to 4 give the groups [0,1,2] and [3,4], and each
            ' group becomes one table row.
            For Each imageRow In (imageDocuments.
                                 Select(
                                    Function(x, i) Tuple.Create(x, i)
                                 ).
                                 GroupBy(
                                    Function(x) System.Math.Floor(x.Item2 / InspectionPdfReportGeneratorOpenXML.IMAGES_PER_ROW)
                                 ).
                                 Select(
                                    Function(x) x.ToList
                                 )
                                 )

                ' Each image row holds up to IMAGES_PER_ROW single-width cells, which sit under
                ' the full-width cells that span the same number of grid columns.
                Dim tableRowWithImages As New TableRow

                For Each imageTuple In imageRow
                    ' index Mod 3 gives the column, and only columns 0 and 2 get the box's left
                    ' and right borders. The image is centred. If GetRunOfImage returns an empty
                    ' run, the cell stays blank but the row layout holds.
                    tableRowWithImages.Append(
                        New TableCell(
                                AddPhotoBordersForColumnNumber(imageTuple.Item2 Mod InspectionPdfReportGeneratorOpenXML.IMAGES_PER_ROW),
                                New Paragraph(
                                    New ParagraphProperties() With {
                                        .Justification = New Justification() With {
                                            .Val = JustificationValues.Center
                                        }
                                    },
                                    GetRunOfImage(imageTuple.Item1, mainDocumentPart, nextDocPropertyID)
                                )
                            )
                    )
                Next

                ' A short last row is padded to three cells, and Count is re-read on each pass.
                ' For the group [3,4] there are two cells, so one padding cell is added at column
                ' 2, and it gets the right border so the box's right edge stays unbroken.
                Do While tableRowWithImages.ChildElements.OfType(Of TableCell).Count < InspectionPdfReportGeneratorOpenXML.IMAGES_PER_ROW
                    ' Only padding cells get an explicit width. Three cells of 2505 dxa come to
                    ' 7515, about the 7516 dxa full-width cell.
                    Dim emptyImageCell = New TableCellProperties(New TableCellWidth() With {.Type = TableWidthUnitValues.Dxa, .Width = "2505"})
                    ' The current cell count is the zero-based column the new cell will take, so
                    ' the border choice matches the position it is about to fill.
                    AddPhotoBordersForColumnNumber(tableRowWithImages.ChildElements.OfType(Of TableCell).Count, emptyImageCell)
                    tableRowWithImages.Append(
                        New TableCell(
                            emptyImageCell,
                            New Paragraph(
                            )
                        )
                    )
                Loop

                ' The row is appended only after padding, so every image row reaching the table
                ' has exactly IMAGES_PER_ROW cells.
                table.Append(
                    tableRowWithImages
                )

            Next
        Else

            ' The full-width placeholder needs only left and right borders, because the heading
            ' above supplies the top and the closing row supplies the bottom.
            table.Append(
            New TableRow(
                New TableCell(
                    AddPhotoBordersToTableCellProperties(tableCellProperties:=GetTableCellPropertiesForSingleColumn(greyLine:=False, blueBoarderLine:=False),
                                                         TopBorder:=False,
                                                         LeftBorder:=True,
                                                         RightBorder:=True,
                                                         BottomBorder:=False
                                                                                ),
                    New Paragraph(
                    )
                )
            )
        )

        End If

        '-------------------------------------

        table.Append(
            New TableRow(
                New TableCell(
                    AddPhotoBordersToTableCellProperties(AddPhotoBordersToTableCellProperties(
                                                                tableCellProperties:=GetTableCellPropertiesForSingleColumn(greyLine:=False, blueBoarderLine:=False),
                                                                TopBorder:=False,
                                                                LeftBorder:=True,
                                                                RightBorder:=True,
                                                                BottomBorder:=True
                                                                                         ),
                                                        TopBorder:=False,
                                                        LeftBorder:=False,
                                                        RightBorder:=False,
                                                        BottomBorder:=False),
                    New Paragraph(
                    )
                )
            )
        )

        ' The closing row just appended carries left, right and bottom borders to finish the box.
        ' This last row has no cell properties and adds a gap before the next entry's title row.
        table.Append(
            New TableRow(
                New TableCell(
                    New Paragraph(
                    )
                )
            )
        )

    End Sub

    ''' <summary>
    ''' Properties for a full-width cell: 7516 dxa wide (twentieths of a point, about 5.2 inches)
    ''' and spanning IMAGES_PER_ROW grid columns, so it lines up above the image rows. greyLine adds
    ''' a 0.5pt top rule and blueBoarderLine a 2pt one, and neither sets a colour. Each flag appends
    ''' its own tcBorders, and the callers here set at most one flag.
    ''' </summary>
    Private Function GetTableCellPropertiesForSingleColumn(Optional greyLine As Boolean = False, Optional blueBoarderLine As Boolean = False) As TableCellProperties
        Dim tcp = New TableCellProperties(
                New TableCellWidth() With {.Width = "7516", .Type = TableWidthUnitValues.Dxa},
                New GridSpan() With {.Val = IMAGES_PER_ROW}
            )

        If greyLine Then
            tcp.Append(
                    New TableCellBorders(
                        New TopBorder() With {
                            .Val = New EnumValue(Of BorderValues)(BorderValues.Single),
                            .Size = 4,
                            .Space = 0
                        }
                    )
                )
        End If

        If blueBoarderLine Then

            tcp.Append(
                    New TableCellBorders(
                        New TopBorder() With {
                            .Val = New EnumValue(Of BorderValues)(BorderValues.Single),
                            .Size = 16,
                            .Space = 0
                        }
                    )
                )
        End If

        Return tcp
    End Function

    ''' <summary>
    ''' Puts the attachments box's side borders on an image-row cell by column: left on column 0,
    ''' right on column 2, and nothing on any other column. It adds to passed-in properties, as the
    ''' padding cells do, or creates new ones. It returns the same object so the call can sit inline
    ''' in a TableCell constructor.
    ''' </summary>
    Private Function AddPhotoBordersForColumnNumber(columnNumber As Integer, Optional tableCellProperties As TableCellProperties = Nothing) As TableCellProperties
        If tableCellProperties Is Nothing Then
            tableCellProperties = New TableCellProperties
        End If

        If columnNumber = 0 Then
            AddPhotoBordersToTableCellProperties(tableCellProperties:=tableCellProperties,
                                                       TopBorder:=False,
                                                       LeftBorder:=True,
                                                       RightBorder:=False,
                                                       BottomBorder:=False)


        End If
        If columnNumber = 2 Then
            AddPhotoBordersToTableCellProperties(tableCellProperties:=tableCellProperties,
                                                       TopBorder:=False,
                                                       LeftBorder:=False,
                                                       RightBorder:=True,
                                                       BottomBorder:=False)
        End If

        Return tableCellProperties
    End Function

    ''' <summary>
    ''' Each requested side is a 0.5pt single line in automatic colour, and a side whose flag is
    ''' False is not written at all. The same properties object is returned, so calls can be nested
    ''' or used inline.
    ''' </summary>
    Private Function AddPhotoBordersToTableCellProperties(tableCellProperties As TableCellProperties,
                                                          Optional TopBorder As Boolean = False,
                                                          Optional LeftBorder As Boolean = False,
                                                          Optional RightBorder As Boolean = False,
                                                          Optional BottomBorder As Boolean = False) As TableCellProperties

        ' A cell has one tcBorders, its sides in schema order top, left, bottom, right; later calls add to it.
        Dim tableCellBorders = If(tableCellProperties.GetFirstChild(Of TableCellBorders)(), tableCellProperties.AppendChild(New TableCellBorders()))

        If TopBorder Then
            tableCellBorders.Append(
                    New TopBorder() With {
                            .Val = New EnumValue(Of BorderValues)(BorderValues.Single),
                            .Color = "auto",
                            .Size = 4,
                            .Space = 0
                        }
            )
        End If

        If LeftBorder Then
            tableCellBorders.Append(
                    New LeftBorder() With {
                            .Val = New EnumValue(Of BorderValues)(BorderValues.Single),
                            .Color = "auto",
                            .Size = 4,
                            .Space = 0
                        }
            )
        End If

        If BottomBorder Then
            tableCellBorders.Append(
                    New BottomBorder() With {
                            .Val = New EnumValue(Of BorderValues)(BorderValues.Single),
                            .Color = "auto",
                            .Size = 4,
                            .Space = 0
                        }
            )
        End If

        If RightBorder Then
            tableCellBorders.Append(
                    New RightBorder() With {
                            .Val = New EnumValue(Of BorderValues)(BorderValues.Single),
                            .Color = "auto",
                            .Size = 4,
                            .Space = 0
                        }
            )
        End If

        Return tableCellProperties
    End Function

    ''' <summary>
    ''' Returns a run holding an inline picture 1,650,000 EMU wide, with its height scaled to keep
    ''' the file's aspect ratio, and advances docPropertyId through CreateDrawingElement. The file
    ''' at PreferredFullFilePath must be readable both times it is opened.
    ''' </summary>
    Private Function GetRunOfImage(document As Document,
                                  mainDocumentPart As MainDocumentPart,
                                  ByRef docPropertyId As UInt32Value) As Run
        Try
            Dim aspektW As Double
            ' This first read decodes the image only to get its width-to-height ratio. The Using
            ' block closes the stream as soon as the ratio has been read.
            Using stream = New FileStream(document.PreferredFullFilePath, FileMode.Open, FileAccess.Read)
                Dim bmpImage = New Windows.Media.Imaging.BitmapImage
                bmpImage.BeginInit()
                bmpImage.StreamSource = stream
                bmpImage.EndInit()
                aspektW = bmpImage.Width / bmpImage.Height
            End Using

            ' 914,400 EMU make an inch, so the fixed width is about 1.8 inches. An 800×600 image
            ' has ratio 1.333, which gives a height of 1,650,000 / 1.333 = 1,237,500 EMU.
            Dim pictureWidth As Int64Value = 1650000
            Dim pictureHeight As Int64Value = pictureWidth.Value / aspektW

            'Add Image To mainDocumentPart
            Dim imgPart As ImagePart = mainDocumentPart.AddImagePart(ImagePartType.Jpeg)
            ' The file is opened again because the first stream is already closed. FeedData copies
            ' its bytes into the new image part, and GetIdOfPart returns the relationship id that
            ' the drawing's blip uses to point at that part.
            Using stream = New FileStream(document.PreferredFullFilePath, FileMode.Open, FileAccess.Read)
                imgPart.FeedData(stream)
            End Using

            'Add Image to Run and return run
            Return New Run(CreateDrawingElement(mainDocumentPart,
                                              mainDocumentPart.GetIdOfPart(imgPart),
                                              document.FileName,
                                              pictureWidth,
                                              pictureHeight,
                                              docPropertyId:=docPropertyId))

        Catch ex As NotSupportedException
            ' A NotSupportedException anywhere in the block gives an empty run. The cell still
            ' gets a paragraph, and the report goes on without this picture.
            Return New Run()
        Catch ex As Exception
            ' Any other exception is rethrown with its original stack and stops the whole table
            ' build.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds an inline wp:drawing holding one pic:pic that refers to an existing image part by
    ''' relationshipId, with width and height in EMU. When the caller passes a counter, its current
    ''' value becomes the wp:docPr id and the counter is then incremented. When no counter is
    ''' passed, the id is computed from the document.
    ''' </summary>
    Public Function CreateDrawingElement(mainDocumentPart As MainDocumentPart,
                                         relationshipId As String,
                                         imageName As String,
                                         width As Int64Value,
                                         height As Int64Value,
                                         Optional ByRef docPropertyId As UInt32Value = Nothing) As Wordprocessing.Drawing
        ' With no counter, the id comes from scanning the document. That scan sees only drawings
        ' already in the document, so repeated calls without inserting the results in between
        ' return the same id.
        Dim docPropertyIdLocal = If(docPropertyId, GetNextDocPropertyId(mainDocumentPart))

        ' The wp:extent and the a:ext inside a:xfrm both get width and height so the frame and the
        ' picture agree on size, and the zero effect extent and zero wrap distances add no margin.
        ' Every picture is named "Picture1", so only Id tells them apart. NoChangeAspect locks the
        ' aspect ratio when the picture is resized, and the graphicData Uri marks the content as a
        ' DrawingML picture.
        Dim element = New Wordprocessing.Drawing(
            New DW.Inline(
                New DW.Extent() With {
                    .Cx = width,
                    .Cy = height
                },
                New DW.EffectExtent() With {
                    .LeftEdge = CType(0L, Int64Value),
                    .TopEdge = CType(0L, Int64Value),
                    .RightEdge = CType(0L, Int64Value),
                    .BottomEdge = CType(0L, Int64Value)
                },
                New DW.DocProperties() With {
                    .Id = docPropertyIdLocal,
                    .Name = "Picture1"
                },
                New DW.NonVisualGraphicFrameDrawingProperties _
                    (
                        New A.GraphicFrameLocks() With {
                            .NoChangeAspect = True
                        }
                    ),
                New A.Graphic(
                    New A.GraphicData(
                        New PIC.Picture(
                            New PIC.NonVisualPictureProperties(
                                New PIC.NonVisualDrawingProperties() With {
                                    .Id = CType(0, UInt32Value),
                                    .Name = imageName
                                },
                                New PIC.NonVisualPictureDrawingProperties()
                            ),
                            New PIC.BlipFill(
                                New A.Blip(
                                    New A.BlipExtensionList({
                                        New A.BlipExtension() With {
                                            .Uri = "{28A0092B-C50C-407E-A947-70E740481C1C}"
                                        }
                                    })
                                ) With {
                                    .Embed = relationshipId,
                                    .CompressionState = A.BlipCompressionValues.Print
                                },
                                New A.Stretch(
                                    New A.FillRectangle()
                                )
                            ),
                            New PIC.ShapeProperties(
                                New A.Transform2D(
                                    New A.Offset() With {
                                        .X = 0L,
                                        .Y = 0L
                                    },
                                    New A.Extents() With {
                                        .Cx = width,
                                        .Cy = height
                                    }
                                ),
                                New A.PresetGeometry(
                                    New A.AdjustValueList()
                                ) With {
                                    .Preset = A.ShapeTypeValues.Rectangle
                                }
                            )
                        )
                    ) With {.Uri = "http://schemas.openxmlformats.org/drawingml/2006/picture"}
                )
            ) With {
                .DistanceFromTop = CType(0, UInt32Value),
                .DistanceFromBottom = CType(0, UInt32Value),
                .DistanceFromLeft = CType(0, UInt32Value),
                .DistanceFromRight = CType(0, UInt32Value)
            }
        )

        ' Only a counter supplied by the caller is advanced. If the counter was 8, this drawing
        ' gets id 8 and the caller next sees 9. When Nothing was passed, nothing is written back.
        If docPropertyId?.HasValue Then
            docPropertyId = docPropertyId.Value + 1
        End If

        Return element
    End Function

    ''' <summary>
    ''' 22pt bold Calibri title font that keeps the inherited colour.
    ''' </summary>
    Private Function GetFontMainPageTitleLarge() As RunProperties
        Return GetRunPropertiesForFont(font:="Calibri",
                                       fontSize:=22,
                                       bold:=True,
                                       colorValue:=Nothing)
    End Function

    ''' <summary>
    ''' 18pt bold Calibri variant of the title font, also keeping the inherited colour.
    ''' </summary>
    Private Function GetFontMainPageTitleSlightlySmaller() As RunProperties
        Return GetRunPropertiesForFont(font:="Calibri",
                                       fontSize:=18,
                                       bold:=True,
                                       colorValue:=Nothing)
    End Function

    ''' <summary>
    ''' 24pt bold Calibri for location names and the "Other Identified Issues" heading.
    ''' </summary>
    Private Function GetFontLocationName() As RunProperties
        Return GetRunPropertiesForFont(
                                       font:="Calibri",
                                       fontSize:=24,
                                       bold:=True,
                                       colorValue:=Nothing)
    End Function

    ''' <summary>
    ''' 16pt bold question titles in 4472C4, the same colour as the location heading rule.
    ''' </summary>
    Private Function GetFontInspectionQuestionName() As RunProperties
        Return GetRunPropertiesForFont(
                                       font:="Calibri",
                                       fontSize:=16,
                                       bold:=True,
                                       colorValue:="4472C4")
    End Function

    ''' <summary>
    ''' Maps a response to a labelled 11pt run: No shows red "Failed", NotApplicable grey "Not
    ''' Applicable", Unanswered black "Unanswered", Yes green "Passed", and any other value black
    ''' "Unknown".
    ''' </summary>
    Private Function GetFontResponceRun(responce As Inspections.InspectionQuestionResponseEnum) As Run
        Select Case responce
            Case Inspections.InspectionQuestionResponseEnum.No
                Return New Run(
                    GetRunPropertiesForFont(font:="Calibri",
                                                   fontSize:=11,
                                                   bold:=False,
                                                   colorValue:="FF0000"),
                    New Text("Failed")
            )
            Case Inspections.InspectionQuestionResponseEnum.NotApplicable
                Return New Run(
                    GetRunPropertiesForFont(font:="Calibri",
                                                   fontSize:=11,
                                                   bold:=False,
                                                   colorValue:="505050"),
                    New Text("Not Applicable")
            )

            Case Inspections.InspectionQuestionResponseEnum.Unanswered
                Return New Run(
                    GetRunPropertiesForFont(font:="Calibri",
                                                   fontSize:=11,
                                                   bold:=False,
                                                   colorValue:="000000"),
                    New Text("Unanswered")
            )
            Case Inspections.InspectionQuestionResponseEnum.Yes
                Return New Run(
                GetRunPropertiesForFont(font:="Calibri",
                                               fontSize:=11,
                                               bold:=False,
                                               colorValue:="30d230"),
                New Text("Passed")
            )

            Case Else
                Return New Run(
                    GetRunPropertiesForFont(font:="Calibri",
                                                   fontSize:=11,
                                                   bold:=False,
                                                   colorValue:="000000"),
                    New Text("Unknown")
            )

        End Select
    End Function

    ''' <summary>
    ''' 12pt bold Calibri for the small labels, such as "Result:", the section names and
    ''' "Attachments".
    ''' </summary>
    Private Function GetFontAnswerSmallTitle() As RunProperties
        Return GetRunPropertiesForFont(font:="Calibri",
                                       fontSize:=12,
                                       bold:=True,
                                       colorValue:=Nothing)
    End Function

    ''' <summary>
    ''' fontSize is in points, but w:sz stores half-points, so the value is doubled: 12 gives "24".
    ''' Only the Ascii font slot is set, so text in other script ranges keeps the style's fonts.
    ''' Bold is always written with an explicit value, so False can turn off bold inherited from a
    ''' style.
    ''' </summary>
    Private Function GetRunPropertiesForFont(Optional font As String = "Calibri",
                                             Optional fontSize As Integer = 11,
                                             Optional bold As Boolean = False,
                                             Optional colorValue As String = Nothing
                                             ) As RunProperties
        Dim runPropPictureText = New RunProperties
        runPropPictureText.Append({
                                    New RunFonts With {.Ascii = font}
                                  })
        ' The schema orders the children fonts, bold, colour, size.
        runPropPictureText.Append({
                                    New Bold With {.Val = OnOffValue.FromBoolean(bold)}
                                  })

        ' Without a colour, no w:color element is written and the run inherits its colour.
        If colorValue IsNot Nothing Then
            runPropPictureText.Append({
                                        New Color With {.Val = colorValue}
                                      })
        End If
        runPropPictureText.Append({
            New FontSize With {.Val = New StringValue((fontSize * 2).ToString)}
                                  })

        Return runPropPictureText
    End Function

    ''' <summary>
    ''' Returns one more than the largest wp:docPr id found in the main document, its headers and
    ''' its footers, or 0 when none is found. Pictures that exist only in memory are not counted.
    ''' </summary>
    Private Function GetNextDocPropertyId(mainDocumentPart As MainDocumentPart) As UInt32Value

        ' Ids are gathered from every header part and every footer part as well as the main body,
        ' because docPr ids are compared across all of them.
        Dim maxId As UInt32Value = (mainDocumentPart.HeaderParts.SelectMany(Function(hp) hp.RootElement.Descendants(Of DW.DocProperties)()) _
        .Union(mainDocumentPart.FooterParts.SelectMany(Function(hp) hp.RootElement.Descendants(Of DW.DocProperties)())) _
        .Union(mainDocumentPart.Document.Descendants(Of DW.DocProperties)())).Max(Function(dp) dp.Id)


        ' When no DocProperties exist, or the maximum has no value, numbering starts at 0. Ids of
        ' 1 and 3 in the body and 7 in a header give 8.
        Return CType(If(maxId?.HasValue, maxId.Value + 1, 0), UInt32Value)
    End Function
End Module
