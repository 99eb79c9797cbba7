' Stand-in for Microsoft Outlook reached through COM interop (Microsoft.Office.Interop.Outlook): one in-memory profile (an account, default folders, and mail, appointment and meeting items with recipients, attachments and properties); items save to and open from .msg/.oft files that are plain XML files of their fields.
Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Xml.Linq

Namespace Microsoft.Office.Interop.Outlook

    Public Enum OlItemType
        olMailItem = 0
        olAppointmentItem = 1
    End Enum

    Public Enum OlDefaultFolders
        olFolderSentMail = 5
        olFolderCalendar = 9
        olFolderDrafts = 16
    End Enum

    Public Enum OlSaveAsType
        olTXT = 0
        olTemplate = 2
        olMSG = 3
        olHTML = 5
    End Enum

    Public Enum OlInspectorClose
        olSave = 0
        olDiscard = 1
    End Enum

    Public Enum OlMailRecipientType
        olTo = 1
        olCC = 2
        olBCC = 3
    End Enum

    Public Enum OlResponseStatus
        olResponseNone = 0
        olResponseOrganized = 1
        olResponseTentative = 2
        olResponseAccepted = 3
        olResponseDeclined = 4
        olResponseNotResponded = 5
    End Enum

    Public Enum OlUserPropertyType
        olText = 1
    End Enum

    Public Enum OlAttachmentType
        olByValue = 1
        olEmbeddeditem = 5
    End Enum

    Public Delegate Sub ItemEvents_SendEventHandler(ByRef Cancel As Boolean)
    Public Delegate Sub ItemEvents_WriteEventHandler(ByRef Cancel As Boolean)
    Public Delegate Sub ItemEvents_PropertyChangeEventHandler(Name As String)

    Public Interface ItemEvents_Event
        Event Send As ItemEvents_SendEventHandler
        Event Write As ItemEvents_WriteEventHandler
        Event PropertyChange As ItemEvents_PropertyChangeEventHandler
    End Interface

    ''' <summary>Outlook runs once per machine: every Application shares the one profile (Session).</summary>
    Public Class Application
        Private Shared ReadOnly s_Session As New [NameSpace]()

        Public ReadOnly Property Session As [NameSpace]
            Get
                Return s_Session
            End Get
        End Property

        Public ReadOnly Property Application As Application
            Get
                Return Me
            End Get
        End Property

        Public Function CreateItem(ItemType As OlItemType) As Object
            Select Case ItemType
                Case OlItemType.olMailItem : Return New MailItem(Me)
                Case OlItemType.olAppointmentItem : Return New AppointmentItem(Me)
                Case Else : Throw New ArgumentException("The stand-in makes mail and appointment items only.", NameOf(ItemType))
            End Select
        End Function

        ''' <summary>A new, unsaved item with the fields of the item saved in the file.</summary>
        Public Function CreateItemFromTemplate(TemplatePath As String, Optional InFolder As Object = Nothing) As OutlookItem
            Return OutlookItem.Load(Me, XElement.Load(TemplatePath))
        End Function
    End Class

    Public Class [NameSpace]
        Private ReadOnly m_Folders As New Dictionary(Of OlDefaultFolders, MAPIFolder)

        Friend Sub New()
            Accounts = New Accounts(New Account(Me))
        End Sub

        Public ReadOnly Property Accounts As Accounts

        Public Function GetDefaultFolder(FolderType As OlDefaultFolders) As MAPIFolder
            SyncLock m_Folders
                ' The folder's Name is the enum member without its "olFolder" prefix, so
                ' olFolderSentMail gives "SentMail", where English Outlook names that folder "Sent
                ' Items"; Calendar and Drafts come out as Outlook names them.
                If Not m_Folders.ContainsKey(FolderType) Then m_Folders(FolderType) = New MAPIFolder(FolderType.ToString().Substring(8))
                Return m_Folders(FolderType)
            End SyncLock
        End Function
    End Class

    Public Class Accounts
        Implements IEnumerable

        Private ReadOnly m_Accounts As List(Of Account)

        Friend Sub New(ParamArray accounts As Account())
            m_Accounts = accounts.ToList()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_Accounts.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Integer) As Account
            Get
                Return m_Accounts(Index - 1)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_Accounts.GetEnumerator()
        End Function
    End Class

    Public Class Account
        Friend Sub New(session As [NameSpace])
            DeliveryStore = New Store(session)
        End Sub

        Public ReadOnly Property DeliveryStore As Store
    End Class

    Public Class Store
        Private ReadOnly m_Session As [NameSpace]

        Friend Sub New(session As [NameSpace])
            m_Session = session
        End Sub

        Public Function GetDefaultFolder(FolderType As OlDefaultFolders) As MAPIFolder
            Return m_Session.GetDefaultFolder(FolderType)
        End Function
    End Class

    Public Class MAPIFolder
        Friend Sub New(name As String)
            Me.Name = name
            Items = New Items()
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property Items As Items
    End Class

    Public Class Items
        Implements IEnumerable

        ' @SQL="<property schema name>" = '<value>', the one DASL form the stand-in reads.
        Private Shared ReadOnly s_Filter As New Regex("^@SQL=""(?<prop>[^""]+)""\s*=\s*'(?<value>(?:[^']|'')*)'$")
        Friend ReadOnly List As New List(Of OutlookItem)
        Private m_Found As Queue(Of OutlookItem)

        ''' <summary>The first item whose property equals the value (text compared ignoring case), or Nothing; FindNext gives the next.</summary>
        Public Function Find(Filter As String) As Object
            Dim m = s_Filter.Match(Filter.Trim())
            If Not m.Success Then Throw New ArgumentException("Cannot parse condition. Error at """ & Filter & """.", NameOf(Filter))
            Dim value = m.Groups("value").Value.Replace("''", "'")
            m_Found = New Queue(Of OutlookItem)(List.Where(Function(i) String.Equals(Convert.ToString(i.Lookup(m.Groups("prop").Value)), value, StringComparison.OrdinalIgnoreCase)))
            Return FindNext()
        End Function

        Public Function FindNext() As Object
            Return If(m_Found Is Nothing OrElse m_Found.Count = 0, Nothing, m_Found.Dequeue())
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.ToList().GetEnumerator()
        End Function
    End Class

    ''' <summary>What mail, appointment and meeting items share; simple fields live in Fields, which is what a saved file holds.</summary>
    Public MustInherit Class OutlookItem
        Implements ItemEvents_Event

        Friend ReadOnly Fields As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Friend Folder As MAPIFolder
        Private m_Inspector As Inspector

        Public Event ItemSend As ItemEvents_SendEventHandler Implements ItemEvents_Event.Send
        Public Event ItemWrite As ItemEvents_WriteEventHandler Implements ItemEvents_Event.Write
        Public Event ItemPropertyChange As ItemEvents_PropertyChangeEventHandler Implements ItemEvents_Event.PropertyChange

        Protected Sub New(application As Application)
            Me.Application = application
            Recipients = New Recipients()
            Attachments = New Attachments()
            PropertyAccessor = New PropertyAccessor(Me)
            UserProperties = New UserProperties()
            ItemProperties = New ItemProperties(UserProperties)
            ' The EntryID is set as soon as the item is created, unlike Outlook, which leaves
            ' EntryID empty until the item is first saved or sent.
            Fields("EntryID") = Guid.NewGuid().ToString("N").ToUpperInvariant()
            Fields("CreationTime") = Date.Now
        End Sub

        Public ReadOnly Property Application As Application
        Public ReadOnly Property Recipients As Recipients
        Public ReadOnly Property Attachments As Attachments
        Public ReadOnly Property PropertyAccessor As PropertyAccessor
        Public ReadOnly Property UserProperties As UserProperties
        Public ReadOnly Property ItemProperties As ItemProperties
        Public Property SendUsingAccount As Account
        Public Property Saved As Boolean
        Public Property Displayed As Boolean

        Public ReadOnly Property Session As [NameSpace]
            Get
                Return Application.Session
            End Get
        End Property

        Protected Function GetField(Of T)(name As String, Optional defaultValue As T = Nothing) As T
            Dim value As Object = Nothing
            Return If(Fields.TryGetValue(name, value), CType(value, T), defaultValue)
        End Function

        Protected Sub SetField(name As String, value As Object)
            Fields(name) = value
            Saved = False
            RaiseEvent ItemPropertyChange(name)
        End Sub

        Public Property Subject As String
            Get
                Return GetField(Of String)("Subject")
            End Get
            Set(value As String)
                SetField("Subject", value)
            End Set
        End Property

        Public Property Body As String
            Get
                Return GetField(Of String)("Body")
            End Get
            Set(value As String)
                SetField("Body", value)
            End Set
        End Property

        Public ReadOnly Property EntryID As String
            Get
                Return GetField(Of String)("EntryID")
            End Get
        End Property

        Public ReadOnly Property CreationTime As Date
            Get
                Return GetField(Of Date)("CreationTime")
            End Get
        End Property

        Public ReadOnly Property Sent As Boolean
            Get
                Return GetField(Of Boolean)("Sent")
            End Get
        End Property

        ''' <summary>The recipients of one type as the line Outlook shows ("a; b"); setting it replaces them.</summary>
        Protected Property RecipientLine(type As Integer) As String
            Get
                Return String.Join("; ", Recipients.List.Where(Function(r) r.Type = type).Select(Function(r) r.Name))
            End Get
            Set(value As String)
                Recipients.List.RemoveAll(Function(r) r.Type = type)
                For Each name In If(value, String.Empty).Split({";"c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(n) n.Trim()).Where(Function(n) n.Length > 0)
                    Recipients.Add(name).Type = type
                Next
                Saved = False
            End Set
        End Property

        ''' <summary>The body text the inspector's Word editor shows (here RTF-marked bookmarks), and how text written there is encoded.</summary>
        Friend Overridable Property EditorText As String
            Get
                Return Body
            End Get
            Set(value As String)
                Body = value
            End Set
        End Property

        Friend Overridable ReadOnly Property EditorBookmarks As Regex = New Regex("\{\\\*\\bkmkstart (?<name>[^}]+)\}(?<text>.*?)\{\\\*\\bkmkend \k<name>\}", RegexOptions.Singleline)

        Friend Overridable Function EditorEncode(text As String) As String
            Return If(text, String.Empty).Replace("\", "\\").Replace("{", "\{").Replace("}", "\}").Replace(vbCrLf, "\par ").Replace(vbLf, "\par ")
        End Function

        Public ReadOnly Property GetInspector As Inspector
            Get
                If m_Inspector Is Nothing Then m_Inspector = New Inspector(Me)
                Return m_Inspector
            End Get
        End Property

        Friend Sub InspectorClosed()
            m_Inspector = Nothing
        End Sub

        Friend Overridable ReadOnly Property DefaultFolder As OlDefaultFolders = OlDefaultFolders.olFolderDrafts

        Public Sub Display(Optional Modal As Object = Nothing)
            ' No window opens and Modal is ignored; Display only sets the stub's own Displayed
            ' flag, unlike Outlook, which shows the item in an inspector window.
            Displayed = True
        End Sub

        ''' <summary>Stores the item in its folder (its default folder the first time), unless a Write handler cancels.</summary>
        Public Sub Save()
            Dim cancel As Boolean
            RaiseEvent ItemWrite(cancel)
            If cancel Then Return
            If Folder Is Nothing Then MoveTo(Session.GetDefaultFolder(DefaultFolder))
            Saved = True
        End Sub

        Friend Sub MoveTo(folder As MAPIFolder)
            Me.Folder?.Items.List.Remove(Me)
            Me.Folder = folder
            folder.Items.List.Add(Me)
        End Sub

        ''' <summary>Refuses an item without recipients, as Outlook does; else sends unless a Send handler cancels; what happens to the sent item depends on its kind.</summary>
        Public Sub Send()
            If Recipients.Count = 0 Then Throw New Global.System.Runtime.InteropServices.COMException("There must be at least one name or contact group in the To, Cc, or Bcc box.")
            Dim cancel As Boolean
            RaiseEvent ItemSend(cancel)
            If cancel Then Return
            If SendUsingAccount Is Nothing Then SendUsingAccount = Session.Accounts(1)
            Fields("Sent") = True
            Fields("SentOn") = Date.Now
            OnSent()
            Saved = True
        End Sub

        Protected MustOverride Sub OnSent()

        Public Sub Close(SaveMode As OlInspectorClose)
            If m_Inspector IsNot Nothing Then
                m_Inspector.Close(SaveMode)
            ElseIf SaveMode = OlInspectorClose.olSave Then
                Save()
            End If
        End Sub

        Public Sub Delete()
            ' The item is only removed from its folder and left without one, unlike Outlook, which
            ' moves a deleted item to the Deleted Items folder.
            Folder?.Items.List.Remove(Me)
            Folder = Nothing
        End Sub

        ''' <summary>.txt and .html save the body; every other type saves the whole item as an XML file of its fields.</summary>
        Public Sub SaveAs(Path As String, Optional Type As Object = Nothing)
            Select Case If(Type Is Nothing, OlSaveAsType.olMSG, CType(Type, OlSaveAsType))
                Case OlSaveAsType.olTXT : File.WriteAllText(Path, Body)
                Case OlSaveAsType.olHTML : File.WriteAllText(Path, If(TryCast(Me, MailItem)?.HTMLBody, Body))
                Case Else : ToXml().Save(Path)
            End Select
        End Sub

        ''' <summary>A property by its MAPI schema name: the subject tag, a named user property, or one set through the PropertyAccessor.</summary>
        Friend Function Lookup(schemaName As String) As Object
            If schemaName.IndexOf("/proptag/0x0037", StringComparison.OrdinalIgnoreCase) >= 0 Then Return Subject
            Dim named = Regex.Match(schemaName, "/string/\{00020329-0000-0000-C000-000000000046\}/(?<name>.+)$", RegexOptions.IgnoreCase)
            If named.Success AndAlso UserProperties.Find(named.Groups("name").Value) IsNot Nothing Then Return UserProperties.Find(named.Groups("name").Value).Value
            ' Only the subject tag, named user properties and values stored with SetProperty are
            ' found, so any other built-in MAPI property, such as the body, gives Nothing here.
            Return PropertyAccessor.ValueOf(schemaName)
        End Function

        Friend Overridable Function ToXml() As XElement
            Return New XElement("OutlookItem", New XAttribute("Class", [GetType]().Name),
                                Fields.Where(Function(f) f.Value IsNot Nothing).Select(Function(f) New XElement("Field", New XAttribute("Name", f.Key), New XAttribute("Type", f.Value.GetType().Name), FieldText(f.Value))),
                                Recipients.List.Select(Function(r) New XElement("Recipient", New XAttribute("Type", r.Type), New XAttribute("Response", CInt(r.MeetingResponseStatus)), r.Name)),
                                Attachments.List.Select(Function(a) New XElement("Attachment", New XAttribute("FileName", a.FileName), New XAttribute("Type", CInt(a.Type)),
                                                                                 a.PropertyAccessor.Values.Select(Function(p) New XElement("Property", New XAttribute("Name", p.Key), p.Value)),
                                                                                 New XElement("Data", Convert.ToBase64String(a.Data)))),
                                PropertyAccessor.Values.Select(Function(p) New XElement("Property", New XAttribute("Name", p.Key), p.Value)),
                                UserProperties.List.Select(Function(p) New XElement("UserProperty", New XAttribute("Name", p.Name), New XAttribute("Type", CInt(p.Type)), p.Value)))
        End Function

        Private Shared Function FieldText(value As Object) As String
            If TypeOf value Is Byte() Then Return Convert.ToBase64String(DirectCast(value, Byte()))
            If TypeOf value Is Date Then Return CDate(value).ToString("o")
            Return Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
        End Function

        Friend Shared Function Load(application As Application, xml As XElement) As OutlookItem
            Dim item As OutlookItem
            Select Case CStr(xml.Attribute("Class"))
                Case NameOf(AppointmentItem) : item = New AppointmentItem(application)
                Case NameOf(MeetingItem) : item = New MeetingItem(application, DirectCast(Load(application, xml.Element("OutlookItem")), AppointmentItem))
                Case Else : item = New MailItem(application)
            End Select
            For Each f In xml.Elements("Field").Where(Function(e) Not {"EntryID", "CreationTime", "GlobalAppointmentID"}.Contains(CStr(e.Attribute("Name"))))
                Dim text = f.Value
                Dim value As Object
                Select Case CStr(f.Attribute("Type"))
                    Case "Byte[]" : value = Convert.FromBase64String(text)
                    Case "DateTime" : value = Date.Parse(text, Nothing, Globalization.DateTimeStyles.RoundtripKind)
                    Case "Boolean" : value = Boolean.Parse(text)
                    Case "Int32" : value = Integer.Parse(text)
                    Case Else : value = text
                End Select
                item.Fields(CStr(f.Attribute("Name"))) = value
            Next
            For Each r In xml.Elements("Recipient")
                With item.Recipients.Add(r.Value)
                    .Type = CInt(r.Attribute("Type"))
                    .MeetingResponseStatus = CType(CInt(r.Attribute("Response")), OlResponseStatus)
                End With
            Next
            For Each a In xml.Elements("Attachment")
                Dim attachment = item.Attachments.AddData(CStr(a.Attribute("FileName")), Convert.FromBase64String(a.Element("Data").Value), CType(CInt(a.Attribute("Type")), OlAttachmentType))
                For Each p In a.Elements("Property")
                    attachment.PropertyAccessor.Values(CStr(p.Attribute("Name"))) = p.Value
                Next
            Next
            For Each p In xml.Elements("Property")
                item.PropertyAccessor.Values(CStr(p.Attribute("Name"))) = p.Value
            Next
            For Each p In xml.Elements("UserProperty")
                item.UserProperties.Add(CStr(p.Attribute("Name")), CType(CInt(p.Attribute("Type")), OlUserPropertyType)).Value = p.Value
            Next
            Return item
        End Function
    End Class

    Public Class MailItem
        Inherits OutlookItem

        Friend Sub New(application As Application)
            MyBase.New(application)
        End Sub

        Public Property [To] As String
            Get
                Return RecipientLine(OlMailRecipientType.olTo)
            End Get
            Set(value As String)
                RecipientLine(OlMailRecipientType.olTo) = value
            End Set
        End Property

        Public Property CC As String
            Get
                Return RecipientLine(OlMailRecipientType.olCC)
            End Get
            Set(value As String)
                RecipientLine(OlMailRecipientType.olCC) = value
            End Set
        End Property

        Public Property BCC As String
            Get
                Return RecipientLine(OlMailRecipientType.olBCC)
            End Get
            Set(value As String)
                RecipientLine(OlMailRecipientType.olBCC) = value
            End Set
        End Property

        ''' <summary>Setting the HTML body also sets the plain Body to its text.</summary>
        Public Property HTMLBody As String
            Get
                Return GetField(Of String)("HTMLBody")
            End Get
            Set(value As String)
                SetField("HTMLBody", value)
                Fields("Body") = WebUtility.HtmlDecode(Regex.Replace(If(value, String.Empty), "<[^>]*>", String.Empty))
            End Set
        End Property

        ''' <summary>Outlook's "none" date (4501-01-01) until the item is sent or received.</summary>
        Public ReadOnly Property ReceivedTime As Date
            Get
                Return GetField(Of Date)("ReceivedTime", #1/1/4501#)
            End Get
        End Property

        ''' <summary>The mail's Word editor shows its HTML body; bookmarks are named anchors.</summary>
        Friend Overrides Property EditorText As String
            Get
                Return HTMLBody
            End Get
            Set(value As String)
                HTMLBody = value
            End Set
        End Property

        Friend Overrides ReadOnly Property EditorBookmarks As Regex = New Regex("<a\s+name=[""']?(?<name>[^""'\s>]+)[""']?[^>]*>(?<text>.*?)</a>", RegexOptions.Singleline Or RegexOptions.IgnoreCase)

        Friend Overrides Function EditorEncode(text As String) As String
            Return WebUtility.HtmlEncode(If(text, String.Empty))
        End Function

        Protected Overrides Sub OnSent()
            Fields("ReceivedTime") = Fields("SentOn")
            ' A sent mail goes straight to Sent Items and stays usable through this object, unlike
            ' Outlook, which first places it in the Outbox for transport.
            MoveTo(Session.GetDefaultFolder(OlDefaultFolders.olFolderSentMail))
        End Sub
    End Class

    Public Class AppointmentItem
        Inherits OutlookItem

        Friend Sub New(application As Application)
            MyBase.New(application)
            Fields("GlobalAppointmentID") = "040000008200E00074C5B7101A82E008" & Guid.NewGuid().ToString("N").ToUpperInvariant()
            Fields("Start") = Date.Now.Date.AddHours(Date.Now.Hour + 1)
            Fields("End") = CDate(Fields("Start")).AddMinutes(30)
        End Sub

        Friend Overrides ReadOnly Property DefaultFolder As OlDefaultFolders = OlDefaultFolders.olFolderCalendar

        Public ReadOnly Property GlobalAppointmentID As String
            Get
                Return GetField(Of String)("GlobalAppointmentID")
            End Get
        End Property

        Public Property RequiredAttendees As String
            Get
                Return RecipientLine(1)
            End Get
            Set(value As String)
                RecipientLine(1) = value
            End Set
        End Property

        Public Property OptionalAttendees As String
            Get
                Return RecipientLine(2)
            End Get
            Set(value As String)
                RecipientLine(2) = value
            End Set
        End Property

        Public Property Resources As String
            Get
                Return RecipientLine(3)
            End Get
            Set(value As String)
                RecipientLine(3) = value
            End Set
        End Property

        ''' <summary>The RTF body as bytes.</summary>
        Public Property RTFBody As Object
            Get
                Return GetField(Of Byte())("RTFBody", New Byte() {})
            End Get
            Set(value As Object)
                SetField("RTFBody", DirectCast(value, Byte()))
            End Set
        End Property

        Public Property Start As Date
            Get
                Return GetField(Of Date)("Start")
            End Get
            Set(value As Date)
                SetField("Start", value)
            End Set
        End Property

        Public Property [End] As Date
            Get
                Return GetField(Of Date)("End")
            End Get
            Set(value As Date)
                SetField("End", value)
            End Set
        End Property

        Public Property StartUTC As Date
            Get
                Return Start.ToUniversalTime()
            End Get
            Set(value As Date)
                Start = value.ToLocalTime()
            End Set
        End Property

        ''' <summary>
        ''' EndUTC has no setter here, unlike Outlook, where AppointmentItem.EndUTC can also be
        ''' written.
        ''' </summary>
        Public ReadOnly Property EndUTC As Date
            Get
                Return [End].ToUniversalTime()
            End Get
        End Property

        Public Property AllDayEvent As Boolean
            Get
                Return GetField(Of Boolean)("AllDayEvent")
            End Get
            Set(value As Boolean)
                SetField("AllDayEvent", value)
            End Set
        End Property

        Public Property Location As String
            Get
                Return GetField(Of String)("Location")
            End Get
            Set(value As String)
                SetField("Location", value)
            End Set
        End Property

        Public Property ForceUpdateToAllAttendees As Boolean

        Friend Overrides Property EditorText As String
            Get
                Return Text.Encoding.ASCII.GetString(DirectCast(RTFBody, Byte()))
            End Get
            Set(value As String)
                RTFBody = Text.Encoding.ASCII.GetBytes(value)
            End Set
        End Property

        ''' <summary>The meeting request goes to Sent Items; the appointment stays in the calendar.</summary>
        Protected Overrides Sub OnSent()
            If Folder Is Nothing Then MoveTo(Session.GetDefaultFolder(OlDefaultFolders.olFolderCalendar))
            Dim request = New MeetingItem(Application, Me)
            request.Fields("Sent") = True
            request.MoveTo(Session.GetDefaultFolder(OlDefaultFolders.olFolderSentMail))
        End Sub
    End Class

    Public Class MeetingItem
        Inherits OutlookItem

        Private ReadOnly m_Appointment As AppointmentItem

        Friend Sub New(application As Application, appointment As AppointmentItem)
            MyBase.New(application)
            m_Appointment = If(appointment, New AppointmentItem(application))
            Fields("Subject") = m_Appointment.Subject
            Fields("Body") = m_Appointment.Body
            Recipients.List.AddRange(m_Appointment.Recipients.List)
        End Sub

        ''' <summary>The appointment of the meeting; with AddToCalendar it is saved to the calendar.</summary>
        Public Function GetAssociatedAppointment(AddToCalendar As Boolean) As AppointmentItem
            If AddToCalendar Then m_Appointment.Save()
            Return m_Appointment
        End Function

        Protected Overrides Sub OnSent()
            MoveTo(Session.GetDefaultFolder(OlDefaultFolders.olFolderSentMail))
        End Sub

        Friend Overrides Function ToXml() As XElement
            Dim xml = MyBase.ToXml()
            xml.Add(m_Appointment.ToXml())
            Return xml
        End Function
    End Class

    ''' <summary>The window of an item. Its Word editor is a copy of the item's body; Close with olSave writes the edits back.</summary>
    Public Class Inspector
        Private ReadOnly m_Item As OutlookItem
        Private m_Editor As Word.Document

        Friend Sub New(item As OutlookItem)
            m_Item = item
        End Sub

        Public ReadOnly Property WordEditor As Object
            Get
                If m_Editor Is Nothing Then m_Editor = New Word.Document(If(m_Item.EditorText, String.Empty), m_Item.EditorBookmarks, AddressOf m_Item.EditorEncode)
                Return m_Editor
            End Get
        End Property

        Public Sub Close(SaveMode As OlInspectorClose)
            Dim editor = m_Editor
            m_Editor = Nothing
            m_Item.InspectorClosed()
            If SaveMode = OlInspectorClose.olSave Then
                If editor IsNot Nothing Then m_Item.EditorText = editor.Text
                m_Item.Save()
            End If
        End Sub
    End Class

    Public Class Recipients
        Implements IEnumerable

        Friend ReadOnly List As New List(Of Recipient)

        ''' <summary>A new To recipient ("Name &lt;address&gt;" or a bare address).</summary>
        Public Function Add(Name As String) As Recipient
            Dim recipient = New Recipient(Name)
            List.Add(recipient)
            Return recipient
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As Recipient
            Get
                If TypeOf Index Is String Then Return List.First(Function(r) r.Name = CStr(Index))
                Return List(CInt(Index) - 1)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.ToList().GetEnumerator()
        End Function
    End Class

    Public Class Recipient
        Friend Sub New(name As String)
            Me.Name = name
            Dim m = Regex.Match(name, "<(?<address>[^>]+)>")
            Address = If(m.Success, m.Groups("address").Value, name).Trim()
            AddressEntry = New AddressEntry()
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property Address As String
        Public ReadOnly Property AddressEntry As AddressEntry
        Public Property Type As Integer = OlMailRecipientType.olTo
        Public Property MeetingResponseStatus As OlResponseStatus = OlResponseStatus.olResponseNone

    End Class

    Public Class AddressEntry
        ''' <summary>The stand-in profile has no Exchange server: every entry is a plain SMTP address, so this is Nothing.</summary>
        Public Function GetExchangeUser() As ExchangeUser
            Return Nothing
        End Function
    End Class

    Public Class ExchangeUser
        Public Property PrimarySmtpAddress As String
    End Class

    Public Class Attachments
        Implements IEnumerable

        Friend ReadOnly List As New List(Of Attachment)

        ''' <summary>Attaches a copy of the file at Source.</summary>
        Public Function Add(Source As Object, Optional Type As Object = Nothing, Optional Position As Object = Nothing, Optional DisplayName As Object = Nothing) As Attachment
            ' Source must be a file path, because CStr fails on an Outlook item passed as Source,
            ' which Outlook accepts for an embedded item; Position and DisplayName are ignored, so
            ' the attachment always shows the file's own name.
            Dim path = CStr(Source)
            Dim kind = If(Type Is Nothing OrElse Type Is Global.System.Reflection.Missing.Value, OlAttachmentType.olByValue, CType(Type, OlAttachmentType))
            Return AddData(IO.Path.GetFileName(path), File.ReadAllBytes(path), kind)
        End Function

        Friend Function AddData(fileName As String, data As Byte(), type As OlAttachmentType) As Attachment
            Dim attachment = New Attachment(fileName, data, type)
            List.Add(attachment)
            Return attachment
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.ToList().GetEnumerator()
        End Function
    End Class

    Public Class Attachment
        Friend ReadOnly Data As Byte()

        Friend Sub New(fileName As String, data As Byte(), type As OlAttachmentType)
            Me.FileName = fileName
            Me.Data = data
            Me.Type = type
            PropertyAccessor = New PropertyAccessor(Nothing)
        End Sub

        Public ReadOnly Property FileName As String
        Public ReadOnly Property Type As OlAttachmentType
        Public ReadOnly Property PropertyAccessor As PropertyAccessor

    End Class

    ''' <summary>Properties by MAPI schema name.</summary>
    Public Class PropertyAccessor
        Private ReadOnly m_Item As OutlookItem
        Friend ReadOnly Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(item As OutlookItem)
            m_Item = item
        End Sub

        Friend Function ValueOf(schemaName As String) As Object
            Dim value As Object = Nothing
            Values.TryGetValue(schemaName, value)
            Return value
        End Function

        Public Sub SetProperty(SchemaName As String, Value As Object)
            Values(SchemaName) = Value
        End Sub

        ''' <summary>The property's value, or Nothing when the item has no such property.</summary>
        Public Function GetProperty(SchemaName As String) As Object
            ' A property the item or attachment lacks gives Nothing here, unlike Outlook, where
            ' GetProperty raises an error for an unknown property.
            Return If(m_Item Is Nothing, ValueOf(SchemaName), m_Item.Lookup(SchemaName))
        End Function
    End Class

    Public Class ItemProperty
        Public Property Name As String
        Public Property Value As Object
    End Class

    Public Class UserProperty
        Inherits ItemProperty

        Public Property Type As OlUserPropertyType
    End Class

    Public Class UserProperties
        Implements IEnumerable

        Friend ReadOnly List As New List(Of UserProperty)

        Public Function Add(Name As String, Type As OlUserPropertyType, Optional AddToFolderFields As Object = Nothing, Optional DisplayFormat As Object = Nothing) As UserProperty
            Dim existing = Find(Name)
            If existing IsNot Nothing Then Return existing
            Dim prop = New UserProperty With {.Name = Name, .Type = Type}
            List.Add(prop)
            Return prop
        End Function

        Public Function Find(Name As String, Optional Custom As Object = Nothing) As UserProperty
            Return List.FirstOrDefault(Function(p) String.Equals(p.Name, Name, StringComparison.OrdinalIgnoreCase))
        End Function

        Default Public ReadOnly Property Item(Index As Object) As UserProperty
            Get
                If TypeOf Index Is String Then Return Find(CStr(Index))
                Return List(CInt(Index) - 1)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.ToList().GetEnumerator()
        End Function
    End Class

    ''' <summary>An item's properties by name; the stand-in's items expose their user properties here, and Nothing for a name they lack.</summary>
    Public Class ItemProperties
        Private ReadOnly m_UserProperties As UserProperties

        Friend Sub New(userProperties As UserProperties)
            m_UserProperties = userProperties
        End Sub

        Default Public ReadOnly Property Item(Index As Object) As ItemProperty
            Get
                Return m_UserProperties(Index)
            End Get
        End Property
    End Class

End Namespace
