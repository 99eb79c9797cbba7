' Stand-in for FenvoRix.Foundation (the maker's framework, which can't be had): CsvImporter and CsvExporter, entities to and from CSV files by property descriptor.
Imports System.IO
Imports System.Text
Imports Microsoft.VisualBasic.FileIO

Namespace FenvoRix.Foundation

    ''' <summary>Names CSV columns after property descriptors: prefix, then the given column name or the descriptor's friendly name.</summary>
    Friend Module CsvColumnNames
        Friend Function GetColumnName(descriptor As BusinessEntityPropertyDescriptor, prefix As String, columnName As String) As String
            Return If(prefix, String.Empty) & If(columnName, If(descriptor.FriendlyName, descriptor.Name))
        End Function
    End Module

    ''' <summary>
    ''' Reads a CSV file (first row the column names) into new entities: for each row the
    ''' constructor function makes one, then each load action whose column is in the file and whose
    ''' cell holds text is given that text (an empty cell leaves the entity as it is). Columns match
    ''' case-insensitively, by the name the exporter writes or by prefix and property name.
    ''' </summary>
    Public Class CsvImporter(Of T)

        Private ReadOnly m_LoadActions As New List(Of Tuple(Of String(), Action(Of T, String)))

        Public Property ConstructorFunction As Func(Of T)

        Public Sub AddLoadAction(descriptor As BusinessEntityPropertyDescriptor, loadAction As Action(Of T, String), Optional prefix As String = Nothing, Optional columnName As String = Nothing)
            m_LoadActions.Add(Tuple.Create({GetColumnName(descriptor, prefix, columnName), If(prefix, String.Empty) & descriptor.Name}, loadAction))
        End Sub

        ''' <summary>The entities of the file, in row order; Nothing (and the reason in <paramref name="errorString"/>) when the file can't be read or a value can't be loaded.</summary>
        Public Function ReadCsvFile(csvFileLocation As String, Optional ByRef errorString As String = Nothing) As List(Of T)
            Dim lineNumber As Long
            Try
                Using parser As New TextFieldParser(csvFileLocation, Encoding.UTF8) With {.TextFieldType = FieldType.Delimited, .HasFieldsEnclosedInQuotes = True, .TrimWhiteSpace = False}
                    parser.SetDelimiters(",")
                    If parser.EndOfData Then Return New List(Of T)
                    Dim headers = parser.ReadFields().Select(Function(h) h.Trim()).ToList()
                    Dim bound = m_LoadActions.Select(Function(a) Tuple.Create(headers.FindIndex(Function(h) a.Item1.Any(Function(n) String.Equals(n, h, StringComparison.OrdinalIgnoreCase))), a.Item2)).
                        Where(Function(b) b.Item1 >= 0).ToList()
                    Dim result As New List(Of T)
                    While Not parser.EndOfData
                        lineNumber = parser.LineNumber
                        Dim fields = parser.ReadFields()
                        If fields Is Nothing OrElse fields.All(Function(f) String.IsNullOrWhiteSpace(f)) Then Continue While
                        Dim entity = ConstructorFunction.Invoke()
                        For Each b In bound
                            Dim text = If(b.Item1 < fields.Length, fields(b.Item1), Nothing)
                            If Not String.IsNullOrEmpty(text) Then b.Item2.Invoke(entity, text)
                        Next
                        result.Add(entity)
                    End While
                    errorString = Nothing
                    Return result
                End Using
            Catch ex As Exception
                errorString = If(lineNumber > 0, "Line " & lineNumber & ": ", "") & ex.Message
                LogFile.EnterException("CsvImporter.ReadCsvFile", ex, "Reading " & csvFileLocation)
                Return Nothing
            End Try
        End Function

    End Class

    ''' <summary>Writes entities to a CSV file: a header row of column names, then one row per entity with each export function's value (quoted where needed).</summary>
    Public Class CsvExporter(Of T)

        Private ReadOnly m_Columns As New List(Of Tuple(Of String, Func(Of T, Object)))

        Public Sub AddExportFunction(descriptor As BusinessEntityPropertyDescriptor, exportFunction As Func(Of T, Object), Optional prefix As String = Nothing, Optional columnName As String = Nothing)
            m_Columns.Add(Tuple.Create(GetColumnName(descriptor, prefix, columnName), exportFunction))
        End Sub

        Public Sub GenerateCsvFile(items As IEnumerable(Of T), csvFileLocation As String)
            Using writer As New StreamWriter(csvFileLocation, False, New UTF8Encoding(True))
                writer.WriteLine(String.Join(",", m_Columns.Select(Function(c) Quote(c.Item1))))
                For Each item In items
                    writer.WriteLine(String.Join(",", m_Columns.Select(Function(c) Quote(c.Item2.Invoke(item)))))
                Next
            End Using
        End Sub

        Private Shared Function Quote(value As Object) As String
            Dim text = If(value Is Nothing OrElse value Is DBNull.Value, String.Empty, value.ToString())
            If text.IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0 OrElse text <> text.Trim() Then Return """" & text.Replace("""", """""") & """"
            Return text
        End Function

    End Class

End Namespace
