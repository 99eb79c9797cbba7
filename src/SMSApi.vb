Imports System.Net.Http
Imports System.Text
Imports System.Security.Cryptography
Imports FenvoRix.Foundation
Imports FenvoRix.Foundation.LogFile
Imports Newtonsoft

''' <summary>
''' Request bodies are built by hand as JSON text, and each request is signed with an HMAC-SHA1
''' Authorization header. The public calls return text rather than throwing, so the result is the
''' service's JSON, the disabled-SMS problem text, or an exception message.
''' </summary>
Public Module SMSApi

    ''' <summary>
    ''' The service's base address (scheme and host, no trailing slash). Runs and tests point it at a
    ''' stand-in, here or through the MESSAGEMEDIA_BASE_ADDRESS environment variable.
    ''' </summary>
    Public Property BaseAddress As String = If(Environment.GetEnvironmentVariable("MESSAGEMEDIA_BASE_ADDRESS"), "https://api.messagemedia.com")

    ''' <summary>
    ''' The test options are applied before any formatting, so an override number is converted the
    ''' same way as a caller's number. A null phoneNumber throws in the conversion below, before the
    ''' enabled check runs.
    ''' </summary>
    Public Function SendMessage(phoneNumber As String,
                                message As String,
                                sendingMode As SendingModeEnum,
                                Optional metadata As Dictionary(Of String, String) = Nothing) As String
        ' The API is very particular as to what it will accept.  This function and it's varies support functions
        ' try to modify what they receive to that which will work with the API.
        ' Optios used for testing, in production these WILL be on defaults in the database and will do nothing.

        If SMSApi.Options.TestSendingMode Then
            ' This replaces whatever mode the caller asked for, so no production send happens
            ' while the option is set.
            sendingMode = SendingModeEnum.functional_test_delivered
        End If
        If SMSApi.Options.TestOverrideNumberEnabled Then
            ' The override is stored unconverted and goes through the same conversion, so it may
            ' be kept in local 04 form.
            phoneNumber = SMSApi.Options.TestOverrideNumber
        End If

        ' The call to the SMS service needs to be formated correctly
        phoneNumber = ConvertPhoneNumberToMessageMediaFormat(phoneNumber)
        ' The body is not produced by a serializer, so every string placed inside quotes must be
        ' escaped first.
        message = ConvertToAPIFriendlyCharacters(message)
        If metadata IsNot Nothing Then
            metadata = StripInvalidAPICharactersFromMetadata(metadata)
        End If

        ' When SMS is disabled, no request is built and the problem text is returned in place of a
        ' response.
        Dim problemText As String = SMSProblemStatus("SMSApi.SendMessage")
        If problemText IsNot Nothing Then
            Return problemText
        End If

        Dim httpResponseMessageJsonText As String = Nothing
        Using httpClient As HttpClient = New HttpClient()
            Try

                Dim requestUriString = New Text.StringBuilder()
                requestUriString.Append(BaseAddress)
                requestUriString.Append("/v1/messages")
                Dim requestUri = requestUriString.ToString()

                ' https://support.messagemedia.com/hc/en-us/sections/203351468-Integration
                Dim messageBodyContentSB As New Text.StringBuilder
                messageBodyContentSB.Append("{")
                messageBodyContentSB.Append("""messages"": [")
                messageBodyContentSB.Append("{")
                messageBodyContentSB.Append("""metadata"":{")

                ' Deal with the metadata to see if it is no longer Nothing and then is not empty
                If metadata.IsNullOrEmpty Then
                    ' Nothing to see here
                Else
                    ' Keys and values were escaped above. A dictionary {a:1, b:2} becomes "a":
                    ' "1","b": "2" inside the metadata object.
                    messageBodyContentSB.Append(String.Join(",", metadata.Select(Function(m) ($"""{m.Key}"": ""{m.Value}"""))))
                End If
                messageBodyContentSB.Append("},")
                messageBodyContentSB.Append($"""content"": ""{message}"",")
                messageBodyContentSB.Append($"""destination_number"": ""{phoneNumber}"",")
                messageBodyContentSB.Append($"""format"": ""SMS""")
                messageBodyContentSB.Append("}")
                messageBodyContentSB.Append("],")
                messageBodyContentSB.Append("""properties"": {")
                ' The enum member name is sent verbatim as sending_mode, so renaming a member
                ' changes the request.
                messageBodyContentSB.Append($"""sending_mode"": """ + GetType(SendingModeEnum).GetEnumName(sendingMode) + """")
                messageBodyContentSB.Append("}")
                messageBodyContentSB.Append("}")

                Dim messageContentString As String = messageBodyContentSB.ToString


                Dim message__1 As New HttpRequestMessage With {
                    .RequestUri = New Uri(requestUri),
                    .Method = HttpMethod.Post
                }
                message__1.Headers.Add("Accept", "application/json")
                message__1.Content = New StringContent(messageContentString, Encoding.UTF8, "application/json")
                ' The path passed here must match the RequestUri path, and the body must be the
                ' exact string set as content, because both are signed.
                GenerateAndAddDateAndHMACAuthHeadders(message__1, "/v1/messages", messageContentString)

                ' The Authorization header carries the api key and signature and is kept out of the log
                Dim loggedHeaders = String.Join(vbCrLf, message__1.Headers.Where(Function(header) header.Key <> "Authorization").Select(Function(header) header.Key & ": " & String.Join(", ", header.Value)))
                LogFile.EnterInformation("SMSApi.SendMessage", loggedHeaders)
                LogFile.EnterInformation("SMSApi.SendMessage", $"Method: {message__1.Method}, RequestUri: {message__1.RequestUri}")

                Using responseMessage As Task(Of HttpResponseMessage) = httpClient.SendAsync(message__1)
                    ' This blocks until the service replies. The HTTP status is not inspected, so
                    ' an error body is returned the same way as a success body.
                    responseMessage.Wait()
                    Dim readStringTask = responseMessage.Result.Content.ReadAsStringAsync
                    readStringTask.Wait()
                    httpResponseMessageJsonText = readStringTask.Result
                End Using

            Catch ex As Exception
                LogFile.EnterException("SMSApi.SendMessage", ex, "")
                ' Wait wraps failures in an AggregateException, so this is usually that wrapper's
                ' message.
                httpResponseMessageJsonText = ex.Message
            End Try
        End Using

        LogFile.EnterInformation("SMSApi.SendMessage", httpResponseMessageJsonText)
        Return httpResponseMessageJsonText

    End Function

    ''' <summary>
    ''' The raw text is returned beside the parsed detail so callers can still see problem or
    ''' exception text.
    ''' </summary>
    Public Function ReportingMessagesObjects(startDate As DateTime, endDate As DateTime, page As Integer, sentMessages As Boolean) As (String, MessageMediaMessagesDetail)

        Dim responseJsonText = ReportingSentMessages(startDate, endDate, page, sentMessages)

        Dim detail = MessageMediaMessagesDetail.Deserialize(responseJsonText)

        Return (responseJsonText, detail)

    End Function

    ''' <summary>
    ''' sentMessages chooses between the sent_messages and received_messages reports. The method
    ''' name covers both.
    ''' </summary>
    Private Function ReportingSentMessages(startDate As DateTime, endDate As DateTime, page As Integer, sentMessages As Boolean) As String
        Dim problemText As String = SMSProblemStatus("SMSApi.ReportingSentMessages")
        If problemText IsNot Nothing Then
            Return problemText
        End If


        Dim httpResponseMessageJsonText As String

        Using httpClient As HttpClient = New HttpClient()

            Try

                Dim requestUriString = BaseAddress

                ' a pain because the message media api requires the hostname to be unencoded in the url
                '
                ' pulled fom the MM reporting API
                '  '/v1/reporting/sent_messages/detail?start_date={start_date}&end_date={end_date}&page={page}&page_size={page_size}'
                Dim requestLine As New StringBuilder
                ' The path and query are kept apart from the host because this same string is
                ' signed as the request line.
                requestLine.Append("/v1/reporting/<RequestType>/detail?start_date=<StartDate>&end_date=<EndDate>&page=<Page>")
                If sentMessages Then
                    requestLine.Replace("<RequestType>", "sent_messages")
                Else
                    requestLine.Replace("<RequestType>", "received_messages")
                End If
                ' No offset is written, so DateTime.Kind is not conveyed. Local and UTC values are
                ' sent as they stand.
                requestLine.Replace("<StartDate>", startDate.ToString("yyyy-MM-dd'T'HH:mm:ss"))  ' https://stackoverflow.com/questions/8566888/datetime-to-iso-8601-format-without-milliseconds
                requestLine.Replace("<EndDate>", endDate.ToString("yyyy-MM-dd'T'HH:mm:ss"))  ' https://stackoverflow.com/questions/8566888/datetime-to-iso-8601-format-without-milliseconds
                requestLine.Replace("<Page>", page.ToString)
                Dim requestUriPathString = requestLine.ToString()

                Dim message__1 As New HttpRequestMessage With {
                    .RequestUri = New Uri(requestUriString & requestUriPathString),
                    .Method = HttpMethod.Get
                }

                ' There is no body content for this operation
                GenerateAndAddDateAndHMACAuthHeadders(message__1, requestUriPathString)

                ' Request the data
                Using responseMessage As Task(Of HttpResponseMessage) = httpClient.SendAsync(message__1)   ' This blocks while these actions occur
                    responseMessage.Wait()
                    Dim readStringTask = responseMessage.Result.Content.ReadAsStringAsync
                    readStringTask.Wait()
                    httpResponseMessageJsonText = readStringTask.Result
                End Using

            Catch ex As Exception
                LogFile.EnterException("SMSApi.ReportingSentMessages", ex, "")
                httpResponseMessageJsonText = ex.Message
            End Try

        End Using

        LogFile.EnterInformation("SMSApi.ReportingSentMessages", httpResponseMessageJsonText)
        Return httpResponseMessageJsonText
    End Function

    ''' <summary>
    '''  The phone number needs to be in the format +614xnumber to work with the api
    ''' </summary>
    Public Function ConvertPhoneNumberToMessageMediaFormat(initialPhoneNumber As String) As String
        ' Check to see if it needs to be modified
        ' trim it and remove any characters that are not numbers 0-9 and the + character
        Dim phoneNumber1 As String = initialPhoneNumber.Trim
        phoneNumber1 = ConvertToAPIFriendlyCharacters(phoneNumber1)
        phoneNumber1 = phoneNumber1.Replace(" ", "")
        phoneNumber1 = phoneNumber1.Replace("-", "")
        phoneNumber1 = phoneNumber1.Replace("(", "")
        phoneNumber1 = phoneNumber1.Replace(")", "")

        ' Check to see if it all should be
        If phoneNumber1.StartsWith("+614") Then
            ' Only numbers already in +614 form return early. Other international forms fall
            ' through unchanged.
            Return phoneNumber1  ' no more manipulation needed
        End If

        ' Deal with it not being in the desired format as much as possible
        If phoneNumber1.StartsWith("04") Then
            ' Substring(2) drops the "04" and "+614" puts the 4 back. For example, 04xx xxx xxx
            ' becomes 04xxxxxxxx, then +614xxxxxxxx.
            phoneNumber1 = "+614" + phoneNumber1.Substring(2)
        End If

        ' Unfortunately I can't figure out a super reliable way to convert from a non-mobile number into a number that will 
        ' be suitable for the API

        Return phoneNumber1
    End Function

    ''' <summary>
    '''  Currently this just prepares the data for json functions that use a bodyContentString (SendMessage)
    ''' </summary>
    Public Function ConvertToAPIFriendlyCharacters(inputString As String) As String

        ' Null and empty input are returned unchanged.
        If inputString.IsNullOrEmpty Then
            Return inputString
        End If

        ' backslash causes a problem because it is an escape character
        Dim outputString As String
        ' Backslashes are doubled first, so the backslashes added below for quotes and newlines
        ' are not doubled again. For example, a"b becomes a\"b.
        outputString = inputString.Replace("\", "\\")

        ' Quotes are part of the delimiter for key value pairs and so need to be changed
        outputString = outputString.Replace("""", "\""")

        ' newline (I'm surprised these are not in the messagemedia api supplied strings
        ' oh well they can be now)
        outputString = outputString.Replace(System.Environment.NewLine, "\r\n")
        outputString = outputString.Replace(vbCr, "\r").Replace(vbLf, "\n").Replace(vbTab, "\t")

        Return outputString
    End Function

    ' Sending a metadata set to SendMessage  dictionary
    Public Function StripInvalidAPICharactersFromMetadata(metadataDictionary As Dictionary(Of String, String)) As Dictionary(Of String, String)

        ' keys and values are both used in the metadata files
        Dim resultsDictionary As New Dictionary(Of String, String)
        ' Keys are escaped as well as values. Escaping keeps distinct keys distinct, so Add cannot
        ' hit a duplicate.
        metadataDictionary.ToList.ForEach(Sub(kvp) resultsDictionary.Add(ConvertToAPIFriendlyCharacters(kvp.Key), ConvertToAPIFriendlyCharacters(kvp.Value)))
        Return resultsDictionary
    End Function

    ' Check that this is active
    Private Function SMSProblemStatus(operation As String) As String
        ' This is false when the stored flag is unset, so SMS stays off by default.
        If SMSApi.Options.SMSEnabled = False Then
            Dim problem = $"SMS API operation attempted while SMS not Enabled: {operation}"
            LogFile.EnterError("SMSApi.SMSProblemStatus", problem)
            Return problem
        End If

        Return Nothing
    End Function


    ''' <summary>
    '''  Not neccessary (only the Content-MD5 will be required in reality, the date may as well be added because it is checked
    ''' </summary>
    Private Sub GenerateAndAddDateAndHMACAuthHeadders(httpRequestMessage As HttpRequestMessage, requestLine As String, Optional bodyContentString As String = Nothing)


        ' Message Media Authentication
        ' MD5 hashes the bodyContentString as bytes and turns it into a string
        ' If the bodyContentString is empty then Content-MD5 will be empty
        ' This value will be used as the Signing String to create the final part of the Authentication header
        Dim hasContent As Boolean = (bodyContentString IsNot Nothing)
        ' hasContent decides the signed header list and the method in the signed request line:
        ' POST with a body, GET without.
        Dim contentMD5 As String = Nothing
        If hasContent Then
            ' See https://support.messagemedia.com/hc/en-us/sections/203351468-Integration for discussion
            Dim md5Hasher As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
            Dim bodyContentStringBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(bodyContentString)
            ' Upper-case hex without dashes, 32 characters.
            contentMD5 = BitConverter.ToString(md5Hasher.ComputeHash(bodyContentStringBytes)).Replace("-", "")
            httpRequestMessage.Headers.Add("x-Content-MD5", contentMD5)
        End If

        ' Add a timestamp to the call (This is important I think, so don't reuse commands)
        ' And if content is not empty, add a content header signing text
        Dim messageUTCTimeString As String = DateTime.UtcNow.ToString("r")
        ' The "r" format is RFC 1123 in GMT. This exact string must appear both in the header and
        ' in the signed text.
        httpRequestMessage.Headers.Add("Date", messageUTCTimeString)

        ' Now calulate the Authorization HMAC value
        Dim stringToHash As String = $"date: {messageUTCTimeString}{vbLf}" +
                                        $"{If(hasContent = True, "x-Content-MD5: " + contentMD5 + vbLf, String.Empty)}" +
                                        $"{If(hasContent = True, "POST", "GET")} {requestLine} HTTP/1.1"
        ' The signed text reads "date: <Date>\nx-Content-MD5: <hex>\nPOST /v1/messages HTTP/1.1".
        ' The headers list below must name the same headers in the same order.
        Dim calculatedHMAC As String = HashWithSHA1(stringToHash, SMSApi.Options.MessageMediaAuthenticationHMACSecretKey)
        Dim authorizationHeadderValue = $"hmac username=""{SMSApi.Options.MessageMediaAuthenticationHMACApiKey}"", algorithm=""hmac-sha1"", headers=""date {(If(hasContent = True, "x-Content-MD5 ", String.Empty))}request-line"", signature=""" & calculatedHMAC & """"
        httpRequestMessage.Headers.Add("Authorization", authorizationHeadderValue)

    End Sub

    ''' <summary>
    ''' The key and message are UTF-8. The 20-byte HMAC-SHA1 result becomes 28 Base64 characters.
    ''' </summary>
    Private Function HashWithSHA1(StringToHash As String, HashKey As String) As String
        Dim utf8Encoding = New System.Text.UTF8Encoding()
        Dim keyByte As Byte() = utf8Encoding.GetBytes(HashKey)
        Dim messageBytes As Byte() = utf8Encoding.GetBytes(StringToHash)
        Dim hmac As New System.Security.Cryptography.HMACSHA1(keyByte)
        Dim hashmessage As Byte() = hmac.ComputeHash(messageBytes)
        Return Convert.ToBase64String(hashmessage)
    End Function

    Public Function Options() As SMSOptions
        ' This Static local holds one SMSOptions per process. VB initialises it once, even under
        ' concurrent first calls.
        Static staticSMSOptions As New SMSOptions
        Return staticSMSOptions
    End Function

    Public Class SMSOptions
        Inherits OnSiteBusinessEntityBase.OnSiteBusinessEntityBaseOptions

        ''' <summary>
        ''' Instances are obtained through Options rather than created directly.
        ''' </summary>
        Protected Friend Sub New()
        End Sub

        ''' <summary>
        ''' Recommended that this option not be used - just make sure a request for a service is not provisioned yet
        ''' </summary>
        Public ReadOnly Property SMSEnabled As Boolean
            Get
                Return SMSEnabledCode.Boolean1.GetValueOrDefault
            End Get
        End Property

        ''' <summary>
        ''' Indicates that the target phone number is set to be changed to the number in this option
        ''' </summary>
        Public ReadOnly Property TestOverrideNumber As String
            Get
                Return SMSTestModeCode.Field1
            End Get
        End Property

        Public ReadOnly Property TestOverrideNumberEnabled As Boolean
            Get
                ' Slot 1 carries the override number (Field1), the override flag (Boolean1) and
                ' the test sending mode (Boolean2).
                Return SMSTestModeCode.Boolean1.GetValueOrDefault
            End Get
        End Property

        ''' <summary>
        ''' Set to use the messageMedia test mode where the messages aren't actually sent or where even delivery faliure is simulated for test purposes
        ''' </summary>
        Public ReadOnly Property TestSendingMode As Boolean
            Get
                Return SMSTestModeCode.Boolean2.GetValueOrDefault
            End Get
        End Property


        Public ReadOnly Property MessageMediaAuthenticationHMACApiKey As String
            Get
                Return MessageMediaAuthenticationCode.Field1
            End Get
        End Property

        Public ReadOnly Property MessageMediaAuthenticationHMACSecretKey As String
            Get
                Return MessageMediaAuthenticationCode.Field2
            End Get
        End Property


        Public ReadOnly Property WorkReleaseSMSText As String
            Get
                Return WorkReleaseSMSCode.Field1
            End Get
        End Property

        Public ReadOnly Property WorkReleaseNotification As JobActivity.WorkReleaseNotificationOptionEnum
            Get
                ' An unset value gives 0, so the result is whichever member has the value 0.
                Return CType(WorkReleaseSMSCode.Integer1.GetValueOrDefault, JobActivity.WorkReleaseNotificationOptionEnum)
            End Get
        End Property


        Public ReadOnly Property SMSDomain As Domain
            Get
                Return GetDomain(DomainEnum.SMS)
            End Get
        End Property

        Public ReadOnly Property SMSEnabledCode As Code
            Get
                ' The SMS settings occupy code slots 0 to 3 of the SMS domain. Moving a slot
                ' changes which stored row each property reads.
                Return GetCode(DomainEnum.SMS, SMSDomainCodesEnum.SMSEnabled)
            End Get
        End Property

        Public ReadOnly Property SMSTestModeCode As Code
            Get
                Return GetCode(DomainEnum.SMS, SMSDomainCodesEnum.SMSTestMode)
            End Get
        End Property

        Public ReadOnly Property MessageMediaAuthenticationCode As Code
            Get
                Return GetCode(DomainEnum.SMS, SMSDomainCodesEnum.MessageMediaAuthentication)
            End Get
        End Property

        Public ReadOnly Property WorkReleaseSMSCode As Code
            Get
                Return GetCode(DomainEnum.SMS, SMSDomainCodesEnum.WorkReleaseSMS)
            End Get
        End Property


    End Class

    ''' <summary>
    ''' The names must stay exactly as the service spells them, because they are sent as text.
    ''' </summary>
    Public Enum SendingModeEnum
        functional_test_delivery_failed
        functional_test_delivered
        production
    End Enum


End Module
