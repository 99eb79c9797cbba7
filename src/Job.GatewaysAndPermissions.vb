' Decides whether a Job's properties and methods may be set, run or counted as relevant. The
' answer depends on which external gateways synchronise the job, on connectivity, on its sub-job
' structure and on the shared job options. Each gateway has a cached set of property names it
' owns. IsBusinessRuleCompliant runs the base check first, then tests each request flag in turn,
' and ends in a catch-all that mostly needs the app to be online. IsPermissionRelevant filters
' permission codes by request kind. The class also holds the shared Options instance, change
' handlers that stamp last-updated details or raise derived-property notifications, and weakly
' cached sort descriptions.
#Region "Imports"

Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports FenvoRix.Foundation

#End Region

Partial Public Class Job
    Inherits ProductionWorkflow(Of JobActivity)
    Implements IMessageContainer
    Implements OfflineSyncLog.IOfflineSynchronisable
    Implements ICustomControlValueContainer
    Implements IRootDocumentContainer

#Region "Gateway Stuff"

#Region "Business Craft Gateway"

    ''' <summary>
    ''' Names of properties that may not be set on a job synchronised by the Business Craft gateway.
    ''' The set is built on the first call, when the static is still Nothing, and the same instance
    ''' is returned after that.
    ''' </summary>
    Private Shared Function GetGatewayBusinessCraftUnsettableProperties() As HashSet(Of String)
        Static _pendingPropertyNames As HashSet(Of String)
        If _pendingPropertyNames Is Nothing Then
            Dim propertyNames = New HashSet(Of String)
            For Each descr In {ContractNoDescriptor,
                           StartDateDescriptor,
                           RegionDescriptor,
                           ContractValueExGSTDescriptor,
                           ContractValueIncGSTDescriptor}
                propertyNames.Add(descr.Name)
            Next
            _pendingPropertyNames = propertyNames
        End If
        Return _pendingPropertyNames
    End Function

#End Region

#Region "Database Build Gateway"

    ''' <summary>
    ''' Names of properties owned by the Databuild gateway. The static initialiser runs once, so
    ''' every call returns the same set. In IsBusinessRuleCompliant these contract values are only
    ''' locked when the options say Databuild contract values are synchronised.
    ''' </summary>
    Private Shared Function GetGatewayDatabuildUnsettableProperties() As HashSet(Of String)
        Static _changedPropertyNames As HashSet(Of String) = New HashSet(Of String) From {ContractValueExGSTDescriptor.Name,
                                                                         ContractValueIncGSTDescriptor.Name}
        Return _changedPropertyNames
    End Function

#End Region

#Region "SAP ECM Zaldatec Gateway"

    ''' <summary>
    ''' Properties owned by the SAP ECM Zaldatec gateway. The set is created once by the static
    ''' initialiser and shared by all calls.
    ''' </summary>
    Private Shared Function GetGatewaySapEcmZaldatecUnSettableProperties() As HashSet(Of String)
        Static _validatedPropertyNames As HashSet(Of String) = New HashSet(Of String) From {
            ClientDescriptor.Name,
            ContractNoDescriptor.Name,
            RegionDescriptor.Name,
            ContractValueExGSTDescriptor.Name,
            ContractValueIncGSTDescriptor.Name}

        Return _validatedPropertyNames
    End Function

#End Region

#Region "Tribeca Infinity Gateway"
    ''' <summary>
    ''' Properties owned by the Tribeca Infinity gateway. It holds the same five names as the SAP
    ''' ECM Zaldatec set, but as a separate instance.
    ''' </summary>
    Private Shared Function GetGatewayTribecaInfinityUnSettableProperties() As HashSet(Of String)
        Static _requiredPropertyNames As HashSet(Of String) = New HashSet(Of String) From {
            ClientDescriptor.Name,
            ContractNoDescriptor.Name,
            RegionDescriptor.Name,
            ContractValueExGSTDescriptor.Name,
            ContractValueIncGSTDescriptor.Name}

        Return _requiredPropertyNames
    End Function

#End Region

#Region "Achieve Zoho Gateway"
    ''' <summary>
    ''' Properties owned by the Achieve Zoho gateway. Contract values are not in this set, so they
    ''' stay settable for this gateway.
    ''' </summary>
    Private Shared Function GetGatewayAchieveZohoUnSettableProperties() As HashSet(Of String)
        Static _readOnlyPropertyNames As HashSet(Of String) = New HashSet(Of String) From {
            ContractNoDescriptor.Name,
            ClientDescriptor.Name,
            RegionDescriptor.Name
        }

        Return _readOnlyPropertyNames
    End Function

#End Region

#Region "Jalretor Gateway"
    ''' <summary>
    ''' Properties owned by the Jalretor gateway. The set is created once and reused.
    ''' </summary>
    Private Shared Function GetGatewayJalretorUnSettableProperties() As HashSet(Of String)
        Static _hiddenPropertyNames As HashSet(Of String) = New HashSet(Of String) From {
            ContractNoDescriptor.Name,
            ClientDescriptor.Name,
            RegionDescriptor.Name,
            ContractValueIncGSTDescriptor.Name,
            ContractValueExGSTDescriptor.Name
        }

        Return _hiddenPropertyNames
    End Function

#End Region

#End Region

#Region "Permissions"

    ''' <summary>
    ''' Each request flag is checked in its own block, because a request may carry several flags.
    ''' Any failed rule returns False at once. Requests that pass all blocks fall through to the
    ''' final chain, where most unlisted cases need the app to be online.
    ''' </summary>
    Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean
        If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then
            Return False
        End If
        'If Permission is requested
        If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.CanBeExecuted) Then
            ' CanBeExecuted requests are method requests, so the assister is cast in order to read
            ' the call arguments.
            Dim methodAssister = CType(permissionAssister, MethodPermissionAssister)

            If String.Equals(permissionAssister.Name, Me.AddExistingJobAsSubJobDescriptor.Name) Then
                If Connectivity.IsOffline() Then Return False
                ' With no arguments, only the offline check applies. The job being added is the
                ' first Job among the arguments, and it must be neither this job nor already a
                ' sub-job.
                If methodAssister.Arguments.Any Then
                    Dim exsitingJob = methodAssister.Arguments.OfType(Of Job).First
                    'Check that the exsiting job is not the same job
                    If exsitingJob Is Me Or exsitingJob.IsSubJob() Then Return False
                    'Check that the existing job is not already in the subjob hierarchy of this job
                    If IsInSubJobHierarchy(exsitingJob, Me) Then Return False
                End If
            End If

            If String.Equals(permissionAssister.Name, Me.AddNewSubJobDescriptor.Name) Then
                If Connectivity.IsOffline() Then Return False
            End If

            ' Unlike adding, moving needs a Job argument. A missing argument or this job itself is
            ' refused.
            If String.Equals(permissionAssister.Name, Me.MoveExistingSubJobDescriptor.Name) Then
                If Connectivity.IsOffline() Then Return False
                'Check that there is an existing job and that it is not the same job
                Dim existingJob = methodAssister.Arguments.OfType(Of Job).FirstOrDefault
                If existingJob Is Nothing Or existingJob Is Me Then Return False
                'Check that the existing job is not already in the subjob hierarchy of this job
                If IsInSubJobHierarchy(existingJob, Me) Then Return False
            End If

            ' Generating a Databuild code follows the same rules as changing it. In addition,
            ' CanSetProperty must allow setting DatabuildCode.
            If String.Equals(permissionAssister.Name, JobDatabuildCode_GenerateDescriptor.Name) Then
                If CannotChangeDatabuildCode() Then Return False

                If Options.GenerateJobDatabuildCode_ActiveState = JobDatabuildContractGenerationStateEnum.AutomaticGeneration Then
                    'do not generate a code when the current code already matches the automatic generation pattern
                    Dim suffix = If(Options.GenerateJobDatabuildCode_Suffix, String.Empty)
                    ' Each suffix is split into all of its tail substrings, dropping
                    ' whitespace-only ones. Example: suffix "AB" gives "AB" and "B", and with
                    ' prefix "P" the pattern is "^P[0-9]+(AB|B)*$". A current code of "P123AB"
                    ' therefore matches and generation is refused.
                    Dim suffixParts = suffix.Select(Function(c, index) suffix.Substring(index)).Where(Function(s) Not String.IsNullOrWhiteSpace(s)).Select(Function(s) Regex.Escape(s))
                    ' When no suffix parts remain, the pattern has no end anchor. Any code that
                    ' starts with the prefix and a digit then counts as already generated.
                    Dim regexPattern = If(suffixParts.IsNullOrEmpty(), String.Empty, "(" & String.Join("|", suffixParts) & ")*$")
                    Dim matchPattern = $"^{Regex.Escape(Options.GenerateJobDatabuildCode_Prefix)}[0-9]+{regexPattern}"
                    If Not String.IsNullOrEmpty(Me.DatabuildCode) AndAlso Regex.IsMatch(Me.DatabuildCode, matchPattern) Then
                        Return False
                    End If
                End If
                If Not CanSetProperty(Function() Me.DatabuildCode) Then
                    Return False
                End If
            End If

            ' Every job moved must be a direct child of this master job. The first IEnumerable(Of
            ' Job) argument holds the jobs to move.
            If String.Equals(permissionAssister.Name, Me.MoveSubJobDownDescriptor.Name) Then
                If Connectivity.IsOffline() Then Return False
                Dim moveJobs As IEnumerable(Of Job) = methodAssister.Arguments.OfType(Of IEnumerable(Of Job)).First()
                'All the jobs to be moved must directly belong to this master job
                If moveJobs.Any(Function(a) Not a.MasterJob Is Me) Then
                    Return False
                End If
                ' If the highest sequence among the moved jobs equals the highest among the inner
                ' sub-jobs, one of them is already last. Example: sequences 1, 2, 3 and moving {2,
                ' 3} gives 3 = 3, so the move is refused.
                If Me.InnerSubJobs.Max(Function(isj) isj.SubJobSequence) = moveJobs.Max(Function(j) j.SubJobSequence) Then Return False
            End If

            If String.Equals(permissionAssister.Name, Me.MoveSubJobUpDescriptor.Name) Then
                If Connectivity.IsOffline() Then Return False
                Dim moveJobs As IEnumerable(Of Job) = methodAssister.Arguments.OfType(Of IEnumerable(Of Job)).First()
                'All the jobs to be moved must directly belong to this master job
                If moveJobs.Any(Function(a) Not a.MasterJob Is Me) Then
                    Return False
                End If
                ' The mirror of the move-down rule. If a moved job already holds the lowest
                ' sequence, it cannot go higher.
                If Me.InnerSubJobs.Min(Function(isj) isj.SubJobSequence) = moveJobs.Min(Function(j) j.SubJobSequence) Then Return False
            End If

        End If
        ' Each gateway is checked on its own. A job synchronised by several gateways is blocked on
        ' the union of their property sets.
        If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.HasBeenSet) Then
            If Me.SynchronisedByGateway.Contains(GatewayApplicationEnum.SAPECM_Zaldatec) Then
                If GetGatewaySapEcmZaldatecUnSettableProperties.Contains(permissionAssister.Name) Then
                    Return False
                End If
            End If

            If Me.SynchronisedByGateway.Contains(GatewayApplicationEnum.BusinessCraft) Then
                If GetGatewayBusinessCraftUnsettableProperties.Contains(permissionAssister.Name) Then
                    Return False
                End If
            End If

            If Me.SynchronisedByGateway.Contains(GatewayApplicationEnum.DatabuildArtemisIPC) Then
                If GetGatewayDatabuildUnsettableProperties.Contains(permissionAssister.Name) Then
                    If Not (String.Equals(permissionAssister.Name, ContractValueExGSTDescriptor.Name) Or String.Equals(permissionAssister.Name, ContractValueIncGSTDescriptor.Name)) Then
                        Return False
                    Else
                        ' Databuild contract values are locked only while the options say these
                        ' values are synchronised from Databuild. Otherwise users may still edit
                        ' them.
                        If Options.ShouldSyncDatabuildJobContractValues Then
                            Return False
                        End If
                    End If
                End If
            End If

            If Me.SynchronisedByGateway.Contains(GatewayApplicationEnum.TRIBECA_Infinity) Then
                If GetGatewayTribecaInfinityUnSettableProperties().Contains(permissionAssister.Name) Then
                    Return False
                End If
            End If

            If Me.SynchronisedByGateway.Contains(GatewayApplicationEnum.ACHIEVE_Zoho) Then
                If GetGatewayAchieveZohoUnSettableProperties().Contains(permissionAssister.Name) Then
                    Return False
                End If
            End If

            If Me.SynchronisedByGateway.Contains(GatewayApplicationEnum.Jalretor) Then
                If GetGatewayJalretorUnSettableProperties().Contains(permissionAssister.Name) Then
                    Return False
                End If
            End If

            ' ContractNo is refused when offline, when automatic contract numbers are enforced, or
            ' when this is a sub-job and automatic sub-job numbering is enforced.
            If permissionAssister.Name = Me.ContractNoDescriptor.Name Then
                If Me.Connectivity.IsOffline _
            Or (Me.IsSubJob() And Options.IsAutomaticSubJobContractNoGenerationEnforced) _
            Or Options.ContractNoAutomaticGenerationEnforced Then
                    Return False
                End If
            End If

            If String.Equals(permissionAssister.Name, Me.DatabuildCodeDescriptor.Name) Then
                If CannotChangeDatabuildCode() Then
                    Return False
                End If
            End If

            ' Only a master job may have its sub-job relationship set.
            If String.Equals(permissionAssister.Name, Me.SubJobRelationshipDescriptor.Name) Then
                If Not Me.IsMasterJob Then
                    Return False
                End If
            End If

        End If
        If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.ValueCanBeSet) Then
            Dim propertyAssister = CType(permissionAssister, PropertyPermissionAssister)
            ' The property is looked up by name in the descriptor map for the runtime type. An
            ' unknown name refuses the request.
            Dim entityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptors(Me.GetType()).GetValueOrDefault(permissionAssister.Name)
            If entityPropertyDescriptor Is Nothing Then
                Return False
            End If
            ' A new inquirer may be given either as a Person or as a PersonJobEnquiry whose
            ' Contact is used. Any other value, a missing contact, or a contact already among the
            ' inquirers is refused, so duplicates are never added.
            If entityPropertyDescriptor Is Me.PersonInquirersDescriptor And propertyAssister.IsValueSet() Then
                Dim inquirerPerson = TryCast(propertyAssister.Value, Person)
                If inquirerPerson Is Nothing Then
                    Dim personInquiryTask = TryCast(propertyAssister.Value, PersonJobEnquiry)
                    If personInquiryTask Is Nothing Then Return False
                    inquirerPerson = personInquiryTask.Contact
                End If
                If inquirerPerson Is Nothing OrElse Me.PersonInquirers.Any(Function(pit) pit.Contact Is inquirerPerson) Then Return False
            End If
            ' Same rule as for person inquirers, applied to clients and ClientJobEnquiry contacts.
            If entityPropertyDescriptor Is Me.ClientInquirersDescriptor And propertyAssister.IsValueSet() Then
                Dim inquirerClient = TryCast(propertyAssister.Value, Client)
                If inquirerClient Is Nothing Then
                    Dim clientInquiryTask = TryCast(propertyAssister.Value, ClientJobEnquiry)
                    If clientInquiryTask Is Nothing Then Return False
                    inquirerClient = clientInquiryTask.Contact
                End If
                If inquirerClient Is Nothing OrElse Me.ClientInquirers.Any(Function(cit) cit.Contact Is inquirerClient) Then Return False
            End If
            ' Messages can be set while offline. Returning True here skips the remaining checks
            ' and the online requirement at the end.
            If entityPropertyDescriptor Is Me.MessagesDescriptor Then
                If Me.Connectivity.IsOffline() Then
                    Return True
                End If
            End If
            ' A relationship value may be a Person or a PersonJobRelationship. Anything else
            ' leaves relatedPerson as Nothing and is refused, as is a person who is already
            ' related.
            If entityPropertyDescriptor Is Me.PersonRelationshipsDescriptor And propertyAssister.IsValueSet() Then
                Dim relatedPerson = TryCast(propertyAssister.Value, Person)
                If relatedPerson Is Nothing Then
                    Dim relationship = TryCast(propertyAssister.Value, PersonJobRelationship)
                    If relationship IsNot Nothing Then
                        relatedPerson = relationship.Person
                    End If
                End If
                If relatedPerson Is Nothing OrElse Me.PersonRelationships.Any(Function(pr) pr.Person Is relatedPerson) Then Return False
            End If
        End If

        ' Only the first matching branch decides. Reading and relevance always pass at this point.
        ' The three collection names pass for other requests whatever the connectivity, and
        ' everything else, including executable methods, needs the app to be online.
        If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.ValueCanBeGot) Then
            Return True
        ElseIf permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.IsRelevant) Then
            Return True
        ElseIf permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.ValueCanBeRemoved) Then
            ' Removing the Databuild code is allowed only when the Databuild gateway is enabled in
            ' the shared options.
            If permissionAssister.Name = DatabuildCodeDescriptor.Name Then
                Return Options.EnabledGateways.Contains(GatewayApplicationEnum.DatabuildArtemisIPC)
            End If
            Return True
        ElseIf String.Equals(permissionAssister.Name, Me.PersonInquirersDescriptor.Name) Then
            Return True
        ElseIf String.Equals(permissionAssister.Name, Me.ClientInquirersDescriptor.Name) Then
            Return True
        ElseIf String.Equals(permissionAssister.Name, Me.PersonRelationshipsDescriptor.Name) Then
            Return True
        Else
            Return Me.Connectivity.IsOnline
        End If
    End Function

    ''' <summary>
    ''' Filters which permission codes apply to a job for a given request. The base rule is applied
    ''' first.
    ''' </summary>
    Protected Overrides Function IsPermissionRelevant(permissionAssister As PermissionAssister) As Boolean
        If Not MyBase.IsPermissionRelevant(permissionAssister) Then
            Return False
        End If

        ' Within the ProjectManagement branch, only the ProjectManager code itself is relevant.
        ' Its descendants are not.
        If permissionAssister.DoesPermissionInheritFrom(PermissionCodeEnum.ProjectManagement) And Not permissionAssister.PermissionIs(PermissionCodeEnum.ProjectManager) Then
            Return False
        End If

        If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.CanBeCreated) Then
            ' Creation is governed by Defects only when the job has defect activities but no
            ' activities or variations. Example: 0 activities, 0 variations and 2 defect
            ' activities means Defects. Any other mix means JobActivities.
            If Not (Me.Activities.Any Or Me.Variations.Any) And Me.DefectActivities.Any Then
                If Not permissionAssister.PermissionIs(PermissionCodeEnum.Defects) Then
                    Return False
                End If
            Else
                If Not permissionAssister.PermissionIs(PermissionCodeEnum.JobActivities) Then
                    Return False
                End If
            End If
        End If

        ' CanBePermitted is relevant only for the Job code, and IsRelevant only for
        ' ProjectManager.
        If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.CanBePermitted) AndAlso Not permissionAssister.PermissionIs(PermissionCodeEnum.Job) Then
            Return False
        ElseIf permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.IsRelevant) AndAlso Not permissionAssister.PermissionIs(PermissionCodeEnum.ProjectManager) Then
            Return False
        End If

        Return True

    End Function

#End Region
#Region "Options"
    ''' <summary>
    ''' A single JobOptions instance is created on the first call and shared by every job. A change
    ''' made through it is seen by all callers.
    ''' </summary>
    Public Shared Function Options() As JobOptions
        Static _jobOptionsCache As New JobOptions
        Return _jobOptionsCache
    End Function

#End Region

    ''' <summary>
    ''' Changes to the single-line and multi-line address texts do nothing here. Any other address
    ''' property change stamps the job as last updated by the logged-in user.
    ''' </summary>
    Protected Overrides Sub m_Address_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case Address.SingleLineAdddressDescriptor.Name,
                 Address.MultiLineAddressDescriptor.Name
            Case Else
                UpdateLastUpdatedOnProperties(User.CurrentlyLoggedInUser)
        End Select
    End Sub

    ''' <summary>
    ''' Only an edit to the Value property of an item in the list counts as an update of the job.
    ''' Adds, removes and other property changes are ignored.
    ''' </summary>
    Private Sub m_CustomControlValues_ListChanged(sender As Object, e As System.ComponentModel.ListChangedEventArgs)
        If e.ListChangedType = ListChangedType.ItemChanged And e.PropertyDescriptor IsNot Nothing Then
            If String.Equals(CustomControlValue.ValueDescriptor.Name, e.PropertyDescriptor.Name) Then
                UpdateLastUpdatedOnProperties(User.CurrentlyLoggedInUser)
            End If
        End If
    End Sub

    ''' <summary>
    ''' An approval-state change alters both which variations are accepted and their total, so both
    ''' derived properties are notified. A final-cost change only alters the total.
    ''' </summary>
    Private Sub m_Variations_ListChanged(sender As Object, e As ListChangedEventArgs) Handles m_Variations.ListChanged
        If e.ListChangedType = ListChangedType.ItemChanged And e.PropertyDescriptor IsNot Nothing Then
            'If Variations ApprovalState is changed then update AcceptedVariationsCount and TotalAcceptedVariationsCost
            If String.Equals(e.PropertyDescriptor.Name, JobVariation.ApprovalStateDescriptor.Name) Then
                OnPropertyChanged(AcceptedVariationsCountDescriptor, PropertyChangeBehaviourEnum.Normal)
                OnPropertyChanged(TotalAcceptedVariationsCostDescriptor, PropertyChangeBehaviourEnum.Normal)
                'If a variation final cost is changed then update TotalAcceptedVariationsCost
            ElseIf String.Equals(e.PropertyDescriptor.Name, JobVariation.FinalCostIncGstDescriptor.Name) Then
                OnPropertyChanged(TotalAcceptedVariationsCostDescriptor, PropertyChangeBehaviourEnum.Normal)
            End If
        End If
    End Sub

#Region "Private Class to hold the SortLogic"
    ''' <summary>
    ''' Weakly held, so the cached sort description can be collected when unused and rebuilt on
    ''' demand.
    ''' </summary>
    Private Shared _weakJobCache As WeakReference
    Public Shared Function GetSortByDatabuildCodeAscending() As SortingSupporter(Of Job)
        ' CompareExchange installs the WeakReference only if the field is still Nothing, so
        ' concurrent first calls end up sharing one holder.
        If _weakJobCache Is Nothing Then Threading.Interlocked.CompareExchange(_weakJobCache, New WeakReference(Nothing), Nothing)
        Dim sortDescription As SortingSupporter(Of Job) = _weakJobCache.Target
        If sortDescription Is Nothing Then
            ' The target was collected or never set, so a new ascending sort on DatabuildCode is
            ' created. The value returned by StoreUnlessCached is what the caller gets.
            sortDescription = SortingSupporter(Of Job).Create(DatabuildCodeDescriptor.Name, ListSortDirection.Ascending)
            sortDescription = StoreUnlessCached(_weakJobCache, sortDescription)
        End If
        Return sortDescription
    End Function

    ''' <summary>
    ''' Despite its name, this field caches the sort by sub-job sequence. It follows the same
    ''' weak-cache pattern as the Databuild code sort.
    ''' </summary>
    Private Shared _weakOptionsCache As WeakReference
    Public Shared Function GetSortBySubJobSequenceAscending() As SortingSupporter(Of Job)
        If _weakOptionsCache Is Nothing Then Threading.Interlocked.CompareExchange(_weakOptionsCache, New WeakReference(Nothing), Nothing)
        Dim sortDescription As SortingSupporter(Of Job) = _weakOptionsCache.Target
        If sortDescription Is Nothing Then
            ' A new ascending sort on the sub-job sequence is built when the weak target is empty.
            ' StoreUnlessCached decides which instance is returned.
            sortDescription = SortingSupporter(Of Job).Create(SubJobSequenceDescrpitor.Name, ListSortDirection.Ascending)
            sortDescription = StoreUnlessCached(_weakOptionsCache, sortDescription)
        End If
        Return sortDescription
    End Function


#End Region

End Class
