' ReSharper disable InconsistentNaming

Imports Newtonsoft.Json
Imports FenvoRix.Foundation

''' <summary>
''' Send response for the messaging service. The property names follow the JSON field names.
''' </summary>
Public Class MessageMediaSendResponse
  Public Class MessageClass
    Public Property Message_Id As String
    Public Property Callback_Url As String
    Public Property Content As String
    Public Property Status As String
    Public Property Destination_Number As String
    Public Property Delivery_Report As Boolean
    Public Property Format As String
    Public Property Message_Expiry_Timestamp As String

    Public Property Scheduled As String
      '(can also be called with Scheduled timestamp (date or datetime) as UTC values, note that as soon as the cron hits the schedule - it'll be sent)
    Public Property Source_Number As String
    Public Property Source_Number_Type As String
  End Class
  Public Property Message As String
  Public Property Messages As MessageClass()

  ''' <summary>
  ''' Returns Nothing after logging any parse failure, so callers must check for Nothing.
  ''' </summary>
  Public Shared Function Deserialize(sourceString As String) As MessageMediaSendResponse
    Try
      Return JsonConvert.DeserializeObject(Of MessageMediaSendResponse)(sourceString)
    Catch ex As Exception
      LogFile.EnterException("MessageMediaSendResponse.Deserialize", ex, "")
      Return Nothing
    End Try
  End Function
End Class
