' ReSharper disable InconsistentNaming

Imports System.Text
Imports Newtonsoft.Json
Imports FenvoRix.Foundation

''' <summary>
''' Mirrors the JSON body of a messages detail response: a pagination block, a properties block with
''' a date range and timezone, and a Data array with one DataClass per message.
''' </summary>
Public Class MessageMediaMessagesDetail
  Public Class PaginationClass
    Public Property Page As Integer
    Public Property Page_Size As Integer
    Public Property Total_Count As Integer
    Public Property Page_Count As Integer
    Public Property Next_Uri As String
    Public Property Previous_uri As String
  End Class
  Public Class DataClass
    Public Property Account As String
    Public Property Action As String
    Public Property Content As String
    Public Property Delivered_timestamp As String
    Public Property Delivery_report As Boolean
    Public Property Destination_address As String
    Public Property Destination_address_country As String
    Public Property Format As String
    Public Property Id As String
    Public Property In_Response_To As String
    ''' <summary>
    ''' Stays Nothing when the JSON has no metadata object, which is why MetadataString checks for
    ''' it before joining.
    ''' </summary>
    Public Property Metadata As Dictionary(Of String, String)
    Public Property Source_Address As String
    Public Property Source_Address_Country As String
    Public Property Status As String
    Public Property Units As String
    Public Property Timestamp As String

    Public Function MetadataString(Optional seperationCharacter As String = "'") As String
      ' Returns an empty string if Metadata is Nothing. With {"a":"1","b":"2"} and the default separator, this
      ' gives "a: 1'b: 2".
      If Me.Metadata Is Nothing Then Return String.Empty
      Return String.Join(seperationCharacter, Me.Metadata.Select(Function(m) m.Key & ": " & m.Value))
    End Function

    ''' <summary>
    ''' Joins with a bare comma and no space, so {"a":"1","b":"2"} gives "a: 1,b: 2".
    ''' </summary>
    Public ReadOnly Property MetadataSeparatedByComma As String
      Get
        Return MetadataString(",")
      End Get
    End Property
    ''' <summary>
    ''' Builds four labelled header lines, a blank line, a "Metadata:" line, and then one "key:
    ''' value" line per metadata entry.
    ''' </summary>
    Public ReadOnly Property DetailsString As String
      Get
        Dim builder As New System.Text.StringBuilder
        builder.AppendLine("Timestamp: " & Timestamp)
        builder.AppendLine("Content: " & Content)
        builder.AppendLine("Destination_address: " & Destination_address)
        builder.AppendLine("Status: " & Status)
        builder.AppendLine()
        builder.AppendLine("Metadata:")
        ' The metadata entries are joined with newlines and followed by one more line break, so an
        ' absent Metadata still leaves an empty line under the heading.
        builder.AppendLine(MetadataString(Environment.NewLine))
        Return builder.ToString()
      End Get
    End Property
  End Class
  Public Class PropertiesClass
    Public Property start_date As DateTime
    Public Property end_date As DateTime
    Public Property timezone As String
  End Class
  Public Property Pagination As PaginationClass
  Public Property Properties As PropertiesClass
  Public Property Data As DataClass()

  ''' <summary>
  ''' Any exception thrown while parsing, such as malformed JSON, is logged under this method's name
  ''' and turned into Nothing, so callers must check the result for Nothing rather than catch.
  ''' </summary>
  Public Shared Function Deserialize(sourceString As String) As MessageMediaMessagesDetail
    Try
      Return JsonConvert.DeserializeObject(Of MessageMediaMessagesDetail)(sourceString)
    Catch ex As Exception
      LogFile.EnterException("MessageMediaMessagesDetail.Deserialize", ex, "")
      Return Nothing
    End Try
  End Function
End Class
