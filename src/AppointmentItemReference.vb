' Keeps a locally stored copy of an Outlook calendar appointment: its UTC start and end, subject,
' location, all-day flag, recipients with their responses, and details stamped from a job, contact
' or activity. UpdateFromAssociatedAppointmentItem copies data in from Outlook, and the create,
' bulk update and start-time methods all go through it. GetLinkedAppointmentItem finds the Outlook
' item again, first by a stamped user property and then by subject. The load and save builders
' persist the fields. Recipients are late-loaded, saved after the parent and deleted before it.
' The booked status is worked out from the recipients once they are loaded, and otherwise comes
' from the stored column.
Imports System.ComponentModel
Imports System.Reflection

Imports FenvoRix.Foundation
Imports FenvoRix.Foundation.ComWrapper

Imports Microsoft.Office.Interop


''' <summary>
''' AppointmentItemReference acts as a means of effectively locally storing the most important information relating to an AppointmentItem.
''' Using this information only, we can re-direct users without needing to reference the AppointmentItem in Outlook. This saves limited
''' Citrix resources, particularly needed if a Job is closed.
''' </summary>
<CLSCompliant(False)>
Public Class AppointmentItemReference
    Inherits OnSiteBusinessEntityBaseWithSavePattern
    Implements OfflineSyncLog.IOfflineSynchronisable

    ''' <summary>
    ''' The Shared descriptors below are passed to OnPropertyChanged and to the load and save
    ''' builders. The string setters also read MaxLength from them. No code in this class assigns
    ''' them; the shared constructor hands its own method to DefineColumnProperties.
    ''' </summary>
    Public Shared ReadOnly AppointmentItemReferenceIDDescriptor As BusinessEntityPropertyDescriptor

    ''' <summary>
    ''' Stays Nothing until PrimaryKey is first read. From then on the value is fixed for this
    ''' instance.
    ''' </summary>
    Private m_AppointmentItemReferenceID As Guid?

    ''' <summary>
    ''' Wraps PrimaryKey in a one-element Guid key. On a new entity, calling this makes PrimaryKey
    ''' generate and keep its Guid.
    ''' </summary>
    Protected Overrides Function GetNewDataKey() As DataKey
        Dim dataKey As New DataKey(Of Guid)
        dataKey.Element1 = dataKey.GetNewElement(Of Guid)(AppointmentItemReferenceIDDescriptor, PrimaryKey)
        Return dataKey
    End Function

    ''' <summary>
    ''' Gets the unique database generated primary key
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
    Public ReadOnly Property PrimaryKey As Guid Implements IPrimaryKey(Of Guid).PrimaryKey
        Get
            ' On first read, a loaded entity takes the Guid from its data key and a new one gets
            ' Guid.NewGuid. Later reads return the same value, so the key is the same for both
            ' saving and joining.
            If m_AppointmentItemReferenceID Is Nothing Then
                m_AppointmentItemReferenceID = If(Me.IsDataKeyInitialised, Me.GetDataKey(Of Guid).Element1.Value, Guid.NewGuid)
            End If
            Return m_AppointmentItemReferenceID.Value
        End Get
    End Property

    Public Shared ReadOnly ContractNumberDescriptor As BusinessEntityPropertyDescriptor
    Private m_ContractNumber As String

    ''' <summary>
    ''' (Optional) Represents the unique contract number with which the subject Workflow is uniquely known
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, IsNullable:=True, MaxLength:=50)>
    Public Property ContractNumber As String
        Get
            Return m_ContractNumber
        End Get
        Set(value As String)
            ' Nothing and "" are left as they are. Other values are trimmed and passed through
            ' LeftWithElispis with MaxLength 50. For example, "  AB12  " is stored as "AB12", and
            ' "   " trims to "" rather than Nothing.
            If Not String.IsNullOrEmpty(value) Then
                value = value.Trim.LeftWithElispis(ContractNumberDescriptor.MaxLength)
            End If
            ' String.Equals is ordinal and case-sensitive, and it treats Nothing and "" as
            ' different. So changing "ab" to "AB", or Nothing to "", raises a change, while
            ' setting the same value again does not.
            If Not String.Equals(value, m_ContractNumber) Then
                m_ContractNumber = value
                OnPropertyChanged(ContractNumberDescriptor)
            End If
        End Set
    End Property

    Public Shared ReadOnly EntityNameDescriptor As BusinessEntityPropertyDescriptor
    Private m_EntityName As String

    ''' <summary>
    ''' Identifies the entity name of the relevant Workflow, either the related Client ID or associated Contact
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, IsNullable:=True, MaxLength:=250)>
    Public Property EntityName As String
        Get
            Return m_EntityName
        End Get
        Set(value As String)
            ' Uses the same normalising and change test as ContractNumber, with MaxLength 250.
            If Not String.IsNullOrEmpty(value) Then
                value = value.Trim.LeftWithElispis(EntityNameDescriptor.MaxLength)
            End If
            If Not String.Equals(value, m_EntityName) Then
                m_EntityName = value
                OnPropertyChanged(EntityNameDescriptor)
            End If
        End Set
    End Property

    Public Shared ReadOnly SiteAddressDescriptor As BusinessEntityPropertyDescriptor
    Private m_SiteAddress As String

    ''' <summary>
    ''' (Optional) Represents the single line site address of the subject Workflow
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, IsNullable:=True, MaxLength:=500)>
    Public Property SiteAddress As String
        Get
            Return m_SiteAddress
        End Get
        Set(value As String)
            ' Uses the same normalising as ContractNumber, with MaxLength 500.
            If Not String.IsNullOrEmpty(value) Then
                value = value.Trim.LeftWithElispis(SiteAddressDescriptor.MaxLength)
            End If
            If Not String.Equals(value, m_SiteAddress) Then
                m_SiteAddress = value
                OnPropertyChanged(SiteAddressDescriptor)
            End If
        End Set
    End Property

    Public Shared ReadOnly ActivityDescriptionDescriptor As BusinessEntityPropertyDescriptor
    Private m_ActivityDescription As String

    ''' <summary>
    ''' (Optional) Represents the description of the subject Activity
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, IsNullable:=True, MaxLength:=500)>
    Public Property ActivityDescription As String
        Get
            Return m_ActivityDescription
        End Get
        Set(value As String)
            ' Uses the same normalising as ContractNumber, with MaxLength 500.
            If Not String.IsNullOrEmpty(value) Then
                value = value.Trim.LeftWithElispis(ActivityDescriptionDescriptor.MaxLength)
            End If
            If Not String.Equals(value, m_ActivityDescription) Then
                m_ActivityDescription = value
                OnPropertyChanged(ActivityDescriptionDescriptor)
            End If
        End Set
    End Property

    Public Shared ReadOnly ActivitySequenceDescriptor As BusinessEntityPropertyDescriptor
    Private m_ActivitySequence As Integer

    ''' <summary>
    ''' Represents the sequence of the subject Activity
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.Int, IsNullable:=True)>
    Public Property ActivitySequence As Integer
        Get
            Return m_ActivitySequence
        End Get
        Set(value As Integer)
            ' Object.Equals compares the boxed Integers by value, so a notification is raised only
            ' when the number really changes.
            If Not Object.Equals(value, m_ActivitySequence) Then
                m_ActivitySequence = value
                OnPropertyChanged(ActivitySequenceDescriptor)
            End If
        End Set
    End Property

    Public Shared ReadOnly GlobalAppointmentIDDescriptor As BusinessEntityPropertyDescriptor
    Private m_GlobalAppointmentID As String

    ''' <summary>
    ''' Represents the associated user properties global product ID for the associated Outlook AppointmentItem
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.VarChar, MaxLength:=500)>
    Public Property GlobalAppointmentID As String
        Get
            Return m_GlobalAppointmentID
        End Get
        Set(value As String)
            ' Unlike the other strings, this value is stored as given, with no trimming or length
            ' cut. CreateNewAppointmentItemReference and the loader write the field directly and
            ' skip this setter.
            If Not String.Equals(value, m_GlobalAppointmentID) Then
                m_GlobalAppointmentID = value
                OnPropertyChanged(GlobalAppointmentIDDescriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' This is the name of the user property that TryAssignIdentifier stamps on Outlook items.
    ''' GetLinkedAppointmentItem filters on it first.
    ''' </summary>
    Public Const GLOBAL_USER_APPOINTMENT_USER_PROPERTY_NAME As String = "OscGlobalAppointmentID"

    Public Shared ReadOnly AppointmentItemReferenceRecipientsDescriptor As BusinessEntityPropertyDescriptor
    ''' <summary>
    ''' This field stays Nothing until late-loaded. Several methods test it directly, so that they
    ''' don't start a database load just to check it.
    ''' </summary>
    Private m_AppointmentItemReferenceRecipients As AppointmentItemReferenceRecipientCollection

    ''' <summary>
    ''' Represents the recipients of the related Appointment Item
    ''' </summary>
    <BusinessEntityPropertyDescriptor>
    Public ReadOnly Property AppointmentItemReferenceRecipients As BusinessEntityCollection(Of AppointmentItemReferenceRecipient)
        Get
            ' Reading this property can open a database connection, because it makes sure the
            ' recipients are loaded first.
            EnsureAppointmentItemReferenceRecipientsAreLateLoaded()
            Return m_AppointmentItemReferenceRecipients
        End Get
    End Property

    Public Shared ReadOnly StartDateUtcDescriptor As BusinessEntityPropertyDescriptor
    Private m_StartDateUTC As Date

    ''' <summary>
    ''' Represents the Start Date of the relevant Appoinment Item, in UTC
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.DateTime, EditableOffline:=True)>
    Public Property StartDateUtc As Date
        Get
            Return m_StartDateUTC
        End Get
        Set(value As Date)
            ' Date.Equals compares ticks only and ignores Kind. A Local and a Utc value with the
            ' same clock reading count as equal.
            If Not Date.Equals(value, m_StartDateUTC) Then
                m_StartDateUTC = value
                OnPropertyChanged(StartDateUtcDescriptor)
            End If
        End Set
    End Property

    Public Shared ReadOnly EndDateUtcDescriptor As BusinessEntityPropertyDescriptor
    Private m_EndDateUtc As Date

    ''' <summary>
    ''' Represents the End Date of the relevant Appoinment Item
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.DateTime, EditableOffline:=True)>
    Public Property EndDateUtc As Date
        Get
            Return m_EndDateUtc
        End Get
        Set(value As Date)
            If Not Date.Equals(value, m_EndDateUtc) Then
                m_EndDateUtc = value
                OnPropertyChanged(EndDateUtcDescriptor)
            End If
        End Set
    End Property

    Public Shared ReadOnly SubjectDescriptor As BusinessEntityPropertyDescriptor
    Private m_Subject As String

    ''' <summary>
    ''' Represents the title of the meeting
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=500, EditableOffline:=True, IsNullable:=True)>
    Public Property Subject As String
        Get
            Return m_Subject
        End Get
        Set(value As String)
            ' Trimmed and cut to MaxLength 500 in the same way as ContractNumber.
            ' GetLinkedAppointmentItem later searches Outlook with this stored value, so a cut
            ' subject will not match there.
            If Not String.IsNullOrEmpty(value) Then
                value = value.Trim
                value = value.LeftWithElispis(SubjectDescriptor.MaxLength)
            End If
            If Not String.Equals(value, m_Subject) Then
                m_Subject = value
                OnPropertyChanged(SubjectDescriptor)
            End If
        End Set
    End Property

    Public Shared ReadOnly AllDayDescriptor As BusinessEntityPropertyDescriptor
    Private m_AllDay As Boolean

    ''' <summary>
    ''' Represents whether or not the meeting item is an all day event
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.Bit, EditableOffline:=True)>
    Public Property AllDay As Boolean
        Get
            Return m_AllDay
        End Get
        Set(value As Boolean)
            ' Notification is raised only when the flag actually flips.
            If Not Object.Equals(value, m_AllDay) Then
                m_AllDay = value
                OnPropertyChanged(AllDayDescriptor)
            End If
        End Set
    End Property

    Public Shared ReadOnly LocationDescriptor As BusinessEntityPropertyDescriptor
    Private m_Location As String

    ''' <summary>
    ''' Represents the physical location of the meeting item
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=500, IsNullable:=True, EditableOffline:=True)>
    Public Property Location As String
        Get
            Return m_Location
        End Get
        Set(value As String)
            ' Uses the same trim, 500-character cut and change test as Subject.
            If Not String.IsNullOrEmpty(value) Then
                value = value.Trim
                value = value.LeftWithElispis(LocationDescriptor.MaxLength)
            End If
            If Not String.Equals(value, m_Location) Then
                m_Location = value
                OnPropertyChanged(LocationDescriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' The value is persisted as an Int, and the members count from 0 in declared order (NotSent 0,
    ''' Pending 1, Accepted 2, Rejected 3). Reordering or inserting members would change the meaning
    ''' of stored rows.
    ''' </summary>
    Public Enum AppointmentItemBookedStatusEnum
        NotSent
        Pending
        Accepted
        Rejected
    End Enum

    Public Shared Function GetAssociatedBookedStatusColour(appointmentItemBookedStatus As AppointmentItemBookedStatusEnum) As System.Drawing.Color
        ' When the option is off, every status maps to Color.Empty, so no status colour is
        ' applied.
        If Not Activity.Options.ShouldUpdateAppointmentItemReferences Then
            Return Drawing.Color.Empty
        End If

        Select Case appointmentItemBookedStatus
            Case AppointmentItemBookedStatusEnum.Accepted
                Return Drawing.Color.Green
            Case AppointmentItemBookedStatusEnum.Pending
                Return Drawing.Color.Orange
            Case AppointmentItemBookedStatusEnum.NotSent
                Return Drawing.Color.Empty
            Case AppointmentItemBookedStatusEnum.Rejected
                Return Drawing.Color.Red
            ' Reached only by a value outside the four members, such as an integer 7 cast to the
            ' enum.
            Case Else
                Throw New NotImplementedException($"Appointment Item Booked Status value ""{appointmentItemBookedStatus.ToString}"" not implemented.")
        End Select
    End Function

    Public Shared ReadOnly AppointmentItemBookedStatusDescriptor As BusinessEntityPropertyDescriptor
    ''' <summary>
    ''' Holds the status column as it was loaded. It is read only while the recipients collection
    ''' has not been loaded.
    ''' </summary>
    Private m_CachedAppointmentItemBookedStatus As AppointmentItemBookedStatusEnum

    ''' <summary>
    ''' Represents the status of the meeting item & its recipients determining whether it has been 'Accepted' by one or more, 'Rejected' by one or more, if a response is 'Pending' or if an appointment is "Not Sent" (e.g. draft mode).
    ''' PLEASE NOTE - THIS IS A UI INTERFACE PROPERTY OF ACCESS TO RECIPIENTS
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.Int, EditableOffline:=True)>
    Public ReadOnly Property AppointmentItemBookedStatus As AppointmentItemBookedStatusEnum
        Get
            'Note: See the OSCOUTLOOK functionality between Constants.b_SETPRM_CALENDARSYNC_UPDATEAPPOINTMENTITEMREFERENCES and Constants.b_SETPRM_CALENDARSYNC_UPDATEAPPOINTMENTITEMREFERENCECOLOURS to change the background colour based on the AppointmentItemBookStatus.
            If m_AppointmentItemReferenceRecipients Is Nothing Then
                'We're just loading the AppointmentItemReference
                Return m_CachedAppointmentItemBookedStatus
            ElseIf m_AppointmentItemReferenceRecipients.Any(Function(ar) ar.ResponseStatus = Outlook.OlResponseStatus.olResponseAccepted) Then
                ' An acceptance outranks any declines. With one accepted recipient and two
                ' declined, the result is Accepted.
                Return AppointmentItemBookedStatusEnum.Accepted
            ElseIf m_AppointmentItemReferenceRecipients.Any(Function(ar) ar.ResponseStatus = Outlook.OlResponseStatus.olResponseDeclined) Then
                ' Rejected is returned only when no recipient has accepted and at least one has
                ' declined.
                Return AppointmentItemBookedStatusEnum.Rejected
            Else
                ' Also reached when the loaded collection is empty. So once recipients are loaded,
                ' the result is never NotSent; NotSent can only come from the cached column.
                Return AppointmentItemBookedStatusEnum.Pending
            End If
        End Get
    End Property

    Public Shared ReadOnly StartDateDescriptor As BusinessEntityPropertyDescriptor

    ''' <summary>
    ''' Represents a freshly converted version of the located Outlook Appointment Item's StartUtc
    ''' </summary>
    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property StartDate As Date
        Get
            ' DateTime.ToLocalTime treats Utc and Unspecified values as UTC. A StartDateUtc of
            ' 09:00 therefore reads as 10:00 on a machine at UTC+1.
            Return Me.StartDateUtc.ToLocalTime
        End Get
    End Property

    Public Shared ReadOnly EndDateDescriptor As BusinessEntityPropertyDescriptor

    ''' <summary>
    ''' Represents a freshly converted version of the located Outlook Appointment Item's EndUtc
    ''' </summary>
    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property EndDate As Date
        Get
            ' Converted the same way as StartDate, from EndDateUtc.
            Return Me.EndDateUtc.ToLocalTime
        End Get
    End Property

    Shared Sub New()
        ' The shared constructor runs once, before the class's first use, and passes its own
        ' MethodBase to DefineColumnProperties.
        OnSiteBusinessEntityBase.DefineColumnProperties(System.Reflection.MethodBase.GetCurrentMethod)
    End Sub

#Region " New Instances "

    Public Shared Function CreateNewAppointmentItemReference(appointmentItem As Outlook.AppointmentItem) As AppointmentItemReference
        Dim newAppointmentItemReference As New AppointmentItemReference
        ' The field is set directly, so no change notification is raised. It is set before the
        ' update, so the ID is in place while the rest is copied.
        newAppointmentItemReference.m_GlobalAppointmentID = appointmentItem.GlobalAppointmentID
        newAppointmentItemReference.UpdateFromAssociatedAppointmentItem(appointmentItem)
        Return newAppointmentItemReference
    End Function

#End Region

    ''' <summary>
    ''' StartDateUtc is used to bind the related Outlook AppointmentItem's StartUtc time
    ''' </summary>
    Public Function UpdateReferencedAppointmentItemStartTime(newStartTime As Date) As Boolean
        ' This call searches Outlook in full. Using the wrapper releases the found item on every
        ' return path, including the early ones.
        Using appointmentItem = GetLinkedAppointmentItem().Wrap
            If appointmentItem.WrappedObject Is Nothing Then
                Return False
            End If

            Dim newStartUtc As Date = newStartTime.ToUniversalTime
            ' For all-day events the current start is cut to midnight of its UTC date before
            ' comparing. Asking for the same start returns True without saving or sending.
            If Date.Equals(If(appointmentItem.WrappedObject.AllDayEvent, appointmentItem.WrappedObject.StartUTC.Date, appointmentItem.WrappedObject.StartUTC), newStartUtc) Then
                Return True
            End If

            ' Updates are forced to all attendees. The item is saved before it is sent, so Send
            ' carries the new time.
            appointmentItem.WrappedObject.StartUTC = newStartUtc
            appointmentItem.WrappedObject.ForceUpdateToAllAttendees = True
            appointmentItem.WrappedObject.Save()
            appointmentItem.WrappedObject.Send()
            ' Re-reads the item so this reference matches what Outlook now holds, including
            ' recipients. The method returns True both here and when nothing changed.
            UpdateFromAssociatedAppointmentItem(appointmentItem.WrappedObject)
            Return True
        End Using
    End Function

    Public Shared Function BulkUpdateAppointmentItems(appointmentItemsToUpdate As IEnumerable(Of AppointmentItemReference), outlookApplication As Outlook.Application, cancellationToken As CancellationTokenSourceProxy) As IEnumerable(Of AppointmentItemReference)
        ' If cancellation comes before any work starts, the whole input is returned as not
        ' updated.
        If cancellationToken.IsCancelled Or cancellationToken.IsDiscarded Then
            Return appointmentItemsToUpdate
        End If

        Dim failedAppointmentItemReferences As New List(Of AppointmentItemReference)
        ' The calendar Items collection is opened once and shared by every lookup. This avoids
        ' reopening Outlook for each reference, which the parameterless GetLinkedAppointmentItem
        ' would do.
        Using [nameSpace] = outlookApplication.Session.Wrap
            Using outlookFolder = [nameSpace].WrappedObject.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderCalendar).Wrap
                Using outlookItems = outlookFolder.WrappedObject.Items.Wrap
                    For Each referencedAppointmentItem In appointmentItemsToUpdate
                        ' If cancelled partway through, the loop stops. Only the failures found so
                        ' far are returned, and the references not yet reached are not included.
                        If cancellationToken.IsCancelled Or cancellationToken.IsDiscarded Then
                            Exit For
                        End If

                        Dim linkedAppointmentItem = referencedAppointmentItem.GetLinkedAppointmentItem(outlookItems.WrappedObject)
                        If linkedAppointmentItem Is Nothing Then
                            ' References whose Outlook item cannot be found are collected and
                            ' returned to the caller.
                            failedAppointmentItemReferences.Add(referencedAppointmentItem)
                            Continue For
                        End If

                        Try
                            referencedAppointmentItem.UpdateFromAssociatedAppointmentItem(linkedAppointmentItem)
                        Finally
                            ' The found item is released even when copying its details throws.
                            linkedAppointmentItem.Wrap.Dispose()
                        End Try
                    Next
                End Using
            End Using
        End Using
        Return failedAppointmentItemReferences
    End Function

    Public Sub UpdateStampedDetails(workflow As Workflow, contact As Contact, activity As Activity)
        ' Each argument may be Nothing, and only the parts that are present are applied.
        If activity IsNot Nothing Then
            Me.ActivityDescription = activity.Description
            Me.ActivitySequence = activity.Sequence
        End If

        If contact IsNot Nothing Then
            Me.EntityName = contact.DisplayName
        End If

        ' EntityName is assigned more than once, and the last assignment wins. With a Job and a
        ' contact both given, the job client's IdentifyingString replaces the contact's
        ' DisplayName. With Nothing for workflow, neither TypeOf test matches.
        If TypeOf workflow Is Job Then
            Dim currentJob = CType(workflow, Job)
            Me.ContractNumber = currentJob.ContractNo
            Me.SiteAddress = currentJob.SingleLineAddress
            Me.EntityName = currentJob.Client.IdentifyingString
        ElseIf TypeOf workflow Is ContactWorkflow Then
            Dim currentContactWorkflow = CType(workflow, ContactWorkflow)
            Me.SiteAddress = currentContactWorkflow.SingleLineAddress
            Me.EntityName = currentContactWorkflow.OwningContact.DisplayName
        End If
    End Sub

    ''' <summary>
    ''' Locates the referencing Outlook Appointment Item in the user's default Calendar using this appointment item reference's GlobalAppointmentID.
    ''' If the reference item is not found, null will be returned.
    ''' Note: Operation is an expensive call to Outlook
    ''' </summary>
    Public Function GetLinkedAppointmentItem() As Outlook.AppointmentItem
        'Get a reference to Outlook
        Using outlookApplication = MsOffice.GetOutlookApplicationInstance.Wrap
            ' Each wrapper (application, session, calendar, items) is disposed as its Using block
            ' exits.
            Using outlookNameSpace = outlookApplication.WrappedObject.Session.Wrap
                Using outlookCalendarFolder = outlookNameSpace.WrappedObject.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderCalendar).Wrap
                    Using outlookAppointmentItems = outlookCalendarFolder.WrappedObject.Items.Wrap
                        ' The returned item is not wrapped here. The caller owns it and must
                        ' release it, which both callers do through Wrap.
                        Return GetLinkedAppointmentItem(outlookAppointmentItems.WrappedObject)
                    End Using
                End Using
            End Using
        End Using
    End Function

    Public Function GetLinkedAppointmentItem(appointmentItems As Outlook.Items) As Outlook.AppointmentItem
        ' Builds a DASL @SQL filter on the stamped user property. A Nothing ID becomes "", and
        ' single quotes are doubled, so an ID containing a quote stays inside the literal.
        Dim restrictBySqlString = $"@SQL=""http://schemas.microsoft.com/mapi/string/{{00020329-0000-0000-C000-000000000046}}/{GLOBAL_USER_APPOINTMENT_USER_PROPERTY_NAME}"" = '{If(Me.GlobalAppointmentID, String.Empty).Replace("'", "''")}'"
        ' Find returns the first match. At most one item is expected to carry this reference's
        ' stamped ID.
        Dim foundAppointmentItem = CType(appointmentItems.Find(restrictBySqlString), Outlook.AppointmentItem)
        If foundAppointmentItem IsNot Nothing Then
            Return foundAppointmentItem
        End If

        ' The fallback looks for items whose subject property equals this reference's Subject,
        ' with quotes doubled. For example, the subject Site's check becomes 'Site''s check'. It
        ' finds items that were never stamped.
        Dim restrictBySubjectSqlString = $"@SQL=""http://schemas.microsoft.com/mapi/proptag/0x0037001f"" = '{If(Me.Subject Is Nothing, String.Empty, Me.Subject).Replace("'", "''")}'"
        Dim nextItem = appointmentItems.Find(restrictBySubjectSqlString)
        Do While nextItem IsNot Nothing
            Dim appointmentItem = TryCast(nextItem, Outlook.AppointmentItem)

            ' A subject match is accepted only when the item's own GlobalAppointmentID equals the
            ' stored one exactly. Same-subject items from other series are skipped.
            If appointmentItem IsNot Nothing AndAlso String.Equals(appointmentItem.GlobalAppointmentID, GlobalAppointmentID) Then
                Return appointmentItem
            End If

            ' Items that don't match are released before moving on. Without this, Outlook objects
            ' would pile up during long scans.
            ComWrapper.Wrap(nextItem).Dispose()

            nextItem = appointmentItems.FindNext
        Loop

        ' The warning is logged only after both searches fail. Callers then get Nothing.
        LogFile.EnterWarning("AppointmentItemRefernece.GetLinkedAppointmentItem", $"The Appointment Item Reference with Global Appointment ID ""{GlobalAppointmentID}"" cannot be updated.")
        Return Nothing
    End Function

    ''' <summary>
    ''' Copies the Appointment Item's details into this appointment item reference and stamps the GlobalAppointmentID.
    ''' </summary>
    ''' <param name="appointmentItem">The associated Outlook Appointment Item to copy the details from</param>
    Public Sub UpdateFromAssociatedAppointmentItem(appointmentItem As Outlook.AppointmentItem)
        'Attempt to set the GlobalAppointmentID...if necessary
        TryAssignIdentifier(appointmentItem)

        'Record the Appoinment Item values
        Me.StartDateUtc = appointmentItem.StartUTC
        ' Values are copied through the property setters, so trimming, truncation and change
        ' notifications all apply. TryAssignIdentifier runs first, so that the next lookup can use
        ' the fast stamped-ID filter.
        Me.EndDateUtc = appointmentItem.EndUTC
        Me.Subject = appointmentItem.Subject
        Me.AllDay = appointmentItem.AllDayEvent
        Me.Location = appointmentItem.Location

        Using recipients = appointmentItem.Recipients.Wrap
            ' This snapshot of the existing recipients is keyed by Email with an ordinal,
            ' case-sensitive comparer. Two addresses that differ only in letter case count as
            ' different recipients.
            Dim lookupCurrentRecipients = Me.AppointmentItemReferenceRecipients.ToLookup(Function(airr) airr.Email)
            Dim hasBeenProcessedEmail As New HashSet(Of String)
            ' Each Outlook recipient is wrapped and then disposed at the end of its pass through
            ' the loop.
            For Each recipient In recipients.WrappedObject.OfType(Of Outlook.Recipient).Select(Function(r) r.Wrap)
                Using recipient
                    'Get the most reliaable SMTP
                    Dim email As String
                    ' An Exchange user's primary SMTP address is used when there is one. Otherwise
                    ' the raw Address is used, so the same person can appear under either form.
                    Dim smtpEmailRecipient = recipient.WrappedObject.AddressEntry.GetExchangeUser
                    If smtpEmailRecipient Is Nothing Then
                        email = recipient.WrappedObject.Address
                    Else
                        Using smtpEmailRecipient.Wrap
                            email = smtpEmailRecipient.PrimarySmtpAddress
                        End Using
                    End If
                    If lookupCurrentRecipients.Contains(email) Then
                        ' Only the first stored recipient with this email is updated. Any further
                        ' stored duplicates stay as they were but are kept, because their email
                        ' counts as processed.
                        lookupCurrentRecipients(email).First.ResponseStatus = recipient.WrappedObject.MeetingResponseStatus
                    ElseIf Not hasBeenProcessedEmail.Contains(email) Then
                        'create new recipient
                        Dim newAppointmentItemReferenceRecipient = AppointmentItemReferenceRecipient.CreateAppointmentItemReferenceRecipient(Me, recipient.WrappedObject)
                        ' The HashSet check keeps an address listed twice in Outlook from creating
                        ' two rows. Adding to the collection raises a booked-status change through
                        ' OnListChanged.
                        Me.AppointmentItemReferenceRecipients.Add(newAppointmentItemReferenceRecipient)
                    End If
                    ' Every email seen, whether matched or new, is recorded here. After the loop,
                    ' stored recipients whose email never appears are removed; the list is copied
                    ' with ToList first, so removal does not disturb the enumeration.
                    hasBeenProcessedEmail.Add(email)
                End Using
            Next

            'If we find in the current recipient list, any recipients that no longer exist in the Outlook recipient list, delete them...
            Me.AppointmentItemReferenceRecipients.Where(Function(airr) Not hasBeenProcessedEmail.Contains(airr.Email)).ToList.ForEach(Sub(airr) Me.AppointmentItemReferenceRecipients.Remove(airr))
        End Using
    End Sub

    ''' <summary>
    ''' Attempts to assign the Global Appointment ID if not present.
    ''' </summary>
    <CLSCompliant(False)>
    Public Shared Sub TryAssignIdentifier(appointmentItem As Outlook.AppointmentItem)
        ' When the item has no property with this name, the wrapped value is Nothing. That case
        ' goes to the add branch.
        Using itemProperty = appointmentItem.ItemProperties(GLOBAL_USER_APPOINTMENT_USER_PROPERTY_NAME).Wrap
            If itemProperty.WrappedObject Is Nothing Then
                Using userProperties = appointmentItem.UserProperties.Wrap
                    ' The property is created as text and also added to the folder fields. The
                    ' item is saved once after the property is added, and again after its value is
                    ' set to GlobalAppointmentID.
                    Using newUserProperty = userProperties.WrappedObject.Add(GLOBAL_USER_APPOINTMENT_USER_PROPERTY_NAME, Outlook.OlUserPropertyType.olText, True).Wrap
                        appointmentItem.Save()
                        newUserProperty.WrappedObject.Value = appointmentItem.GlobalAppointmentID
                        appointmentItem.Save()
                        Return
                    End Using
                End Using
            End If

            ' The value is rewritten and the item saved only when it differs. Repeated calls on an
            ' already-stamped item cause no extra Outlook saves.
            If Not Object.Equals(itemProperty.WrappedObject.Value, appointmentItem.GlobalAppointmentID) Then
                itemProperty.WrappedObject.Value = appointmentItem.GlobalAppointmentID
                appointmentItem.Save()
            End If
        End Using
    End Sub

#Region " Base Overrides "

    Protected Overrides Sub EndSaveEntityInternal()
        MyBase.EndSaveEntityInternal()

        ' Completion is passed on to the recipients only if they were loaded, so finishing a save
        ' never starts a late load.
        If m_AppointmentItemReferenceRecipients IsNot Nothing Then m_AppointmentItemReferenceRecipients.EndSaveEntities()
    End Sub

    Protected Overrides Sub EndLoadEntityInternal()
        MyBase.EndLoadEntityInternal()

        ' Same rule for finishing a load: the recipients are told only if they exist.
        If m_AppointmentItemReferenceRecipients IsNot Nothing Then m_AppointmentItemReferenceRecipients.EndLoadEntities()
    End Sub

    Protected Overrides Sub CancelSaveEntityInternal()
        MyBase.CancelSaveEntityInternal()

        ' A cancelled save rolls back the recipients' pending deletions as well as the parent's
        ' state.
        If m_AppointmentItemReferenceRecipients IsNot Nothing Then m_AppointmentItemReferenceRecipients.CancelSaveDeletedEntities()
    End Sub

    Public Const APPOINTMENT_ITEM_REFERENCE_DATABASE_TABLE = "AppointmentItemReference"
    ''' <summary>
    ''' The same table name also serves as the offline-sync table name used by OfflineSyncLog.
    ''' </summary>
    Protected Overrides ReadOnly Property DatabaseTableName As String Implements OfflineSyncLog.IOfflineSynchronisable.OfflineSyncTableName
        Get
            Return APPOINTMENT_ITEM_REFERENCE_DATABASE_TABLE
        End Get
    End Property

#End Region

#Region " Data Lookup Helper Function "

    Public Sub EnsureAppointmentItemReferenceRecipientsAreLateLoaded(Optional sqlConn As SqlClient.SqlConnection = Nothing, Optional sqlTrans As SqlClient.SqlTransaction = Nothing)

        ' This method can run on the caller's connection and transaction, which SaveDeleted relies
        ' on. Without them, Connectivity.GetConnection supplies the connection.
        If LateLoadHelper.EnsureCollectionIsLateLoaded(Of AppointmentItemReferenceRecipient, AppointmentItemReferenceRecipientCollection, AppointmentItemReferenceRecipientCollection) _
                                                        (Me,
                                                        Function(sqlCon, sqlTran, token) AppointmentItemReferenceRecipient.LoadRecipientsByAppointmentItemReference(Me, sqlCon, sqlTran),
                                                        m_AppointmentItemReferenceRecipients,
                                                        Function() New AppointmentItemReferenceRecipientCollection(Me),
                                                        AppointmentItemReferenceRecipientsDescriptor,
                                                        Connectivity.GetConnection,
                                                        sqlConn,
                                                        sqlTrans) Then
            ' When the helper returns True, the cached column value is compared with the status
            ' worked out from the newly loaded recipients. A change is announced without the extra
            ' save-refresh pass.
            If m_CachedAppointmentItemBookedStatus <> Me.AppointmentItemBookedStatus Then OnPropertyChanged(AppointmentItemBookedStatusDescriptor, BusinessEntityBase.PropertyChangeBehaviourEnum.DoNotPerformExtraSaveRefreshPass)
        End If
    End Sub

    Public Overrides Function CanDeleteFromDatabase(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Boolean
        ' The base rules are checked first; if they refuse, the activity tables are never queried.
        If Not MyBase.CanDeleteFromDatabase(sqlConn, sqlTrans) Then Return False

        'If we have references, we don't want databind exceptions in the form.
        Dim tables = {"JobActivity", "ClientActivity", "PersonActivity"}
        For Each t In tables
            ' Deletion is refused while any JobActivity, ClientActivity or PersonActivity row
            ' still links to this PrimaryKey, completed or not.
            If OnSiteBusinessEntityBase.DoesValueOccurInTable(t, Activity.LinkedAppointmentItemReferenceDescriptor.DatabaseColumnName, PrimaryKey, sqlConn, sqlTrans, "dbo") Then Return False
        Next
        Return True
    End Function

#End Region

#Region " Data Load Builder "

    Public Shared Function GetLoadBuilder() As SqlLoadBuilderWithContext(Of AppointmentItemReference)
        Dim loadBuilder = OnSiteBusinessEntityBaseWithSavePattern.GetLoadBuilder3G(Of AppointmentItemReference)()
        loadBuilder.DatabaseTable = APPOINTMENT_ITEM_REFERENCE_DATABASE_TABLE
        ' Entities are built with New, and the key column fills Element1 of the data key.
        ' PrimaryKey later reads it from there.
        loadBuilder.GetAndSetEntityFactory(Of Guid)(Function() New AppointmentItemReference, False).AddDataKeyElement(Of Guid)(AppointmentItemReferenceIDDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element1 = valueFromDatabase)
        loadBuilder.AddColumn(Of String, AppointmentItemReference)(GlobalAppointmentIDDescriptor, Sub(oor, valueFromDatabase) oor.m_GlobalAppointmentID = valueFromDatabase)
        ' Loaded columns go straight into the fields and skip the setters. Loading therefore
        ' raises no notifications and does not truncate. The status column fills only the cache.
        loadBuilder.AddColumn(Of Integer, AppointmentItemReference)(AppointmentItemBookedStatusDescriptor, Sub(oor, valueFromDatabase) oor.m_CachedAppointmentItemBookedStatus = valueFromDatabase)
        loadBuilder.AddColumn(Of Date, AppointmentItemReference)(EndDateUtcDescriptor, Sub(oor, valueFromDatabase) oor.m_EndDateUtc = valueFromDatabase)
        loadBuilder.AddColumn(Of Date, AppointmentItemReference)(StartDateUtcDescriptor, Sub(oor, valueFromDatabase) oor.m_StartDateUTC = valueFromDatabase)
        loadBuilder.AddColumn(Of String, AppointmentItemReference)(SubjectDescriptor, Sub(oor, valueFromDatabase) oor.m_Subject = valueFromDatabase)
        loadBuilder.AddColumn(Of Boolean, AppointmentItemReference)(AllDayDescriptor, Sub(oor, valueFromDatabase) oor.m_AllDay = valueFromDatabase)
        loadBuilder.AddColumn(Of String, AppointmentItemReference)(LocationDescriptor, Sub(oor, valueFromDatabase) oor.m_Location = valueFromDatabase)
        loadBuilder.AddColumn(Of String, AppointmentItemReference)(ContractNumberDescriptor, Sub(oor, valueFromDatabase) oor.m_ContractNumber = valueFromDatabase)
        loadBuilder.AddColumn(Of String, AppointmentItemReference)(EntityNameDescriptor, Sub(oor, valueFromDatabase) oor.m_EntityName = valueFromDatabase)
        loadBuilder.AddColumn(Of String, AppointmentItemReference)(SiteAddressDescriptor, Sub(oor, valueFromDatabase) oor.m_SiteAddress = valueFromDatabase)
        loadBuilder.AddColumn(Of String, AppointmentItemReference)(ActivityDescriptionDescriptor, Sub(oor, valueFromDatabase) oor.m_ActivityDescription = valueFromDatabase)
        loadBuilder.AddColumn(Of Integer, AppointmentItemReference)(ActivitySequenceDescriptor, Sub(oor, valueFromDatabase) oor.m_ActivitySequence = valueFromDatabase)
        Return loadBuilder.GetSelf
    End Function

#End Region

#Region " Data Save Builder "

    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        Dim saveBuilder = MyBase.GetSaveBuilder
        ' PrimaryKey is read here, so a new entity gets its Guid fixed at save time if it did not
        ' have one already.
        saveBuilder.AddColumn(AppointmentItemReferenceIDDescriptor, Me.PrimaryKey).IsPrimaryKeyColumn = True
        saveBuilder.AddColumn(GlobalAppointmentIDDescriptor, GlobalAppointmentID)
        ' The property is saved, not the cache. When recipients are loaded, the stored status is
        ' the one worked out from them; otherwise the cached value is written back unchanged.
        saveBuilder.AddColumn(AppointmentItemBookedStatusDescriptor, AppointmentItemBookedStatus)
        saveBuilder.AddColumn(EndDateUtcDescriptor, m_EndDateUtc)
        saveBuilder.AddColumn(StartDateUtcDescriptor, m_StartDateUTC)
        saveBuilder.AddColumn(SubjectDescriptor, m_Subject)
        saveBuilder.AddColumn(AllDayDescriptor, m_AllDay)
        saveBuilder.AddColumn(LocationDescriptor, m_Location)
        saveBuilder.AddColumn(ContractNumberDescriptor, m_ContractNumber)
        saveBuilder.AddColumn(EntityNameDescriptor, m_EntityName)
        saveBuilder.AddColumn(SiteAddressDescriptor, m_SiteAddress)
        saveBuilder.AddColumn(ActivityDescriptionDescriptor, m_ActivityDescription)
        saveBuilder.AddColumn(ActivitySequenceDescriptor, m_ActivitySequence)

        ' Only a first insert adds a post-save step that records an Insert entry in
        ' OfflineSyncLog, in the same connection and transaction.
        If Me.PersistenceState = IPersistenceState.PersistenceStateEnum.New Then
            saveBuilder.AddPostSaveFunction(Function(sqlConn, sqlTran) OfflineSyncLog.Insert(Me, OfflineSyncLog.ActionEnum.Insert, sqlConn, sqlTran))
        End If

        Return saveBuilder.GetSelf
    End Function

#End Region

#Region " Data Load Helper Functions "

    ''' <summary>
    ''' Loads a single appointment item by its identifying GlobalAppointmentID
    ''' </summary>
    ''' <param name="globalAppointmentID">The Global Appointment Item ID to reference</param>
    ''' <param name="sqlConn">Dependent database connection from the parent Load Operation</param>
    ''' <param name="sqlTrans">Dependent database transaction from the parent Load Operation</param>
    ''' <returns>Either the referenced AppointmentItem or Nothing if one doesn't exist</returns>
    Public Shared Function LoadAppointmentItemByGlobalID(globalAppointmentID As String, sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As AppointmentItemReference
        Dim loadBuilder = AppointmentItemReference.GetLoadBuilder
        loadBuilder.WhereBuilder.Where(GlobalAppointmentIDDescriptor, Op.Equals, globalAppointmentID)
        ' SingleOrDefault returns Nothing when there is no row and throws if several rows share
        ' the ID.
        Return loadBuilder.Load(sqlConn, sqlTrans).SingleOrDefault
    End Function


    ''' <summary>
    ''' Loads a single appointment item by its primary key
    ''' </summary>
    ''' <param name="referenceID">PrimaryKey to the reference object.</param>
    ''' <param name="sqlConn">Dependent database connection from the parent Load Operation</param>
    ''' <param name="sqlTrans">Dependent database transaction from the parent Load Operation</param>
    ''' <returns>Either the referenced AppointmentItem or Nothing if one doesn't exist</returns>
    Public Shared Function LoadAppointmentItemByID(referenceID As Guid, sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As AppointmentItemReference
        Dim loadBuilder = AppointmentItemReference.GetLoadBuilder
        loadBuilder.WhereBuilder.Where(AppointmentItemReferenceIDDescriptor, Op.Equals, referenceID)
        ' Matches on the primary key, so at most one row can come back.
        Return loadBuilder.Load(sqlConn, sqlTrans).SingleOrDefault
    End Function

    Public Shared Function LoadActiveAppointmentItems(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As IEnumerable(Of AppointmentItemReference)
        Dim multiTablesQuery As New List(Of Tuple(Of String, String))
        ' Active links are gathered from the same three activity tables that CanDeleteFromDatabase
        ' checks.
        Dim tables = {"JobActivity", "ClientActivity", "PersonActivity"}
        For Each table In tables
            Dim sb As New Text.StringBuilder(128)
            Dim [alias] = $"cte_Active{table}MeetingItems"
            sb.Append([alias]).AppendLine(" AS ")
            sb.AppendLine("(")
            sb.AppendLine("    SELECT <LinkedAppointmentItemID>")
            sb.AppendLine("    FROM <Table>")
            ' An activity counts as active while its completion date is NULL. Rows with no linked
            ' reference are left out.
            sb.AppendLine("    WHERE <CompletionDate> IS NULL AND <LinkedAppointmentItemID> IS NOT NULL")
            sb.AppendLine(")")
            sb.Replace("<Table>", table)
            sb.Replace("<LinkedAppointmentItemID>", Activity.LinkedAppointmentItemReferenceDescriptor.DatabaseColumnName)
            sb.Replace("<CompletionDate>", Activity.CompletionDateDescriptor.DatabaseColumnName)
            ' Each entry pairs a CTE alias, such as cte_ActiveJobActivityMeetingItems, with that
            ' CTE's full text.
            multiTablesQuery.Add(New Tuple(Of String, String)([alias], sb.ToString))
            sb = Nothing
        Next
        Dim outerQuery As New Text.StringBuilder(512)
            ' The per-table CTEs are joined with commas, and a comma follows so the next CTE can
            ' be added.
            outerQuery.Append(String.Join("," & vbNewLine, multiTablesQuery.Select(Function(cte) cte.Item2))).AppendLine(",")
            outerQuery.AppendLine($"cte_NonDistinctActiveMeetingItems AS ")
            outerQuery.AppendLine("(")
            ' The link column is selected from each per-table CTE, and the three selects are
            ' combined with UNION ALL, which keeps duplicates at this stage.
            outerQuery.AppendLine(String.Join("UNION ALL" & vbNewLine, multiTablesQuery.Select(Function(cte)
                                                                                                   Dim sb As New Text.StringBuilder(128)
                                                                                                   sb.AppendLine("SELECT <LinkedAppointmentItemID>")
                                                                                                   sb.AppendLine("FROM <Table>")
                                                                                                   sb.Replace("<LinkedAppointmentItemID>", Activity.LinkedAppointmentItemReferenceDescriptor.DatabaseColumnName)
                                                                                                   sb.Replace("<Table>", cte.Item1)
                                                                                                   Return sb.ToString
                                                                                               End Function)))
            outerQuery.AppendLine("),")
            outerQuery.AppendLine("cte_DistinctActiveMeetingItems AS ")
            outerQuery.AppendLine("(")
            ' DISTINCT collapses a reference linked from several open activities. Without it, the
            ' inner join would return that reference once per activity.
            outerQuery.AppendLine("    SELECT DISTINCT <LinkedAppointmentItemID>")
            outerQuery.AppendLine("    FROM cte_NonDistinctActiveMeetingItems")
            outerQuery.AppendLine(")")
            outerQuery.Replace("<LinkedAppointmentItemID>", Activity.LinkedAppointmentItemReferenceDescriptor.DatabaseColumnName)

            Dim loadBuilder = AppointmentItemReference.GetLoadBuilder
            ' The CTE text becomes the WITH part of the load query, so the aliases it defines can
            ' be used in the join.
            loadBuilder.CommonTableEntityQueryBuilder.AddQuery(outerQuery.ToString)

            Dim sb1 As New Text.StringBuilder(52)
            ' The inner join keeps only references whose primary key appears among the active
            ' links.
            sb1.Append($"INNER JOIN cte_DistinctActiveMeetingItems ca ON <Alias>.<LinkedAppointmentItem> = ca.<LinkedAppointmentItemID>")
            sb1.Replace("<Alias>", loadBuilder.DatabaseTableAlias)
            sb1.Replace("<LinkedAppointmentItem>", AppointmentItemReferenceIDDescriptor.DatabaseColumnName)
            sb1.Replace("<LinkedAppointmentItemID>", Activity.LinkedAppointmentItemReferenceDescriptor.DatabaseColumnName)
            loadBuilder.DatabaseTableJoinQuery = sb1.ToString
            Return loadBuilder.Load(sqlConn, sqlTrans)
    End Function

#End Region

#Region " Data Save Helper Functions "

    Protected Overrides Function SaveDependencies(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Dim rowsAffected = MyBase.SaveDependencies(sqlConn, sqlTrans)
        ' Recipients are saved only if they were loaded. Unloaded ones have nothing pending, and
        ' loading them just to save would cost a database read.
        If Me.m_AppointmentItemReferenceRecipients IsNot Nothing Then rowsAffected += OnSiteBusinessEntityBaseWithSavePattern.SaveEntities(Me.m_AppointmentItemReferenceRecipients, sqlConn, sqlTrans)
        Return rowsAffected
    End Function

    Protected Overrides Function SaveDeleted(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Dim rowsAffected = 0
        ' Recipients are loaded inside the delete's own transaction, so even ones never read can
        ' be removed.
        EnsureAppointmentItemReferenceRecipientsAreLateLoaded(sqlConn, sqlTrans)
        Me.AppointmentItemReferenceRecipients.RemoveAll()
        ' Recipient rows are deleted before the base class deletes this row.
        rowsAffected += OnSiteBusinessEntityBaseWithSavePattern.Save(Me.AppointmentItemReferenceRecipients, sqlConn, sqlTrans)
        rowsAffected += MyBase.SaveDeleted(sqlConn, sqlTrans)
        Return rowsAffected
    End Function

#End Region

    ''' <summary>
    ''' This collection refreshes its owner's booked status whenever its list changes.
    ''' </summary>
    Private Class AppointmentItemReferenceRecipientCollection
        Inherits BusinessEntityCollection(Of AppointmentItemReferenceRecipient)

        ''' <summary>
        ''' The weak reference means the collection does not keep its owner alive.
        ''' </summary>
        Private m_WeakJobStoppageRequestGroup As WeakReference

        Public Sub New(jobStoppageRequestGroup As AppointmentItemReference)
            m_WeakJobStoppageRequestGroup = New WeakReference(jobStoppageRequestGroup)
        End Sub

        Protected Overrides Sub OnListChanged(e As ListChangedEventArgs)
            MyBase.OnListChanged(e)
            ' Target is Nothing once the owner has been collected, and then no notification is
            ' sent.
            Dim owner = CType(m_WeakJobStoppageRequestGroup.Target, AppointmentItemReference)
            If owner IsNot Nothing Then
                owner.OnPropertyChanged(AppointmentItemReference.AppointmentItemBookedStatusDescriptor)
            End If
        End Sub
    End Class

End Class
