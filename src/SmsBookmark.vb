Imports System.Collections.Concurrent
Imports System.Data.SqlClient
Imports FenvoRix.Foundation

Public Class SmsBookmark
  Inherits DocumentTemplateReference

  Public Const SMS_MESSAGE_TYPE_WORK_RELEASE As String = "WorkRelease"

  Public Sub New()
    ' Starts Reference as an empty string rather than Nothing, so a new bookmark's Reference reads
    ' as empty text.
    m_Reference = String.Empty
  End Sub

  Private m_SmsMessageType As String
  <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar)>
  Public Property SmsMessageType As String
    <DebuggerStepThrough()>
    Get
      Return m_SmsMessageType
    End Get

    Set(value As String)
      ' The message type can only be assigned while the entity is still Created; together with the
      ' save builder writing it only in that state, the type is fixed once the record exists. Load
      ' bypasses this guard by writing the backing field directly.
      If Not (PersistenceState = IPersistenceState.PersistenceStateEnum.Created) Then
        Throw New Exception("Cannot set String when PersistenceState <> Created")
      End If

      m_SmsMessageType = value
    End Set
  End Property
  Public Shared ReadOnly SmsMessageTypeDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of SmsBookmark, String)(Function(s) s.SmsMessageType)

  Private m_Reference As String
  <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar)>
  Public Property Reference As String
    <DebuggerStepThrough()>
    Get
      Return m_Reference
    End Get
    Set(value As String)
      ' String.Equals is an ordinal comparison, so assigning the same text again returns before
      ' any change notification or validation is raised.
      If String.Equals(value, m_Reference) Then Return
      OnPropertyChanging()
      m_Reference = value
      ' Validation runs after the field is already assigned and before the change notification, so
      ' the new value is what gets checked.
      ValidateStringProperty(ReferenceDescriptor, m_Reference)
      OnPropertyChanged(ReferenceDescriptor)
    End Set
  End Property
  Public Shared ReadOnly ReferenceDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of SmsBookmark, String)(Function(s) s.Reference)

  Public ReadOnly Property ReferenceBookmarkCode As String
    Get
      ' Wraps the reference in square brackets: a Reference of "JobNo" gives the placeholder
      ' "[JobNo]" that is searched for in template text.
      Return "[" & Reference & "]"
    End Get
  End Property

  Private Function GetBookmarkValue(ByVal options As DocumentTemplateGenerationOptions) As String
    Dim data As String
    ' Test documents take sample values from GetTestData; otherwise the real value is resolved
    ' from the job and activity carried in options.
    If options.IsTestDocument Then
      data = Me.GetTestData()
    Else
      data = Me.GetData(options)
    End If

    Return data
  End Function

  Public Sub ReplaceBookmarkInStringBuilder(stringBuilder As Text.StringBuilder, options As DocumentTemplateGenerationOptions)
    ' StringBuilder.Replace substitutes every occurrence of the placeholder, not just the first.
    stringBuilder.Replace(Me.ReferenceBookmarkCode, Me.GetBookmarkValue(options))
  End Sub

#Region " Load and Save "
  Public Const SMS_BOOKMARK_DATABASE_TABLE As String = "SmsBookmark"

  Protected Overrides ReadOnly Property DatabaseTableName As String
    Get
      Return SMS_BOOKMARK_DATABASE_TABLE
    End Get
  End Property

  Protected Overrides Function GetSaveBuilder() As SqlBuilder
    Dim builder As SqlBuilder = MyBase.GetSaveBuilder()

    ' SmsMessageType is only added to the column list on the first save (insert); later saves
    ' update Reference alone.
    If Me.PersistenceState = IPersistenceState.PersistenceStateEnum.Created Then
      builder.AddColumn(SmsMessageTypeDescriptor, SmsMessageType)
    End If

    builder.AddColumn(ReferenceDescriptor, Reference)

    Return builder.GetSelf
  End Function

  Public Shared Function Load(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As List(Of SmsBookmark)

    ' Services are loaded on the same connection and transaction and keyed by PrimaryKey;
    ' ToDictionary throws if two services share a key.
    Dim services As List(Of Service) = Service.Load(sqlConn, sqlTrans)
    Dim serviceLookupDictionary As Dictionary(Of Guid, Service) = services.ToDictionary(Function(s) s.PrimaryKey)

    Dim builder As SqlLoadBuilderWithContext(Of SmsBookmark) = DocumentTemplateReference.GetLoadBuilder(Of SmsBookmark)(serviceLookupDictionary, Function() New SmsBookmark)
    builder.DatabaseTable = SMS_BOOKMARK_DATABASE_TABLE

    ' Both columns are written straight into the backing fields, so loading neither triggers
    ' change notifications nor hits the Created-only guard on SmsMessageType.
    builder.AddColumn(Of String, SmsBookmark)(SmsMessageTypeDescriptor, Sub(r, valueFromDatabase) r.m_SmsMessageType = valueFromDatabase)
    builder.AddColumn(Of String, SmsBookmark)(ReferenceDescriptor, Sub(r, valueFromDatabase) r.m_Reference = valueFromDatabase)

    Return builder.Load(sqlConn, sqlTrans)
  End Function
#End Region

  Protected Overloads Shared Function IsPropertyUsedInClass(ByVal propertyDescriptor As BusinessEntityPropertyDescriptor, intent As IsPropertyUsedIntentEnum) As Boolean
    Dim isUsed As Boolean = True

    ' The base class's own reference descriptor is reported as unused here; this class persists
    ' its own Reference through its separate ReferenceDescriptor, and every other descriptor is
    ' decided by the base check.
    If propertyDescriptor Is DocumentTemplateReference.ReferenceDescriptor Then
      isUsed = False

    Else
      isUsed = OnSiteBusinessEntityBaseWithSavePattern.IsPropertyUsedInClass(propertyDescriptor, intent)
    End If

    Return isUsed
  End Function

End Class

Public Class SMSMessage

  Public Sub New(phoneNumber As String, messageText As String, Optional sent As Boolean = False)
    Me.PhoneNumber = phoneNumber
    Me.MessageText = messageText
    Me.Sent = sent
  End Sub

  Public Shared Event SMSQueued As EventHandler
  Public Shared Event SMSProcessingComplete As EventHandler


  ' Data 
  Public Property PhoneNumber As String
  Public Property MessageText As String
  Public Property Sent As Boolean
  Public Property Metadata As Dictionary(Of String, String)

  ' Get-only properties
  Public Shared ReadOnly Property HasUnsentMessagesInQueue As Boolean
    Get
      ' True as soon as one queued message still has Sent = False; an empty queue gives False.
      Return AllQueuedSMSs.Any(Function(s) Not s.Sent)
    End Get
  End Property

  Public Shared ReadOnly Property AllQueuedSMSs As ConcurrentBag(Of SMSMessage)
    Get
      ' A Static local inside a Shared property creates one bag for the whole process on first
      ' access; messages are never removed from it, so sent ones stay and are filtered by Sent.
      Static queuedMessages As New ConcurrentBag(Of SMSMessage) 'Shared across all instances
      Return queuedMessages
    End Get
  End Property

  Public ReadOnly Property Status As String
    Get
      If Not Sent Then
        Return "Unsent"
      End If

      Return "Sent"
    End Get
  End Property


  Public Shared Sub ProcessAllQueuedSMSs()
    ' Enumerating a ConcurrentBag works on a snapshot, so messages queued while this loop runs
    ' wait for the next call. A message whose send does not yield an id stays unsent and is tried
    ' again next time.
    For Each queuedSMS As SMSMessage In AllQueuedSMSs.Where(Function(s) Not s.Sent)
      Dim response As MessageMediaSendResponse = MessageMediaSendResponse.Deserialize(SMSApi.SendMessage(queuedSMS.PhoneNumber,
                                                                                                          queuedSMS.MessageText,
                                                                                                          SMSApi.SendingModeEnum.production,
                                                                                                          queuedSMS.Metadata))
      If response IsNot Nothing Then
        ' If the response has no Messages collection the null-conditional makes messageId Nothing,
        ' leaving the message unsent.
        Dim messageId As String = response.Messages?.FirstOrDefault.Message_Id

        If (Not String.IsNullOrWhiteSpace(messageId)) Then
          queuedSMS.Sent = True
        End If
      End If
    Next
    ' Raised once per call, after every pending message has been attempted, with no sender.
    RaiseEvent SMSProcessingComplete(Nothing, EventArgs.Empty)
  End Sub

  Public Shared Sub LogAllSMSMessages()
    Dim sentMessages As List(Of SMSMessage) = AllQueuedSMSs.Where(Function(m) m.Sent).ToList
    Dim unsentMessages As List(Of SMSMessage) = AllQueuedSMSs.Where(Function(m) Not m.Sent).ToList

    ' Logs a count header, one line per message and a blank separator, and writes nothing at all
    ' for an empty list.
    Dim listLoggingFunction As Action(Of String, List(Of SMSMessage)) = Sub(messageType, listOfMessages)
                                                                          If (listOfMessages.Any) Then
                                                                            LogFile.EnterTrace("SMSMessage.LogAllSMSMessages", listOfMessages.Count.ToString & " " & messageType)
                                                                            For Each message As SMSMessage In listOfMessages
                                                                              LogFile.EnterTrace("SMSMessage.LogAllSMSMessages", message.LogFileStringOutput())
                                                                            Next

                                                                            LogFile.EnterBlankLine()
                                                                          End If
                                                                        End Sub

    listLoggingFunction.Invoke("Sent SMS Messages", sentMessages)
    listLoggingFunction.Invoke("Unsent SMS Messages", unsentMessages)
  End Sub

  Public Shared Sub AddSMSMessageToQueue(message As SMSMessage)
    ' The bag is thread-safe, so messages can be queued from several threads; SMSQueued fires
    ' after each add, with no sender.
    AllQueuedSMSs.Add(message)
    RaiseEvent SMSQueued(Nothing, EventArgs.Empty)
  End Sub

  Public Shared Function GetSMSMessageForWorkRelease(phoneNumber As String, activity As JobActivity) As SMSMessage
    Return New SMSMessage(phoneNumber, GetSMSWorkReleaseText(activity))
  End Function

  Public Shared Function GetAlertSMSMessage(phoneNumber As String, message As Message) As SMSMessage
    Return New SMSMessage(phoneNumber, GetSMSAlertText(message))
  End Function

  ''' <summary>
  ''' Opens its own connection and reloads every bookmark on each call, then substitutes them into
  ''' the configured work release template.
  ''' </summary>
  Public Shared Function GetSMSWorkReleaseText(activity As JobActivity) As String
    '  Note: This is harder than it should be because DocumentTemplates are based on the business entity model and this kind of doesn't match a Text file based approach.
    '        Might be worth revisiting, or providing methods in document templates to automatically generate Text and then convert to PDF

    'Populate variables to perform resolution
    Dim bookmarks As New List(Of SmsBookmark)

    Using conn As SqlConnection = OnSiteBusinessEntityBase.Connectivity.GetSqlConnection()
      conn.Open()
      bookmarks.AddRange(SmsBookmark.Load(conn))
    End Using

    Dim stringBuilder As New Text.StringBuilder(256)
    stringBuilder.Append(SMSApi.Options().WorkReleaseSMSText)


    Dim generationOptions As New DocumentTemplateGenerationOptions
    With generationOptions
      .Job = activity.Job
      .Activity = activity
      ' Forces real data, so the bookmarks resolve against this activity and its job rather than
      ' test values.
      .IsTestDocument = False
    End With

    ' Bookmarks are applied one after another in load order, so a value inserted by one bookmark
    ' that happens to contain another placeholder would be replaced by a later bookmark.
    bookmarks.ForEach(Sub(x) x.ReplaceBookmarkInStringBuilder(stringBuilder, generationOptions))


    Return stringBuilder.ToString
  End Function

  Private Shared Function GetSMSAlertText(message As Message) As String
    Dim stringBuilder As New Text.StringBuilder(256)

    ' AppendLine puts the sender, the subject and the body on separate lines, in that order.
    stringBuilder.AppendLine($"OSC Alert Message sent by {message.FromUserFullName}")
    stringBuilder.AppendLine($"Re: {message.Subject}")
    stringBuilder.AppendLine(message.MessageText)

    Return stringBuilder.ToString
  End Function

  Public Sub PopulateMessageSubjectAndText(messageToPopulate As Message)
    ' Copies this SMS into the given Message as its subject and body; the message's other fields
    ' are left as they were.
    messageToPopulate.Subject = "SMS to " & PhoneNumber.ToString
    messageToPopulate.MessageText = "Text: " & MessageText
  End Sub

  Public Function LogFileStringOutput() As String
    ' Produces the line written by LogAllSMSMessages, for example "[Number - 0400][Text - Hi]".
    Return "[Number - " & PhoneNumber & "][Text - " & MessageText & "]"
  End Function

End Class
