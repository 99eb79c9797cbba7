' Defines the message business entity: a standard note or an alert attached to a container such as
' a job, activity, person, client or service provider, together with its recipients, replies and
' document attachments. Loading first collects the matching message IDs from the container's link
' table into a filter table. The main loader and its recipient, reply and document loaders join to
' that filter and meet in a shared dictionary keyed by message ID. Saving writes the message row
' only while the message is new, then writes its documents, recipients and replies, optional
' copies into other jobs' matching activities, and finally the link row to the container.
' Permission rules, subject validation and alert recipient checks control editing, and a nested
' options class supplies subject lists and reply flags from coded domain values.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Collections.Concurrent
Imports System.Threading
Imports FenvoRix.Foundation
Imports System.Text

''' <summary>
''' Identity is a Guid that is created on demand for new messages. As a document container and an
''' email-recipient container, the message passes most questions to its parent container, and for an
''' activity it goes on to the activity's workflow.
''' </summary>
Public Class Message
    Inherits OnSiteBusinessEntityBaseWithSavePattern
    Implements OfflineSyncLog.IOfflineSynchronisable, IPrimaryKey(Of Guid), IDocumentContainer, IEmailRecipientContainer, IDocumentContainerView

#Region "Message Read Options Type"
    ''' <summary>
    ''' Every test in this class compares these values for equality. 5, 9 and 12 share bits with
    ''' other members, so a HasFlag test on this type would also match WorkReleaseSMS (5) when asked
    ''' for Standard (1).
    ''' </summary>
    Public Enum MessageTypeEnum
        Standard = 1
        ''' <summary>
        ''' Only alerts have recipients. MessageRecipients, MessageRecipientsString and the opened
        ''' and acknowledged summaries treat every other type as having no recipients or as already
        ''' done.
        ''' </summary>
        Alert = 2
        <Description("Work Release (Generated)")>
        WorkReleaseGenerated = 4
        <Description("Work Release (SMS)")>
        WorkReleaseSMS = 5
        <Description("Work Release (Emailed)")>
        WorkReleaseEmailed = 8
        <Description("Work Release (Email & SMS)")>
        WorkReleaseEmailedAndSMS = 9
        <Description("Work Release")>
        WorkRelease = 12
        <Description("Client Portal")>
        ClientPortal = 16
        Stoppage = 32
    End Enum

#End Region

#Region "Message Options Type"
    ''' <summary>
    ''' Read-only view over coded domain settings. The reply flags come from the MessageOptions
    ''' domain by code index. The subject pick lists come from the active codes of the Messages
    ''' domain, filtered by the container bitmask held in each code's Integer2 and kept in Sequence
    ''' order. Message.Options hands out one shared instance.
    ''' </summary>
    Public Class MessageOptions
        Inherits OnSiteBusinessEntityBaseOptions

        ''' <summary>
        ''' Bit values run from 1 to 256, so one code's Integer2 can name several containers at
        ''' once; 2 ^ n yields a Double in VB that is converted to the Integer enum. All has every
        ''' non-sign bit set, so a code whose Integer2 is All appears in every container's list.
        ''' </summary>
        Public Enum MessageContainerEnum
            Job = 2 ^ 0
            Activity = 2 ^ 1
            ServiceProvider = 2 ^ 2
            Person = 2 ^ 3
            PersonActivity = 2 ^ 4
            Client = 2 ^ 5
            ClientActivity = 2 ^ 6
            Contact = 2 ^ 7
            ContactActivity = 2 ^ 8
            All = Integer.MaxValue
        End Enum

        Protected Friend Sub New()
        End Sub

        ''' <summary>
        ''' Each flag reads the nullable Boolean1 of its code and gives False when that value is
        ''' unset.
        ''' </summary>
        Public ReadOnly Property ShowActivityReplies As Boolean
            Get
                Return ShowActivityRepliesCode.Boolean1.GetValueOrDefault
            End Get
        End Property

        Public ReadOnly Property ShowClientReplies As Boolean
            Get
                Return ShowClientRepliesCode.Boolean1.GetValueOrDefault
            End Get
        End Property

        Public ReadOnly Property ShowPersonReplies As Boolean
            Get
                Return ShowPersonRepliesCode.Boolean1.GetValueOrDefault
            End Get
        End Property

        Public ReadOnly Property ShowJobReplies As Boolean
            Get
                Return ShowJobRepliesCode.Boolean1.GetValueOrDefault
            End Get
        End Property

        Public ReadOnly Property BringAlertControlToFront As Boolean
            Get
                Return BringAlertControlToFrontCode.Boolean1.GetValueOrDefault
            End Get
        End Property

        ''' <summary>
        ''' Codes are fetched from the MessageOptions domain by index, and the indexes do not follow
        ''' property order: job 0, activity 1, person 3, client 4, bring-to-front 5.
        ''' </summary>
        Private ReadOnly Property ShowActivityRepliesCode As Code
            Get
                Return GetCode(DomainEnum.MessageOptions, 1)
            End Get
        End Property

        Private ReadOnly Property ShowClientRepliesCode As Code
            Get
                Return GetCode(DomainEnum.MessageOptions, 4)
            End Get
        End Property

        Private ReadOnly Property ShowPersonRepliesCode As Code
            Get
                Return GetCode(DomainEnum.MessageOptions, 3)
            End Get
        End Property

        Private ReadOnly Property ShowJobRepliesCode As Code
            Get
                Return GetCode(DomainEnum.MessageOptions, 0)
            End Get
        End Property

        Private ReadOnly Property BringAlertControlToFrontCode As Code
            Get
                Return GetCode(DomainEnum.MessageOptions, 5)
            End Get
        End Property

        ''' <summary>
        ''' Returns the Field1 text of every active Messages code in Sequence order, whatever
        ''' container flags it carries.
        ''' </summary>
        Public Function GetAllSubjects() As List(Of String)
            Return GetAllSubjectCodes.
                Select(Function(c) c.Field1).
                ToList()
        End Function

        Public Function GetJobSubjects() As List(Of String)
            Return GetSubjectCodesByContainer(MessageContainerEnum.Job).
                Select(Function(c) c.Field1).
                ToList()
        End Function

        Public Function GetActivitySubjects() As List(Of String)
            Return GetSubjectCodesByContainer(MessageContainerEnum.Activity).
                Select(Function(c) c.Field1).
                ToList()
        End Function

        Public Function GetServiceProviderSubjects() As List(Of String)
            Return GetSubjectCodesByContainer(MessageContainerEnum.ServiceProvider).
                Select(Function(c) c.Field1).
                ToList()
        End Function

        Public Function GetPersonSubjects() As List(Of String)
            Return GetSubjectCodesByContainer(MessageContainerEnum.Person).
                Select(Function(c) c.Field1).
                ToList()
        End Function

        Public Function GetClientSubjects() As List(Of String)
            Return GetSubjectCodesByContainer(MessageContainerEnum.Client).
                Select(Function(c) c.Field1).
                ToList()
        End Function

        ''' <summary>
        ''' A contact takes subjects flagged for either client or person. DistinctUnion with an
        ''' identity key keeps a code flagged for both only once, for example Integer2 = 40 (Client
        ''' 32 + Person 8). The merged list is then sorted by Sequence again, so it follows domain
        ''' order rather than list order.
        ''' </summary>
        Public Function GetContactSubjects() As List(Of String)
            Dim clientSubjectCodes = GetSubjectCodesByContainer(MessageContainerEnum.Client)
            Dim personrSubjectCodes = GetSubjectCodesByContainer(MessageContainerEnum.Person)
            Return clientSubjectCodes.
                    DistinctUnion(personrSubjectCodes, Function(c) c).
                    OrderBy(Function(c) c.Sequence).
                    Select(Function(c) c.Field1).
                    ToList()
        End Function

        ''' <summary>
        ''' Keeps codes whose Integer2 contains every bit of the requested container. Example:
        ''' Integer2 = 3 (Job 1 + Activity 2) matches Job and Activity but not Person (8).
        ''' </summary>
        Private Function GetSubjectCodesByContainer(ByVal parentContainerType As MessageContainerEnum) As IEnumerable(Of Code)
            Return GetAllSubjectCodes.
                    Where(Function(c) CType(c.Integer2, MessageContainerEnum).HasFlag(parentContainerType))
        End Function

        ''' <summary>
        ''' Single source for every subject list. The Sequence ordering applied here is what each
        ''' public list returns.
        ''' </summary>
        Private Function GetAllSubjectCodes() As IEnumerable(Of Code)
            Return GetDomain(DomainEnum.Messages).GetActiveCodes.
                    OrderBy(Function(c) c.Sequence)
        End Function
    End Class
#End Region

#Region " Declarations "

    ''' <summary>
    ''' Each property has a shared descriptor. Descriptors drive change notification and error
    ''' tracking, permission checks that compare by Name, and the column lists of the load and save
    ''' builders.
    ''' </summary>
    Public Shared ReadOnly MessageIDDescriptor As BusinessEntityPropertyDescriptor =
        New BusinessEntityPropertyDescriptor(GetType(Message), "MessageID")
    ''' <summary>
    ''' Nullable so the getter can tell an unassigned ID from a real one and create it on demand.
    ''' </summary>
    Private m_MessageID As Guid?

    Public Shared ReadOnly MessageTypeDescriptor As BusinessEntityPropertyDescriptor =
        New BusinessEntityPropertyDescriptor(GetType(Message), "MessageType")
    Private m_MessageType As MessageTypeEnum = MessageTypeEnum.Standard

    Public Shared ReadOnly ParentContainerDescriptor As BusinessEntityPropertyDescriptor =
        New BusinessEntityPropertyDescriptor(GetType(Message), "ParentContainer")
    ''' <summary>
    ''' Typed as the container interface. Its MessageReferenceTable and
    ''' MessageContainerPrimaryKeyName decide which link table loading, saving and deleting use.
    ''' </summary>
    Private m_ParentContainer As IMessageContainer

    Public Shared ReadOnly FromUserDescriptor As BusinessEntityPropertyDescriptor =
        New BusinessEntityPropertyDescriptor(GetType(Message), "FromUser")

    Public Shared ReadOnly MessageRecipientsDescriptor As BusinessEntityPropertyDescriptor =
        New BusinessEntityPropertyDescriptor(GetType(Message), "MessageRecipients")
    ''' <summary>
    ''' Created on demand through MessageRecipientsInternal and Nothing until recipients are first
    ''' touched. Saving, validation and the end and cancel hooks check for Nothing so they do not
    ''' create it needlessly.
    ''' </summary>
    Private m_MessageRecipients As BusinessEntityCollection(Of MessageRecipient)

    Public Shared ReadOnly ServiceProviderDescriptor As BusinessEntityPropertyDescriptor =
        New BusinessEntityPropertyDescriptor(GetType(Message), "ServiceProvider")

    Public Shared ReadOnly EnteredDateDescriptor As BusinessEntityPropertyDescriptor =
        New BusinessEntityPropertyDescriptor(GetType(Message), "EnteredDate")

    Public Shared ReadOnly SubjectDescriptor As BusinessEntityPropertyDescriptor =
        New BusinessEntityPropertyDescriptor(GetType(Message), "Subject")
    Private m_Subject As String

    Public Shared ReadOnly MessageTextDescriptor As BusinessEntityPropertyDescriptor =
        New BusinessEntityPropertyDescriptor(GetType(Message), "MessageText")
    Private m_MessageText As String

    Public Shared ReadOnly PersistentAlertDescriptor As BusinessEntityPropertyDescriptor =
        New BusinessEntityPropertyDescriptor(GetType(Message), "PersistentAlert")
    Private m_PersistentAlert As Boolean

    Public Shared ReadOnly NotifyEveryoneDescriptor As BusinessEntityPropertyDescriptor =
        New BusinessEntityPropertyDescriptor(GetType(Message), "NotifyEveryone")
    Private m_NotifyEveryone As Boolean

    Public Shared ReadOnly ShouldSendSMSDescriptor As BusinessEntityPropertyDescriptor =
        New BusinessEntityPropertyDescriptor(GetType(Message), "ShouldSendSMS")
    Private m_ShouldSendSMS As Boolean

    Public Shared ReadOnly SMSSentDecriptor As BusinessEntityPropertyDescriptor =
       New BusinessEntityPropertyDescriptor(GetType(Message), "SMSSent")
    Private m_SMSSent As Boolean

    ''' <summary>
    ''' Kept only in memory: Snooze sets it, and no load or save column carries it.
    ''' </summary>
    Private m_IsSnoozed As Boolean
    ''' <summary>
    ''' Cache of the current user's recipient row. It is filled when the MessageRecipients getter
    ''' adds that user, or on the first successful lookup in LoggedInRecipient.
    ''' </summary>
    Private m_LoggedInRecipient As MessageRecipient

    Public Shared ReadOnly ClientPortalFromNameDescriptor As BusinessEntityPropertyDescriptor =
        New BusinessEntityPropertyDescriptor(GetType(Message), "ClientPortalFromName")
    Private m_ClientPortalFromName As String

    Public Shared ReadOnly ClientPortalFromEmailDescriptor As BusinessEntityPropertyDescriptor =
        New BusinessEntityPropertyDescriptor(GetType(Message), "ClientPortalFromEmail")
    Private m_ClientPortalFromEmail As String

    Public Shared ReadOnly ParentMessageDescriptor As BusinessEntityPropertyDescriptor =
       New BusinessEntityPropertyDescriptor(GetType(Message), "ParentMessage")
    Private m_ParentMessage As Message

    Public Shared ReadOnly TextAndParentMessageDescriptor As BusinessEntityPropertyDescriptor =
        New BusinessEntityPropertyDescriptor(GetType(Message), "TextAndParentMessage")

    Public Shared ReadOnly RepliesDescriptor As BusinessEntityPropertyDescriptor =
        New BusinessEntityPropertyDescriptor(GetType(Message), "Replies")
    Private m_Replies As BusinessEntityCollection(Of Message)

    Public Shared ReadOnly HasRepliesDescriptor As BusinessEntityPropertyDescriptor =
        New BusinessEntityPropertyDescriptor(GetType(Message), "HasReplies")

    Public Shared ReadOnly HasAttachmentsDescriptor As BusinessEntityPropertyDescriptor =
        New BusinessEntityPropertyDescriptor(GetType(Message), "HasAttachments")
    ''' <summary>
    ''' Set while HasAttachments loads documents, so items added by that load do not raise a
    ''' HasAttachments change from inside its own getter.
    ''' </summary>
    Private m_SuppressHasAttachmentsEvent As Boolean
    ''' <summary>
    ''' Lets a list show the attachment flag without loading documents. HasAttachments uses it only
    ''' while m_Documents is still Nothing.
    ''' </summary>
    Public Property HasAttachmentsCachedValue As Boolean?

    Public Shared ReadOnly OpenedByRecipientsDescriptor As BusinessEntityPropertyDescriptor =
        New BusinessEntityPropertyDescriptor(GetType(Message), "OpenedByRecipients")
    Public Shared ReadOnly AcknowlegedByRecipientsDescriptor As BusinessEntityPropertyDescriptor =
        New BusinessEntityPropertyDescriptor(GetType(Message), "AcknowlegedByRecipients")

    Public Shared ReadOnly MessageRecipientsStringDescriptor As BusinessEntityPropertyDescriptor =
       New BusinessEntityPropertyDescriptor(GetType(Message), "MessageRecipientsString")

    ''' <summary>
    ''' Jobs whose matching activity receives a copy of this message when the new message is saved;
    ''' SaveDependencies does the copying.
    ''' </summary>
    Private m_CloneOnSaveJobs As List(Of Job)

    ''' <summary>
    ''' Plain flag with no change notification, and not among the columns GetSaveBuilder writes.
    ''' </summary>
    Private _WorkReleaseGenerated As Boolean

    ''' <summary>
    ''' IsBusinessRuleCompliant compares this method descriptor by Name to limit who may run
    ''' Acknowledge.
    ''' </summary>
    Public Shared AcknowlegeDescriptor As New BusinessEntityMethodDescriptor(NameOf(Acknowledge))
    Public Shared SnoozeDescriptor As BusinessEntityMethodDescriptor

#End Region

#Region "Constructors"
    ''' <summary>
    ''' The loaders also use this constructor. A loaded message therefore first gets the current
    ''' time and the current user, and the column values then overwrite both.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        EnteredDate = Now()
        FromUser = User.CurrentlyLoggedInUser
    End Sub

    ''' <summary>
    ''' Unlike the default constructor, this leaves FromUser unset. It stores the ID in the field
    ''' directly, so the Created-only setter does not apply.
    ''' </summary>
    Public Sub New(ByVal passedID As Guid)
        MyBase.New
        EnteredDate = Now()
        m_MessageID = passedID
    End Sub
#End Region


#Region " Business Methods "

#Region " Properties "
    ''' <summary>
    ''' Names of message properties that properties of other entities depend on.
    ''' </summary>
    Public NotInheritable Class Properties
        ''' <summary>
        ''' A message reaches its activity through ParentContainer.
        ''' </summary>
        Public Const Activity As String = NameOf(Message.ParentContainer)
    End Class

    Protected Overrides Function GetNewDataKey() As DataKey
        Dim dk As New DataKey(Of Guid)

        ' Reading MessageID here gives a new message its Guid if it has none yet.
        dk.Element1 = dk.GetNewElement(Of Guid)(MessageIDDescriptor, MessageID)

        Return dk
    End Function

    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
    Public Property MessageID As Guid
        <DebuggerStepThrough>
        Get
            ' A new message that is not loading gets a fresh Guid on first read. Any other entity
            ' without an ID throws instead of inventing one.
            If Not m_MessageID.HasValue Then
                If PersistenceState = IPersistenceState.PersistenceStateEnum.Created And Not IsLoading Then
                    m_MessageID = Guid.NewGuid
                Else
                    Throw New Exception("Cannot initialise Message.MessageID when PersistenceState <> Created or IsLoading.")
                End If
            End If
            Return m_MessageID.Value
        End Get
        Protected Set(ByVal value As Guid)
            ' Only the first assignment counts. Once an ID exists, later sets are ignored silently
            ' rather than rejected.
            If Not m_MessageID.HasValue Then
                If PersistenceState = IPersistenceState.PersistenceStateEnum.Created Then
                    OnPropertyChanging()
                    m_MessageID = value
                    OnPropertyChanged(MessageIDDescriptor)
                Else
                    Throw New InvalidOperationException("Can only set a Message's ID when the PersistanceState = Created.")
                End If
            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
    Public Property MessageType As MessageTypeEnum
        <DebuggerStepThrough>
        Get
            Return m_MessageType
        End Get
        Set(ByVal value As MessageTypeEnum)
            ' OpenedByRecipients treats every non-alert as opened, so it is raised again whenever
            ' the type changes.
            If value <> m_MessageType Then
                OnPropertyChanging()
                m_MessageType = value
                OnPropertyChanged(MessageTypeDescriptor)
                OnPropertyChanged(OpenedByRecipientsDescriptor)
            End If
        End Set
    End Property
    <BusinessEntityPropertyDescriptor>
    Public Overridable Property ParentContainer As IMessageContainer
        <DebuggerStepThrough>
        Get
            Return m_ParentContainer
        End Get
        Set(ByVal value As IMessageContainer)
            ' Compares by reference, so assigning the same container again raises no events.
            If value Is m_ParentContainer Then Exit Property
            OnPropertyChanging()
            m_ParentContainer = value
            OnPropertyChanged(ParentContainerDescriptor)
        End Set
    End Property

    ''' <summary>
    ''' Auto-property with no change notification. FromUserFullName, ParentMessageHeader and
    ''' GetSaveBuilder all read members of this user, so it must be set before they run.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="FromUserID")>
    Public Property FromUser As User

    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="UserID")>
    Public ReadOnly Property MessageRecipients As BusinessEntityCollection(Of MessageRecipient)
        Get
            ' Non-alerts get a new, empty collection on every read. Anything added to that result
            ' is discarded, and any recipients held internally stay hidden.
            If MessageType <> MessageTypeEnum.Alert Then Return New BusinessEntityCollection(Of MessageRecipient)
            ' Reading this property can add the current user as a recipient. That happens for a
            ' NotifyEveryone alert outside loading, when the user is not the controller, is not
            ' already a recipient and was not removed earlier, so a pending deletion is not added
            ' back. Save, validation, permission checks and LoggedInRecipient all go through this
            ' getter, so any of them can trigger it.
            If User.CurrentlyLoggedInUser IsNot Nothing Then
                If (Not IsLoading AndAlso NotifyEveryone AndAlso User.CurrentlyLoggedInUser IsNot User.Controller AndAlso Not MessageRecipientsInternal.Any(Function(mr) mr.Recipient Is User.CurrentlyLoggedInUser)) _
                        And Not MessageRecipientsInternal.DeletedObjects.Any(Function(mr) mr.Recipient Is User.CurrentlyLoggedInUser) Then
                    Dim mr As New MessageRecipient(User.CurrentlyLoggedInUser, Me)
                    MessageRecipientsInternal.Add(mr)
                    m_LoggedInRecipient = mr
                End If
            End If
            Return MessageRecipientsInternal
        End Get
    End Property
    Private ReadOnly Property MessageRecipientsInternal As BusinessEntityCollection(Of MessageRecipient)
        Get
            If m_MessageRecipients Is Nothing Then
                ' CompareExchange installs the new collection only if the field is still Nothing,
                ' and it returns the old value. A Nothing result means this call won, so the three
                ' handlers are attached exactly once.
                If Interlocked.CompareExchange(m_MessageRecipients, New BusinessEntityCollection(Of MessageRecipient), Nothing) Is Nothing Then
                    AddHandler m_MessageRecipients.ItemInserted, AddressOf MessageRecipients_ItemAddedOrRemoved
                    AddHandler m_MessageRecipients.ItemRemoved, AddressOf MessageRecipients_ItemAddedOrRemoved
                    AddHandler m_MessageRecipients.ListChanged, AddressOf MessageRecipients_ListChanged
                End If
            End If
            Return m_MessageRecipients
        End Get
    End Property

    ''' <summary>
    ''' Adding or removing a recipient can make an alert valid or invalid. It also changes the
    ''' recipient string and the opened and acknowledged summaries, so all three are raised.
    ''' </summary>
    Private Sub MessageRecipients_ItemAddedOrRemoved(ByVal item As MessageRecipient)
        ValidateAlertMessageProperties()
        OnPropertyChanged(MessageRecipientsStringDescriptor)
        OnPropertyChanged(AcknowlegedByRecipientsDescriptor)
        OnPropertyChanged(OpenedByRecipientsDescriptor)
    End Sub

    Private Sub MessageRecipients_ListChanged(sender As Object, e As ListChangedEventArgs)
        ' Only a change to a recipient's OpenedDate is passed on, and other recipient edits leave
        ' the opened summary alone. PropertyDescriptor can be Nothing, and AndAlso stops before
        ' Name is read in that case.
        If e.ListChangedType = ListChangedType.ItemChanged And
            e.PropertyDescriptor IsNot Nothing AndAlso
            String.Equals(e.PropertyDescriptor.Name, MessageRecipient.OpenedDateDescriptor.Name) Then
            OnPropertyChanged(OpenedByRecipientsDescriptor)
        End If
    End Sub

    ''' <summary>
    ''' Optional link. Clone copies or replaces it, and GetEmailRecipients_NonRecursive returns no
    ''' recipients of its own when it is Nothing.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="ServiceProviderID", IsNullable:=True)>
    Public Property ServiceProvider As ServiceProvider

    ''' <summary>
    ''' The service provider whose ServiceProviderMessage link row brought this message in when
    ''' messages are loaded with their service providers (read from the link table under the column
    ''' alias ParentServiceProviderID). Only set by that load; never saved.
    ''' </summary>
    Public Property ParentServiceProviderID As Guid

    ''' <summary>
    ''' Mapped to the CreatedOnUTC column through the UTC date helpers of the load and save
    ''' builders, while both constructors set it from local Now.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.DateTime, DatabaseColumnName:="CreatedOnUTC")>
    Public Property EnteredDate As Date

    <BusinessEntityPropertyDescriptor(SqlDbType.VarChar, MaxLength:=100, IsNullable:=True)>
    Public Property Subject As String
        <DebuggerStepThrough>
        Get
            Return m_Subject
        End Get
        Set(ByVal value As String)
            ' Trimming happens before the equality test, and VB string '=' treats Nothing and an
            ' empty string as equal. So setting "   " on a message that has no subject trims to an
            ' empty string and changes nothing.
            If Not String.IsNullOrEmpty(value) Then
                value = value.Trim
            End If

            If value = m_Subject Then
                Exit Property
            End If

            OnPropertyChanging()
            m_Subject = value
            ' The length check runs first, then ValidateSubjectProperty adds the required-subject
            ' rule. OnPropertyChanged comes last so listeners see any error either check set.
            ValidateStringProperty(SubjectDescriptor, m_Subject)
            ValidateSubjectProperty()
            OnPropertyChanged(SubjectDescriptor)
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=1073741823, IsNullable:=True)>
    Public Property MessageText As String
        <DebuggerStepThrough>
        Get
            Return m_MessageText
        End Get
        Set(ByVal value As String)
            ' Unlike the Subject setter, String.Equals tells Nothing from an empty string, and no
            ' trimming is done here; GetSaveBuilder trims the text at save time.
            If String.Equals(value, m_MessageText) Then Exit Property

            OnPropertyChanging()
            m_MessageText = value
            ValidateStringProperty(MessageTextDescriptor, m_MessageText)
            OnPropertyChanged(MessageTextDescriptor)
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
    Public Property PersistentAlert As Boolean
        <DebuggerStepThrough>
        Get
            Return m_PersistentAlert
        End Get
        Set(ByVal value As Boolean)
            If value <> m_PersistentAlert Then
                OnPropertyChanging()
                m_PersistentAlert = value
                OnPropertyChanged(PersistentAlertDescriptor)
            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
    Public Property NotifyEveryone As Boolean
        <DebuggerStepThrough>
        Get
            Return m_NotifyEveryone
        End Get
        Set(ByVal value As Boolean)
            If value <> m_NotifyEveryone Then
                OnPropertyChanging()
                m_NotifyEveryone = value
                ' Switching NotifyEveryone can satisfy or break the at-least-one-recipient rule,
                ' and it changes the recipient string and the opened summary, so it revalidates
                ' and raises all three.
                ValidateAlertMessageProperties()
                OnPropertyChanged(NotifyEveryoneDescriptor)
                OnPropertyChanged(MessageRecipientsStringDescriptor)
                OnPropertyChanged(OpenedByRecipientsDescriptor)
            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor>
    Public Property ShouldSendSMS As Boolean
        Get
            Return m_ShouldSendSMS
        End Get
        Set(value As Boolean)
            ' Raises PropertyChanged without OnPropertyChanging. This flag is not among the
            ' columns GetSaveBuilder writes or GetLoadBuilder reads.
            If value = m_ShouldSendSMS Then Exit Property
            m_ShouldSendSMS = value
            OnPropertyChanged(ShouldSendSMSDescriptor)
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
    Public Property SMSSent As Boolean
        Get
            Return m_SMSSent
        End Get
        Set(value As Boolean)
            ' GetSaveBuilder writes this flag and GetLoadBuilder reads it, but like ShouldSendSMS
            ' its setter skips OnPropertyChanging.
            If value = m_SMSSent Then Exit Property
            m_SMSSent = value
            OnPropertyChanged(SMSSentDecriptor)
        End Set
    End Property

    Public ReadOnly Property IsAcknowledged As Boolean
        Get
            ' Reading LoggedInRecipient can first add the current user as a recipient (see
            ' MessageRecipients). A message with no row for the user counts as not acknowledged.
            Return LoggedInRecipient IsNot Nothing AndAlso LoggedInRecipient.AcknowledgedDate <> Nothing
        End Get
    End Property

    Public ReadOnly Property IsSnoozed As Boolean
        <DebuggerStepThrough()>
        Get
            Return m_IsSnoozed
        End Get
    End Property

    Public ReadOnly Property LoggedInRecipient As MessageRecipient
        Get
            ' The row is cached once found. A Nothing result is not cached, so the lookup, and the
            ' possible automatic add in MessageRecipients, runs again on each read until a row
            ' exists.
            If m_LoggedInRecipient Is Nothing Then
                m_LoggedInRecipient = MessageRecipients.FirstOrDefault(Function(r) r.Recipient Is User.CurrentlyLoggedInUser)
            End If
            Return m_LoggedInRecipient
        End Get
    End Property

    ''' <summary>
    ''' Read-only here and filled only by the loader. MessageTextAndClientPortalAuditing prints both
    ''' portal fields above the text.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=1073741823, IsNullable:=True)>
    Public ReadOnly Property ClientPortalFromName As String
        Get
            Return m_ClientPortalFromName
        End Get
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=250, IsNullable:=True)>
    Public ReadOnly Property ClientPortalFromEmail As String
        Get
            Return m_ClientPortalFromEmail
        End Get
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="ParentMessageID", IsNullable:=True)>
    Public Property ParentMessage As Message
        Get
            Return m_ParentMessage
        End Get
        Set(value As Message)
            ' The reply loader sets this and also adds the message to the parent's Replies.
            ' Setting it here leaves the parent's Replies unchanged.
            If m_ParentMessage Is value Then Exit Property
            OnPropertyChanging()
            m_ParentMessage = value
            OnPropertyChanged(ParentMessageDescriptor)
        End Set
    End Property

    Public ReadOnly Property ParentMessageText As String
        Get
            ' Recurses up the parent chain: each parent adds its header, its own text and, through
            ' its TextAndParentMessage, its own parent. Example: for reply C to B to A, C's parent
            ' text holds B's header and text, a dashed line, then A's header and text.
            If ParentMessage IsNot Nothing Then
                Return ParentMessageHeader() & ParentMessage.TextAndParentMessage
            End If
            Return Nothing
        End Get
    End Property

    <BusinessEntityPropertyDescriptor>
    Public ReadOnly Property TextAndParentMessage As String
        Get
            Dim sb As New System.Text.StringBuilder(128)
            ' Puts the body first, followed by a blank line. When there is a parent, a dashed
            ' separator and the quoted parent block follow, and TrimEnd removes the line breaks
            ' AppendLine leaves at the end.
            sb.AppendLine(MessageTextAndClientPortalAuditing).AppendLine()
            If ParentMessage IsNot Nothing Then
                sb.AppendLine("------------------------------------" & vbCrLf & ParentMessageText)
            End If

            Return sb.ToString.TrimEnd
        End Get
    End Property

    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property Replies As BusinessEntityCollection(Of Message)
        Get
            If m_Replies Is Nothing Then
                ' Created once with the same CompareExchange pattern as MessageRecipientsInternal.
                ' Adding or removing a reply raises Replies and HasReplies.
                If Interlocked.CompareExchange(m_Replies, New BusinessEntityCollection(Of Message), Nothing) Is Nothing Then
                    AddHandler m_Replies.ItemInserted, AddressOf MessageReplies_ItemAddedOrRemoved
                    AddHandler m_Replies.ItemRemoved, AddressOf MessageReplies_ItemAddedOrRemoved
                End If
            End If
            Return m_Replies
        End Get
    End Property

    Private Sub MessageReplies_ItemAddedOrRemoved(ByVal item As Message)
        OnPropertyChanged(RepliesDescriptor)
        OnPropertyChanged(HasRepliesDescriptor)
    End Sub

    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property HasReplies As Boolean
        Get
            ' Creates the Replies collection if needed. It counts only replies held in memory,
            ' from the reply loader or added directly; WhereUsed asks the database instead.
            Return Replies.Any
        End Get
    End Property

    Public ReadOnly Property FromUserFullName As String
        Get
            ' Throws if FromUser is Nothing, for example on a message built with the ID-only
            ' constructor and never given a user.
            Return FromUser.FullName
        End Get
    End Property

    <BusinessEntityPropertyDescriptor>
    Public ReadOnly Property HasAttachments As Boolean
        Get
            ' While documents are not loaded, a supplied cached value answers without loading
            ' them. Otherwise reading Documents late-loads them.
            If m_Documents Is Nothing AndAlso HasAttachmentsCachedValue IsNot Nothing Then
                Return HasAttachmentsCachedValue.GetValueOrDefault
            End If

            Try
                ' The flag is set before the load and cleared in Finally, so an exception during
                ' the load cannot leave HasAttachments notifications switched off.
                m_SuppressHasAttachmentsEvent = True
                Dim docs = Me.Documents
                Return docs IsNot Nothing AndAlso docs.Any
            Finally
                m_SuppressHasAttachmentsEvent = False
            End Try
        End Get
    End Property

    Public ReadOnly Property MessageTypeDescription As String
        Get
            Return MessageType.GetDescriptionOrDefault()
        End Get
    End Property

    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property OpenedByRecipients As Boolean
        Get
            ' Not binds tighter than AndAlso, and AndAlso tighter than Or, so this reads: not an
            ' alert, or (not NotifyEveryone and no recipient lacks an OpenedDate). A non-alert
            ' gives True and an alert to everyone gives False. An alert to two users is True only
            ' once both have opened it, and an alert with no recipients is True.
            Return MessageType <> MessageTypeEnum.Alert Or
                    Not NotifyEveryone AndAlso
                    Not (MessageRecipients.Any(Function(mr) mr.OpenedDate = Nothing))
        End Get
    End Property

    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property AcknowlegedByRecipients As Boolean
        Get
            ' Same grouping as OpenedByRecipients, using AcknowledgedDate instead of OpenedDate.
            Return MessageType <> MessageTypeEnum.Alert Or
                Not NotifyEveryone AndAlso
                Not (MessageRecipients.Any(Function(mr) mr.AcknowledgedDate = Nothing))
        End Get
    End Property

    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property MessageRecipientsString As String
        Get
            ' A Standard message gives Nothing, an alert to everyone gives "Everyone", and an
            ' alert with no recipients gives the dashed placeholder. Otherwise the recipients'
            ' full names are joined by ToCommaSeperatedStringAscending.
            If MessageType <> MessageTypeEnum.Alert Then Return Nothing
            If NotifyEveryone Then Return "Everyone"
            If Not MessageRecipients.Any Then Return " - - - No Recipients - - - "
            Return MessageRecipients.ToCommaSeperatedStringAscending(Function(mr) mr.MessageRecipientFullName)
        End Get
    End Property

    Public ReadOnly Property CloneOnSaveJobs As List(Of Job)
        Get
            ' Only a new message can hand out this list; SaveDependencies also clones only while
            ' the message is Created.
            If PersistenceState <> IPersistenceState.PersistenceStateEnum.Created Then
                Throw New Exception(String.Format("Can only set {0} when the {1} is", "CloneOnSaveJobs", "Message") &
                    IPersistenceState.PersistenceStateEnum.Created.ToString)
            End If
            If m_CloneOnSaveJobs Is Nothing Then m_CloneOnSaveJobs = New List(Of Job)
            Return m_CloneOnSaveJobs
        End Get
    End Property

    Public Property WorkReleaseGenerated As Boolean
        Get
            Return _WorkReleaseGenerated
        End Get
        Set(value As Boolean)
            _WorkReleaseGenerated = value
        End Set
    End Property

    Public Shared Function FormatStringToMeetMessageTextForDataGrid(ByVal stringToFormat As String) As String
        ' Split with an empty separator array splits on any whitespace, and RemoveEmptyEntries
        ' drops the gaps. So "Line one\r\n\r\n  Line two" becomes "Line one Line two", and null or
        ' empty input gives an empty string.
        If String.IsNullOrEmpty(stringToFormat) Then Return String.Empty
        Dim tokenString As String() = stringToFormat.Split(New Char() {}, StringSplitOptions.RemoveEmptyEntries)

        Return String.Join(" ", tokenString)
    End Function


    Public ReadOnly Property MessageTextAndClientPortalAuditing() As String
        Get
            Dim stringBuilder As New StringBuilder()

            ' The two portal lines are added when either field has text, so one of them may print
            ' with no value after its label.
            If Not String.IsNullOrWhiteSpace(m_ClientPortalFromEmail) Or Not String.IsNullOrWhiteSpace(m_ClientPortalFromName) Then
                stringBuilder.Append("From Client Portal User: ")
                stringBuilder.AppendLine(m_ClientPortalFromName)
                stringBuilder.Append("From Client Portal Email: ")
                stringBuilder.AppendLine(m_ClientPortalFromEmail)
                stringBuilder.AppendLine()
            End If

            stringBuilder.Append(MessageText)

            Return stringBuilder.ToString
        End Get
    End Property

#Region "IDocumentContainer"

    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property Documents() As DocumentCollection_Base Implements IDocumentContainer.Documents
        Get
            ' Late-loaded on first read. The interface type exposes the DocumentCollection held in
            ' m_Documents.
            If m_Documents Is Nothing Then
                EnsureDocumentsAreLateLoaded()
            End If
            Return m_Documents
        End Get
    End Property
    Public Shared ReadOnly DocumentsDescriptor As New BusinessEntityPropertyDescriptor(GetType(Message), "Documents")
    Private m_Documents As DocumentCollection

    Public ReadOnly Property DocumentContainerDescription As String Implements IDocumentContainer.DocumentContainerDescription
        Get
            ' With a parent, this shows the subject, or the text when the subject is blank,
            ' shortened to 30 characters by LeftWithElispis. It then adds the container's short
            ' description in brackets and the entered date and time.
            If ParentContainer Is Nothing Then
                Return "Message Document " & DocumentContainerId
            Else
                Return PrimaryShortContainerID & " - [" & ParentContainer.MessageContainerShortDescription & "] - " & EnteredDate.ToShortDateString & " " & EnteredDate.ToShortTimeString
            End If
        End Get
    End Property

    Public ReadOnly Property DocumentContainerId As String Implements IDocumentContainer.DocumentContainerId
        Get
            ' Taken from the parent container's short description, so every message under one
            ' container shares this value.
            If ParentContainer Is Nothing Then
                Return String.Empty
            Else
                Return ParentContainer.MessageContainerShortDescription
            End If
        End Get
    End Property

    Private ReadOnly Property PrimaryShortContainerID As String
        Get
            Return StringExtensions.LeftWithElispis(If(String.IsNullOrWhiteSpace(Subject), MessageText, Subject), 30)
        End Get
    End Property

    Public ReadOnly Property DocumentContainerPrimaryKeyName As String Implements IDocumentContainer.DocumentContainerPrimaryKeyName
        Get
            Return MessageIDDescriptor.DatabaseColumnName
        End Get
    End Property


    Public ReadOnly Property DocumentContainerPrefix As String Implements IDocumentContainer.DocumentContainerPrefix
        Get
            Return "M"
        End Get
    End Property

    ''' <summary>
    ''' The same MessageDocument link table name is hard-coded in both Load methods, so the three
    ''' must stay in step.
    ''' </summary>
    Public ReadOnly Property DocumentReferenceTable As String Implements IDocumentContainer.DocumentReferenceTable
        Get
            Return "MessageDocument"
        End Get
    End Property

    Private Function GetParentDocumentContainer() As IDocumentContainer
        ' Documents of a message on an activity belong to the activity's workflow, not to the
        ' activity itself. Any other parent is used directly if it is a document container.
        If TypeOf ParentContainer Is Activity Then
            Return TryCast(CType(ParentContainer, Activity).Workflow, IDocumentContainer)
        End If
        Return TryCast(ParentContainer, IDocumentContainer)
    End Function


    Public Function GetDocumentDirectory() As String Implements IDocumentContainer.GetDocumentDirectory
        ' Passes the call to the parent, so a message needs a ParentContainer to have a document
        ' directory.
        Return ParentContainer.GetDocumentDirectory
    End Function

    Public Function GetSingleContainerView(ByVal sourceDocumentContainer As IDocumentContainer) As DocumentContainerView
        Return DocumentContainerViewSingle.GetSingleContainerView(sourceDocumentContainer, Me)
    End Function

    Public Function GetDocumentContainerView() As DocumentContainerView Implements IDocumentContainerView.GetDocumentContainerView
        ' The view is a node for this message with the parent's own view beneath it. That parent,
        ' or the workflow for an activity, must implement both IDocumentContainer and
        ' IDocumentContainerView.
        If GetParentDocumentContainer() Is Nothing Then Throw New NotImplementedException("Message Parent Container " & ParentContainer.GetType.Name & " does Not implement IDocumentContainer.")
        Dim parentContainerView As IDocumentContainerView = TryCast(GetParentDocumentContainer, IDocumentContainerView)
        If parentContainerView Is Nothing Then Throw New NotImplementedException("Message Parent Container " & ParentContainer.GetType.Name & " does Not implement IDocumentView.")
        Return DocumentContainerViewNodes.GetDocumentContainerNode(Me, Me, {parentContainerView.GetDocumentContainerView()})
    End Function

    Public Function IsDocumentsInstantiated() As Boolean Implements IDocumentContainer.IsDocumentsInstantiated
        Return m_Documents IsNot Nothing
    End Function


    Public Function CanToggleIsSynchronisedWithClientPortal() As Boolean Implements IDocumentContainer.CanToggleIsSynchronisedWithClientPortal
        Return False
    End Function

    Public Function GetPermissionAssister() As IDocumentContainer.DocumentPermissionAssister Implements IDocumentContainer.GetPermissionAssister
        ' Creates a fresh assister on each call, holding this message; the message's persistence
        ' state drives several of the document rules below.
        Return New MessageDocumentPermissionAssister() With {.Message = Me}
    End Function

    Public Sub EnsureDocumentsAreLateLoaded(Optional ByVal sqlConn As SqlConnection = Nothing, Optional ByVal sqlTrans As SqlTransaction = Nothing) Implements IDocumentContainer.EnsureDocumentsAreLateLoaded
        ' Passes a loader delegate, the field, a factory for an empty collection, the descriptor
        ' and the caller's connection and transaction. SaveDeleted supplies its own connection and
        ' transaction, so that load runs inside the delete's transaction.
        If LateLoadHelper.EnsureCollectionIsLateLoaded(Of Document, DocumentCollection, DocumentCollection)(Me,
                Function(sqlcon, sqltran, token) Document.Load(Me, sqlcon, sqltran, Nothing),
                m_Documents,
                Function() New DocumentCollection(Me),
                DocumentsDescriptor,
                Connectivity.GetConnection(),
                sqlConn,
                sqlTrans,
                Nothing,
                Nothing) Then
            AddHandler m_Documents.ItemInserted, AddressOf m_Documents_ItemAddedOrRemoved
            AddHandler m_Documents.ItemRemoved, AddressOf m_Documents_ItemAddedOrRemoved
        End If
    End Sub

    Private Sub m_Documents_ItemAddedOrRemoved(ByVal item As Document)
        ' Stays quiet while HasAttachments is itself loading the documents.
        If Not m_SuppressHasAttachmentsEvent Then
            OnPropertyChanged(HasAttachmentsDescriptor)
        End If
    End Sub


    ''' <summary>
    ''' Tightens document permissions for message attachments. The base assister decides first, then
    ''' these rules remap permission codes and refuse edits to historic files, versions, notes,
    ''' descriptions and names.
    ''' </summary>
    Private Class MessageDocumentPermissionAssister
        Inherits IDocumentContainer.DocumentPermissionAssister


        Public Property Message As Message

        Public Overrides Function GetPermissionCode(ByVal permissionAssister As PermissionAssister) As PermissionCodeEnum?
            Dim permCode = MyBase.GetPermissionCode(permissionAssister)
            If permCode IsNot Nothing Then Return permCode
            ' Viewing a document's name needs the EmailJobDocuments permission. Maintenance of the
            ' offline flag or the document type maps to its own code, and everything else falls
            ' through to Nothing.
            If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Inquiry) AndAlso permissionAssister.Name = s_DocumentName Then Return PermissionCodeEnum.EmailJobDocuments
            If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Maintenance) Then
                If permissionAssister.Name = Document.AvailableOfflineDescriptor.Name Then Return PermissionCodeEnum.DocumentAvailableOfflineMaintenance
                If permissionAssister.Name = Document.DocumentTypeDescriptor.Name Then Return PermissionCodeEnum.DocumentTypeMaintenance
            End If
            Return Nothing
        End Function

        Public Overrides Function IsBusinessRuleCompliant(ByVal permissionAssister As PermissionAssister) As Boolean
            If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then Return False
            ' For a saved message, an execution request is decided here. Only generating from a
            ' template is refused, and every other action is allowed without reaching the checks
            ' below.
            If Message.PersistenceState <> IPersistenceState.PersistenceStateEnum.Created AndAlso permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Execution) Then
                Select Case permissionAssister.Name
                    Case s_DocumentTemplate_GenerateDocumentDescriptor.Name
                        Return False
                    Case Else
                        Return True
                End Select
            End If
            ' Historic file names are always hidden. Document names are hidden once the message is
            ' saved but visible while it is new.
            If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Inquiry) Then
                Select Case permissionAssister.Name
                    Case s_DocumentHistoricFileName
                        Return False
                    Case s_DocumentName
                        If Message.PersistenceState <> IPersistenceState.PersistenceStateEnum.Created Then Return False
                End Select
            End If

            If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Deletion) AndAlso permissionAssister.Name = s_DocumentHistoricFileName Then
                Return False
            End If

            ' Version, note and description are never editable on message documents. Together with
            ' the deletion rules, a document's name and historic file name cannot be deleted.
            If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Maintenance) Then
                Select Case permissionAssister.Name
                    Case DocumentHistoricFile.VersionDescriptor.Name
                        Return False
                    Case DocumentHistoricFile.NoteDescriptor.Name
                        Return False
                    Case Document.DescriptionDescriptor.Name
                        Return False
                End Select
            End If

            If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Deletion) Then
                Select Case permissionAssister.Name
                    Case s_DocumentName
                        Return False
                End Select
            End If

            Return True
        End Function

    End Class

#End Region

    Public ReadOnly Property PrimaryKey As Guid Implements IPrimaryKey(Of Guid).PrimaryKey
        Get
            ' Goes through MessageID, so reading the key of a new message assigns its Guid.
            Return MessageID
        End Get
    End Property

    Public Overrides Function GetAlias() As String
        Dim typeText As String = String.Empty
        ' Alert and Standard show their type description, and the four work release variants show
        ' "Work Release". WorkRelease (12), ClientPortal and Stoppage match neither branch and
        ' give "[] - …". Example: an alert with 80 characters of text gives its description in
        ' brackets, then the first 50 characters shortened by LeftWithElispis.
        If MessageType = MessageTypeEnum.Alert Or MessageType = MessageTypeEnum.Standard Then
            typeText = MessageTypeDescription
        ElseIf MessageType = MessageTypeEnum.WorkReleaseEmailed Or
               MessageType = MessageTypeEnum.WorkReleaseEmailedAndSMS Or
               MessageType = MessageTypeEnum.WorkReleaseGenerated Or
               MessageType = MessageTypeEnum.WorkReleaseSMS Then
            typeText = "Work Release"
        End If

        Dim text As String
        If String.IsNullOrEmpty(MessageText) Then
            text = "<Blank Message>"
        ElseIf MessageText.Length > 50 Then
            text = StringExtensions.LeftWithElispis(MessageText, 50)
        Else
            text = MessageText
        End If
        Return String.Format("[{0}] - {1}", typeText, text)
    End Function

    Public ReadOnly Property OfflineSyncTableName As String Implements OfflineSyncLog.IOfflineSynchronisable.OfflineSyncTableName
        Get
            ' Same table name as DatabaseTableName, passed to the offline sync log as this
            ' entity's table.
            Return MESSAGE_DATABASE_TABLE
        End Get
    End Property

    Public ReadOnly Property IdentifyingString As String Implements IEmailRecipientContainer.IdentifyingString
        Get
            ' Returns the subject as is, which may be Nothing.
            Return Subject
        End Get
    End Property

#Region "IEmailRecipientContainer"

    ''' <summary>
    ''' Mirrors GetParentDocumentContainer: an activity hands over to its workflow, and any other
    ''' parent is used if it implements the interface.
    ''' </summary>
    Private Function GetParentEmailComponentContainer() As IEmailRecipientContainer
        Dim parentActivity = TryCast(ParentContainer, Activity)
        If parentActivity IsNot Nothing Then
            Return TryCast(parentActivity.Workflow, IEmailRecipientContainer)
        End If
        Return TryCast(ParentContainer, IEmailRecipientContainer)
    End Function

    Public Function CalculateEmailRecipientRelationshipDescription(ByVal emailRecipient As EmailRecipientWithContainer) As String Implements IEmailRecipientContainer.CalculateEmailRecipientRelationshipDescription
        Dim emailContainer = GetParentEmailComponentContainer()
        ' Without a suitable parent, the description is Nothing and the relationship type below is
        ' the enum's default value.
        If emailContainer IsNot Nothing Then
            Return emailContainer.CalculateEmailRecipientRelationshipDescription(emailRecipient)
        End If
        Return Nothing
    End Function

    Public Function CalculateEmailRecipientRelationshipType(ByVal emailRecipient As EmailRecipientWithContainer) As EmailRecipient.EmailSource Implements IEmailRecipientContainer.CalculateEmailRecipientRelationshipType
        Dim emailContainer = GetParentEmailComponentContainer()
        If emailContainer IsNot Nothing Then
            Return emailContainer.CalculateEmailRecipientRelationshipType(emailRecipient)
        End If
        Return Nothing
    End Function

    Public Function GenerateEmailRecipientsWithContainer() As IEnumerable(Of EmailRecipientWithContainer) Implements IEmailRecipientContainer.GenerateEmailRecipientsWithContainer
        Dim emailContainer = GetParentEmailComponentContainer()
        If emailContainer Is Nothing Then Throw New NotImplementedException("The Message's Parent Container does not implement IEmailableDocumentContainer.")
        ' The service provider's recipients come first, then the parent's. Union with default
        ' equality drops entries the two lists share.
        Return GetEmailRecipients_NonRecursive().Union(emailContainer.GenerateEmailRecipientsWithContainer())
    End Function

    Public Function GetEmailRecipients_NonRecursive() As IEnumerable(Of EmailRecipientWithContainer)
        ' Without a service provider, the message has no recipients of its own, but
        ' GenerateEmailRecipientsWithContainer still adds the parent's.
        If Me.ServiceProvider Is Nothing Then Return Enumerable.Empty(Of EmailRecipientWithContainer)()
        Return Me.ServiceProvider.GenerateEmailRecipientsWithContainer()
    End Function

    Public Function CalculateAssignedCategorySuffixes(ByVal emailRecipient As EmailRecipientWithContainer) As EmailRecipientWithContainer.CategorySuffixType Implements IEmailRecipientContainer.CalculateAssignedCategorySuffixes
        Dim emailContainer = GetParentEmailComponentContainer()
        If emailContainer Is Nothing Then Throw New NotImplementedException("The Message's Parent Container does not implement IEmailableDocumentContainer.")
        Return emailContainer.CalculateAssignedCategorySuffixes(emailRecipient)
    End Function

#End Region

#Region " Definitions in Database "
    ''' <summary>
    ''' The # prefix makes this a session temporary table. It outlives the separate commands that
    ''' CreateAndPopulateFilterTable runs on the same connection, so the later load can join to it.
    ''' </summary>
    Private Const FILTERED_MESSAGE_DATABASE_TABLE As String = "#FilteredMessages"
    ''' <summary>
    ''' The bracketed name is used in SQL text and as the offline sync table name.
    ''' </summary>
    Public Const MESSAGE_DATABASE_TABLE As String = "[Message]"
    Public Const CLIENT_MESSAGE_DATABASE_TABLE As String = "ClientMessage"
    Public Const CLIENT_ACTIVITY_MESSAGE_DATABASE_TABLE As String = "ClientActivityMessage"
    Public Const PERSON_MESSAGE_DATABASE_TABLE As String = "PersonMessage"
    Public Const PERSON_ACTIVITY_MESSAGE_DATABASE_TABLE As String = "PersonActivityMessage"
    Public Const JOB_ACTIVITY_MESSAGE_DATABASE_TABLE As String = "JobActivityMessage"
    Public Const JOB_MESSAGE_DATABASE_TABLE As String = "JobMessage"
    Public Const SERVICE_PROVIDER_MESSAGE_DATABASE_TABLE As String = "ServiceProviderMessage"

#End Region

    Protected Overrides ReadOnly Property DatabaseTableName As String
        Get
            Return MESSAGE_DATABASE_TABLE
        End Get
    End Property

    Public Function WhereUsed(sqlConn As SqlConnection) As Boolean
        ' True when any message row names this one as its ParentMessageID, meaning it has replies
        ' in the database.
        Return DoesValueOccurInTable(MESSAGE_DATABASE_TABLE, ParentMessageDescriptor.DatabaseColumnName, MessageID, sqlConn)
    End Function

#Region "Data Access Layer"

#Region " Loading "

#Region " Load Builders "
    ''' <summary>
    ''' Most columns are written straight into fields, skipping setters and their validation and
    ''' events. FromUser, ServiceProvider and EnteredDate go through their properties instead. Users
    ''' come from the supplied index, by default User.AllUsers.GuidIndex, and service providers from
    ''' the caller's dictionary.
    ''' </summary>
    Public Shared Function GetLoadBuilder(Of TMessage As {Message, New})(ByVal serviceProviderDict As IDictionary(Of Guid, ServiceProvider),
                                                                         Optional ByVal messageDict As ConcurrentDictionary(Of Guid, TMessage) = Nothing,
                                                                         Optional userDict As IDictionary(Of Guid, User) = Nothing) As NewSqlLoadBuilder(Of TMessage)
        If userDict Is Nothing Then userDict = User.AllUsers.GuidIndex
        Dim lb = OnSiteBusinessEntityBaseWithSavePattern.GetLoadBuilder(Of TMessage)()
        With lb
            .BusinessEntityConstructorFunction = Function() New TMessage()
            .SqlTable = MESSAGE_DATABASE_TABLE
            .AddColumn(Of TMessage, Guid)(MessageIDDescriptor, Sub(m, v) m.m_MessageID = v)
            ' When a property is passed as a ByRef argument, VB writes it back after the call, and
            ' TryGetValue returns the default on a miss. So an ID missing from the index sets
            ' FromUser to Nothing.
            .AddColumn(Of TMessage, Guid)(FromUserDescriptor, Sub(m, ValueFromDatabase) userDict.TryGetValue(ValueFromDatabase, m.FromUser))
            .AddColumn(Of TMessage, Guid?)(Message.ServiceProviderDescriptor, Sub(m, ValueFromDatabase) m.ServiceProvider = IDictionary_Of.GetValueOrDefault(serviceProviderDict, ValueFromDatabase))
            .AddColumn(Of TMessage, Integer)(MessageTypeDescriptor, Sub(m, ValueFromDatabase) m.m_MessageType = ValueFromDatabase)
            .AddUtcDateColumn(Of TMessage)(Message.EnteredDateDescriptor, Sub(m, ValueFromDatabase) m.EnteredDate = ValueFromDatabase)
            .AddColumn(Of TMessage, String)(MessageTextDescriptor, Sub(m, v) m.m_MessageText = v)
            .AddColumn(Of TMessage, Boolean)(PersistentAlertDescriptor, Sub(m, v) m.m_PersistentAlert = v)
            .AddColumn(Of TMessage, Boolean)(NotifyEveryoneDescriptor, Sub(m, v) m.m_NotifyEveryone = v)
            .AddColumn(Of TMessage, String)(SubjectDescriptor, Sub(m, v) m.m_Subject = v)
            .AddColumn(Of TMessage, Boolean)(SMSSentDecriptor, Sub(m, v) m.m_SMSSent = v)
            .AddColumn(Of TMessage, String)(ClientPortalFromEmailDescriptor, Sub(m, v) m.m_ClientPortalFromEmail = v)
            .AddColumn(Of TMessage, String)(ClientPortalFromNameDescriptor, Sub(m, v) m.m_ClientPortalFromName = v)

            ' A second reader of MessageID registers each built message in the shared dictionary,
            ' and TryAdd keeps the first instance if an ID repeats. The recipient, reply and
            ' document loaders find their messages there.
            If messageDict IsNot Nothing Then
                .AddColumn(Of TMessage, Guid)(MessageIDDescriptor, Sub(m, ValueFromDatabase) messageDict.TryAdd(ValueFromDatabase, m))
            End If

        End With
        Return lb.GetSelf
    End Function

    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        Dim sb As SqlBuilder = MyBase.GetSaveBuilder()
        With sb
            .AddColumn(MessageIDDescriptor, MessageID).IsPrimaryKeyColumn = True
            .AddColumn(FromUserDescriptor, FromUser.UserID)
            .AddColumn(ServiceProviderDescriptor, ServiceProvider.DBNullForeignKey)
            .AddColumn(MessageTypeDescriptor, MessageType)
            .AddUtcDateColumn(EnteredDateDescriptor, EnteredDate)
            .AddColumn(SubjectDescriptor, [Subject])
            .AddColumn(SMSSentDecriptor, SMSSent)
            ' Trimming goes through the MessageText setter, so saving text with surrounding
            ' whitespace raises a change event and revalidates before the value is written.
            If MessageText IsNot Nothing Then MessageText = MessageText.Trim()
            .AddColumn(MessageTextDescriptor, MessageText)
            ' A missing parent becomes Guid.Empty, and SaveGuidEmptyAsNull stores it as NULL.
            ' GetParentMessageLoadBuilder's IS NOT NULL filter depends on that.
            .AddColumn(ParentMessageDescriptor, If(ParentMessage Is Nothing, Guid.Empty, ParentMessage.MessageID)).SaveGuidEmptyAsNull = True
            .AddColumn(PersistentAlertDescriptor, PersistentAlert)
            ' NotifyEveryone is stored as True only for alerts, so a flag left on after changing
            ' the type is saved as False.
            .AddColumn(NotifyEveryoneDescriptor, NotifyEveryone And MessageType = MessageTypeEnum.Alert)
            ' The offline sync insert entry is queued only for a new message; updates add none
            ' here.
            If PersistenceState = IPersistenceState.PersistenceStateEnum.Created Then
                .AddPreSaveFunction(Function(sqlConn As SqlConnection, sqlTrans As SqlTransaction) OfflineSyncLog.Insert(Me,
                                 OfflineSyncLog.ActionEnum.Insert,
                                 sqlConn,
                                 sqlTrans))
            End If
        End With
        Return sb.GetSelf
    End Function

    ''' <summary>
    ''' Looks up the messages the main loader already built by ID instead of creating new ones. It
    ''' links each row that has a ParentMessageID to its parent and adds it to the parent's Replies.
    ''' The dictionary indexer throws KeyNotFoundException when the parent is not among the loaded
    ''' messages.
    ''' </summary>
    Public Shared Function GetParentMessageLoadBuilder(Of TMessage As {Message, New})(ByVal messageDict As IDictionary(Of Guid, TMessage)) As NewSqlLoadBuilder(Of TMessage)
        Dim lb As New NewOnSiteSqlLoadBuilder(Of TMessage)
        With lb
            .SqlTable = MESSAGE_DATABASE_TABLE
            .SetBusinessEntityConstructorFunction(MessageIDDescriptor, Function(messageID) messageDict(messageID))
            .BeginLoadEntity = False
            .AddColumn(Of TMessage, Guid)(ParentMessageDescriptor, Sub(m, parentMessageID)
                                                                       m.ParentMessage = messageDict(parentMessageID)
                                                                       m.ParentMessage.Replies.AddFromDataBase(m)
                                                                   End Sub)
            .WhereBuilder.Where(ParentMessageDescriptor, NullOp.IsNotNull)
        End With
        Return lb.GetSelf
    End Function
#End Region

    ''' <summary>
    ''' Loads every message linked to one container, with recipients, reply links and documents, in
    ''' a single load. The pre-load query declares a table variable of matching message IDs, and the
    ''' main and child loaders each inner-join to it. A table variable lasts only one batch, so all
    ''' of them must run in the same batch as that query.
    ''' </summary>
    Public Shared Function Load(ByVal messageContainer As IMessageContainer, ByVal sqlConn As SqlConnection,
                                 Optional ByVal sqlTrans As SqlTransaction = Nothing) As List(Of Message)
        Dim messageDict = New ConcurrentDictionary(Of Guid, Message)
        ' Service providers named by these messages load first so the ServiceProvider column can
        ' be resolved from a dictionary. ToDictionary throws if the same ID comes back twice.
        Dim serviceProviders = ServiceProvider.Load(New ServiceProvider.ServiceProviderDatabaseFilter With {.MessageContainer = messageContainer}, sqlConn, sqlTrans)
        Dim serviceProviderDict = serviceProviders.ToDictionary(Function(sp) sp.ServiceProviderID)
        Dim lb = GetLoadBuilder(serviceProviderDict, messageDict)
        Dim filterTableQuery As New System.Text.StringBuilder(256)
        filterTableQuery.AppendLine("DECLARE @<FilteredMessageTable> TABLE (<MessageID> UNIQUEIDENTIFIER PRIMARY KEY)")
        filterTableQuery.AppendLine("INSERT INTO @<FilteredMessageTable>")
        filterTableQuery.AppendLine("SELECT <MessageID>")
        filterTableQuery.AppendLine("FROM <MessageReferenceTable>")
        filterTableQuery.AppendLine("WHERE <MessageContainerID> = @<MessageContainerID>")

        ' Placeholders are replaced after the text is built. The container supplies its link table
        ' and key column name, and its key value goes in as a parameter.
        filterTableQuery.Replace("<FilteredMessageTable>", "FilteredMesage")
        filterTableQuery.Replace("<MessageID>", MessageIDDescriptor.DatabaseColumnName)
        filterTableQuery.Replace("<MessageReferenceTable>", messageContainer.MessageReferenceTable)
        filterTableQuery.Replace("<MessageContainerID>", messageContainer.MessageContainerPrimaryKeyName)
        ' The parameter name is "@" plus the container's key column name, which matches the
        ' @<MessageContainerID> placeholder in the query text.
        lb.PreLoadQueryBuilder.AddParameter("@" & messageContainer.MessageContainerPrimaryKeyName, messageContainer.PrimaryKey)
        lb.PreLoadQueryBuilder.AddQuery(filterTableQuery.ToString)

        filterTableQuery.Clear()

        ' Each child loader gets its own join to the filter through its table alias.
        ' filterTableQuery is cleared after each so the next loader starts empty.
        With lb.AddLoadBuilder(GetParentMessageLoadBuilder(messageDict))
            filterTableQuery.AppendLine("INNER JOIN @<FilteredMessageTable> m ON <TableAlias>.<MessageID> = m.<MessageID>")
            filterTableQuery.Replace("<FilteredMessageTable>", "FilteredMesage")
            filterTableQuery.Replace("<TableAlias>", .SqlTableAlias)
            filterTableQuery.Replace("<MessageID>", MessageIDDescriptor.DatabaseColumnName)
            .SqlTableJoinQuery = filterTableQuery.ToString
            filterTableQuery.Clear()
        End With

        With lb.AddLoadBuilder(MessageRecipient.GetLoadBuilder(messageDict))

            filterTableQuery.AppendLine("INNER JOIN @<FilteredMessageTable> m ON <TableAlias>.<Message> = m.<MessageID>")
            filterTableQuery.Replace("<FilteredMessageTable>", "FilteredMesage")
            filterTableQuery.Replace("<TableAlias>", .SqlTableAlias)
            filterTableQuery.Replace("<Message>", MessageIDDescriptor.DatabaseColumnName)
            filterTableQuery.Replace("<MessageID>", MessageIDDescriptor.DatabaseColumnName)
            .SqlTableJoinQuery = filterTableQuery.ToString
            filterTableQuery.Clear()
        End With

        With lb.AddLoadBuilder(Document.GetLoadBuilder())
            Const docTable As String = "MessageDocument"
            ' Documents reach messages only through the MessageDocument link table, aliased md.
            ' The extra MessageID column read from md adds each document to its message's
            ' Documents.
            filterTableQuery.AppendLine("INNER JOIN <MessageDocumentTable> md ON <TableAlias>.<DocumentID> = md.<DocumentID>")
            filterTableQuery.AppendLine("INNER JOIN @<FilteredMessageTable> m ON md.<MessageID> = m.<MessageID>")

            filterTableQuery.Replace("<MessageDocumentTable>", docTable)
            filterTableQuery.Replace("<TableAlias>", .SqlTableAlias)
            filterTableQuery.Replace("<DocumentID>", Document.DocumentIDDescriptor.DatabaseColumnName)
            filterTableQuery.Replace("<FilteredMessageTable>", "FilteredMesage")
            filterTableQuery.Replace("<MessageID>", MessageIDDescriptor.DatabaseColumnName)
            .SqlTableJoinQuery = filterTableQuery.ToString
            filterTableQuery.Clear()
            .AddColumn(Of Document, Guid)(MessageIDDescriptor, Sub(d, valueFromDatabase) messageDict(valueFromDatabase).Documents.AddFromDataBase(d)).TableAlias = "md"
        End With
        ' Set after the child loaders are added. There is no container column in this query, so
        ' each message built here gets the container through this constructor function.
        lb.BusinessEntityConstructorFunction = Function() New Message() With {.ParentContainer = messageContainer}
        filterTableQuery.AppendLine("INNER JOIN @<FilteredMessageTable> m on <TableAlias>.<MessageID> = m.<MessageID>")
        filterTableQuery.Replace("<FilteredMessageTable>", "FilteredMesage")
        filterTableQuery.Replace("<TableAlias>", lb.SqlTableAlias)
        filterTableQuery.Replace("<MessageID>", MessageIDDescriptor.DatabaseColumnName)
        lb.SqlTableJoinQuery = filterTableQuery.ToString
        lb.Load(sqlConn, sqlTrans)
        Return lb.LoadedItems
    End Function

    ''' <summary>
    ''' Form for many containers: message IDs go into a session temp table filled by separate
    ''' commands, and each message's container is read from the link table under alias mr. The first
    ''' container's link table and key column name serve the whole set, so all containers must share
    ''' them. ToDictionary on PrimaryKey throws if a container appears twice.
    ''' </summary>
    Public Shared Function Load(Of TMessageContainer As IMessageContainer)(ByVal messageContainers As IEnumerable(Of TMessageContainer),
                                                                           ByVal sqlConn As SqlConnection,
                                                                           Optional ByVal sqlTrans As SqlTransaction = Nothing) As List(Of Message)
        Dim messageDict = New ConcurrentDictionary(Of Guid, Message)
        Dim serviceProviders = ServiceProvider.Load(New ServiceProvider.ServiceProviderDatabaseFilter With {.MessageContainers = messageContainers.OfType(Of IMessageContainer).ToList}, sqlConn, sqlTrans)
        Dim serviceProviderDict = serviceProviders.ToDictionary(Function(sp) sp.ServiceProviderID)
        Dim firstContainer = messageContainers.FirstOrDefault
        ' Checked after the service provider query has run, so an empty input still costs that
        ' query but returns an empty list without touching the temp table.
        If firstContainer Is Nothing Then Return New List(Of Message)
        Dim lb = GetLoadBuilder(serviceProviderDict, messageDict)
        Dim messageContainerDict = messageContainers.ToDictionary(Function(mc) mc.PrimaryKey)
        Dim messageContainerPropDesc As New BusinessEntityPropertyDescriptor(firstContainer.MessageContainerPrimaryKeyName, SqlDbType.UniqueIdentifier)
        ' Reads the container key from the link table and sets the parent field directly, so no
        ' change event is raised during the load.
        lb.AddColumn(Of Message, Guid)(messageContainerPropDesc, Sub(m, valueFromDatabase) m.m_ParentContainer = messageContainerDict(valueFromDatabase)).TableAlias = "mr"
        Dim joinQuery As New System.Text.StringBuilder(256)

        ' Must run before lb.Load, because every join below reads the temp table it fills.
        CreateAndPopulateFilterTable(messageContainers, sqlConn, sqlTrans)
        With lb.AddLoadBuilder(GetParentMessageLoadBuilder(messageDict))
            ' Might not need this now with parent message being filtered from context
            Dim tempQuery As New StringBuilder(56)
            tempQuery.AppendLine("INNER JOIN <FilteredMessageTable> m ON <TableAlias>.<MessageID> = m.<MessageID>")
            tempQuery.Replace("<FilteredMessageTable>", FILTERED_MESSAGE_DATABASE_TABLE)
            tempQuery.Replace("<TableAlias>", .SqlTableAlias)
            tempQuery.Replace("<MessageID>", MessageIDDescriptor.DatabaseColumnName)
            .SqlTableJoinQuery = tempQuery.ToString
        End With

        With lb.AddLoadBuilder(MessageRecipient.GetLoadBuilder(messageDict))
            Dim tempQuery As New StringBuilder(56)
            tempQuery.AppendLine("INNER JOIN <FilteredMessageTable> m ON <TableAlias>.<Message> = m.<MessageID>")
            tempQuery.Replace("<FilteredMessageTable>", FILTERED_MESSAGE_DATABASE_TABLE)
            tempQuery.Replace("<TableAlias>", .SqlTableAlias)
            tempQuery.Replace("<Message>", MessageIDDescriptor.DatabaseColumnName)
            tempQuery.Replace("<MessageID>", MessageIDDescriptor.DatabaseColumnName)
            .SqlTableJoinQuery = tempQuery.ToString
        End With

        With lb.AddLoadBuilder(Document.GetLoadBuilder())
            Dim tempQuery As New StringBuilder(56)
            Const docTable As String = "MessageDocument"
            tempQuery.AppendLine("INNER JOIN <MessageDocumentTable> md ON <TableAlias>.<DocumentID> = md.<DocumentID>")
            tempQuery.AppendLine("INNER JOIN <FilteredMessageTable> m ON md.<MessageID> = m.<MessageID>")

            tempQuery.Replace("<MessageDocumentTable>", docTable)
            tempQuery.Replace("<TableAlias>", .SqlTableAlias)
            tempQuery.Replace("<DocumentID>", Document.DocumentIDDescriptor.DatabaseColumnName)
            tempQuery.Replace("<FilteredMessageTable>", FILTERED_MESSAGE_DATABASE_TABLE)
            tempQuery.Replace("<MessageID>", MessageIDDescriptor.DatabaseColumnName)
            .SqlTableJoinQuery = tempQuery.ToString
            .AddColumn(Of Document, Guid)(MessageIDDescriptor, Sub(d, valueFromDatabase) messageDict(valueFromDatabase).Documents.AddFromDataBase(d)).TableAlias = "md"
        End With

        joinQuery.AppendLine("INNER JOIN <FilteredMessageTable> m ON <TableAlias>.<MessageID> = m.<MessageID>")
        joinQuery.Replace("<FilteredMessageTable>", FILTERED_MESSAGE_DATABASE_TABLE)
        joinQuery.Replace("<TableAlias>", lb.SqlTableAlias)
        joinQuery.Replace("<MessageID>", MessageIDDescriptor.DatabaseColumnName)
        ' This second join, to the link table, provides the mr alias that the container column
        ' above reads.
        joinQuery.AppendLine("INNER JOIN <MessageReferenceTable> mr ON mr.<MessageID> = m.<MessageID> ")
        joinQuery.Replace("<MessageID>", MessageIDDescriptor.DatabaseColumnName)
        joinQuery.Replace("<MessageReferenceTable>", firstContainer.MessageReferenceTable)
        lb.SqlTableJoinQuery = joinQuery.ToString
        joinQuery.Clear()

        lb.Load(sqlConn, sqlTrans)
        Return lb.LoadedItems
    End Function

    ''' <summary>
    ''' Creates #FilteredMessages with its own command, then fills it from the first container's
    ''' link table in chunks of container keys, one command per chunk.
    ''' </summary>
    Private Shared Sub CreateAndPopulateFilterTable(Of TMessageContainer As IMessageContainer)(ByVal messageContainers As IEnumerable(Of TMessageContainer),
                                                                                               ByVal sqlConn As SqlClient.SqlConnection,
                                                                                               Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing)
        Dim firstContainer = messageContainers.FirstOrDefault
        ' Build filtered table
        Dim tempQuery As New StringBuilder(256)
        ' A temporary table of this name left in the session by an earlier load is dropped
        ' first. The primary key means a message linked to two of the given containers makes
        ' the insert fail.
        tempQuery.AppendLine("IF OBJECT_ID('tempdb..<FilteredMessageTable>') IS NOT NULL DROP TABLE <FilteredMessageTable>")
        tempQuery.AppendLine("CREATE TABLE <FilteredMessageTable> (<MessageID> UNIQUEIDENTIFIER PRIMARY KEY)")
        tempQuery.Replace("<FilteredMessageTable>", FILTERED_MESSAGE_DATABASE_TABLE)
        tempQuery.Replace("<MessageID>", MessageIDDescriptor.DatabaseColumnName)
        Using cmd As New SqlClient.SqlCommand(tempQuery.ToString, sqlConn, sqlTrans)
            cmd.CommandTimeout = Connectivity.QueryTimeout
            cmd.ExecuteNonQuery()
        End Using
        tempQuery.Clear()

        ' Build Query To Insert Into Table
        For Each chunk In messageContainers.Select(Function(x, i) Tuple.Create(i, x.PrimaryKey)).
                                                           GroupBy(Function(x) x.Item1 \ 1000).
                                                           Select(Function(x) x.Select(Function(v) v.Item2).ToList).
                                                           ToList

            ' Containers are numbered and grouped by index \ 1000, so 2,500 containers give chunks
            ' of 1,000, 1,000 and 500 keys. Each chunk runs as its own command, so parameter names
            ' restart at @p0 and no command has more than 1,000 parameters.
            Dim parameters = chunk.Select(Function(x, i) New SqlClient.SqlParameter("p" & i.ToString, x)).ToList
            ' The IN list holds only parameter names, such as (@p0,@p1,@p2), so the key values go
            ' to the server as parameters rather than as SQL text.
            Dim inString = "(" & String.Join(",", parameters.Select(Function(p) "@" & p.ParameterName)) & ")"

            tempQuery.AppendLine("INSERT INTO <FilteredMessageTable>")
            tempQuery.AppendLine("SELECT <MessageID>")
            tempQuery.AppendLine("FROM <MessageReferenceTable>")
            tempQuery.AppendLine("WHERE <MessageContainerID> in <MessageContainerIDs>")

            tempQuery.Replace("<FilteredMessageTable>", FILTERED_MESSAGE_DATABASE_TABLE)
            tempQuery.Replace("<MessageID>", MessageIDDescriptor.DatabaseColumnName)
            tempQuery.Replace("<MessageReferenceTable>", firstContainer.MessageReferenceTable)
            tempQuery.Replace("<MessageContainerIDs>", inString)
            tempQuery.Replace("<MessageContainerID>", firstContainer.MessageContainerPrimaryKeyName)

            Using cmd As New SqlClient.SqlCommand(tempQuery.ToString, sqlConn, sqlTrans)

                cmd.Parameters.AddRange(parameters.ToArray)
                cmd.CommandTimeout = Connectivity.QueryTimeout
                cmd.ExecuteNonQuery()
            End Using
            tempQuery.Clear()
        Next
    End Sub

#End Region

#Region " Save "
    ''' <summary>
    ''' Deletes in a fixed order: replies, recipients and documents first, then the link row and the
    ''' message row, then offline sync delete entries for the link and the message. ParentContainer
    ''' must be set, because its MessageReferenceTable names the link table.
    ''' </summary>
    Protected Overrides Function SaveDeleted(sqlConn As System.Data.SqlClient.SqlConnection, Optional sqlTrans As System.Data.SqlClient.SqlTransaction = Nothing) As Integer
        Dim savedCount As Integer = 0

        ' Marking every reply removed and saving that collection deletes the replies before their
        ' parent's row.
        Replies.RemoveAll()
        savedCount += SaveDeleted(Replies, sqlConn, sqlTrans)

        ' The SQL is built here but runs only after the child deletions below.
        Dim sb As New System.Text.StringBuilder(128)
        sb.Append("DELETE FROM [").Append(ParentContainer.MessageReferenceTable).AppendLine("] ")
        sb.Append("WHERE  ").Append(ParentContainer.MessageReferenceTable).AppendLine(".MessageID = @MessageID")

        sb.Append("DELETE FROM ").AppendLine(MESSAGE_DATABASE_TABLE)
        sb.Append("WHERE       Message.MessageID = @MessageID")

        MessageRecipientsInternal.RemoveAll()
        savedCount += SaveDeleted(MessageRecipientsInternal, sqlConn, sqlTrans)

        ' Documents are loaded inside this transaction before removal, so attachments that were
        ' never loaded are deleted too.
        EnsureDocumentsAreLateLoaded(sqlConn, sqlTrans)
        Documents.RemoveAll()
        savedCount += Document.Save(Me, sqlConn, sqlTrans)

        Using cmd As New SqlClient.SqlCommand(sb.ToString, sqlConn, sqlTrans)
            cmd.Parameters.AddDescriptor(MessageIDDescriptor).Value = MessageID
            ' The affected-row counts of both DELETE statements are added to the total.
            savedCount += cmd.ExecuteNonQuery
        End Using

        savedCount += OfflineSyncLog.InsertMessageReference(ParentContainer, Me, OfflineSyncLog.ActionEnum.Delete, sqlConn, sqlTrans)
        savedCount += OfflineSyncLog.Insert(Me, OfflineSyncLog.ActionEnum.Delete, sqlConn, sqlTrans)
        Return savedCount

    End Function

    Protected Overrides Function SaveDependencies(sqlConn As System.Data.SqlClient.SqlConnection, Optional sqlTrans As System.Data.SqlClient.SqlTransaction = Nothing) As Integer
        Dim savedCount As Integer = MyBase.SaveDependencies(sqlConn, sqlTrans)

        ' Only collections that already exist are saved, so an untouched message does not load its
        ' documents, recipients or replies just to save them.
        If m_Documents IsNot Nothing Then
            savedCount += Document.Save(Me, sqlConn, sqlTrans)
        End If

        If m_MessageRecipients IsNot Nothing Then
            ' Goes through the MessageRecipients property, so for a NotifyEveryone alert the
            ' current user may be added here and saved with the rest.
            savedCount += Save(MessageRecipients, sqlConn, sqlTrans)
        End If

        If m_Replies IsNot Nothing Then
            savedCount += Save(m_Replies, sqlConn, sqlTrans)
        End If

        ' Copies are made only for a new message in a job activity. In each listed job, the
        ' activity with the same service as the parent activity gets a copy, unless it is the
        ' parent activity itself.
        If Not m_CloneOnSaveJobs.IsNullOrEmpty And PersistenceState = IPersistenceState.PersistenceStateEnum.Created Then
            'We do not want to Clone for things like Phone Calls, Wholesalers Letters or Venue Bookings etc etc
            Dim parentActivity = TryCast(ParentContainer, JobActivity)
            If parentActivity IsNot Nothing Then

                'Only need to write it once because it is done on Activity.SaveDependencies
                For Each a As JobActivity In (From x As Job In m_CloneOnSaveJobs
                                              Select y = x.Activities.FirstOrDefault(Function(act) act.Service.PrimaryKey = parentActivity.Service.PrimaryKey)
                                              Where y IsNot Nothing
                                              Where y IsNot ParentContainer)     '<-- the second comparison means we only create additional messages 
                    ' The query above captures parentActivity, so this reassignment changes the
                    ' service key used for later jobs. The key stays the same only because every
                    ' matched activity already shares it.
                    parentActivity = a
                    Dim clonedMessage = Clone(parentActivity)
                    parentActivity.Messages.Add(clonedMessage)
                    ' The copy is added to the activity's Messages in every case, but it is saved
                    ' here only when that activity is in the middle of saving.
                    If parentActivity.IsSaving Then savedCount += clonedMessage.SaveEntity(sqlConn, sqlTrans)
                Next
            End If
        End If

        ' Runs after the children, and returns 0 for a message that already exists.
        savedCount += SaveMessageReference(sqlConn, sqlTrans)

        Return savedCount
    End Function

    Public Function SaveMessageReference(sqlConn As System.Data.SqlClient.SqlConnection, sqlTrans As System.Data.SqlClient.SqlTransaction) As Integer
        ' The link row is written once, on the first save. The container's key column is described
        ' by an ad hoc descriptor named from the container.
        If PersistenceState <> IPersistenceState.PersistenceStateEnum.Created Then
            Return 0
        Else
            Dim savedCount As Integer = 0
            Dim pk As New BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier) With {.DatabaseColumnName = ParentContainer.MessageContainerPrimaryKeyName}
            With New OnSiteSaveCreatedReferenceSqlBuilder
                .AddColumn(MessageIDDescriptor, MessageID)
                .AddColumn(pk, ParentContainer.PrimaryKey)
                ' Writes into the container's own link table, and the offline sync log then
                ' records the new link.
                savedCount += .UpdateDatabase(ParentContainer.MessageReferenceTable, sqlConn, sqlTrans)
            End With
            savedCount += OfflineSyncLog.InsertMessageReference(ParentContainer, Me, OfflineSyncLog.ActionEnum.Insert, sqlConn, sqlTrans)
            Return savedCount
        End If
    End Function

    Protected Overrides Function ShouldPersistEntityToDatabase() As Boolean
        ' Combines the base decision with the Created state, so it returns False for any message
        ' already saved.
        Return MyBase.ShouldPersistEntityToDatabase And PersistenceState = IPersistenceState.PersistenceStateEnum.Created
    End Function


#End Region

    Public Overrides Sub Validate()
        MyBase.Validate()
        ValidateSubjectProperty()
        ValidateAlertMessageProperties()
    End Sub

    ''' <summary>
    ''' A length error from ValidateStringProperty takes priority. Otherwise a blank subject on a
    ''' new message that is not loading is an error unless the current user may leave it empty.
    ''' Example: a Stoppage message without a subject needs WhsCanSaveNoSubjectForStoppageMessage or
    ''' the controller.
    ''' </summary>
    Private Sub ValidateSubjectProperty()
        ValidateStringProperty(SubjectDescriptor, [Subject])
        If HasError(SubjectDescriptor) Then Return
        Dim mustHaveSubject As Boolean = Not CanHaveEmptySubject(Me)
        Dim isReadyForValidation = Not IsLoading And PersistenceState = IPersistenceState.PersistenceStateEnum.Created
        If mustHaveSubject And isReadyForValidation And String.IsNullOrWhiteSpace([Subject]) Then
            Dim errorText As String = SubjectDescriptor.FriendlyName & " must contain something."
            SetError(SubjectDescriptor, errorText)
            OnPropertyChanged(SubjectDescriptor, PropertyChangeBehaviourEnum.IncludeError)
        End If
    End Sub

    Private Sub ValidateAlertMessageProperties()
        ' The error is cleared first, so each call recomputes it from scratch.
        SetError(MessageRecipientsDescriptor, Nothing)
        If (MessageType = MessageTypeEnum.Alert) And Not IsLoading Then
            ' Reads the field, not MessageRecipients, so validation neither adds the current user
            ' nor creates the collection. An alert whose recipient collection does not exist yet
            ' counts as having none.
            If Not (NotifyEveryone Or (m_MessageRecipients IsNot Nothing AndAlso m_MessageRecipients.Any)) Then SetError(MessageRecipientsDescriptor, "Please select at least one Recipient.")
        End If
    End Sub

#End Region

#Region "Common Routines"

    ''' <summary>
    ''' Copies the content into a new message for another container. The type is set before
    ''' recipients are added, and for a non-alert the copy's MessageRecipients getter returns a
    ''' throwaway collection, so only alerts keep their recipients. NotifyEveryone is set
    ''' afterwards, so adding recipients cannot also add the current user.
    ''' </summary>
    Public Function Clone(ByVal fromContainer As IMessageContainer) As Message
        Dim m As New Message
        With m
            .Subject = [Subject]
            .MessageType = MessageType
            .MessageText = MessageText
            .ParentContainer = fromContainer
            .FromUser = FromUser
            ' Reads this message's internal collection, so cloning does not trigger the automatic
            ' add of the current user on the source. Each new recipient row belongs to the copy.
            .MessageRecipients.AddRange(From x In MessageRecipientsInternal Select New MessageRecipient(x.Recipient, .GetSelf))
            ' A service provider container becomes the copy's provider, an activity supplies its
            ' own provider, and any other container keeps this message's provider.
            If TypeOf fromContainer Is ServiceProvider Then
                .ServiceProvider = CType(fromContainer, ServiceProvider)
            ElseIf TypeOf fromContainer Is Activity Then
                .ServiceProvider = CType(fromContainer, Activity).ServiceProvider
            Else
                .ServiceProvider = ServiceProvider
            End If
            .EnteredDate = EnteredDate
            .PersistentAlert = PersistentAlert
            .NotifyEveryone = NotifyEveryone
            ' Adds the same Document objects, not copies, and loads this message's documents first
            ' if needed.
            .Documents.AddRange(Documents)
        End With
        Return m
    End Function

    ''' <summary>
    ''' Records the time once, on the current user's recipient row. For a saved message, the
    ''' recipients are written at once on their own connection and transaction, then marked saved.
    ''' For a new message, the date waits for the normal save.
    ''' </summary>
    Public Sub Acknowledge()
        If LoggedInRecipient Is Nothing Then Exit Sub
        If LoggedInRecipient.AcknowledgedDate <> Nothing Then Exit Sub

        LoggedInRecipient.AcknowledgedDate = Now()

        If PersistenceState <> IPersistenceState.PersistenceStateEnum.Created Then
            Using sqlConn = Connectivity.GetSqlConnection()
                sqlConn.Open()
                Using sqlTrans = sqlConn.BeginTransaction()
                    Save(MessageRecipients, sqlConn, sqlTrans)
                    sqlTrans.Commit()
                End Using
            End Using
            ' Reached only if Save and Commit did not throw, after the connection is disposed.
            MessageRecipients.EndSaveEntities()
        End If
    End Sub

    Public Function IsWorkReleaseMessage() As Boolean
        Return MessageType = MessageTypeEnum.WorkRelease Or
           MessageType = MessageTypeEnum.WorkReleaseEmailed Or
           MessageType = MessageTypeEnum.WorkReleaseEmailedAndSMS Or
           MessageType = MessageTypeEnum.WorkReleaseGenerated Or
           MessageType = MessageTypeEnum.WorkReleaseSMS
    End Function

    ''' <summary>
    ''' Only silences ShouldAlertUser for this in-memory instance; nothing is saved.
    ''' </summary>
    Public Sub Snooze()
        m_IsSnoozed = True
    End Sub

    ''' <summary>
    ''' Same flow as Acknowledge, applied to OpenedDate.
    ''' </summary>
    Public Sub Opened()
        If LoggedInRecipient Is Nothing Then Exit Sub
        If LoggedInRecipient.OpenedDate <> Nothing Then Exit Sub

        LoggedInRecipient.OpenedDate = Now()
        If PersistenceState <> IPersistenceState.PersistenceStateEnum.Created Then
            Using sqlConn = Connectivity.GetSqlConnection()
                sqlConn.Open()
                Using sqlTrans = sqlConn.BeginTransaction()
                    Save(MessageRecipients, sqlConn, sqlTrans)
                    sqlTrans.Commit()
                End Using
            End Using
            MessageRecipients.EndSaveEntities()
        End If
    End Sub

    ''' <summary>
    ''' Checks in order: the user must be a recipient; the container must be active unless the alert
    ''' is persistent; an acknowledged message stops alerting unless it sits on an activity or is
    ''' persistent; a snoozed message never alerts. Example: an acknowledged, non-persistent message
    ''' on a Job gives False, while the same on an activity gives True until snoozed.
    ''' </summary>
    Public Function ShouldAlertUser() As Boolean
        If LoggedInRecipient Is Nothing Then Return False
        If Not (ParentContainer.IsMessageContainerActive Or PersistentAlert) Then Return False
        If IsAcknowledged And Not (TypeOf ParentContainer Is Activity Or PersistentAlert) Then Return False
        If IsSnoozed Then Return False

        Return True
    End Function

    Public Sub AddMessageRecipient(ByVal userToAdd As User)
        ' Matches by reference and writes to the internal collection, so it works for any type and
        ' never adds a user twice. The insert handler then revalidates and raises the derived
        ' properties.
        If MessageRecipientsInternal.Any(Function(mr) mr.Recipient Is userToAdd) = False Then
            MessageRecipientsInternal.Add(New MessageRecipient(userToAdd, Me))
        End If
    End Sub

    ''' <summary>
    ''' The users this message goes to, read through MessageRecipients (so none unless it is an alert).
    ''' </summary>
    Public Function GetRecipients() As IEnumerable(Of User)
        Return MessageRecipients.Select(Function(mr) mr.Recipient)
    End Function

    Public Function HasUserAddedAsMessageRecipient(ByVal userToFind As User) As Boolean
        ' GetRecipients reads MessageRecipients, so this is always False for a non-alert, and the
        ' read may add the current user first.
        Return GetRecipients().Contains(userToFind)
    End Function

    Protected Sub SetMessageSubject(ByVal newSubject As String)
        ' Sets the field without trimming, validation or change notification.
        m_Subject = newSubject
    End Sub

    ''' <summary>
    ''' Needs ParentMessage and its FromUser to be set. The date is shown without the time.
    ''' </summary>
    Protected Function ParentMessageHeader() As String
        Dim sb As New System.Text.StringBuilder(128)
        sb.AppendFormat("Subject: {0}", ParentMessage.Subject).AppendLine()
        sb.AppendFormat("Sent By: {0}", ParentMessage.FromUser.FullName).AppendLine()
        sb.AppendFormat("Date Sent: {0}", ParentMessage.EnteredDate.ToShortDateString).AppendLine()
        sb.AppendLine("Message Text: ")
        Return sb.ToString
    End Function

    Public Overrides ReadOnly Property ShouldSaveEntity As Boolean
        Get
            ' A message also needs saving when any reply is in a state other than UnSaved, because
            ' SaveDependencies is what saves the replies.
            Return MyBase.ShouldSaveEntity Or (m_Replies IsNot Nothing AndAlso m_Replies.Any(Function(r) r.PersistenceState <> IPersistenceState.PersistenceStateEnum.UnSaved))
        End Get
    End Property


    Protected Overrides Sub CancelSaveEntityInternal()
        ' Only collections that already exist are touched, so cancelling or finishing a load or
        ' save never causes a late load. EndSave runs the base first, while cancel and end-load
        ' run the children first.
        If m_Documents IsNot Nothing Then Documents.CancelSaveEntities()
        If m_MessageRecipients IsNot Nothing Then MessageRecipients.CancelSaveEntities()
        MyBase.CancelSaveEntityInternal()
    End Sub

    Protected Overrides Sub EndLoadEntityInternal()
        If m_Documents IsNot Nothing Then Documents.EndLoadEntities()
        If m_MessageRecipients IsNot Nothing Then MessageRecipients.EndLoadEntities()
        MyBase.EndLoadEntityInternal()
    End Sub

    Protected Overrides Sub EndSaveEntityInternal()
        MyBase.EndSaveEntityInternal()
        If m_Documents IsNot Nothing Then Documents.EndSaveEntities()
        If m_MessageRecipients IsNot Nothing Then MessageRecipients.EndSaveEntities()
    End Sub

    Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean

        If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then Return False

        ' Acknowledge and snooze may be run only by a current recipient, and reading
        ' MessageRecipients here can add the current user for a NotifyEveryone alert.
        If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Execution) AndAlso
                (permissionAssister.Name = AcknowlegeDescriptor.Name Or permissionAssister.Name = SnoozeDescriptor.Name) Then
            'Only allow people in the MessageRecipients list to acknowledge this
            If Not MessageRecipients.Select(Function(mr) mr.Recipient).Contains(User.CurrentlyLoggedInUser) Then
                Return False
            End If
        End If

        ' For maintenance and creation, the specific refusals are checked first. Otherwise the
        ' answer is whether the message is still new, so every property of a saved message is
        ' refused.
        If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Maintenance) Or
                permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Creation) Then

            If permissionAssister.Name = NotifyEveryoneDescriptor.Name AndAlso MessageType <> MessageTypeEnum.Alert Then
                Return False
            End If

            ' Not applies to the whole comparison, Not (MessageType = Alert). So PersistentAlert
            ' is refused only for a non-alert whose parent is not a Job, Person or Client; for
            ' example, a Standard message on an activity cannot be made persistent.
            If permissionAssister.Name = PersistentAlertDescriptor.Name AndAlso
                    (Not MessageType = MessageTypeEnum.Alert And
                    (Not TypeOf ParentContainer Is Job And
                     Not TypeOf ParentContainer Is Person And
                     Not TypeOf ParentContainer Is Client)) Then
                Return False
            End If

            If permissionAssister.Name = MessageRecipientsDescriptor.Name AndAlso
                (NotifyEveryone Or Not MessageType = MessageTypeEnum.Alert) Then
                Return False
            End If

            ' The type of a message in one of the four work release variants is locked;
            ' WorkRelease (12) is not among them.
            If permissionAssister.Name = MessageTypeDescriptor.Name AndAlso
                (MessageType = MessageTypeEnum.WorkReleaseEmailed Or
                 MessageType = MessageTypeEnum.WorkReleaseEmailedAndSMS Or
                 MessageType = MessageTypeEnum.WorkReleaseGenerated Or
                 MessageType = MessageTypeEnum.WorkReleaseSMS) Then
                Return False
            End If

            ' A ClientPortal message's type is locked while the options report no client portal
            ' gateway synchronisation.
            If permissionAssister.Name = MessageTypeDescriptor.Name AndAlso (MessageType = MessageTypeEnum.ClientPortal And Not Options.SynchronisedWithClientPortalGateway) Then
                Return False
            End If

            Return PersistenceState = IPersistenceState.PersistenceStateEnum.Created
        End If

        ' Deleting is refused while offline. A message on a service provider may be deleted only
        ' by the controller or a holder of WhsReadMessageAndDeleteOptions, and other containers
        ' fall through to True.
        If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Deletion) Then
            If Connectivity.IsOffline Then Return False
            If TypeOf ParentContainer Is ServiceProvider Then Return IsWhsAuthorised
        End If

        Return True
    End Function

    Protected Overrides Function GetNewPermissionRetriever() As PermissionRetriever
        Return New MessagePermissionRetriever
    End Function

#End Region

#Region "Shared Functions"

    Private Function IsWhsAuthorised() As Boolean
        ' OrElse lets the controller pass without a permission lookup.
        Return User.CurrentlyLoggedInUser Is User.Controller OrElse
            User.CurrentlyLoggedInUser.PermissionGroup.HasPermission(PermissionCodeEnum.WhsReadMessageAndDeleteOptions)
    End Function


    ''' <summary>
    ''' Maps property-set and delete requests to specific permission codes, and uses the base
    ''' retriever when no rule applies.
    ''' </summary>
    Protected Class MessagePermissionRetriever
        Inherits PermissionRetriever(Of Message)

        Protected Overrides Function GetSetPermissionId(ByVal businessEntity As Message, ByVal permissionAssister As PropertyPermissionAssister) As String
            ' Setting PersistentAlert needs a job-specific or contact-specific code. For other
            ' containers it falls through to the later rules.
            If permissionAssister.Name = PersistentAlertDescriptor.Name Then
                If TypeOf businessEntity.ParentContainer Is Job Then
                    Return PermissionCodeEnum.WhsSetMessagePersistentAlertPropertyAsJobAlert.ToString
                ElseIf TypeOf businessEntity.ParentContainer Is Contact Then
                    Return PermissionCodeEnum.WhsSetMessagePersistentAlertPropertyAsContactAlert.ToString
                End If
            End If
            ' Changing the type needs CreateClientPortalMessage only when the value being set is
            ' ClientPortal.
            If permissionAssister.Name = MessageTypeDescriptor.Name AndAlso
                permissionAssister.IsValueSet AndAlso
                Equals(DirectCast(permissionAssister.Value, MessageTypeEnum), MessageTypeEnum.ClientPortal) Then
                Return PermissionCodeEnum.CreateClientPortalMessage.ToString
            End If
            If permissionAssister.Name = ShouldSendSMSDescriptor.Name Then Return PermissionCodeEnum.WhsSetShouldSendSmsOn.ToString
            Return MyBase.GetSetPermissionId(businessEntity, permissionAssister)
        End Function

        Protected Overrides Function GetDeletePermissionId(ByVal businessEntity As Message, ByVal permissionAssister As PermissionAssister) As String
            ' For saved messages, the first matching rule picks the code: client portal type, then
            ' persistent job alert, then persistent contact alert, then the general delete code.
            ' New messages use the base rule.
            If businessEntity.PersistenceState <> IPersistenceState.PersistenceStateEnum.Created Then
                If businessEntity.MessageType = MessageTypeEnum.ClientPortal Then Return PermissionCodeEnum.DeleteClientPortalMessage.ToString
                If businessEntity.PersistentAlert And TypeOf businessEntity.ParentContainer Is Job Then Return PermissionCodeEnum.WhsDeleteMessagePersistentAlertPropertyAsJobAlert.ToString
                If businessEntity.PersistentAlert And TypeOf businessEntity.ParentContainer Is Contact Then Return PermissionCodeEnum.WhsDeleteMessagePersistentAlertPropertyAsContactAlert.ToString
                Return PermissionCodeEnum.WhsDeleteMessage.ToString
            End If

            Return MyBase.GetDeletePermissionId(businessEntity, permissionAssister)
        End Function
    End Class

    ''' <summary>
    ''' The controller may always set custom subject text, and other users need the code for the
    ''' message's kind. Unlike CanHaveEmptySubject, this reads the current user without first
    ''' checking for Nothing.
    ''' </summary>
    Public Shared Function CanSetCustomSubjectText(ByVal messageToCheck As Message) As Boolean
        Dim permissionCode As PermissionCodeEnum
        If messageToCheck.IsWorkReleaseMessage Then
            permissionCode = PermissionCodeEnum.WhsSetCustomSubjectTextForWorkReleaseMessage
        ElseIf messageToCheck.MessageType = MessageTypeEnum.Stoppage Then
            permissionCode = PermissionCodeEnum.WhsSetCustomSubjectTextForStoppageMessage
        Else
            permissionCode = PermissionCodeEnum.WhsSetCustomSubjectTextForMessage
        End If
        Return User.CurrentlyLoggedInUser Is User.Controller Or
                    User.CurrentlyLoggedInUser.PermissionGroup.HasPermission(permissionCode)
    End Function

    Public Shared Function CanHaveEmptySubject(ByVal messageToCheck As Message) As Boolean
        ' With nobody logged in, a blank subject is allowed for every kind of message.
        If User.CurrentlyLoggedInUser Is Nothing Then Return True
        Dim permissionCode As PermissionCodeEnum
        If messageToCheck.IsWorkReleaseMessage Then
            permissionCode = PermissionCodeEnum.WhsCanSaveNoSubjectForWorkReleaseMessage
        ElseIf messageToCheck.MessageType = MessageTypeEnum.Stoppage Then
            permissionCode = PermissionCodeEnum.WhsCanSaveNoSubjectForStoppageMessage
        Else
            permissionCode = PermissionCodeEnum.WhsCanSaveNoSubjectForMessage
        End If
        Return User.CurrentlyLoggedInUser Is User.Controller Or
                    User.CurrentlyLoggedInUser.PermissionGroup.HasPermission(permissionCode)
    End Function

    Public Shared Function Options() As MessageOptions
        ' A Static local is created on the first call, and every later caller gets the same
        ' instance.
        Static opt As New MessageOptions
        Return opt
    End Function
#End Region

#End Region

#End Region

End Class
