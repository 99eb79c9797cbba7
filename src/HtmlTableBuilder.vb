''' <summary>
''' Supplies HTML fragments to the base table builder: a bordered table in Calibri, tr/td rows and
''' cells, header text in an h3 inside an ordinary td, and anchor links.
''' </summary>
<CLSCompliant(False)>
Public Class HtmlTableBuilder(Of TObject)
    Inherits EmailTableBuilder(Of TObject)
    Public Overrides Function WrapImageForDisplay(attachedItem As Microsoft.Office.Interop.Outlook.Attachment) As String
        ' Reads a MAPI property through PropertyAccessor and uses it as a cid: source, so the img
        ' refers to an attachment carried in the same message.
        Return "<img src='cid:" & attachedItem.PropertyAccessor.GetProperty("http://schemas.microsoft.com/mapi/proptag/0x3712001E").ToString & "' />"
    End Function

    Protected Overrides Function StartTable() As String
        Return "<table border=""1"" style = ""font-family:Calibri;"">"
    End Function

    Protected Overrides Function EndTable() As String
        Return "</table>"
    End Function

    Protected Overrides Function StartRow() As String
        Return "<tr>"
    End Function

    Protected Overrides Function EndRow() As String
        Return "</tr>"
    End Function

    Protected Overrides Function StartCell() As String
        Return "<td>"
    End Function

    Protected Overrides Function EndCell() As String
        Return "</td>"
    End Function

    Protected Overrides Function HeaderStart() As String
        Return "<h3>"
    End Function

    Protected Overrides Function HeaderFinish() As String
        Return "</h3>"
    End Function

    Protected Overrides Function GetUrlText(url As String, visibleText As String) As String
        ' The doubled VB quotes produce href="..." around the URL.
        Return "<a href=""" & url & """>" & visibleText & "</a>"
    End Function
End Class
