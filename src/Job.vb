' Job is a partial business entity built on ProductionWorkflow(Of JobActivity), and each persisted
' or bindable value in this part is paired with a shared descriptor. The descriptor's attribute
' supplies column type, size, nullability and range, and the same descriptor object is passed to
' the notification and validation calls. Most setters follow one sequence: trim non-empty strings,
' compare with the backing field, call OnPropertyChanging, assign, validate the stored value, then
' raise OnPropertyChanged for the property and for every read-only property derived from it.
' Read-only display properties turn missing dates, durations, clients or regions into fixed text
' instead of failing. Collections for activities, variations, messages, orders and related records
' are held as fields.
Imports FenvoRix.Foundation

<DebuggerDisplay("ContractNo = {ContractNo}"),
 ClassPermissionToken(PermissionCodeEnum.ViewJobs)>
Partial Public Class Job
    Inherits ProductionWorkflow(Of JobActivity)
    Implements IMessageContainer, OfflineSyncLog.IOfflineSynchronisable, ICustomControlValueContainer, IRootDocumentContainer

    Public Event ReforecastDefectActivitiesComplete As EventHandler(Of EventArgs)

    ''' <summary>
    ''' The override only returns MyBase.PrimaryKey. What it adds is the attribute that maps the key
    ''' to the JobID UniqueIdentifier column.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="JobID")>
    Public Overrides ReadOnly Property PrimaryKey As Guid
        Get
            Return MyBase.PrimaryKey
        End Get
    End Property

    ''' <summary>
    ''' Alias of PrimaryKey, so JobID and PrimaryKey always return the same Guid.
    ''' </summary>
    Public ReadOnly Property JobID As Guid
        <DebuggerStepThrough()>
        Get
            Return PrimaryKey
        End Get
    End Property

    ''' <summary>
    ''' In VB, instance field initialisers such as m_DefectActivities run after MyBase.New and
    ''' before the rest of this body. The defect list therefore already exists when m_Variations is
    ''' created.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ' The collection receives this Job as its owner. Because it is assigned to a WithEvents
        ' field, handlers declared with Handles on m_Variations are attached at this point.
        m_Variations = New VariationCollection(Me)
    End Sub

#Region " Properties "

    Public Shared ReadOnly JobIDDescriptor As BusinessEntityPropertyDescriptor

    Public Shared ReadOnly ContractNoDescriptor As BusinessEntityPropertyDescriptor
    Private m_ContractNo As String = String.Empty

    <BusinessEntityPropertyDescriptor(SqlDbType.VarChar, MaxLength:=50),
     PropertyPermissionToken(PermissionCodeEnum.DeleteActivities)>
    Public Property ContractNo As String
        Get
            Return m_ContractNo
        End Get
        Set(value As String)
            ' Only non-empty input is trimmed, so Nothing is never dereferenced. For example, "
            ' ABC " is stored as "ABC".
            If String.IsNullOrEmpty(value) = False Then
                value = value.Trim()
            End If

            ' VB's string <> treats Nothing and "" as equal, so switching between them is not a
            ' change. Re-setting the current value after trimming also raises nothing.
            If m_ContractNo <> value Then
                OnPropertyChanging()
                m_ContractNo = value
                ' Validation runs on the value that has already been stored, so it does not block
                ' the assignment itself.
                ValidateStringProperty(ContractNoDescriptor, m_ContractNo)
                OnPropertyChanged(ContractNoDescriptor)
                ' Label, the document container description and ID, and the message container
                ' short description all depend on ContractNo. Their change notifications keep
                ' bound views in step.
                OnPropertyChanged(LabelDescriptor)
                OnPropertyChanged(DocumentContainerDescriptionDescriptor)
                OnPropertyChanged(DocumentContainerIDDescriptor)
                OnPropertyChanged(MessageContainerShortDescriptionDescriptor)
                ' The calendar name is rebuilt from the new contract number on every change. For
                ' example, "ABC" gives "Internal Calendar for Job 'ABC'".
                WorkflowCalendar.Name = $"Internal Calendar for Job '{ContractNo}'"
            End If
        End Set
    End Property

    Public Shared ReadOnly LabelDescriptor As BusinessEntityPropertyDescriptor

    <BusinessEntityPropertyDescriptor()>
    Public Overrides ReadOnly Property Label As String
        <DebuggerStepThrough()>
        Get
            Return ContractNo
        End Get
    End Property

    Public Shared ReadOnly MasterJobDescriptor As BusinessEntityPropertyDescriptor

    ''' <summary>
    ''' Read-only here: the only write path shown is the private m_MasterJob field. The attribute
    ''' maps it to the nullable MasterJobId column.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="MasterJobId", IsNullable:=True)>
    Public ReadOnly Property MasterJob As Job
        <DebuggerStepThrough()>
        Get
            Return m_MasterJob
        End Get
    End Property
    Private m_MasterJob As Job

    Public Shared ReadOnly SubJobNumberDescriptor As BusinessEntityPropertyDescriptor
    <BusinessEntityPropertyDescriptor(SqlDbType.Int, IsNullable:=True)>
    Public Property SubJobNumber As Integer
        <DebuggerStepThrough()>
        Get
            ' The backing field is nullable, so a job whose number was never loaded reads as 0. A
            ' loaded 0 also reads as 0.
            Return m_SubJobNumber.GetValueOrDefault()
        End Get
        Set(value As Integer)
            ' Assignment is accepted only while IsLoading is True. Any later attempt throws
            ' InvalidOperationException, so the number can come only from loading.
            If Me.IsLoading = True Then
                m_SubJobNumber = value
            Else
                Throw New InvalidOperationException("Job.SubJobNumber can only be set while the Job isLoading.")
            End If
        End Set
    End Property
    Private m_SubJobNumber As System.Nullable(Of Integer)

    Public Shared ReadOnly ClientDescriptor As BusinessEntityPropertyDescriptor
    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="ClientID"),
     FenvoRix.Foundation.PropertyPermissionToken(PermissionCodeEnum.ReassignJob)>
    Public Property Client As Client
        <DebuggerStepThrough()>
        Get
            Return m_Client
        End Get
        <DebuggerStepThrough()>
        Set(value As Client)
            ' The check is by reference, so assigning a different Client object with the same data
            ' still counts as a change.
            If m_Client IsNot value Then
                OnPropertyChanging()
                m_Client = value
                OnPropertyChanged(ClientDescriptor)
                ' ClientName, ClientEntityCode and ClientSingleLineAddress are all computed from
                ' Client, so each is notified along with it.
                OnPropertyChanged(ClientNameDescriptor)
                OnPropertyChanged(ClientEntityCodeDescriptor)
                OnPropertyChanged(ClientSingleLineAddressDescriptor)
            End If
        End Set
    End Property
    Private m_Client As Client

    Public Shared ReadOnly ClientNameDescriptor As BusinessEntityPropertyDescriptor
    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property ClientName() As String
        Get
            ' A missing client gives an empty string instead of an exception. ClientEntityCode and
            ' ClientSingleLineAddress follow the same rule.
            If Me.Client Is Nothing Then
                Return String.Empty
            Else
                Return Me.Client.OrganisationName
            End If
        End Get
    End Property

    Public Shared ReadOnly ClientEntityCodeDescriptor As BusinessEntityPropertyDescriptor
    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property ClientEntityCode() As String
        Get
            If Me.Client Is Nothing Then
                Return String.Empty
            Else
                Return Me.Client.EntityCode
            End If
        End Get
    End Property

    Public Shared ReadOnly ClientSingleLineAddressDescriptor As BusinessEntityPropertyDescriptor

    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property ClientSingleLineAddress As String
        Get
            If Me.Client Is Nothing Then
                Return String.Empty
            Else
                ' Only Client is checked for Nothing here, so WorkAddress is dereferenced
                ' directly.
                Return Me.Client.WorkAddress.SingleLineAddress
            End If
        End Get
    End Property

    Public Shared ReadOnly RegionDescriptor As BusinessEntityPropertyDescriptor
    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="RegionID", IsNullable:=True)>
    Public Property Region As Region
        <DebuggerStepThrough()>
        Get
            Return m_Region
        End Get
        Set(value As Region)
            ' The Region setter compares by reference and calls ValidateRegionProperty after the
            ' new region is stored and before listeners are notified.
            If value IsNot m_Region Then
                OnPropertyChanging()
                m_Region = value
                ValidateRegionProperty()
                OnPropertyChanged(RegionDescriptor)
            End If
        End Set
    End Property
    Private m_Region As Region

    Public ReadOnly Property RegionDescription() As String
        Get
            If Me.Region IsNot Nothing Then
                Return Me.Region.Description
            Else
                ' Without a region, the description comes from the shared Region.EmptyRegion, so
                ' callers always get that object's description and never Nothing.
                Return FenvoRix.OnSiteBusinessEntities.Region.EmptyRegion.Description
            End If
        End Get
    End Property

    Public Shared ReadOnly DatabuildCodeDescriptor As BusinessEntityPropertyDescriptor
    <BusinessEntityPropertyDescriptor(SqlDbType.VarChar, MaxLength:=8, IsNullable:=True),
     FenvoRix.Foundation.PropertyPermissionToken(PermissionCodeEnum.EditStandardPricing)>
    Public Property DatabuildCode As String
        <DebuggerStepThrough()>
        Get
            Return m_DatabuildCode
        End Get
        Set(value As String)
            ' Same trim-then-compare rule as ContractNo. ValidateStringProperty then checks the
            ' stored value against the attribute's 8-character limit.
            If String.IsNullOrEmpty(value) = False Then value = value.Trim()
            If m_DatabuildCode <> value Then
                OnPropertyChanging()
                m_DatabuildCode = value
                ValidateStringProperty(DatabuildCodeDescriptor, DatabuildCode)
                OnPropertyChanged(DatabuildCodeDescriptor)
            End If
        End Set
    End Property
    Private m_DatabuildCode As String

    Public Shared ReadOnly DatabuildCompanyDescriptor As BusinessEntityPropertyDescriptor

    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=50, IsNullable:=True)>
    Public Property DatabuildCompany As String
        Get
            Return m_DatabuildCompany
        End Get
        Set(value As String)
            If String.IsNullOrEmpty(value) = False Then value = value.Trim()
            If m_DatabuildCompany <> value Then
                OnPropertyChanging()
                m_DatabuildCompany = value
                ValidateStringProperty(DatabuildCompanyDescriptor, DatabuildCompany)
                OnPropertyChanged(DatabuildCompanyDescriptor)
            End If
        End Set
    End Property
    Private m_DatabuildCompany As String

    Public Shared ReadOnly GatewayProblemDescriptor As BusinessEntityPropertyDescriptor
    <BusinessEntityPropertyDescriptor(SqlDbType.VarChar, MaxLength:=1000, IsNullable:=True)>
    Public Property GatewayProblem() As String
        <DebuggerStepThrough()>
        Get
            Return m_GatewayProblem
        End Get
        Set(value As String)
            ' The gateway problem text is trimmed and checked against its descriptor (VarChar, up
            ' to 1000 characters) after it is stored.
            If String.IsNullOrEmpty(value) = False Then value = value.Trim()
            If m_GatewayProblem <> value Then
                OnPropertyChanging()
                m_GatewayProblem = value
                ValidateStringProperty(GatewayProblemDescriptor, GatewayProblem)
                OnPropertyChanged(GatewayProblemDescriptor)
            End If
        End Set
    End Property
    Private m_GatewayProblem As String

    Public Shared ReadOnly GatewayWithProblemDescriptor As BusinessEntityPropertyDescriptor
    <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
    Public Property GatewayWithProblem() As GatewayApplicationEnum
        <DebuggerStepThrough()>
        Get
            Return m_GatewayWithProblem
        End Get
        Set(value As GatewayApplicationEnum)
            If value <> m_GatewayWithProblem Then
                OnPropertyChanging()
                m_GatewayWithProblem = value
                OnPropertyChanged(GatewayWithProblemDescriptor)
            End If
        End Set
    End Property
    ''' <summary>
    ''' 0 is the default enum value before any gateway problem is recorded. The setter compares enum
    ''' values, not references.
    ''' </summary>
    Private m_GatewayWithProblem As GatewayApplicationEnum = 0

    Public ReadOnly Property ContractStartDateDisplay() As String
        Get
            ' ContractStartDate is nullable. Nothing is shown as "N/A"; otherwise the culture's
            ' short date format is used. ContractEndDateDisplay works the same way.
            Dim startDate = Me.ContractStartDate
            If startDate Is Nothing Then
                Return "N/A"
            Else
                Return startDate.Value.ToShortDateString()
            End If
        End Get
    End Property

    Public ReadOnly Property ContractEndDateDisplay() As String
        Get
            Dim endDate = Me.ContractEndDate
            If endDate Is Nothing Then
                Return "N/A"
            Else
                Return endDate.Value.ToShortDateString()
            End If
        End Get
    End Property

    Public ReadOnly Property ContractDurationDisplay() As String
        Get
            ' Three outcomes. A duration of 12 with UseWorkDaysForContractDates True gives "12
            ' work days". With no duration, NoContract gives "N/A", and any other calculation
            ' gives "Not Started".
            Dim ContractDurationDays = Me.ContractDuration()
            If ContractDurationDays IsNot Nothing Then
                Return ContractDurationDays.ToString() & " " & If(Options.UseWorkDaysForContractDates, "work", "calendar") & " days"
            ElseIf Me.ContractCalculation = Workflow.ContractCalculationEnum.NoContract Then
                Return "N/A"
            Else
                Return "Not Started"
            End If
        End Get
    End Property

    Public ReadOnly Property ContractDurationDisplayInteger() As Integer?
        Get
            Dim durationDays = Me.ContractDuration()
            ' This is the numeric counterpart of ContractDurationDisplay. With no duration and a
            ' calculation other than NoContract, the result is 0 ("Not Started"). With NoContract
            ' and no duration, the result is Nothing. Otherwise the duration itself is returned,
            ' for example 12.
            If durationDays Is Nothing And Me.ContractCalculation <> Workflow.ContractCalculationEnum.NoContract Then
                Return 0
            Else
                Return durationDays
            End If
        End Get
    End Property

    Public Shared ReadOnly ContractValueExGSTDescriptor As BusinessEntityPropertyDescriptor
    <BusinessEntityPropertyDescriptor(SqlDbType.Money, MaxLength:=20, MinDecimalValue:=-10000000, MaxDecimalValue:=10000000000, FriendlyName:="Contract Value Ex GST", Scale:=3)>
    Public Property ContractValueExGST As Decimal
        Get
            Return m_ContractValueExGST
        End Get
        Set(value As Decimal)
            If m_ContractValueExGST <> value Then
                ' The auto-update decision is read before OnPropertyChanging and the assignment,
                ' so it reflects the state that existed before this change.
                Dim autoUpdateGst = ShouldAutoUpdateContractValueForGst()
                OnPropertyChanging()
                ' The value is rounded to the descriptor's Scale of 3 with Math.Round's default
                ' to-even rule. For example, 1.0005 becomes 1.000. The change check above compares
                ' the unrounded input, so setting 10.1234 over a stored 10.123 still passes it.
                m_ContractValueExGST = Math.Round(value, ContractValueExGSTDescriptor.Scale)
                ValidateDecimalProperty(ContractValueExGSTDescriptor, ContractValueExGST, False)
                OnPropertyChanged(ContractValueExGSTDescriptor)
                ' When the earlier check returned True, SetContractValueIncGST runs after the Ex
                ' GST value is stored and notified, so it sees the new value.
                If autoUpdateGst = True Then
                    SetContractValueIncGST()
                End If
            End If
        End Set
    End Property
    Private m_ContractValueExGST As Decimal

    Public Shared ReadOnly ContractValueIncGSTDescriptor As BusinessEntityPropertyDescriptor
    <BusinessEntityPropertyDescriptor(SqlDbType.Money, MaxLength:=20, MinDecimalValue:=-10000000, MaxDecimalValue:=10000000000, FriendlyName:="Contract Value Inc GST", Scale:=3)>
    Public Property ContractValueIncGST As Decimal
        Get
            Return m_ContractValueIncGST
        End Get
        Set(value As Decimal)
            ' Mirror of ContractValueExGST. The flag is read first, the value is rounded to 3
            ' decimals and validated, and when the flag is True, SetContractValueExGST then
            ' updates the other side.
            If m_ContractValueIncGST <> value Then
                Dim autoUpdateGst = ShouldAutoUpdateContractValueForGst()
                OnPropertyChanging()
                m_ContractValueIncGST = Math.Round(value, ContractValueIncGSTDescriptor.Scale)
                ValidateDecimalProperty(ContractValueIncGSTDescriptor, ContractValueIncGST, False)
                OnPropertyChanged(ContractValueIncGSTDescriptor)
                If autoUpdateGst = True Then
                    SetContractValueExGST()
                End If
            End If
        End Set
    End Property
    Private m_ContractValueIncGST As Decimal

    Public Shared ReadOnly HoldEndDateDescrpitor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Job, Date?)(Function(j) j.HoldEndDate)
    <BusinessEntityPropertyDescriptor(SqlDbType.DateTime, IsNullable:=True)>
    Public Property HoldEndDate As Date?
        Get
            Return m_HoldEndDate
        End Get
        Set(value As Date?)
            ' Object.Equals on the nullable dates treats two Nothing values as equal, so clearing
            ' an already empty date raises nothing. Only OnPropertyChanged is raised here.
            If Object.Equals(m_HoldEndDate, value) = False Then
                m_HoldEndDate = value
                OnPropertyChanged(HoldEndDateDescrpitor)
            End If
        End Set
    End Property
    Private m_HoldEndDate As Date?

    Public Shared ReadOnly HoldStartDateDescrpitor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Job, Date?)(Function(j) j.HoldStartDate)
    <BusinessEntityPropertyDescriptor(SqlDbType.DateTime, IsNullable:=True)>
    Public Property HoldStartDate As Date?
        Get
            Return m_HoldStartDate
        End Get
        Set(value As Date?)
            If Object.Equals(m_HoldStartDate, value) = False Then
                m_HoldStartDate = value
                OnPropertyChanged(HoldStartDateDescrpitor)
            End If
        End Set
    End Property
    Private m_HoldStartDate As Date?

    Public Shared ReadOnly HoldNoteDescrpitor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Job, String)(Function(j) j.HoldNote)
    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, IsNullable:=True, MaxLength:=500)>
    Public Property HoldNote As String
        Get
            Return m_HoldNote
        End Get
        Set(value As String)
            ' String.Equals distinguishes Nothing from "", so switching between them raises a
            ' change. The note is not trimmed.
            If String.Equals(value, m_HoldNote) = False Then
                m_HoldNote = value
                OnPropertyChanged(HoldNoteDescrpitor)
            End If
        End Set
    End Property
    Private m_HoldNote As String

    Public Shared ReadOnly NextAutoVariationReferenceDescriptor As BusinessEntityPropertyDescriptor
    <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
    Public Property NextAutoVariationReference As Integer
        Get
            Return m_NextAutoVariationReference
        End Get
        Set(value As Integer)
            ' Object.Equals on the two boxed Integers compares their values. An unchanged number
            ' therefore raises no notifications.
            If Object.Equals(value, m_NextAutoVariationReference) = False Then
                OnPropertyChanging()
                m_NextAutoVariationReference = value
                OnPropertyChanged(NextAutoVariationReferenceDescriptor)
            End If
        End Set
    End Property
    Private m_NextAutoVariationReference As Integer

    Public Shared ReadOnly SubJobRelationshipDescriptor As BusinessEntityPropertyDescriptor
    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, IsForeignKey:=True, IsNullable:=True, DatabaseColumnName:="SubJobRelationshipID")>
    Public Property SubJobRelationship As SubJobRelationship
        Get
            ' The relationship is exposed only for a master job. For any other job the getter
            ' returns Nothing without touching the backing field.
            If IsMasterJob() = False Then Return Nothing

            ' EnsureSubJobRelationshipIsLateloaded runs before the field is read, so the returned
            ' value is the one present after that call.
            EnsureSubJobRelationshipIsLateloaded(Nothing, Nothing)
            Return m_SubJobRelationship
        End Get
        Set(value As SubJobRelationship)
            ' The setter keeps two stores: the object in m_SubJobRelationship and its key in
            ' m_SubJobRelationshipID. Both the object equivalence and the key are compared.
            Dim referencesAreNotEquivalent = Not IDataKeySupport.Equivalent(m_SubJobRelationship, value)
            Dim primaryKeysAreNotEqual = Not Object.Equals(value?.PrimaryKey, m_SubJobRelationshipID.GetValueOrDefault())
            ' This is a real change when the key differs and no object is cached, or when the
            ' object is not equivalent. In that case the object and key are both replaced,
            ' validated and notified.
            If (primaryKeysAreNotEqual And m_SubJobRelationship Is Nothing) Or referencesAreNotEquivalent Then
                m_SubJobRelationship = value
                m_SubJobRelationshipID = value?.PrimaryKey
                ValidateSubJobRelationship()
                OnPropertyChanged(SubJobRelationshipDescriptor)
            ElseIf (primaryKeysAreNotEqual = False And m_SubJobRelationship Is Nothing) Then
                m_SubJobRelationship = value
            End If
        End Set
    End Property
    Private m_SubJobRelationship As SubJobRelationship
    Private m_SubJobRelationshipID As Guid?

    Public Shared ReadOnly SubJobSequenceDescrpitor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Job, Integer?)(Function(j) j.SubJobSequence)
    <BusinessEntityPropertyDescriptor(SqlDbType.Int, IsNullable:=True)>
    Public Property SubJobSequence As Integer?
        Get
            Return m_SubJobSequence
        End Get
        Set(value As Integer?)
            If Object.Equals(m_SubJobSequence, value) = False Then
                m_SubJobSequence = value
                OnPropertyChanged(SubJobSequenceDescrpitor)
            End If
        End Set
    End Property
    Private m_SubJobSequence As Integer?

#End Region

#Region " Workflow "

    Public Shared ReadOnly DefectActivtiesDescriptor As BusinessEntityPropertyDescriptor
    ''' <summary>
    ''' Created by a field initialiser with this Job as owner and a fixed name. As a WithEvents
    ''' field, it can have its events handled through Handles clauses.
    ''' </summary>
    Private WithEvents m_DefectActivities As New WorkflowActivityList(Of DefectActivity)(Me) With {.Name = "Defect Activities Collection"}

    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property DefectActivities As SequencedActivityList(Of DefectActivity)
        Get
            Return m_DefectActivities
        End Get
    End Property

    Public Shared ReadOnly ClientInquirersDescriptor As BusinessEntityPropertyDescriptor
    Private m_ClientInquirers As BusinessEntityCollection(Of ClientJobEnquiry)

    Public Shared ReadOnly DocumentDatabuildUdfLinksDescriptor As BusinessEntityPropertyDescriptor
    Private m_DocumentDatabuildUdfLinks As PersistedList(Of JobDocumentDatabuildUdf)

#End Region

#Region " Workflow Members "

    Public Shared ReadOnly LocationsDescriptor As BusinessEntityPropertyDescriptor
    Private m_Locations As Location.LocationReferenceCollection

    Public Shared ReadOnly PersonInquirersDescriptor As BusinessEntityPropertyDescriptor
    Private m_PersonInquirers As BusinessEntityCollection(Of PersonJobEnquiry)

    Public Shared ReadOnly PersonRelationshipsDescriptor As BusinessEntityPropertyDescriptor
    Private m_PersonRelationships As BusinessEntityCollection(Of PersonJobRelationship)

    Public Shared ReadOnly StoppageRequestsDescriptor As BusinessEntityPropertyDescriptor
    Private m_StoppageRequests As BusinessEntityCollection(Of JobStoppageRequest)

#End Region

#Region " SubJobs "

    Private m_InnerSubJobs As SubJobCollection

#End Region

#Region " Variations "

    Public Shared ReadOnly VariationsDescriptor As BusinessEntityPropertyDescriptor
    Private WithEvents m_Variations As VariationCollection
    Private m_VariationsWhileJobIsLoading As VariationCollection

#End Region

    Public Shared ReadOnly AcceptedVariationsCountDescriptor As BusinessEntityPropertyDescriptor

    Public Shared ReadOnly BaselineProgressStateDescriptor As BusinessEntityPropertyDescriptor

    Public Shared ReadOnly ContractProgressStateDescriptor As BusinessEntityPropertyDescriptor

    Public Shared ReadOnly PreferredRelativeToContractInCalendarDaysDescriptor As BusinessEntityPropertyDescriptor

    Public Shared ReadOnly PreferredRelativeToContractInWorkDaysDescriptor As BusinessEntityPropertyDescriptor

    Public Shared ReadOnly StoppageCountDescriptor As BusinessEntityPropertyDescriptor

    Public Shared ReadOnly TotalAcceptedVariationsCostDescriptor As BusinessEntityPropertyDescriptor

    Public Shared ReadOnly TotalStoppageDaysDescriptor As BusinessEntityPropertyDescriptor

    Public Shared ReadOnly MaximumActivityPreferredCompletionDateDescriptor As BusinessEntityPropertyDescriptor
    Private m_EndDate As Date

#Region " Documents "

    Public Const DOCUMENT_CONTAINER_PREFIX As String = "J"

    Public Shared ReadOnly DocumentContainerDescriptionDescriptor As BusinessEntityPropertyDescriptor

    Public Shared ReadOnly DocumentContainerIDDescriptor As BusinessEntityPropertyDescriptor

    Public Shared ReadOnly DocumentDirectoryNumberDescriptor As BusinessEntityPropertyDescriptor
    Private m_DocumentDirectoryNumber As New WriteOnce(Of Integer)

#End Region

#Region " Messages "

    Private m_JobMessages As MessageCollection(Of Message) = Nothing

    Public Shared ReadOnly MessagesDescriptor As BusinessEntityPropertyDescriptor

    Public Shared ReadOnly MessageContainerShortDescriptionDescriptor As BusinessEntityPropertyDescriptor

#End Region

#Region " Custom Control Values "

    Public Const JOB_CUSTOM_CONTROL_VALUE_DATABASE_TABLE As String = "JobCustomControlValue"

    Public Shared ReadOnly CustomControlValuesDescriptor As BusinessEntityPropertyDescriptor
    Private m_CustomControlValues As CustomControlValueCollection

#End Region

#Region " Databuild Claims "

    Private m_DatabuildClaimSchedule As BusinessEntityCollection(Of JobDatabuildClaimStage)

#End Region

#Region " Databuild Orders "

    Private m_DatabuildOrders As BusinessEntityCollection(Of JobDatabuildOrder)

#End Region

#Region " Orders "

    Private m_Orders As BusinessEntityCollection(Of JobOrder)

#End Region

#Region " Methods "

#Region " Sub Jobs "

    ''' <summary>
    ''' Each method descriptor is built with NameOf, so renaming the method also updates the name
    ''' the descriptor carries.
    ''' </summary>
    Public Shared ReadOnly AddExistingJobAsSubJobDescriptor As New BusinessEntityMethodDescriptor(NameOf(AddExistingJobAsSubJob))

    Public Shared ReadOnly AddNewSubJobDescriptor As New BusinessEntityMethodDescriptor(NameOf(AddNewSubJob))

    Public Shared ReadOnly MoveExistingSubJobDescriptor As New BusinessEntityMethodDescriptor(NameOf(MoveExistingSubJob))

    Public Shared ReadOnly MoveSubJobUpDescriptor As New BusinessEntityMethodDescriptor(NameOf(MoveSubJobUp))

    Public Shared ReadOnly MoveSubJobDownDescriptor As New BusinessEntityMethodDescriptor(NameOf(MoveSubJobDown))

#End Region

#Region " Behaviours "

    Public Shared ReadOnly JobDatabuildCode_GenerateDescriptor As New BusinessEntityMethodDescriptor(NameOf(JobDatabuildCode_Generate))

#End Region

#End Region

#Region " Persistence "

    Public Const JOB_DATABASE_TABLE As String = "Jobs"
    Public Const JOB_ACTIVITY_UPDATE_AUDIT_DATABASE_TABLE As String = "JobActivityUpdateAudit"

    ''' <summary>
    ''' The save flags start as False for every new instance.
    ''' </summary>
    Private m_CancelingSaveData As Boolean = False
    Private m_EndingSaveData As Boolean = False

#End Region

    Private Const ADDRESS_SYNCHRONISED_BY_GATEWAY_VALUE As String = "AddressGateaway"

    ''' <summary>
    ''' This descriptor is built by hand from a name and a type instead of from a property
    ''' attribute. The descriptor below also maps its Name to a different ColumnName.
    ''' </summary>
    Public Shared ReadOnly HalcyonJobIDColumn As New BusinessEntityPropertyDescriptor With {.Name = "JobID", .DataType = GetType(Guid)}
    ''' <summary>
    ''' The <see cref="Date"/> when the activities for this job were last updated in Halcyon.
    ''' </summary>
    Public Shared ReadOnly HalcyonActivityLastUpdatedOn As New BusinessEntityPropertyDescriptor With {.Name = "ActivityLastUpdatedOn", .ColumnName = "ActivityLastUpdatedOnUTC", .DataType = GetType(Date)}

#Region " Location "

    Public Const JOB_LOCATION_DATABASE_TABLE As String = "JobLocation"

    ''' <summary>
    ''' Hand-built column descriptors for the JobID and LocationID columns, declared next to the
    ''' JOB_LOCATION_DATABASE_TABLE name.
    ''' </summary>
    Public Shared ReadOnly JobLocationJobIDColumn As New BusinessEntityPropertyDescriptor With {.Name = "JobID", .DataType = GetType(Guid)}

    Public Shared ReadOnly JobLocationLocationIDColumn As New BusinessEntityPropertyDescriptor With {.Name = "LocationID", .DataType = GetType(Guid)}

#End Region

End Class
