' Narrows the base activity loading to defect activities, which live in the same JobActivity table
' as other job activities. The overrides give the base class the table names and descriptors it
' builds its query from. GetPopulatedQueryBuilder takes the query the base class has populated and
' adds any job, defect category, defect type and creation date filters that are set on this
' instance. It then limits the rows to the defect activity type, but only when at least one filter
' condition exists.
Imports FenvoRix.Foundation


Public Class DefectActivityLoadOptions
    Inherits ActivityLoadOptions

#Region " Public Properties "

    'filters
    Public Property JobLoadOptions As JobLoadOptions
    Public Property JobDict As IDictionary(Of Guid, Job)
    Public Property ServiceDict As IDictionary(Of Guid, Service)
    Public Property ServiceTypeDict As IDictionary(Of Guid, ServiceType)
    Public Property ServiceProviderDict As IDictionary(Of Guid, ServiceProvider)
    Public Property UserDict As IDictionary(Of Guid, User)

    Public Property DefectCategories As IDictionary(Of Guid, DefectCategory)

    Public Property CreationDate As DateRangePickerState

    ''' <summary>
    ''' Both filter lists are created with the instance and exposed read-only, so callers add items
    ''' to the existing list. An empty list applies no restriction.
    ''' </summary>
    Public ReadOnly Property DefectCategoryFilter As List(Of DefectCategory)
        Get
            Return m_DefectCategoryFilter
        End Get
    End Property
    Private m_DefectCategoryFilter As New List(Of DefectCategory)

    Public ReadOnly Property DefectTypeFilter As List(Of ServiceType)
        Get
            Return m_DefectTypeFilter
        End Get
    End Property
    Private m_DefectTypeFilter As New List(Of ServiceType)

#End Region

#Region " Overrides "

    Public Sub New()
        ' defaults
    End Sub

#Region " Get Table Specific Names "

    ''' <summary>
    ''' Defect activities share the JobActivity table with other activity kinds, which is why the
    ''' activity-type filter in GetPopulatedQueryBuilder is needed to tell them apart.
    ''' </summary>
    Public Overrides Function GetActivityTableName() As String
        Return "JobActivity"
    End Function

    Public Overrides Function GetActivityWorkflowDescriptor() As BusinessEntityPropertyDescriptor
        Return JobActivity.JobDescriptor
    End Function

    Protected Overrides Function GetPredecessorTableName() As String
        Return "JobActivityPredecessor"
    End Function

    Protected Overrides Function GetServiceWorkflowStatusDescriptor() As BusinessEntityPropertyDescriptor
        Return Service.WorkflowStatusDescriptor
    End Function

    Protected Overrides Function GetServiceWorkflowStatusTableName() As String
        Return "WorkflowStatus"
    End Function

#End Region

    Protected Overrides Function GetPopulatedQueryBuilder() As LoadOptionsQueryBuilder
        Dim returnSql As LoadOptionsQueryBuilder = MyBase.GetPopulatedQueryBuilder()

        If Me.JobLoadOptions IsNot Nothing Then
            ' The job filter applies only once the job options have built their filter table. The
            ' query then keeps only activities whose job ID exists in that table.
            If Me.JobLoadOptions.WasFilterTableCreated Then
                returnSql.AddExistsInTableFilter(Me.JobLoadOptions.FilterTableName,
                                                  JobActivity.JobDescriptor,
                                                  Job.JobIDDescriptor)
            End If
        Else
            ' Standalone Defect Loading
        End If

        If DefectCategoryFilter.Any() Then
            returnSql.AddIDInCollectionFilter(DefectActivity.DefectCategoryDescriptor,
                                               DefectCategoryFilter.Select(Function(dc) dc.PrimaryKey),
                                               "<PrimaryTableAlias>")
        End If

        If DefectTypeFilter.Any() Then
            returnSql.AddIDInCollectionFilter(DefectActivity.DefectTypeDescriptor,
                                               DefectTypeFilter.Select(Function(dt) dt.PrimaryKey),
                                               "<PrimaryTableAlias>")
        End If

        If CreationDate IsNot Nothing AndAlso CreationDate.Active Then
            ' This sets the flag on the caller's own state object, so the range is compared with
            ' CreatedOn as UTC.
            CreationDate.IsUTCDate = True
            returnSql.AddDateRangeFilter(OnSiteBusinessEntityBaseWithSavePattern.CreatedOnDescriptor, _CreationDate)
        End If

        ' FilterConditions also holds whatever the base class added. For example, if no job
        ' options, categories, types or date are set and the base class added nothing, no
        ' activity-type restriction is applied either.
        If returnSql.FilterConditions.Any Then
            returnSql.AddEqualityFilter(Of Integer)(JobActivity.JobActivityTypeDescriptor, JobActivity.JobActivityTypeEnum.DefectActivity)
        End If

        Return returnSql
    End Function

    ''' <summary>
    ''' The base class reads this when it filters by service type, and this class always answers
    ''' True.
    ''' </summary>
    Protected Overrides Function WhenFilteringServiceTypeSupportDefectType() As Boolean
        Return True
    End Function


#End Region


End Class
