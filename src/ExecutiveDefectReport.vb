' Builds a defect report by loading jobs and their defect activities from the database, filtering
' those activities with the report's load options, and sorting them into DefectGroups by the
' chosen grouping type. ReloadDefectActivities is the entry point. DefectReportJob.Load fetches
' shallow jobs and attaches their activities, ExtractRelevantDefectActivities narrows them, and
' RefreshDefectJobs rebuilds the bound group list. The filtered activity list is shared state, so
' changing DefectGroupingType regroups the same activities without another database trip.
' IsBusinessRuleCompliant refuses managed edits and Copy calls on this report.
Imports System.ComponentModel
Imports FenvoRix.Foundation
Imports System.Data.SqlClient

''' <summary> This class represents an ExecutiveDefectReport, which is an ExecutiveReport that focuses 
'''           on defects, grouped by the chosen DefectGroupingType.
''' </summary>
Public Class ExecutiveDefectReport
    Inherits ExecutiveReport


    ''' <summary>
    ''' Passed to OnPropertyChanged when the grouping type changes, so listeners are told which
    ''' property moved.
    ''' </summary>
    Public Shared ReadOnly DefectGroupingTypeDescriptor As BusinessEntityPropertyDescriptor = _
            BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExecutiveDefectReport, DefectGroupingTypeEnum)(Function(x) x.DefectGroupingType)
    ''' <summary>
    ''' Only its Name is used, in IsBusinessRuleCompliant, to recognise and refuse calls to Copy.
    ''' </summary>
    Private Shared CopyDescriptor As New BusinessEntityMethodDescriptor("Copy")

    ''' <summary>
    ''' Writes the field directly instead of using the setter, so no regrouping or change event
    ''' occurs; groups stay empty until ReloadDefectActivities runs.
    ''' </summary>
    Public Sub New(ByVal initialGroupingType As DefectGroupingTypeEnum)
        Me.New()
        Me.m_DefectGroupingType = initialGroupingType
    End Sub


    ''' <summary>
    ''' Leaves the grouping type at the enum default 0, which is ServiceProvider; SystemDefectReport
    ''' relies on this.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Holds the activities that survived the last ExtractRelevantDefectActivities pass, and
    ''' RefreshDefectJobs groups from it.
    ''' </summary>
    Private m_RelevantDefectActivities As New List(Of DefectActivity)
    ''' <summary>  Gets or sets the DefectGroupingType, if different.  This property may only be modified
    '''            at business logic time. 
    ''' </summary>
    <BusinessEntityPropertyDescriptor>
    Public Property DefectGroupingType As DefectGroupingTypeEnum
        Get
            Return Me.m_DefectGroupingType
        End Get
        Set(value As DefectGroupingTypeEnum)
            ' Setting the current value again skips both the rebuild and the notification.
            If Not Object.Equals(value, Me.m_DefectGroupingType) Then
                Me.m_DefectGroupingType = value
                ' Regrouping runs before the notification, so handlers already see groups that
                ' match the new type.
                Me.RefreshDefectJobs()
                Me.OnPropertyChanged(DefectGroupingTypeDescriptor)
            End If
        End Set
    End Property
    Private m_DefectGroupingType As DefectGroupingTypeEnum


    Public ReadOnly Property DefectGroupingDescription As String
        Get
            Return Me.DefectGroupingType.ToString.ToSpaceSeperatedPascalCaseString()
        End Get
    End Property

    Public ReadOnly Property GroupingObjectIdentifier As String
        Get
            Dim value As String
            ' Supplies the heading for the grouped object's column, using the friendly name of the
            ' matching descriptor; ServiceProvider uses a literal instead. An enum value outside
            ' the four listed throws.
            Select Case Me.DefectGroupingType
                Case DefectGroupingTypeEnum.AssignedUser
                    value = Person.FullNameDescriptor.FriendlyName
                Case DefectGroupingTypeEnum.Location
                    value = Location.NameDescriptor.FriendlyName
                Case DefectGroupingTypeEnum.ServiceProvider
                    value = "Preferred Name"
                Case DefectGroupingTypeEnum.ServiceType
                    value = ServiceType.DescriptionDescriptor.FriendlyName
                Case Else
                    Throw New NotImplementedException(String.Format("Defect Grouping Type ""{0}"" not implemented.",
                                                                    Me.DefectGroupingType.ToString))
            End Select
            Return value
        End Get
    End Property

    ''' <summary>
    ''' This one instance is never replaced, only cleared and refilled, so existing bindings to
    ''' DefectGroups stay valid.
    ''' </summary>
    Private m_DefectGroups As CsBindingList(Of DefectGroup) = New CsBindingList(Of DefectGroup)
    Public ReadOnly Property DefectGroups As CsBindingList(Of DefectGroup)
        Get
            Return Me.m_DefectGroups
        End Get
    End Property


    Public Overrides ReadOnly Property ReportType As ExecutiveReport.ReportTypeEnum
        Get
            Return ExecutiveReport.ReportTypeEnum.SystemReport
        End Get
    End Property

    ''' <summary> This is the default DefectReport. It is recommended only to be used for Business Logic.  
    '''           It is not meant to be used to display data.
    ''' </summary>
    Public Shared ReadOnly Property SystemDefectReport As ExecutiveDefectReport
        Get
            ' A Static local in a Shared property is created once and then returned on every call,
            ' so all callers share one report using the default ServiceProvider grouping.
            Static report As ExecutiveDefectReport = New ExecutiveDefectReport() With {.Name = "Defect Report"}
            Return report
        End Get
    End Property

    Public Sub ReloadDefectActivities(ByVal loadOptions As DefectReportLoadOptions,
                                      ByVal allJobWorkflowStatuses As List(Of JobWorkflowStatus),
                                      ByVal allDefectCategories As List(Of DefectCategory),
                                      ByVal sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing)
        ' Jobs are loaded before the list is cleared, so if Load throws, the previous activities
        ' and groups stay in place.
        Dim jobs As IEnumerable(Of DefectReportJob) = DefectReportJob.Load(loadOptions, allJobWorkflowStatuses,
                                                                           allDefectCategories, sqlConn, sqlTrans)
        Me.m_RelevantDefectActivities.Clear()
        Me.m_RelevantDefectActivities.AddRange(Me.ExtractRelevantDefectActivities(loadOptions, jobs))
        Me.RefreshDefectJobs()
    End Sub

    Public Function ExtractRelevantDefectActivities(ByVal loadOptions As DefectReportLoadOptions,
                                                    ByVal jobsToExamine As IEnumerable(Of Job)) As IEnumerable(Of DefectActivity)
        Dim returnList As IEnumerable(Of DefectActivity)
        ' A job is kept if its status IsWithin any requested status; an empty status list keeps
        ' every job.
        If loadOptions.WorkflowStatuses.Any() Then
            returnList = (From j As Job In jobsToExamine
                          Where loadOptions.WorkflowStatuses.Any(Function(ws) WorkflowStatus.IsWithin(j.WorkflowStatus, ws))).SelectMany(Function(j) j.DefectActivities).ToList
        Else
            returnList = jobsToExamine.SelectMany(Function(j) j.DefectActivities).ToList
        End If

        If loadOptions.ValidActivityStates.Any Then
            ' An activity must meet every requested state (All), not just one of them.
            returnList = From d As DefectActivity In returnList
                         Where loadOptions.ValidActivityStates.All(Function(vas) ActivityLoadOptions.ActivityMeetsActivityStateValue(d, vas))
        End If

        Dim activityOptions As DefectActivityLoadOptions = loadOptions.DefectActivityLoadOptions

        If activityOptions.Users.Any Then
            ' User.EmptyUser in the filter is a marker that admits activities with no user
            ' assigned.
            Dim includesEmptyUser As Boolean = activityOptions.Users.Contains(User.EmptyUser)
            ' When IncludeUsersManagedUsers is set, the users managed by each listed user are
            ' added; Union drops duplicates.
            Dim usersToReportOn As IEnumerable(Of User) = activityOptions.Users.Union(
                If(Not activityOptions.IncludeUsersManagedUsers,
                   Enumerable.Empty(Of User)(),
                   activityOptions.Users.SelectMany(Function(u) u.GetManagedUsers)))
            ' Comparing by data key lets separately loaded User objects with the same key match.
            Dim usersHashSet As New HashSet(Of User)(usersToReportOn, IDataKeySupport.GetComparerByDataKey())
            ' And binds tighter than OrElse. With filter {EmptyUser, U1}, an activity with no user
            ' and one by U1 are kept, while one by U2 is dropped.
            returnList = From d As DefectActivity In returnList Where d.User Is Nothing And includesEmptyUser OrElse
                            usersHashSet.Contains(d.User)
        End If

        If activityOptions.DefectCategoryFilter.Any Then
            ' Membership uses the list's own Contains equality, so category instances must match
            ' the filter's.
            returnList = (From d As DefectActivity In returnList Where activityOptions.DefectCategoryFilter.Contains(d.DefectCategory)).ToList
        End If

        If activityOptions.ServiceTypes.Any Then
            ' Service types are checked against the activity's DefectType.
            returnList = From d As DefectActivity In returnList Where activityOptions.ServiceTypes.Contains(d.DefectType)
        End If

        If activityOptions.ServiceProviders.Any Then
            returnList = From d As DefectActivity In returnList Where activityOptions.ServiceProviders.Contains(d.ServiceProvider)
        End If

        ' Several earlier steps are lazy queries; materializing once here keeps later enumeration
        ' from re-running every filter.
        Return returnList.ToList
    End Function

    Public Overrides Function Copy() As ExecutiveReport
        Throw New NotImplementedException("The ""Copy"" method is not implemented.")
    End Function

    Public Overrides Function GetReportData(reportDataSource As IEnumerable) As ExecutiveReportGeneratedData
        Throw New NotImplementedException("The ""GetReportData"" method is not implemented.")
    End Function

    Private Sub RefreshDefectJobs()
        ' Events are switched off while clearing and refilling, so bound views do not get one
        ' event per item. The caller's previous setting is then restored, and ResetBindings sends
        ' a single reset.
        Dim raiseListChangedEvents As Boolean = Me.m_DefectGroups.RaiseListChangedEvents
        Me.m_DefectGroups.RaiseListChangedEvents = False
        Me.m_DefectGroups.Clear()
        Me.m_DefectGroups.AddRange(DefectGroup.CreateDefectGroups(Me.DefectGroupingType, Me.m_RelevantDefectActivities))
        Me.m_DefectGroups.RaiseListChangedEvents = raiseListChangedEvents
        Me.m_DefectGroups.ResetBindings()
        ' Sorting is reapplied after the rebuild, since the refilled list arrives in
        ' CreateDefectGroups order.
        Me.m_DefectGroups.ReSort(True)
    End Sub

    Public Class DefectReportLoadOptions
        Inherits JobLoadOptions

        ''' <summary>
        ''' An empty list means no activity-state filtering in ExtractRelevantDefectActivities.
        ''' </summary>
        Private m_ValidActivityStates As New List(Of ActivityLoadOptions.ActivityStateEnum)
        Public ReadOnly Property ValidActivityStates As List(Of ActivityLoadOptions.ActivityStateEnum)
            Get
                Return Me.m_ValidActivityStates
            End Get
        End Property

    End Class

    Private Class DefectReportJob
        Inherits Job

        Public Sub New()
            ' Jobs load shallow; their defect activities are attached afterwards in Load rather
            ' than by the job load.
            Me.LoadType = Workflow.LoadTypeEnum.Shallow
        End Sub

        Shared Function Load(ByVal jobLoadOptions As JobLoadOptions, ByVal workflowStatuses As IEnumerable(Of JobWorkflowStatus),
                             ByVal defectCategories As IEnumerable(Of DefectCategory),
                             ByVal sqlConn As SqlConnection, Optional ByVal sqltrans As SqlTransaction = Nothing) As IEnumerable(Of DefectReportJob)

            ' ToDictionary throws if two statuses share a PrimaryKey.
            Dim workflowStatusDict As Dictionary(Of Guid, JobWorkflowStatus) = workflowStatuses.ToDictionary(Function(ws) ws.PrimaryKey)
            Dim jobs As List(Of DefectReportJob)
            ' The filter table lives only inside this Using, so both the job query joined to it
            ' and the activity load must run within it.
            Using jobLoadOptions.CreateAndPopulateFilterTable(sqlConn, sqltrans)
                With Job.GetLoadBuilder(Of DefectReportJob)(Nothing, Nothing, workflowStatusDict, Nothing, Nothing)
                    If jobLoadOptions.WasFilterTableCreated Then
                        ' When a filter table exists, the inner join on the JobID column limits
                        ' jobs to the IDs it holds; otherwise the builder's unrestricted query is
                        ' used.
                        .DatabaseTableJoinQuery = String.Format("INNER JOIN {0} ft ON {1}.{2} = ft.{2}",
                                                                jobLoadOptions.FilterTableName, .DatabaseTableAlias, JobIDDescriptor.DatabaseColumnName)
                    End If
                    ' End-of-load handling is held back until the activities are attached;
                    ' EndLoadEntity is called after the Using block.
                    .EndLoadData = False
                    jobs = .Load(sqlConn, sqltrans)
                End With

                ' Gives DefectActivity.Load a lookup from JobID to loaded job so each activity can
                ' reach its job; duplicate JobIDs would throw.
                jobLoadOptions.DefectActivityLoadOptions.JobDict = jobs.OfType(Of Job).ToDictionary(Function(j) j.JobID)
                Dim dbDefectActivities As List(Of DefectActivity) = DefectActivity.Load(jobLoadOptions.DefectActivityLoadOptions,
                                                                                        sqlConn, sqltrans, True).ToList
                ' Each activity is added to its own job's collection as a database-loaded item,
                ' not as a new addition.
                dbDefectActivities.ForEach(Sub(da) da.Job.DefectActivities.AddFromDataBase(da))
            End Using
            jobs.ForEach(Sub(j) j.EndLoadEntity())
            Return jobs
        End Function
    End Class

    ''' <summary>
    ''' The report stays read-only to managed edits. The base rules are checked first, and each
    ''' refused request type returns False at once.
    ''' </summary>
    Protected Overrides Function IsBusinessRuleCompliant(ByVal permissionAssister As PermissionAssister) As Boolean
        If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then
            Return False
        ElseIf permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.ManagedChildObjectAdd) Then
            Return False
        ElseIf permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.ManagedChildObjectRemove) Then
            Return False
        ElseIf permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.ManagedSingleObjectSet) Then
            Return False
        ElseIf permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.ManagedPropertySet) Then
            Return False
        ElseIf permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.MethodCall) AndAlso
               permissionAssister.Name = CopyDescriptor.Name Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Explicit values fix each member's number; 0, ServiceProvider, is what the private
    ''' constructor leaves in place.
    ''' </summary>
    Public Enum DefectGroupingTypeEnum
        ServiceProvider = 0
        ServiceType = 1
        Location = 2
        AssignedUser = 3
    End Enum

End Class
