' Stand-in for the MessageMedia SMS REST service (which can't be had here): listens on 127.0.0.1, checks each request's HMAC-SHA1 signature, stores the messages it is sent and answers the send (/v1/messages) and report (/v1/reporting/.../detail) calls from them.
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Linq

Module Program
    Private Const PAGE_SIZE = 50
    ''' <summary>
    ''' Sent messages are held only in this process's memory, so every report is empty again after a
    ''' restart. The real service keeps an account's message history.
    ''' </summary>
    Private ReadOnly s_Sent As New List(Of JObject)
    Private s_ApiKey As String
    Private s_SecretKey As String

    ''' <summary>MessageMedia &lt;port&gt; &lt;api key&gt; &lt;secret key&gt;: serves until the process is ended.</summary>
    Function Main(args As String()) As Integer
        If args.Length < 3 Then
            Console.Error.WriteLine("usage: MessageMedia <port> <api key> <secret key>")
            Return 2
        End If
        s_ApiKey = args(1)
        s_SecretKey = args(2)
        Using listener As New HttpListener()
            listener.Prefixes.Add($"http://127.0.0.1:{CInt(args(0))}/")
            listener.Start()
            Console.WriteLine($"MessageMedia stand-in listening on http://127.0.0.1:{args(0)}")
            Do
                Dim context = listener.GetContext()
                Try
                    Handle(context)
                Catch ex As Exception
                    Reply(context, 500, New JObject From {{"message", ex.Message}})
                End Try
            Loop
        End Using
    End Function

    Private Sub Handle(context As HttpListenerContext)
        Dim request = context.Request
        Dim body As String = Nothing
        If request.HasEntityBody Then
            Using reader As New IO.StreamReader(request.InputStream, Encoding.UTF8)
                body = reader.ReadToEnd()
            End Using
        End If
        Dim problem = CheckSignature(request, body)
        If problem IsNot Nothing Then
            Reply(context, 401, New JObject From {{"message", problem}})
            Return
        End If
        Dim report = Regex.Match(request.Url.AbsolutePath, "^/v1/reporting/(?<kind>sent|received)_messages/detail$")
        If request.HttpMethod = "POST" AndAlso request.Url.AbsolutePath = "/v1/messages" Then
            Send(context, JObject.Parse(body))
        ElseIf request.HttpMethod = "GET" AndAlso report.Success Then
            ReportDetail(context, report.Groups("kind").Value = "sent")
        Else
            Reply(context, 404, New JObject From {{"message", $"No resource at {request.HttpMethod} {request.Url.AbsolutePath}"}})
        End If
    End Sub

    ''' <summary>Nothing when the Authorization header's HMAC-SHA1 signature (over the headers it names, and the request line) and the body's x-Content-MD5 match; else the problem.</summary>
    Private Function CheckSignature(request As HttpListenerRequest, body As String) As String
        Dim auth = Regex.Match(If(request.Headers("Authorization"), String.Empty), "^hmac username=""(?<user>[^""]*)"", algorithm=""hmac-sha1"", headers=""(?<headers>[^""]*)"", signature=""(?<signature>[^""]*)""$")
        If Not auth.Success Then Return "Missing or malformed HMAC Authorization header"
        If auth.Groups("user").Value <> s_ApiKey Then Return "Unknown API key"
        Dim names = auth.Groups("headers").Value.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        If Not names.Contains("date") OrElse Not names.Contains("request-line") Then Return "The signature must cover date and request-line"
        Dim signed = String.Join(vbLf, names.Select(Function(n) If(n = "request-line", $"{request.HttpMethod} {request.RawUrl} HTTP/1.1", $"{n}: {request.Headers(n)}")))
        Using hmac As New HMACSHA1(Encoding.UTF8.GetBytes(s_SecretKey))
            If Convert.ToBase64String(hmac.ComputeHash(Encoding.UTF8.GetBytes(signed))) <> auth.Groups("signature").Value Then Return "HMAC signature does not match"
        End Using
        If body IsNot Nothing Then
            If Not names.Contains("x-Content-MD5") Then Return "The signature must cover x-Content-MD5 for a request with a body"
            Using md5 = System.Security.Cryptography.MD5.Create()
                If BitConverter.ToString(md5.ComputeHash(Encoding.UTF8.GetBytes(body))).Replace("-", "") <> request.Headers("x-Content-MD5") Then Return "x-Content-MD5 does not match the body"
            End Using
        End If
        Return Nothing
    End Function

    ''' <summary>Queues each message and keeps it for the reports; its final status comes from the sending mode (a failed-delivery test fails, others are delivered).</summary>
    Private Sub Send(context As HttpListenerContext, request As JObject)
        Dim mode = CStr(request.SelectToken("properties.sending_mode"))
        Dim messages = TryCast(request("messages"), JArray)
        If messages Is Nothing OrElse messages.Count = 0 Then
            Reply(context, 400, New JObject From {{"message", "Invalid request: messages is required"}})
            Return
        End If
        Dim missing = messages.FirstOrDefault(Function(m) String.IsNullOrEmpty(CStr(m("content"))) OrElse String.IsNullOrEmpty(CStr(m("destination_number"))))
        If missing IsNot Nothing Then
            Reply(context, 400, New JObject From {{"message", "Invalid request: content and destination_number are required"}})
            Return
        End If
        Dim accepted As New JArray
        For Each m As JObject In messages
            Dim id = Guid.NewGuid().ToString()
            Dim now = Date.UtcNow.ToString("yyyy-MM-dd'T'HH:mm:ss.fff'Z'")
            Dim content = CStr(m("content"))
            ' The final status is fixed at send time and shows in the reports at once, even though
            ' the send reply still says "queued". A real SMS gateway learns of delivery or failure
            ' only later, from the network.
            Dim status = If(mode = "functional_test_delivery_failed", "failed", "delivered")
            SyncLock s_Sent
                s_Sent.Add(New JObject From {
                    {"account", s_ApiKey}, {"action", Nothing}, {"content", content},
                    {"delivered_timestamp", If(status = "delivered", now, Nothing)}, {"delivery_report", False},
                    {"destination_address", m("destination_number")}, {"destination_address_country", Nothing},
                    {"format", If(m("format"), "SMS")}, {"id", id}, {"in_response_to", Nothing},
                    {"metadata", If(m("metadata"), New JObject())}, {"source_address", Nothing}, {"source_address_country", Nothing},
                    {"status", status}, {"units", Math.Max(1, CInt(Math.Ceiling(content.Length / 160.0))).ToString()}, {"timestamp", now}})
            End SyncLock
            accepted.Add(New JObject From {
                {"message_id", id}, {"callback_url", Nothing}, {"content", content}, {"status", "queued"},
                {"destination_number", m("destination_number")}, {"delivery_report", False}, {"format", If(m("format"), "SMS")},
                {"message_expiry_timestamp", Nothing}, {"metadata", If(m("metadata"), New JObject())},
                {"scheduled", Nothing}, {"source_number", Nothing}, {"source_number_type", Nothing}})
        Next
        Reply(context, 202, New JObject From {{"messages", accepted}})
    End Sub

    ''' <summary>The stored messages sent between start_date and end_date (UTC), a page at a time; the stand-in receives no replies, so the received report is empty.</summary>
    Private Sub ReportDetail(context As HttpListenerContext, sent As Boolean)
        Dim query = context.Request.QueryString
        Dim startDate, endDate As Date
        Dim styles = Globalization.DateTimeStyles.AssumeUniversal Or Globalization.DateTimeStyles.AdjustToUniversal
        If Not Date.TryParse(query("start_date"), Globalization.CultureInfo.InvariantCulture, styles, startDate) OrElse
           Not Date.TryParse(query("end_date"), Globalization.CultureInfo.InvariantCulture, styles, endDate) Then
            Reply(context, 400, New JObject From {{"message", "Invalid request: start_date and end_date are required"}})
            Return
        End If
        Dim page = If(query("page") Is Nothing, 1, CInt(query("page")))
        Dim pageSize = If(query("page_size") Is Nothing, PAGE_SIZE, CInt(query("page_size")))
        Dim rows As List(Of JObject)
        SyncLock s_Sent
            rows = If(sent, s_Sent.Where(Function(m)
                                            Dim at = Date.Parse(CStr(m("timestamp")), Globalization.CultureInfo.InvariantCulture, styles)
                                            Return at >= startDate AndAlso at <= endDate
                                        End Function).ToList(), New List(Of JObject))
        End SyncLock
        Dim pageCount = CInt(Math.Ceiling(rows.Count / CDbl(pageSize)))
        Dim uri = Function(p As Integer) $"{context.Request.Url.AbsolutePath}?start_date={query("start_date")}&end_date={query("end_date")}&page={p}&page_size={pageSize}"
        Reply(context, 200, New JObject From {
            {"pagination", New JObject From {{"page", page}, {"page_size", pageSize}, {"total_count", rows.Count}, {"page_count", pageCount},
                                             {"next_uri", If(page < pageCount, uri(page + 1), Nothing)}, {"previous_uri", If(page > 1, uri(page - 1), Nothing)}}},
            {"properties", New JObject From {{"start_date", startDate.ToString("yyyy-MM-dd'T'HH:mm:ss")}, {"end_date", endDate.ToString("yyyy-MM-dd'T'HH:mm:ss")}, {"timezone", "UTC"}}},
            {"data", New JArray(rows.Skip((page - 1) * pageSize).Take(pageSize))}})
    End Sub

    Private Sub Reply(context As HttpListenerContext, status As Integer, json As JObject)
        Dim bytes = Encoding.UTF8.GetBytes(json.ToString(Newtonsoft.Json.Formatting.None))
        context.Response.StatusCode = status
        context.Response.ContentType = "application/json"
        context.Response.ContentLength64 = bytes.Length
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        context.Response.Close()
    End Sub
End Module
