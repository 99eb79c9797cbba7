' Job resolves email recipients for the job, works out how each recipient relates to it, and shows
' early/late progress according to the global option. It also late-loads the databuild claim
' schedule and the order collections, validates job details, and converts the contract value
' between GST-inclusive and GST-exclusive amounts. The email methods share one lookup pattern: ask
' the base workflow first, then each related collection in a fixed order, and fall back to the
' Client last. Several members read the m_ fields directly instead of the properties. They skip
' collections that were never loaded, so validating or recalculating does not force a database
' load.
Imports System.ComponentModel
Imports System.Drawing
Imports FenvoRix.Foundation
Imports System.Threading
Imports System.Collections.ObjectModel
Imports System.Data.SqlClient
Imports System.Text

Partial Public Class Job
    Inherits ProductionWorkflow(Of JobActivity)
    Implements IMessageContainer, OfflineSyncLog.IOfflineSynchronisable, ICustomControlValueContainer, IRootDocumentContainer

    ''' <summary>
    ''' Recipients are gathered in a fixed order: base workflow, custom controls, defect activities,
    ''' variations, client and person inquirers, client, then person relationships. Distinct keeps
    ''' the first occurrence for each data key, so when two sources hold the same recipient, the
    ''' container from the earlier source is the one returned. Distinct runs lazily when the result
    ''' is enumerated.
    ''' </summary>
    Public Overrides Function GenerateEmailRecipientsWithContainer() As IEnumerable(Of EmailRecipientWithContainer)
        Dim allRecipients As New List(Of EmailRecipientWithContainer)(MyBase.GenerateEmailRecipientsWithContainer())

        ' add the recipients given to us by our custom controls
        allRecipients.AddRange(GetCustomControlEmailContainers())

        ' add the defect activity related email recipients
        allRecipients.AddRange(DefectActivities.SelectMany(Function(da) da.GetEmailRecipients))
        allRecipients.AddRange(Variations.SelectMany(Function(da) da.GenerateEmailRecipientsWithContainer))

        ' NOTE - we don't use ClientCompany here - the client in this instance is actually the client on our Job. It 
        ' represents anyone we have contacted to discuss the job in relation to the notification event we are talking
        ' about.
        ' We are really dealing with our contacts on the job here, not those that someone has been contacting using
        ' our email system from the notification screens.
        allRecipients.AddRange(ClientInquirers.SelectMany(Function(i) i.GetEmailRecipients))
        allRecipients.AddRange(PersonInquirers.SelectMany(Function(i) i.GetEmailRecipients))

        ' add related people
        allRecipients.AddRange(Client.GenerateEmailRecipientsWithContainer())

        ' Person relationships come last, so a person also reached through the client or an
        ' inquirer keeps that earlier container after Distinct.
        allRecipients.AddRange(PersonRelationships.SelectMany(Function(pr) pr.GetEmailRecipientObjects))

        ' removes duplicate items from the collection
        Return allRecipients.Distinct(GetComparerByDataKey)
    End Function

    ''' <summary>
    ''' Priority chain for the description: the base result wins if it is non-empty, then the first
    ''' non-empty result among person relationships, then whatever the Client returns, which may
    ''' itself be empty or Nothing.
    ''' </summary>
    Public Overrides Function CalculateEmailRecipientRelationshipDescription(ByVal emailRecipient As EmailRecipientWithContainer) As String
        Dim relationship = MyBase.CalculateEmailRecipientRelationshipDescription(emailRecipient)
        If Not String.IsNullOrEmpty(relationship) Then
            Return relationship
        End If

        ' Select is lazy, so FirstOrDefault stops calling relationships as soon as one returns a
        ' non-empty description.
        relationship = PersonRelationships.Select(Function(pr) pr.CalculateEmailRecipientRelationshipDescription(emailRecipient)).FirstOrDefault(Function(rr) Not String.IsNullOrEmpty(rr))
        If Not String.IsNullOrEmpty(relationship) Then
            Return relationship
        End If

        Return Client.CalculateEmailRecipientRelationshipDescription(emailRecipient)
    End Function

    ''' <summary>
    ''' The first source that returns anything other than NoContactType wins. The sources are
    ''' checked in this order: base, activities, person relationships, variations, client inquirers,
    ''' person inquirers, and finally the client. Person relationships take the bare EmailRecipient
    ''' and return a nullable. Any value they give ends the search, even NoContactType, so later
    ''' sources are not consulted for that recipient.
    ''' </summary>
    Public Overrides Function CalculateEmailRecipientRelationshipType(ByVal emailRecipientContainer As EmailRecipientWithContainer) As EmailRecipient.EmailSource
        Dim emailType = MyBase.CalculateEmailRecipientRelationshipType(emailRecipientContainer)
        If emailType <> EmailRecipient.EmailSource.NoContactType Then
            Return emailType
        End If

        For Each activity In Activities
            emailType = activity.CalculateEmailRecipientRelationshipType(emailRecipientContainer)
            If emailType <> EmailRecipient.EmailSource.NoContactType Then
                Return emailType
            End If
        Next

        For Each relation In PersonRelationships
            Dim nullableType = relation.CalculateEmailRecipientRelationshipType(emailRecipientContainer.EmailRecipient)
            If nullableType.HasValue Then
                Return nullableType.Value
            End If
        Next

        For Each variation In Variations
            emailType = variation.CalculateEmailRecipientRelationshipType(emailRecipientContainer)
            If emailType <> EmailRecipient.EmailSource.NoContactType Then
                Return emailType
            End If
        Next

        For Each cj In ClientInquirers
            emailType = cj.CalculateEmailRecipientRelationshipType(emailRecipientContainer)
            If emailType <> EmailRecipient.EmailSource.NoContactType Then
                Return emailType
            End If
        Next

        For Each otherPerson In PersonInquirers
            emailType = otherPerson.CalculateEmailRecipientRelationshipType(emailRecipientContainer)
            If emailType <> EmailRecipient.EmailSource.NoContactType Then
                Return emailType
            End If
        Next

        ' Nothing found so far so check the client - again the client can have multiple relationships attached to it.
        emailType = Client.CalculateEmailRecipientRelationshipType(emailRecipientContainer)
        ' The client's answer is returned unchanged, so NoContactType comes back when no source
        ' recognised the recipient.
        Return emailType
    End Function

    ''' <summary>
    ''' A person relationship that yields a value decides the suffix on its own, and only the first
    ''' such relationship counts. Otherwise the base and client suffixes are combined with a bitwise
    ''' Or. If the base reports one flag and the client another, the result carries both.
    ''' </summary>
    Public Overrides Function CalculateAssignedCategorySuffixes(emailRecipientWithContainer As EmailRecipientWithContainer) As EmailRecipientWithContainer.CategorySuffixType
        Dim selfCategorySuffix = PersonRelationships.Select(Function(r) r.CalculateAssignedCategorySuffixes(emailRecipientWithContainer.EmailRecipient)).FirstOrDefault(Function(acs) acs.HasValue)
        If Not selfCategorySuffix.HasValue Then Return MyBase.CalculateAssignedCategorySuffixes(emailRecipientWithContainer) Or Client.CalculateAssignedCategorySuffixes(emailRecipientWithContainer)

        Return selfCategorySuffix.Value
    End Function

#Region "Custom Control Values"

    Public ReadOnly Property CustomControlValueDatabaseTable As String Implements ICustomControlValueContainer.CustomControlValueDatabaseTable
        Get
            Return JOB_CUSTOM_CONTROL_VALUE_DATABASE_TABLE
        End Get
    End Property

    ''' <summary>
    ''' The first read triggers the late load, passing no connection or transaction. Later reads
    ''' return the same collection.
    ''' </summary>
    Public ReadOnly Property CustomControlValues As CustomControlValueCollection Implements ICustomControlValueContainer.CustomControlValues
        Get
            If m_CustomControlValues Is Nothing Then EnsureCustomControlValuesAreLateLoaded(Nothing, Nothing)
            Return m_CustomControlValues
        End Get
    End Property

    ''' <summary>
    ''' Custom control values on a job are always editable.
    ''' </summary>
    Public Function AreCustomControlValuesReadOnly() As Boolean Implements ICustomControlValueContainer.AreCustomControlValuesReadOnly
        Return False
    End Function

    ''' <summary>
    ''' Runs the action on every custom control value the job holds. Values never loaded are not
    ''' loaded by this.
    ''' </summary>
    Private Sub EnumerateAllCustomControls(action As Action(Of CustomControlValue))
        If m_CustomControlValues Is Nothing Then Exit Sub
        For Each ccv In m_CustomControlValues
            action(ccv)
        Next
    End Sub

#End Region

    ''' <summary>
    ''' Only BaselineEndDate selects the baseline state. Every other option value falls through to
    ''' the contract state. The value, friendly names and tooltips below all branch on this same
    ''' option, so they stay consistent with each other.
    ''' </summary>
    Public ReadOnly Property PreferredProgressStatusFlag As TimelineProgressStatusEnum
        Get
            Select Case Options.JobEarlyLateCalculationDateOption
                Case JobEarlyLateCalculationDatesEnum.BaselineEndDate
                    Return BaselineProgressState
                Case Else
                    Return ContractProgressState

            End Select
        End Get
    End Property


    ''' <summary>
    ''' Work-day offset, possibly Nothing, taken from the baseline or contract figure using the same
    ''' option switch as PreferredProgressStatusFlag.
    ''' </summary>
    Public ReadOnly Property ProgressStatusValue As System.Nullable(Of Integer)
        Get
            Select Case Options.JobEarlyLateCalculationDateOption
                Case JobEarlyLateCalculationDatesEnum.BaselineEndDate
                    Return PreferredRelativeToBaselineInWorkDays
                Case Else
                    Return PreferredRelativeToContractInWorkDays
            End Select
        End Get
    End Property

    Public ReadOnly Property SubJobRelationshipDescription As String
        Get
            Return If(SubJobRelationship IsNot Nothing, SubJobRelationship.Description, Nothing)
        End Get
    End Property

    Public ReadOnly Property MasterJobRelationshipDescription As String
        Get
            ' The relationship description lives on the master job, so a sub job reports its
            ' master's description. A job that is not a sub job returns Nothing.
            Return If(IsSubJob, MasterJob.SubJobRelationshipDescription, Nothing)
        End Get
    End Property

    ''' <summary>
    ''' Shared, so the label depends only on the global option and not on any job instance.
    ''' </summary>
    Public Shared Function GetPreferredProgressStatusFlagFriendlyName() As String
        Select Case Options.JobEarlyLateCalculationDateOption
            Case JobEarlyLateCalculationDatesEnum.BaselineEndDate
                Return "Baseline On-Time"
            Case Else
                Return "Contract On-Time"

        End Select
    End Function

    Public Shared Function GetPreferredProgressStatusFlagShortFriendlyName() As String
        Select Case Options.JobEarlyLateCalculationDateOption
            Case JobEarlyLateCalculationDatesEnum.BaselineEndDate
                Return "B-O-T"
            Case Else
                Return "C-O-T"

        End Select
    End Function

    ''' <summary>
    ''' Column headers are fixed and do not follow the early/late option.
    ''' </summary>
    Public Shared Function GetPreferredProgressStatusColumnHeader() As String
        Return "Days Early/Late"
    End Function

    Public Shared Function GetPreferredProgressStatusShortColumnHeader() As String
        Return "Days Late"
    End Function

    Public Function GetPreferredProgressStatusValueToolTip() As String
        Select Case Options.JobEarlyLateCalculationDateOption
            Case JobEarlyLateCalculationDatesEnum.BaselineEndDate
                Return "Number of Working days ahead or behind the Baseline."
            Case Else
                Return "Number of Working days ahead or behind the Contract End Date."
        End Select
    End Function

    ''' <summary>
    ''' Maps the current option to a header light and reuses GetJobHeaderLightTooltip, so the flag
    ''' tooltip always matches the header light tooltip.
    ''' </summary>
    Public Function GetPreferredProgressStatusFlagTooltip() As String
        Select Case Options.JobEarlyLateCalculationDateOption
            Case JobEarlyLateCalculationDatesEnum.BaselineEndDate
                Return GetJobHeaderLightTooltip(JobHeaderLightsEnum.BaselineOnTime)
            Case Else
                Return GetJobHeaderLightTooltip(JobHeaderLightsEnum.ContractOnTime)
        End Select
    End Function

    ''' <summary>
    ''' Baseline text comes from GetBaselineOnTimeTooltip. Contract text is built here as three
    ''' lines: title, comparison date, and completion date. The comparison date shows N/A while the
    ''' contract comparison selection is inactive. Any other light returns Nothing.
    ''' </summary>
    Public Function GetJobHeaderLightTooltip(jobHeaderLight As JobHeaderLightsEnum) As String
        Select Case jobHeaderLight
            Case JobHeaderLightsEnum.BaselineOnTime
                Return GetBaselineOnTimeTooltip()
            Case JobHeaderLightsEnum.ContractOnTime
                Dim sb As New StringBuilder(128)

                sb.Append($"Contract On-Time:").AppendLine()
                sb.Append($"Job Contract End Comparison Date: ").AppendLine(If(IsContractComparisonSelectionActive, ContractEndComparisonDate.ToShortDateString, "N/A"))
                sb.Append($"Job Contract Completion Date: ").AppendLine(ContractEndDateDisplay)

                Return sb.ToString
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' The first access loads the schedule using a new connection. Later accesses return the cached
    ''' collection.
    ''' </summary>
    Public ReadOnly Property DatabuildClaimSchedule As BusinessEntityCollection(Of JobDatabuildClaimStage)
        Get
            If m_DatabuildClaimSchedule Is Nothing Then EnsureDatabuildClaimScheduleItemsAreLateLoaded()
            Return m_DatabuildClaimSchedule
        End Get
    End Property

    Public ReadOnly Property DatabuildOrders As BusinessEntityCollection(Of JobDatabuildOrder)
        Get
            If m_DatabuildOrders Is Nothing Then EnsureDatabuildOrdersAreLateLoaded()
            Return m_DatabuildOrders
        End Get
    End Property

    Public ReadOnly Property Orders As BusinessEntityCollection(Of JobOrder)
        Get
            If m_Orders Is Nothing Then EnsureOrdersAreLateLoaded()
            Return m_Orders
        End Get
    End Property

    ''' <summary>
    ''' Runs only when synchronised with the databuild gateway and the orders are already loaded and
    ''' non-empty. The AndAlso means DatabuildOrders is read only after m_DatabuildOrders is known
    ''' to be set, so this check never triggers a late load.
    ''' </summary>
    Private Sub ReCalculateJobDatabuildOrderDeliveryDates()
        ' its possible we are working with a new job - Deserialized/JobGateway instance and we know there will be no 
        ' orders as no work has been done yet (as we haven't been saved) So we avoid eager loading and just return.
        If OnSiteBusinessEntityBase.Options.SynchronisedWithDatabuildGateway And (m_DatabuildOrders IsNot Nothing AndAlso DatabuildOrders.Any) Then

            ' These are the service types that have at least one order, compared by service type
            ' ID, not by reference.
            Dim servicesOrderedOnSite = DatabuildOrders.Select(Function(o) o.ServiceType).Distinct(ServiceType.GetComparerByServiceTypeID)

            ' For each ordered service type, takes the latest PreferredStartDate among activities
            ' of that type. Example: two activities of one type starting on day 3 and day 10 give
            ' a MaxDate of day 10. Every order of that type then gets day 10 as its delivery date.
            Dim serviceTypesPerDateWorkCarriedout = Activities.Where(Function(a) servicesOrderedOnSite.Contains(a.Service.Type)).
                                                    GroupBy(Function(a) a.Service.Type, ServiceType.GetComparerByServiceTypeID).
                                                    Select(Function(g) New With {.ServiceType = g.Key, .MaxDate = g.Max(Function(a) a.PreferredStartDate)})

            For Each settingForDeliveryDate In serviceTypesPerDateWorkCarriedout
                ' Orders are matched through sort codes (see SortCodeIsInWorkCarriedOutSortCodes).
                ' Each match overwrites the date, so the last matching group in Activities order
                ' wins.
                DatabuildOrders.Where(Function(o) SortCodeIsInWorkCarriedOutSortCodes(o.ServiceType.PrimaryKey, settingForDeliveryDate.ServiceType.PrimaryKey)).ToList.ForEach(Sub(x)
                                                                                                                                                                                  x.DeliveryDate = settingForDeliveryDate.MaxDate
                                                                                                                                                                              End Sub)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Service types hold no sort codes of their own, so a service type's key is its only sort
    ''' code: an order's service type counts as carried out when it is the activity's service type.
    ''' </summary>
    Private Shared Function SortCodeIsInWorkCarriedOutSortCodes(orderServiceTypeID As Guid, workCarriedOutServiceTypeID As Guid) As Boolean
        ' Plain ID equality; no sort code data is consulted.
        Return orderServiceTypeID = workCarriedOutServiceTypeID
    End Function

    ''' <summary>
    ''' Repeat calls return immediately. An empty collection is assigned before loading, so an
    ''' unsaved job (PersistenceState false) ends up with an empty schedule and no database access.
    ''' Without a connection, one is opened and disposed here. Otherwise the caller's connection and
    ''' transaction are used. If Load throws, the field remains the empty collection and later calls
    ''' exit early.
    ''' </summary>
    Public Sub EnsureDatabuildClaimScheduleItemsAreLateLoaded(Optional sqlConn As SqlConnection = Nothing, Optional sqlTrans As SqlTransaction = Nothing)
        If m_DatabuildClaimSchedule IsNot Nothing Then Exit Sub

        m_DatabuildClaimSchedule = New BusinessEntityCollection(Of JobDatabuildClaimStage)
        If PersistenceState Then
            If sqlConn Is Nothing Then
                Using dbCon As SqlConnection = Connectivity.GetSqlConnection()
                    dbCon.Open()
                    m_DatabuildClaimSchedule.AddRangeFromDatabase(JobDatabuildClaimStage.Load(Me, dbCon, Nothing))
                End Using
            Else
                m_DatabuildClaimSchedule.AddRangeFromDatabase(JobDatabuildClaimStage.Load(Me, sqlConn, sqlTrans))
            End If

        End If
    End Sub

    ''' <summary>
    ''' Same pattern as the claim schedule: the collection is assigned first, then filled only for
    ''' persisted jobs, on the caller's connection if one is given.
    ''' </summary>
    Public Sub EnsureDatabuildOrdersAreLateLoaded(Optional sqlConn As SqlConnection = Nothing, Optional sqlTrans As SqlTransaction = Nothing)
        If m_DatabuildOrders IsNot Nothing Then Exit Sub

        m_DatabuildOrders = New BusinessEntityCollection(Of JobDatabuildOrder)
        If PersistenceState Then
            If sqlConn Is Nothing Then
                Using dbCon As SqlConnection = Connectivity.GetSqlConnection()
                    dbCon.Open()
                    m_DatabuildOrders.AddRangeFromDatabase(JobDatabuildOrder.Load(Me, dbCon, Nothing))
                End Using
            Else
                m_DatabuildOrders.AddRangeFromDatabase(JobDatabuildOrder.Load(Me, sqlConn, sqlTrans))
            End If

        End If
    End Sub

    ''' <summary>
    ''' Unlike the two loaders above, this fills a local collection and only then publishes it.
    ''' CompareExchange stores it only if m_Orders is still Nothing, so when two threads load at
    ''' once, the first to finish wins and the other result is discarded. If the load fails,
    ''' m_Orders stays Nothing and the next access retries.
    ''' </summary>
    Public Sub EnsureOrdersAreLateLoaded(Optional sqlConn As SqlConnection = Nothing, Optional sqlTrans As SqlTransaction = Nothing)
        If m_Orders IsNot Nothing Then Exit Sub

        Dim newOrders = New BusinessEntityCollection(Of JobOrder)
        If PersistenceState Then
            If sqlConn Is Nothing Then
                Using dbCon As SqlConnection = Connectivity.GetSqlConnection()
                    dbCon.Open()
                    newOrders.AddRangeFromDatabase(JobOrder.Load(Me, dbCon, Nothing))
                End Using
            Else
                newOrders.AddRangeFromDatabase(JobOrder.Load(Me, sqlConn, sqlTrans))
            End If
        End If

        Interlocked.CompareExchange(m_Orders, newOrders, Nothing)

        Return
    End Sub


    ''' <summary>
    ''' Validation order is job fields, then variations, person relationships and the sub job
    ''' relationship. Custom control values are validated only if already loaded, because reading
    ''' CustomControlValues would otherwise load them.
    ''' </summary>
    Public Overrides Sub Validate()
        ValidateJobDetailsOnly()

        Variations.Validate()

        ValidatePersonRelationships()

        ValidateSubJobRelationship()

        If m_CustomControlValues IsNot Nothing Then CustomControlValues.Validate()
    End Sub

    Public Sub ValidateSubJobRelationship()
        ' An empty string passed to SetError clears any previous relationship error when the job
        ' is not a master or already has a relationship.
        Dim relationshipError = String.Empty

        If IsMasterJob() And SubJobRelationship Is Nothing Then
            relationshipError = "The Sub Job Relationship cannot be empty."
        End If

        SetError(SubJobRelationshipDescriptor, relationshipError)
    End Sub

    ''' <summary>
    ''' Field checks only; collections are left to Validate. The address is validated only when
    ''' loaded. Its own rules run first, then the job's address property is checked against the
    ''' result.
    ''' </summary>
    Public Sub ValidateJobDetailsOnly()
        ValidateStringProperty(ContractNoDescriptor, ContractNo)
        ValidateStringProperty(DatabuildCodeDescriptor, DatabuildCode)
        ValidateStringProperty(GatewayProblemDescriptor, GatewayProblem)
        ValidateDecimalProperty(ContractValueIncGSTDescriptor, ContractValueIncGST, False)
        ValidateDecimalProperty(ContractValueExGSTDescriptor, ContractValueExGST, False)
        ValidateRegionProperty()

        If m_Address IsNot Nothing Then
            Address.Validate()
            ValidateAddressProperty(AddressDescriptor, Address)
        End If
    End Sub

    Private Sub ValidateRegionProperty()
        ' Region is treated as missing when it is the shared EmptyRegion instance, compared by
        ' reference.
        ValidateNullableProperty(RegionDescriptor, Region Is Region.EmptyRegion)
    End Sub

    Private Sub ValidatePersonRelationships()
        ' Passing Nothing clears the error or warning. A relationship collection that was never
        ' loaded therefore always clears both.
        SetError(PersonRelationshipsDescriptor, If(m_PersonRelationships IsNot Nothing AndAlso PersonRelationships.HasErrors, "Person Relationships contains errors.", Nothing))
        SetWarning(PersonRelationshipsDescriptor, If(m_PersonRelationships IsNot Nothing AndAlso PersonRelationships.HasWarnings, "Person Relationships contains warnings.", Nothing))
    End Sub

    ''' <summary>
    ''' Looks at each relationship's Person, not the relationship itself. Returns False without
    ''' loading when relationships were never loaded. PeopleHaveWarnings follows the same rule for
    ''' warnings.
    ''' </summary>
    Public Function PeopleHaveErrors() As Boolean
        If m_PersonRelationships IsNot Nothing Then
            Return PersonRelationships.Any(Function(r) r.Person.HasErrors)
        End If
        Return False
    End Function

    Public Function PeopleHaveWarnings() As Boolean
        If m_PersonRelationships IsNot Nothing Then
            Return PersonRelationships.Any(Function(r) r.Person.HasWarnings)
        End If
        Return False
    End Function

    Public Overrides Function SupportsCrossWorkflowActivityLinking() As Boolean
        ' True if the base workflow allows cross-workflow linking, or if this job is part of a
        ' master/sub-job pair in either role.
        Return MyBase.SupportsCrossWorkflowActivityLinking() Or IsMasterJob() Or IsSubJob()
    End Function

    ''' <summary>
    ''' Fixed list of input types, one of which is a whole JobActivity sequence. The multiple-use
    ''' list below allows only JobActivity.
    ''' </summary>
    Public Shared Function GetValidFunctionInputTypes() As IEnumerable(Of Type)
        Return {GetType(Job),
                GetType(Client),
                GetType(NonWorkDayWorkflowCalendar),
                GetType(IEnumerable(Of JobActivity)),
                GetType(Service)}
    End Function

    Public Shared Function GetValidMultipleUseFunctionInputTypes() As IEnumerable(Of Type)
        Return {GetType(JobActivity)}
    End Function

    Public Function GetAllActivities() As IEnumerable(Of Activity)
        ' Combines main activities, defect activities and every variation's activities. Union
        ' drops items equal under Activity's default equality, so an activity reachable from two
        ' sources appears once.
        Return Activities.Union(DefectActivities).Union(Variations.SelectMany(Function(v) v.Activities))
    End Function

    ''' <summary>
    ''' A missing user is recorded as "No User Specified". Nothing is stamped while the job is
    ''' loading, so loading does not alter the audit fields.
    ''' </summary>
    Public Sub UpdateLastUpdatedOnProperties(updatingUser As User)
        If IsLoading Then Exit Sub

        UpdateLastUpdatedOnProperties(If(updatingUser?.FullName, "No User Specified"))
    End Sub

    Public Sub UpdateLastUpdatedOnProperties(updatingName As String, Optional updatedTime As Date? = Nothing)
        If IsLoading Then Exit Sub

        LastUpdatedBy = updatingName
        ' Without an explicit time, the local current time is used.
        LastUpdatedOn = If(updatedTime.HasValue, updatedTime.Value, Date.Now)
    End Sub

    ''' <summary>
    ''' Derives ex-GST from inc-GST by dividing by one plus the rate and rounding to the
    ''' descriptor's scale. Example: 110 at a rate of 0.1 with scale 2 gives 100.00. Math.Round uses
    ''' banker's rounding by default.
    ''' </summary>
    Private Sub SetContractValueExGST()
        OnPropertyChanging()
        m_ContractValueExGST = Math.Round(ContractValueIncGST / (1 + GstRate), ContractValueExGSTDescriptor.Scale)
        OnPropertyChanged(ContractValueExGSTDescriptor)
    End Sub

    ''' <summary>
    ''' Derives inc-GST as ex plus ex times the rate. Example: 100 at 0.1 gives 110.00. When that
    ''' sum would exceed the Decimal range, 0 is stored and a range error is set instead. The error
    ''' is set or cleared only when the property has no existing error, so an earlier error on it is
    ''' left untouched.
    ''' </summary>
    Private Sub SetContractValueIncGST()
        OnPropertyChanging()
        If TwoDecimalAddWillOverflow(ContractValueExGST, ContractValueExGST * GstRate) Then
            m_ContractValueIncGST = 0D
        Else
            m_ContractValueIncGST = Math.Round((ContractValueExGST * (1 + GstRate)), ContractValueIncGSTDescriptor.Scale)
        End If
        If Not HasError(ContractValueIncGSTDescriptor) Then
            If TwoDecimalAddWillOverflow(ContractValueExGST, ContractValueExGST * GstRate) Then
                SetError(ContractValueIncGSTDescriptor, ContractValueIncGSTDescriptor.FriendlyName & " cannot be above " & Decimal.MaxValue.ToString("N") & " or below " & Decimal.MinValue.ToString("N"))
            Else
                SetError(ContractValueIncGSTDescriptor, Nothing)
            End If
        End If
        OnPropertyChanged(ContractValueIncGSTDescriptor)
    End Sub

End Class
