' Adapts Outlook mail, meeting and appointment items to one abstract surface, so callers can fill
' in the subject, recipients, body and identifiers, then send, display or save an item without
' knowing its kind. GetNewOutlookDocumentTemplateGenerationHelper picks the nested subclass by
' runtime type. Each subclass constructor hands the raw item to the base constructor, which hooks
' the item's Send, Write and PropertyChange events and re-raises them as this class's own events.
' Callers register placeholder pairs with AddSpecialItemFormat and then call FinalizeDocument,
' which runs item-specific setup before rewriting the body text. Dispose unhooks the events,
' deletes the item if requested and then frees the wrapped objects.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Text
Imports System.Threading
Imports FenvoRix.Foundation.ComWrapper
Imports Microsoft.Office.Interop

<CLSCompliant(False)> Partial Public MustInherit Class OutlookObjectWrapper
    Implements IDisposable

    ''' <summary>
    ''' Treats the first account in the session's 1-based Accounts collection as the default, and
    ''' returns Nothing when the session has no accounts. Only the collection wrapper is disposed
    ''' here; the returned Account is unwrapped, so callers wrap it themselves.
    ''' </summary>
    Public Shared Function GetDefaultAccount(ByVal application As Outlook.Application) As Outlook.Account
        Using wrappedAccounts = Wrap(Of Outlook.Accounts)(application.Session.Accounts)
            If wrappedAccounts.WrappedObject.Count > 0 Then
                Return wrappedAccounts.WrappedObject.Item(1)
            Else
                Return Nothing
            End If
        End Using
    End Function

    ''' <summary>
    ''' Returns a helper matched to the item's runtime type. Any other kind of item, including
    ''' Nothing, yields Nothing, so callers must check the result. The MeetingItem branch calls this
    ''' same function again for the meeting's associated appointment.
    ''' </summary>
    Public Shared Function GetNewOutlookDocumentTemplateGenerationHelper(ByVal outlookItem As Object) As OutlookObjectWrapper

        ' Blocks the calling thread for 100 ms on every call. Creating a meeting helper waits at
        ' least 200 ms, because it makes a nested call for its appointment.
        Thread.Sleep(100)

        If TypeOf outlookItem Is Outlook.MailItem Then
            Return New MailItemOutlookDocumentHelper(DirectCast(outlookItem, Outlook.MailItem))
        ElseIf TypeOf outlookItem Is Outlook.AppointmentItem Then
            Return New AppointmentItemOutlookDocumentHelper(DirectCast(outlookItem, Outlook.AppointmentItem))
        ElseIf TypeOf outlookItem Is Outlook.MeetingItem Then
            Return New MeetingItemOutlookDocumentHelper(DirectCast(outlookItem, Outlook.MeetingItem))
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' When type is Nothing, every subclass calls the item's one-argument SaveAs and lets Outlook
    ''' choose the format.
    ''' </summary>
    Public MustOverride Sub SaveAs(ByVal documentPath As String, Optional ByVal type As Outlook.OlSaveAsType? = Nothing)
    ''' <summary>
    ''' This is the text FinalizeDocument rewrites. It is HTMLBody for mail, plain Body for meetings
    ''' and RTF bytes decoded as ASCII for appointments, so placeholders must be written to suit
    ''' each format.
    ''' </summary>
    Public MustOverride Property SpecialFormattingText As String
    Public MustOverride Property Subject As String
    ''' <summary>
    ''' For appointments and meetings these strings map to RequiredAttendees, OptionalAttendees and
    ''' Resources, not to To, CC and BCC.
    ''' </summary>
    Public MustOverride Property ToRecipients As String
    Public MustOverride Property CcRecipients As String
    Public MustOverride Property BccRecipients As String
    ''' <summary>
    ''' Mail returns ReceivedTime, while the meeting and appointment helpers return CreationTime
    ''' instead.
    ''' </summary>
    Public MustOverride ReadOnly Property ReceivedTime As Date
    Public MustOverride Sub Send()
    Public MustOverride Sub Display(ByVal shouldOpenAsModal As Boolean)
    Public MustOverride Function GetRecipients() As Outlook.Recipients
    Public MustOverride Function GetInspector() As Outlook.Inspector
    Public MustOverride Function GetNewTableGenerator(Of TObject)() As EmailTableBuilder(Of TObject)
    Public MustOverride Function GetEntryID() As String
    Public MustOverride Function GetSendFolderItems(ByVal application As Outlook.Application) As Outlook.Items
    ''' <summary>
    ''' Mail stores the given identifier in a named property. Appointments ignore the argument and
    ''' return their GlobalAppointmentID, and meetings defer to their associated appointment.
    ''' </summary>
    Public MustOverride Function InsertIdentifier(ByVal identifier As String) As String
    Public MustOverride Function GetIdentifier() As String
    ''' <summary>
    ''' Called only from Dispose, and only when DeleteOutlookItemOnDispose is True.
    ''' </summary>
    Protected MustOverride Sub DeleteOutlookItem()
    ''' <summary>
    ''' Read once, lazily, by AttachmentCollection.
    ''' </summary>
    Protected MustOverride Function GetAttachmentsCollection() As Outlook.Attachments
    ''' <summary>
    ''' Used by SetSendAccountToDefault to apply the session's first account.
    ''' </summary>
    Protected MustOverride Sub SendUsingAccount(ByVal account As Outlook.Account)
    Private _DeleteOutlookItemOnDispose As Boolean

    ''' <summary>
    ''' Raised from the item's Send event. A handler that sets Cancel to True makes the send
    ''' cancelled.
    ''' </summary>
    Public Event OutlookDocumentSend As EventHandler(Of CancelEventArgs)
    Public Event OutlookDocumentPropertyChanged As EventHandler(Of PropertyChangedEventArgs)
    ''' <summary>
    ''' Raised from the item's Write event. The final Cancel value is handed back to Outlook.
    ''' </summary>
    Public Event OutlookDocumentBeforeWrite As EventHandler(Of CancelEventArgs)

    ''' <summary>
    ''' Holds the object whose events were hooked, so Dispose can remove the same handlers. It stays
    ''' Nothing when the constructor argument does not implement ItemEvents_Event.
    ''' </summary>
    Private m_EventObject As Outlook.ItemEvents_Event
    ''' <summary>
    ''' Created on the first read of AttachmentCollection and released in FreeUnmanagedResources.
    ''' </summary>
    Private m_Attachments As ComWrapper(Of Outlook.Attachments)
    Private m_OutlookObjectSaved As Boolean
    ''' <summary>
    ''' Ordered placeholder and replacement pairs used by FinalizeDocument. Duplicates are kept and
    ''' applied in the order they were added.
    ''' </summary>
    Private m_SpecialItemFormats As New List(Of Tuple(Of String, String))


    ''' <summary>
    ''' Runs before the subclass body assigns its own wrapper field, so the events are linked on the
    ''' raw object passed in.
    ''' </summary>
    Protected Sub New(ByVal instaniatingObject As Object)
        LinkOutlookDocumentEvents(instaniatingObject)
    End Sub


    ''' <summary>
    ''' The first read asks the subclass for the collection and caches its wrapper. Later reads
    ''' return that cached object until FreeUnmanagedResources clears it.
    ''' </summary>
    Public ReadOnly Property AttachmentCollection As Outlook.Attachments
        Get
            If m_Attachments Is Nothing Then
                m_Attachments = Wrap(Of Outlook.Attachments)(GetAttachmentsCollection)
            End If
            Return m_Attachments.WrappedObject
        End Get
    End Property

    ''' <summary>
    ''' Defaults to False. When True, Dispose has the subclass close and delete the item; the
    ''' meeting helper's deletion does nothing.
    ''' </summary>
    Public Property DeleteOutlookItemOnDispose As Boolean
        Get
            Return _DeleteOutlookItemOnDispose
        End Get
        Set(value As Boolean)
            _DeleteOutlookItemOnDispose = value
        End Set
    End Property

    ''' <summary>
    ''' Maps the abstract members onto a MailItem, using HTMLBody as the formatted text and building
    ''' HTML tables.
    ''' </summary>
    Private Class MailItemOutlookDocumentHelper
        Inherits OutlookObjectWrapper

        ''' <summary>
        ''' Name of the named string property that PropertyAccessor uses to store and read the
        ''' identifier.
        ''' </summary>
        Private Const OSC_EMAIL_IDENTIFIER As String = "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/x-my-OscId"

        Private m_MailItem As ComWrapper(Of Outlook.MailItem)

        Public Sub New(ByVal mailItem As Outlook.MailItem)
            MyBase.New(mailItem)
            m_MailItem = Wrap(mailItem)
        End Sub

        Public Overrides Property SpecialFormattingText As String
            Get
                Return m_MailItem.WrappedObject.HTMLBody
            End Get
            Set(value As String)
                m_MailItem.WrappedObject.HTMLBody = value
            End Set
        End Property

        Public Overrides Property Subject As String
            Get
                Return m_MailItem.WrappedObject.Subject
            End Get
            Set(value As String)
                m_MailItem.WrappedObject.Subject = value
            End Set
        End Property

        Public Overrides Property BccRecipients As String
            Get
                Return m_MailItem.WrappedObject.BCC
            End Get
            Set(value As String)
                m_MailItem.WrappedObject.BCC = value
            End Set
        End Property
        Public Overrides Property CcRecipients As String
            Get
                Return m_MailItem.WrappedObject.CC
            End Get
            Set(value As String)
                m_MailItem.WrappedObject.CC = value
            End Set
        End Property

        Public Overrides Property ToRecipients As String
            Get
                Return m_MailItem.WrappedObject.To
            End Get
            Set(value As String)
                m_MailItem.WrappedObject.To = value
            End Set
        End Property

        Public Overrides ReadOnly Property ReceivedTime As Date
            Get
                Return m_MailItem.WrappedObject.ReceivedTime
            End Get
        End Property

        Public Overrides Function GetEntryID() As String
            Return m_MailItem.WrappedObject.EntryID
        End Function

        Public Overrides Function GetNewTableGenerator(Of TObject)() As EmailTableBuilder(Of TObject)
            Return New HtmlTableBuilder(Of TObject)()
        End Function

        ''' <summary>
        ''' Before showing the item, sets the sending account to the session's first account when
        ''' there is one. With no accounts, the item's current account is left unchanged.
        ''' </summary>
        Public Overrides Sub Display(ByVal shouldOpenAsModal As Boolean)
            Using wrappedAccounts = Wrap(Of Outlook.Accounts)(m_MailItem.WrappedObject.Application.Session.Accounts)
                If wrappedAccounts.WrappedObject.Count > 0 Then
                    Using wrappedAccount = Wrap(wrappedAccounts.WrappedObject.Item(1))
                        m_MailItem.WrappedObject.SendUsingAccount = wrappedAccount.WrappedObject
                    End Using
                End If
            End Using
            m_MailItem.WrappedObject.Display(shouldOpenAsModal)
        End Sub

        Public Overrides Sub Send()
            m_MailItem.WrappedObject.Send()
        End Sub

        ''' <summary>
        ''' Resolves the Sent Items folder of the default account's delivery store and returns its
        ''' Items. The account, store and folder wrappers are disposed on the way out. The session
        ''' needs at least one account, because DeliveryStore is read from the result of
        ''' GetDefaultAccount.
        ''' </summary>
        Public Overrides Function GetSendFolderItems(ByVal application As Outlook.Application) As Outlook.Items
            Using wrappedAccount = Wrap(GetDefaultAccount(application))
                Using wrappedStore = Wrap(wrappedAccount.WrappedObject.DeliveryStore)
                    Using wrappedFolder = Wrap(wrappedStore.WrappedObject.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderSentMail))
                        Return wrappedFolder.WrappedObject.Items
                    End Using
                End Using
            End Using
        End Function

        Public Overrides Function GetRecipients() As Outlook.Recipients
            Return m_MailItem.WrappedObject.Recipients
        End Function

        Public Overrides Function GetInspector() As Outlook.Inspector
            Return m_MailItem.WrappedObject.GetInspector
        End Function

        Public Overrides Sub SaveAs(documentPath As String, Optional type As Outlook.OlSaveAsType? = Nothing)
            If type.HasValue Then
                m_MailItem.WrappedObject.SaveAs(documentPath, type.Value)
            Else
                m_MailItem.WrappedObject.SaveAs(documentPath)
            End If
        End Sub

        Protected Overrides Function GetAttachmentsCollection() As Outlook.Attachments
            Return m_MailItem.WrappedObject.Attachments
        End Function

        ''' <summary>
        ''' Calls the base first, so the cached attachments wrapper is released before the mail item
        ''' wrapper it was taken from.
        ''' </summary>
        Protected Overrides Sub FreeUnmanagedResources()
            MyBase.FreeUnmanagedResources()

            m_MailItem.Dispose()
            m_MailItem = Nothing
        End Sub

        Protected Overrides Sub DeleteOutlookItem()
            ' Closing with olDiscard drops unsaved edits instead of saving them, and then the item
            ' is deleted.
            m_MailItem.WrappedObject.Close(Outlook.OlInspectorClose.olDiscard)
            m_MailItem.WrappedObject.Delete()
        End Sub

        Protected Overrides Sub SendUsingAccount(account As Outlook.Account)
            m_MailItem.WrappedObject.SendUsingAccount = account
        End Sub

        Public Overrides Function InsertIdentifier(identifier As String) As String
            ' A Nothing or empty identifier writes nothing and returns Nothing. Otherwise the same
            ' string is stored and returned.
            If FenvoRix.Foundation.IEnumerableExtensions.IsNullOrEmpty(identifier) Then Return Nothing

            m_MailItem.WrappedObject.PropertyAccessor.SetProperty(OSC_EMAIL_IDENTIFIER, identifier)
            Return identifier
        End Function

        Public Overrides Function GetIdentifier() As String
            Try
                ' The ?. operator turns a Nothing property value into Nothing. A COMException,
                ' such as reading a property that was never set on this item, also yields Nothing.
                Return m_MailItem.WrappedObject.PropertyAccessor.GetProperty(OSC_EMAIL_IDENTIFIER)?.ToString()
            Catch ex As System.Runtime.InteropServices.COMException
                Return Nothing
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Recipients, identifier, entry ID and post-send handling come from the associated appointment
    ''' helper. Subject, body, attachments, display and sending act on the meeting item itself.
    ''' </summary>
    Private Class MeetingItemOutlookDocumentHelper
        Inherits OutlookObjectWrapper

        Private m_MeetingItem As ComWrapper(Of Outlook.MeetingItem)
        ''' <summary>
        ''' Nothing when the meeting has no associated appointment. It is created without being
        ''' added to the calendar (the False argument) and is disposed together with this helper.
        ''' </summary>
        Private m_AssociatedAppointmentItem As AppointmentItemOutlookDocumentHelper

        Public Sub New(ByVal meetingItem As Outlook.MeetingItem)
            MyBase.New(meetingItem)
            m_MeetingItem = Wrap(meetingItem)
            Dim assocAppointmentItem = meetingItem.GetAssociatedAppointment(False)
            ' The factory returns an appointment helper for an AppointmentItem and Nothing for
            ' Nothing, so this DirectCast succeeds in both cases. Creating that helper hooks the
            ' appointment's own events as well.
            m_AssociatedAppointmentItem = DirectCast(GetNewOutlookDocumentTemplateGenerationHelper(assocAppointmentItem), AppointmentItemOutlookDocumentHelper)
        End Sub

        Public Overrides Property BccRecipients As String
            Get
                Return m_AssociatedAppointmentItem.BccRecipients
            End Get
            Set(value As String)
                m_AssociatedAppointmentItem.BccRecipients = value
            End Set
        End Property

        Public Overrides Property CcRecipients As String
            Get
                Return m_AssociatedAppointmentItem.CcRecipients
            End Get
            Set(value As String)
                m_AssociatedAppointmentItem.CcRecipients = value
            End Set
        End Property

        Public Overrides Property ToRecipients As String
            Get
                Return m_AssociatedAppointmentItem.ToRecipients
            End Get
            Set(value As String)
                m_AssociatedAppointmentItem.ToRecipients = value
            End Set
        End Property

        Public Overrides Property SpecialFormattingText As String
            Get
                Return m_MeetingItem.WrappedObject.Body
            End Get
            Set(value As String)
                m_MeetingItem.WrappedObject.Body = value
            End Set
        End Property

        Public Overrides Property Subject As String
            Get
                Return m_MeetingItem.WrappedObject.Subject
            End Get
            Set(value As String)
                m_MeetingItem.WrappedObject.Subject = value
            End Set
        End Property

        Public Overrides ReadOnly Property ReceivedTime As Date
            Get
                Return m_MeetingItem.WrappedObject.CreationTime
            End Get
        End Property

        Public Overrides Function InsertIdentifier(identifier As String) As String
            Return m_AssociatedAppointmentItem.InsertIdentifier(identifier)
        End Function

        Public Overrides Function GetIdentifier() As String
            Return m_AssociatedAppointmentItem.GetIdentifier
        End Function

        ''' <summary>
        ''' Runs the base no-op, then forwards to the appointment helper, where the database
        ''' stamping happens.
        ''' </summary>
        Public Overrides Sub FinalizeItemSentEvent(sendOptions As OutlookDocumentTemplateGenerationOptions)
            MyBase.FinalizeItemSentEvent(sendOptions)
            m_AssociatedAppointmentItem.FinalizeItemSentEvent(sendOptions)
        End Sub

        Public Overrides Function GetEntryID() As String
            ' Returns the appointment's EntryID, not the meeting's.
            Return m_AssociatedAppointmentItem.GetEntryID
        End Function

        Public Overrides Function GetNewTableGenerator(Of TObject)() As EmailTableBuilder(Of TObject)
            Return New RtfTableBuilder(Of TObject)
        End Function

        ''' <summary>
        ''' Sets the default account on the meeting before every send. The application and account
        ''' wrappers are disposed before Send runs.
        ''' </summary>
        Public Overrides Sub Send()
            Using wrappedApp = Wrap(m_MeetingItem.WrappedObject.Application)
                Using wrappedAccount = Wrap(GetDefaultAccount(wrappedApp.WrappedObject))
                    m_MeetingItem.WrappedObject.SendUsingAccount = wrappedAccount.WrappedObject
                End Using
            End Using
            m_MeetingItem.WrappedObject.Send()
        End Sub

        Public Overrides Function GetInspector() As Outlook.Inspector
            Return m_MeetingItem.WrappedObject.GetInspector
        End Function

        Public Overrides Function GetRecipients() As Outlook.Recipients
            Return m_MeetingItem.WrappedObject.Recipients
        End Function

        Public Overrides Sub Display(shouldOpenAsModal As Boolean)
            m_MeetingItem.WrappedObject.Display(shouldOpenAsModal)
        End Sub

        Public Overrides Function GetSendFolderItems(ByVal application As Outlook.Application) As Outlook.Items
            Using wrappedAccount = Wrap(GetDefaultAccount(application))
                Using wrappedStore = Wrap(wrappedAccount.WrappedObject.DeliveryStore)
                    Using wrappedFolder = Wrap(wrappedStore.WrappedObject.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderSentMail))
                        Return wrappedFolder.WrappedObject.Items
                    End Using
                End Using
            End Using
        End Function

        Public Overrides Sub SaveAs(documentPath As String, Optional type As Outlook.OlSaveAsType? = Nothing)
            If type.HasValue Then
                m_MeetingItem.WrappedObject.SaveAs(documentPath, type.Value)
            Else
                m_MeetingItem.WrappedObject.SaveAs(documentPath)
            End If
        End Sub

        Protected Overrides Sub DeleteOutlookItem()
            ' Deletion does nothing for meetings. DeleteOutlookItemOnDispose therefore touches
            ' neither the meeting nor its associated appointment, whose own flag is never set.
            Return
        End Sub

        Protected Overrides Function GetAttachmentsCollection() As Outlook.Attachments
            Return m_MeetingItem.WrappedObject.Attachments
        End Function

        ''' <summary>
        ''' Disposes the appointment helper first, which unhooks its events and frees its wrapper,
        ''' and then the meeting wrapper.
        ''' </summary>
        Protected Overrides Sub FreeUnmanagedResources()
            MyBase.FreeUnmanagedResources()

            If m_AssociatedAppointmentItem IsNot Nothing Then
                m_AssociatedAppointmentItem.Dispose()
            End If

            m_MeetingItem.Dispose()
            m_MeetingItem = Nothing
        End Sub

        Protected Overrides Sub SendUsingAccount(account As Outlook.Account)
            m_MeetingItem.WrappedObject.SendUsingAccount = account
        End Sub
    End Class

    ''' <summary>
    ''' Works on an AppointmentItem's RTF body and attendee fields. After a send it can stamp linked
    ''' activities with a reference to this appointment.
    ''' </summary>
    Private Class AppointmentItemOutlookDocumentHelper
        Inherits OutlookObjectWrapper

        Private m_AppointmentItem As ComWrapper(Of Outlook.AppointmentItem)

        Public Sub New(ByVal appointmentItem As Outlook.AppointmentItem)
            MyBase.New(appointmentItem)
            m_AppointmentItem = Wrap(appointmentItem)
        End Sub
        Public Overrides Property SpecialFormattingText As String
            Get
                ' RTFBody is a byte array. It is decoded as ASCII so FinalizeDocument can replace
                ' placeholders as text, and encoded back the same way on set. Any character
                ' outside ASCII becomes '?' in both directions.
                Dim byteData As Byte() = m_AppointmentItem.WrappedObject.RTFBody
                Return New ASCIIEncoding().GetString(byteData)
            End Get
            Set(value As String)
                m_AppointmentItem.WrappedObject.RTFBody = System.Text.Encoding.ASCII.GetBytes(value)
            End Set
        End Property

        Public Overrides Property Subject As String
            Get
                Return m_AppointmentItem.WrappedObject.Subject
            End Get
            Set(value As String)
                m_AppointmentItem.WrappedObject.Subject = value
            End Set
        End Property

        Public Overrides Property BccRecipients As String
            Get
                Return m_AppointmentItem.WrappedObject.Resources
            End Get
            Set(value As String)
                m_AppointmentItem.WrappedObject.Resources = value
            End Set
        End Property

        Public Overrides Property CcRecipients As String
            Get
                Return m_AppointmentItem.WrappedObject.OptionalAttendees
            End Get
            Set(value As String)
                m_AppointmentItem.WrappedObject.OptionalAttendees = value
            End Set
        End Property

        Public Overrides Property ToRecipients As String
            Get
                Return m_AppointmentItem.WrappedObject.RequiredAttendees
            End Get
            Set(value As String)
                m_AppointmentItem.WrappedObject.RequiredAttendees = value
            End Set
        End Property

        Public Overrides ReadOnly Property ReceivedTime As Date
            Get
                Return m_AppointmentItem.WrappedObject.CreationTime
            End Get
        End Property

        Public Overrides Function InsertIdentifier(identifier As String) As String
            ' Ignores the identifier argument. TryAssignIdentifier is given the item, and its
            ' GlobalAppointmentID is returned, exactly as GetIdentifier does.
            AppointmentItemReference.TryAssignIdentifier(m_AppointmentItem.WrappedObject)
            Return m_AppointmentItem.WrappedObject.GlobalAppointmentID
        End Function

        Public Overrides Function GetIdentifier() As String
            AppointmentItemReference.TryAssignIdentifier(m_AppointmentItem.WrappedObject)
            Return m_AppointmentItem.WrappedObject.GlobalAppointmentID
        End Function

        ''' <summary>
        ''' Collects this activity and the later activities reached through the work chain. When
        ''' there are any and the global option is on, it creates one appointment reference from
        ''' this item, stamps it, links each activity to it and saves everything in one SQL
        ''' transaction.
        ''' </summary>
        Public Overrides Sub FinalizeItemSentEvent(sendOptions As OutlookDocumentTemplateGenerationOptions)
            MyBase.FinalizeItemSentEvent(sendOptions)

            ' ToList runs the recursive query once, so Any and both ForEach loops see the same
            ' list.
            Dim affectedActivities As List(Of Activity) = GetAppointmentItemAffectedItemsFromWorkChain(sendOptions.Activity).ToList
            If affectedActivities.Any() And Activity.Options.ShouldUpdateAppointmentItemReferences Then
                Dim appointmentItemReference As AppointmentItemReference = AppointmentItemReference.CreateNewAppointmentItemReference(m_AppointmentItem.WrappedObject)
                ' Nested If picks the first value that is not Nothing. For example, with Job
                ' Nothing and ClientWorkflow set, the client workflow is stamped; with both
                ' Nothing, PersonWorkflow is used. Client and Person are chosen the same way.
                appointmentItemReference.UpdateStampedDetails(If(sendOptions.Job, If(sendOptions.ClientWorkflow, sendOptions.PersonWorkflow)), If(sendOptions.Client, sendOptions.Person), sendOptions.Activity)
                affectedActivities.ForEach(Sub(bspa) bspa.LinkedAppointmentItemReference = appointmentItemReference)

                Using connection As SqlConnection = OnSiteBusinessEntityBase.Connectivity.GetSqlConnection
                    connection.Open()
                    Using currentTransaction As SqlTransaction = connection.BeginTransaction
                        ' The reference is saved before the activities that point at it. If any
                        ' save throws, Commit is skipped and disposing the uncommitted transaction
                        ' rolls everything back.
                        appointmentItemReference.SaveEntity(connection, currentTransaction)
                        affectedActivities.ForEach(Sub(bspa) bspa.SaveLinkedAppointmentItem(connection, currentTransaction))
                        currentTransaction.Commit()
                    End Using
                End Using

            End If
        End Sub

        Public Overrides Function GetEntryID() As String
            Return m_AppointmentItem.WrappedObject.EntryID
        End Function

        Public Overrides Function GetNewTableGenerator(Of TObject)() As EmailTableBuilder(Of TObject)
            Return New RtfTableBuilder(Of TObject)
        End Function

        Public Overrides Function GetRecipients() As Outlook.Recipients
            Return m_AppointmentItem.WrappedObject.Recipients
        End Function

        ''' <summary>
        ''' With an activity present, turns the appointment into an all-day event covering the
        ''' activity's preferred days. For example, a start on day 3 and a completion on day 5 give
        ''' Start at day 3 00:00 and End at day 6 00:00, because an all-day End is the exclusive
        ''' following midnight.
        ''' </summary>
        Protected Overrides Sub FinalizeDocument_Internal(options As OutlookDocumentTemplateGenerationOptions)
            MyBase.FinalizeDocument_Internal(options)

            If options.Activity IsNot Nothing Then
                Dim bspa As Activity = options.Activity
                m_AppointmentItem.WrappedObject.AllDayEvent = True
                m_AppointmentItem.WrappedObject.Start = bspa.PreferredStartDate.Date
                ' Takes the later of the two dates, so a completion date before the start
                ' collapses the event to the start day alone.
                Dim endDay As Date = If(bspa.PreferredStartDate > bspa.PreferredCompletionDate, bspa.PreferredStartDate, bspa.PreferredCompletionDate)
                m_AppointmentItem.WrappedObject.End = endDay.Date.AddDays(1)
            End If

            ' For work-release correspondence that has a job, the job's single-line address
            ' becomes the appointment's location.
            If TypeOf options Is WorkReleaseCorrespondenceOptions And options.Job IsNot Nothing Then
                m_AppointmentItem.WrappedObject.Location = options.Job.SingleLineAddress
            End If

        End Sub

        Public Overrides Sub Send()
            Using wrappedApp = Wrap(m_AppointmentItem.WrappedObject.Application)
                Using wrappedAccount = Wrap(GetDefaultAccount(wrappedApp.WrappedObject))
                    m_AppointmentItem.WrappedObject.SendUsingAccount = wrappedAccount.WrappedObject
                End Using
            End Using
            m_AppointmentItem.WrappedObject.Send()
        End Sub

        Public Overrides Sub Display(shouldOpenAsModal As Boolean)
            m_AppointmentItem.WrappedObject.Display(shouldOpenAsModal)
        End Sub

        Public Overrides Function GetInspector() As Outlook.Inspector
            Return m_AppointmentItem.WrappedObject.GetInspector
        End Function

        Public Overrides Function GetSendFolderItems(ByVal application As Outlook.Application) As Outlook.Items
            Using wrappedAccount = Wrap(GetDefaultAccount(application))
                Using wrappedStore = Wrap(wrappedAccount.WrappedObject.DeliveryStore)
                    Using wrappedFolder = Wrap(wrappedStore.WrappedObject.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderSentMail))
                        Return wrappedFolder.WrappedObject.Items
                    End Using
                End Using
            End Using
        End Function

        Public Overrides Sub SaveAs(documentPath As String, Optional type As Outlook.OlSaveAsType? = Nothing)
            If type.HasValue Then
                m_AppointmentItem.WrappedObject.SaveAs(documentPath, type.Value)
            Else
                m_AppointmentItem.WrappedObject.SaveAs(documentPath)
            End If
        End Sub

        Protected Overrides Function GetAttachmentsCollection() As Outlook.Attachments
            Return m_AppointmentItem.WrappedObject.Attachments
        End Function

        Protected Overrides Sub FreeUnmanagedResources()
            MyBase.FreeUnmanagedResources()

            m_AppointmentItem.Dispose()
            m_AppointmentItem = Nothing
        End Sub

        Protected Overrides Sub DeleteOutlookItem()
            m_AppointmentItem.WrappedObject.Close(Outlook.OlInspectorClose.olDiscard)
            m_AppointmentItem.WrappedObject.Delete()
        End Sub

        ''' <summary>
        ''' Walks forward along the work chain. An activity that is Nothing, started or complete
        ''' ends the walk with nothing added. Otherwise the activity is included, and its next
        ''' activity is visited only if it propagates its booked start date. For A→B→C where A and B
        ''' propagate and C has started, the result is A and B. Union keeps each activity once.
        ''' </summary>
        Private Function GetAppointmentItemAffectedItemsFromWorkChain(ByVal activity As Activity) As IEnumerable(Of Activity)

            'sanity check:
            If activity Is Nothing OrElse (activity.HasStarted Or activity.IsComplete) Then Return Enumerable.Empty(Of Activity)()

            Return {activity}.Union(If(activity.ShouldWorkChainPropagateBookedStartDate, GetAppointmentItemAffectedItemsFromWorkChain(activity.WorkChainNextActivity), Enumerable.Empty(Of Activity)()))

        End Function

        Protected Overrides Sub SendUsingAccount(account As Outlook.Account)
            m_AppointmentItem.WrappedObject.SendUsingAccount = account
        End Sub

    End Class

    ''' <summary>
    ''' Hook for item-specific setup, run by FinalizeDocument before placeholders are replaced. Of
    ''' the classes here, only the appointment helper overrides it.
    ''' </summary>
    Protected Overridable Sub FinalizeDocument_Internal(ByVal options As OutlookDocumentTemplateGenerationOptions)

    End Sub
    ''' <summary>
    ''' Reads the body once, applies each registered pair in the order it was added, and writes the
    ''' body back once. String.Replace is ordinal and replaces every occurrence. Pairs run in
    ''' sequence, so a later placeholder can match text inserted by an earlier replacement. An empty
    ''' placeholder makes Replace throw, and so does a Nothing body once any pair is registered.
    ''' </summary>
    Public Sub FinalizeDocument(ByVal options As OutlookDocumentTemplateGenerationOptions)

        ' Runs first, so item-specific setup happens before the text is rewritten.
        FinalizeDocument_Internal(options)

        Dim itemText = SpecialFormattingText
        For Each itemNameValuePair In m_SpecialItemFormats
            itemText = itemText.Replace(itemNameValuePair.Item1, itemNameValuePair.Item2)
        Next
        SpecialFormattingText = itemText

    End Sub

    ''' <summary>
    ''' Returns the Cancel value the handlers left. With no handlers it stays False and the send
    ''' goes ahead.
    ''' </summary>
    Protected Overridable Function OnOutlookDocumentSend() As Boolean
        Dim args As New CancelEventArgs()
        RaiseEvent OutlookDocumentSend(Me, args)
        Return args.Cancel
    End Function

    ''' <summary>
    ''' Allows children implementation the ability to respond to property changes in the document.
    ''' </summary>
    ''' <remarks>To make sure this feature works ensure that your descendent properly implements the propertychanged event.</remarks>
    Protected Overridable Sub OnOutlookDocumentPropertyChanged(ByVal propertyName As String)
        RaiseEvent OutlookDocumentPropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Returns early when there are no subscribers, so cancel keeps the value Outlook passed in.
    ''' Otherwise handlers start from that value, and their final Cancel is written back through the
    ''' ByRef parameter.
    ''' </summary>
    Protected Overridable Sub OnOutlookDocumentSaved(ByRef cancel As Boolean)
        If OutlookDocumentBeforeWriteEvent Is Nothing Then
            Return
        End If
        Dim args As New CancelEventArgs(cancel)
        RaiseEvent OutlookDocumentBeforeWrite(Me, args)
        cancel = args.Cancel
    End Sub

    ''' <summary>
    ''' Pairs take effect only when FinalizeDocument runs. A pair added after that call does nothing
    ''' until FinalizeDocument is called again.
    ''' </summary>
    Public Sub AddSpecialItemFormat(ByVal placeholderText As String, ByVal replacementText As String)
        m_SpecialItemFormats.Add(New Tuple(Of String, String)(placeholderText, replacementText))
    End Sub

    ''' <summary>
    ''' Called by the owner after a send. The base does nothing, appointments record references and
    ''' meetings forward the call to their appointment.
    ''' </summary>
    Public Overridable Sub FinalizeItemSentEvent(ByVal sendOptions As OutlookDocumentTemplateGenerationOptions)

    End Sub

    ''' <summary>
    ''' Wraps the default account and hands it to the subclass's SendUsingAccount. The wrapper is
    ''' disposed once the property has been set.
    ''' </summary>
    Public Sub SetSendAccountToDefault(ByVal application As Outlook.Application)
        Using wrappedSendAccount = Wrap(GetDefaultAccount(application))
            SendUsingAccount(wrappedSendAccount.WrappedObject)
        End Using
    End Sub

    Private Sub ItemChangedHandler(ByVal itemChanged As String)
        OnOutlookDocumentPropertyChanged(itemChanged)
    End Sub

    ''' <summary>
    ''' Outlook's cancel flag is passed on ByRef, so the handlers' decision reaches the Write event.
    ''' </summary>
    Private Sub WriteEventHandler(ByRef cancel As Boolean)
        OnOutlookDocumentSaved(cancel)
    End Sub

    ''' <summary>
    ''' Overwrites cancel with the handlers' result. The value Outlook passed in is not shown to the
    ''' handlers.
    ''' </summary>
    Private Sub SendEventHandler(ByRef cancel As Boolean)
        cancel = OnOutlookDocumentSend()
    End Sub

    ''' <summary>
    ''' An object that does not implement ItemEvents_Event is accepted without error and simply gets
    ''' no event forwarding.
    ''' </summary>
    Private Sub LinkOutlookDocumentEvents(ByVal linkingObject As Object)
        Dim document = TryCast(linkingObject, Outlook.ItemEvents_Event)
        If document IsNot Nothing Then
            m_EventObject = document
            LinkOutlookDocumentEvents_Internal(document)
        End If
    End Sub

    ''' <summary>
    ''' The item's Send, Write and PropertyChange events reach the handlers above until
    ''' UnlinkOutlookDocumentEvents.
    ''' </summary>
    Private Sub LinkOutlookDocumentEvents_Internal(ByVal document As Outlook.ItemEvents_Event)
        AddHandler document.Send, AddressOf SendEventHandler
        AddHandler document.Write, AddressOf WriteEventHandler
        AddHandler document.PropertyChange, AddressOf ItemChangedHandler
    End Sub

    ''' <summary>
    ''' Must receive the same object the handlers were added to, which is why m_EventObject is kept.
    ''' </summary>
    Private Sub UnlinkOutlookDocumentEvents(ByVal document As Outlook.ItemEvents_Event)
        RemoveHandler document.Send, AddressOf SendEventHandler
        RemoveHandler document.Write, AddressOf WriteEventHandler
        RemoveHandler document.PropertyChange, AddressOf ItemChangedHandler
    End Sub

#Region "IDisposable Support"

    Private disposedValue As Boolean ' To detect redundant calls

    ''' <summary>
    ''' Only the first call does any work. When disposing, it unhooks the events and calls
    ''' OnDisposed; it then deletes the item if requested and frees the wrappers. Deletion must come
    ''' before FreeUnmanagedResources, because the subclasses' DeleteOutlookItem uses the item
    ''' wrapper that FreeUnmanagedResources disposes and sets to Nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                If m_EventObject IsNot Nothing Then
                    UnlinkOutlookDocumentEvents(m_EventObject)
                End If

                OnDisposed()
                m_EventObject = Nothing
            End If

            If DeleteOutlookItemOnDispose Then
                DeleteOutlookItem()
            End If

            FreeUnmanagedResources()
        End If
        disposedValue = True
    End Sub

    ''' <summary>
    ''' Hook called once during explicit disposal, after the events are unhooked. None of the
    ''' classes here override it.
    ''' </summary>
    Protected Overridable Sub OnDisposed()

    End Sub

    ''' <summary>
    ''' Each subclass calls this first and then releases its own item wrapper.
    ''' </summary>
    Protected Overridable Sub FreeUnmanagedResources()
        If m_Attachments IsNot Nothing Then
            m_Attachments.Dispose()
            m_Attachments = Nothing
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
