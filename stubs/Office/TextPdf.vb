' Stand-in helper for the Office programs' "save as PDF": writes a plain one-font PDF of text lines (used by the Word and Excel stand-ins).
Imports System.IO
Imports System.Text

Namespace Microsoft.Office.Interop

    ''' <summary>
    ''' Word and Excel export through here gets only plain text lines, 60 to each A4 page, in 10pt
    ''' Helvetica, unlike Office's own PDF export. No formatting, tables or pictures are kept, and
    ''' the text is written as Windows-1252.
    ''' </summary>
    Friend Module TextPdf
        Private Const LINES_PER_PAGE = 60

        ''' <summary>Writes the lines as A4 pages of 10pt Helvetica text, 60 lines a page.</summary>
        Friend Sub Write(path As String, lines As IEnumerable(Of String))
            Dim pages = lines.Select(Function(l, i) New With {l, .p = i \ LINES_PER_PAGE}).GroupBy(Function(x) x.p, Function(x) x.l).Select(Function(g) g.ToList()).ToList()
            If pages.Count = 0 Then pages.Add(New List(Of String))
            Dim objects As New List(Of String) From {"<< /Type /Catalog /Pages 2 0 R >>", Nothing, "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica >>"}
            Dim kids As New List(Of String)
            For Each page In pages
                Dim content As New StringBuilder("BT /F1 10 Tf 40 800 Td 12 TL")
                For Each line In page
                    content.Append(" (").Append(Escape(line)).Append(") '")
                Next
                content.Append(" ET")
                objects.Add($"<< /Length {content.Length} >>" & vbLf & "stream" & vbLf & content.ToString() & vbLf & "endstream")
                objects.Add($"<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 3 0 R >> >> /Contents {objects.Count} 0 R >>")
                kids.Add($"{objects.Count} 0 R")
            Next
            objects(1) = $"<< /Type /Pages /Kids [{String.Join(" ", kids)}] /Count {kids.Count} >>"
            Dim pdf As New StringBuilder("%PDF-1.4" & vbLf)
            Dim offsets As New List(Of Integer)
            For i = 0 To objects.Count - 1
                offsets.Add(pdf.Length)
                pdf.Append($"{i + 1} 0 obj" & vbLf & objects(i) & vbLf & "endobj" & vbLf)
            Next
            Dim xref = pdf.Length
            pdf.Append($"xref" & vbLf & $"0 {objects.Count + 1}" & vbLf & "0000000000 65535 f " & vbLf)
            offsets.ForEach(Sub(o) pdf.Append(o.ToString("0000000000") & " 00000 n " & vbLf))
            pdf.Append($"trailer << /Size {objects.Count + 1} /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF")
            File.WriteAllBytes(path, Encoding.GetEncoding(1252).GetBytes(pdf.ToString()))
        End Sub

        Private Function Escape(line As String) As String
            Return If(line, String.Empty).Replace("\", "\\").Replace("(", "\(").Replace(")", "\)").Replace(vbTab, "    ")
        End Function
    End Module

End Namespace
