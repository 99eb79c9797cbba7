' Exposes the revenue part of an executive workflow report: it manages the revenue system columns
' on the parent report and computes each column's value per Job from the late-loaded revenue
' services. Column toggles add or remove shared column objects in the parent report's Columns and
' then rebuild a local column list that validation and error checks use. Revenue sums filter the
' services' activities by completion state and date range. Saving goes through the base save
' pattern, which this entity forwards to its revenue services; the services are only touched when
' they have already been loaded, except when deleting.
Imports System.Collections.ObjectModel
Imports FenvoRix.Foundation

Public Class ExecutiveWorkflowRevenueReport
    Inherits OnSiteBusinessEntityBaseWithSavePattern

    ''' <summary>
    ''' Every revenue column lives in this domain, which keeps its codes apart from those of other
    ''' system column domains in the same Columns collection.
    ''' </summary>
    Private Const REVENUE_REPORT_COLUMN_DOMAIN As ExecutiveReportColumnSystem.SystemColumnDomainEnum = ExecutiveReportColumnSystem.SystemColumnDomainEnum.RevenueReport
    ''' <summary>
    ''' Holds only the parent's system columns whose code equals ExpectedRevenueForDateRange, and is
    ''' rebuilt after each column add or remove and after a save.
    ''' </summary>
    Private m_RevenueReportSystemColumns As List(Of ExecutiveReportColumnSystem)
    Private m_RevenueServices As ExecutiveWorkflowRevenueServiceCollection
    Private m_ParentWorkflowReport As ExecutiveWorkflowReport
    ''' <summary>
    ''' Nothing means not yet computed; InvalidateTotalRevenueWeightingCache resets it so the next
    ''' read asks the revenue services again.
    ''' </summary>
    Private m_CachedTotalRevenuePercentage As Decimal?
    ''' <summary>
    ''' These descriptors are the keys passed to OnPropertyChanged and to the late-load helper to
    ''' identify which property changed.
    ''' </summary>
    Public Shared ReadOnly RevenueServicesDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExecutiveWorkflowRevenueReport, ExecutiveWorkflowRevenueServiceCollection)(Function(x) x.RevenueServices)
    Public Shared ReadOnly TotalRevenuePercentageDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExecutiveWorkflowRevenueReport, Decimal)(Function(x) x.TotalRevenuePercentage)
    Public Shared ReadOnly DescriptionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExecutiveWorkflowRevenueReport, String)(Function(x) x.Description)

    ''' <summary>
    ''' Columns are matched by these numeric codes through SystemColumnCode, so changing a value
    ''' would stop existing columns from matching; the gaps in the numbering are unused codes.
    ''' </summary>
    Public Enum RevenueColumnCodeEnum As Integer
        LatestCompletedRevenueActivitiesDescription = 0
        LastCompletedActivitiesCompletionDate = 1
        LastCompletedActivitiesRevenueValue = 2
        RunningTotalRevenue = 3
        TotalRevenueThisWeek = 4
        TotalRevenueThisMonth = 5
        TotalRevenueLastWeek = 8
        ExpectedRevenueForDateRange = 21
    End Enum

    Public Enum ActualRevenueCalculationEnum As Integer
        ActualThisMonth
        ActualThisWeek
        RunningTotal
        ActualLastWeek
    End Enum

    ''' <summary>
    ''' The column cache is built at once from parentWorkflowReport.Columns, so the parent must not
    ''' be Nothing here.
    ''' </summary>
    Public Sub New(ByVal parentWorkflowReport As ExecutiveWorkflowReport)
        m_ParentWorkflowReport = parentWorkflowReport
        RecreateRevenueReportColumnCache()
    End Sub

    Public ReadOnly Property RevenueReportSystemColumns As List(Of ExecutiveReportColumnSystem)
        Get
            ' The cache can only be Nothing before the first rebuild, so this is a fallback.
            If (m_RevenueReportSystemColumns Is Nothing) Then
                RecreateRevenueReportColumnCache()
            End If
            Return m_RevenueReportSystemColumns
        End Get
    End Property

    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property RevenueServices As ExecutiveWorkflowRevenueServiceCollection
        Get
            ' Reading this property triggers the late load; members that must not force a load
            ' check m_RevenueServices directly instead.
            EnsureRevenueServicesAreLateLoaded(Nothing, Nothing)
            Return m_RevenueServices
        End Get
    End Property

    Public ReadOnly Property ParentWorkflowReport As ExecutiveWorkflowReport
        Get
            Return m_ParentWorkflowReport
        End Get
    End Property

    ''' <summary>
    ''' Each Show property reads membership in the parent's Columns and its setter adds or removes
    ''' the matching column, so the flag is never stored separately.
    ''' </summary>
    Public Property ShowThisWeekColumn As Boolean
        Get
            Return ParentWorkflowReport.Columns.Contains(GetSystemReportColumn(RevenueColumnCodeEnum.TotalRevenueThisWeek))
        End Get
        Set(value As Boolean)
            If (value) Then
                AddSystemColumn(RevenueColumnCodeEnum.TotalRevenueThisWeek)
            Else
                RemoveSystemColumn(RevenueColumnCodeEnum.TotalRevenueThisWeek)
            End If
        End Set
    End Property

    Public Property ShowLastWeekColumn As Boolean
        Get
            Return ParentWorkflowReport.Columns.Contains(GetSystemReportColumn(RevenueColumnCodeEnum.TotalRevenueLastWeek))
        End Get
        Set(value As Boolean)
            If (value) Then
                AddSystemColumn(RevenueColumnCodeEnum.TotalRevenueLastWeek)
            Else
                RemoveSystemColumn(RevenueColumnCodeEnum.TotalRevenueLastWeek)
            End If
        End Set
    End Property

    Public Property ShowThisMonthColumn As Boolean
        Get
            Return ParentWorkflowReport.Columns.Contains(GetSystemReportColumn(RevenueColumnCodeEnum.TotalRevenueThisMonth))
        End Get
        Set(value As Boolean)
            If (value) Then
                AddSystemColumn(RevenueColumnCodeEnum.TotalRevenueThisMonth)
            Else
                RemoveSystemColumn(RevenueColumnCodeEnum.TotalRevenueThisMonth)
            End If
        End Set
    End Property

    Public Property ShowRunningTotalColumn As Boolean
        Get
            Return ParentWorkflowReport.Columns.Contains(GetSystemReportColumn(RevenueColumnCodeEnum.RunningTotalRevenue))
        End Get
        Set(value As Boolean)
            If (value) Then
                AddSystemColumn(RevenueColumnCodeEnum.RunningTotalRevenue)
            Else
                RemoveSystemColumn(RevenueColumnCodeEnum.RunningTotalRevenue)
            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property TotalRevenuePercentage As Decimal
        Get
            ' Computed once and reused until InvalidateTotalRevenueWeightingCache clears it.
            If (m_CachedTotalRevenuePercentage.HasValue) Then
                Return m_CachedTotalRevenuePercentage.Value
            Else
                m_CachedTotalRevenuePercentage = RevenueServices.GetTotalRevenuePercentage()
                Return m_CachedTotalRevenuePercentage.Value
            End If
        End Get
    End Property

    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property Description As String
        Get
            ' For example, 12 activities and a percentage of 0.375 give "12" and about "37.50 %",
            ' with separators and the percent layout taken from the current culture.
            Return $"Total Number of Revenue Activities: {RevenueServices.Count.ToString("N0")} Total Completion Percentage: {TotalRevenuePercentage.ToString("P")}"
        End Get
    End Property

    Public Sub InvalidateTotalRevenueWeightingCache()
        m_CachedTotalRevenuePercentage = Nothing
        ' Raises a change for the percentage so bound views read it again and refill the cache.
        OnPropertyChanged(TotalRevenuePercentageDescriptor, BusinessEntityBase.PropertyChangeBehaviourEnum.Default)
    End Sub

    Public Sub RefreshRevenueReportDescription()
        OnPropertyChanged(DescriptionDescriptor, BusinessEntityBase.PropertyChangeBehaviourEnum.Default)
        If (ParentWorkflowReport IsNot Nothing) Then
            ' Lets the parent report rebuild its own text from this Description.
            ParentWorkflowReport.UpdateRevenueReportDescription()
        End If
    End Sub

    ''' <summary>
    ''' The flags are set through the destination's setters, so each one adds or removes the actual
    ''' column on the destination's parent report before the services are copied.
    ''' </summary>
    Public Shared Sub CopyRevenueDetailsFrom(ByVal sourceRevenueReport As ExecutiveWorkflowRevenueReport, ByVal destinationRevenueReport As ExecutiveWorkflowRevenueReport)
        destinationRevenueReport.ShowLastWeekColumn = sourceRevenueReport.ShowLastWeekColumn
        destinationRevenueReport.ShowRunningTotalColumn = sourceRevenueReport.ShowRunningTotalColumn
        destinationRevenueReport.ShowThisMonthColumn = sourceRevenueReport.ShowThisMonthColumn
        destinationRevenueReport.ShowThisWeekColumn = sourceRevenueReport.ShowThisWeekColumn
        ExecutiveWorkflowRevenueService.CopyRevenueServices(sourceRevenueReport.RevenueServices, destinationRevenueReport)
    End Sub

    Public Function CalculateActualRevenueAmount(ByVal jobToExamine As Job, ByVal revenueCalculationType As ActualRevenueCalculationEnum) As Decimal
        ' Sums the revenue value of each activity for the job that passes the date test; an empty
        ' set sums to 0.
        Dim revenueActivityCollection As IEnumerable(Of ExecutiveWorkflowRevenueActivity) = RevenueServices.GetRevenueActivities(jobToExamine).AsEnumerable()
        ' RunningTotal yields an inactive date range, which the activity's check receives in place
        ' of a period.
        Dim dateRangePickerState As DateRangePickerState = GetActualCompletionTimespan(revenueCalculationType)
        Return revenueActivityCollection.
            Where(Function(ra) ra.HasCompletedRecentlyInDateRange(dateRangePickerState)).
            Sum(Function(ra) ra.GetRevenueValue())
    End Function

    Public Function CalculateEstimatedRevenueAmount(ByVal jobToExamine As Job, ByVal dateRangePickerState As DateRangePickerState) As Decimal
        Return RevenueServices.GetRevenueActivities(jobToExamine).AsEnumerable().
            Where(Function(ra) ra.WillBeCompletedInDateRange(dateRangePickerState)).
            Sum(Function(ra) ra.GetRevenueValue())
    End Function

    ''' <summary>
    ''' Only Job workflows are handled; any other workflow type raises NotSupportedException before
    ''' a column is examined.
    ''' </summary>
    Public Function GetValue(ByVal workflow As Workflow, ByVal columnToCalculate As RevenueColumnCodeEnum, ByVal dateRangePickerState As DateRangePickerState) As Object
        Dim currentJob As Job = TryCast(workflow, Job)
        If (currentJob Is Nothing) Then Throw New NotSupportedException("Workflows apart from Job are not supported.")
        Select Case columnToCalculate
            Case RevenueColumnCodeEnum.LatestCompletedRevenueActivitiesDescription, RevenueColumnCodeEnum.LastCompletedActivitiesCompletionDate, RevenueColumnCodeEnum.LastCompletedActivitiesRevenueValue
                ' All three latest-completed columns share one group: the completed activities
                ' sharing the most recent completion date.
                Dim latestCompletedActivities As IEnumerable(Of ExecutiveWorkflowRevenueActivity) = GetLatestCompletedRevenueActivities(currentJob)
                ' No completed activities returns Nothing, so these cells stay empty rather than
                ' showing zero.
                If (latestCompletedActivities.IsNullOrEmpty()) Then
                    Return Nothing
                Else
                    Select Case columnToCalculate
                        Case RevenueColumnCodeEnum.LatestCompletedRevenueActivitiesDescription
                            Return latestCompletedActivities.ToCommaSeperatedString(Function(x) x.ParentActivity.Description)
                        Case RevenueColumnCodeEnum.LastCompletedActivitiesCompletionDate
                            ' Every activity in the group has the same completion date because the
                            ' group was keyed on it, so the first one is enough.
                            Return latestCompletedActivities.First.ParentActivity.CompletionDate
                        Case RevenueColumnCodeEnum.LastCompletedActivitiesRevenueValue
                            ' For example, two activities completed on the latest date with values
                            ' 100 and 50 give 150, and the description lists both.
                            Return latestCompletedActivities.Sum(Function(x) x.GetRevenueValue())
                        Case Else
                            Throw New NotImplementedException()
                    End Select
                End If
            Case RevenueColumnCodeEnum.RunningTotalRevenue
                Return CalculateActualRevenueAmount(currentJob, ActualRevenueCalculationEnum.RunningTotal)
            Case RevenueColumnCodeEnum.TotalRevenueThisWeek
                Return CalculateActualRevenueAmount(currentJob, ActualRevenueCalculationEnum.ActualThisWeek)
            Case RevenueColumnCodeEnum.TotalRevenueLastWeek
                Return CalculateActualRevenueAmount(currentJob, ActualRevenueCalculationEnum.ActualLastWeek)
            Case RevenueColumnCodeEnum.TotalRevenueThisMonth
                Return CalculateActualRevenueAmount(currentJob, ActualRevenueCalculationEnum.ActualThisMonth)
            Case RevenueColumnCodeEnum.ExpectedRevenueForDateRange
                ' Only this column uses the date range passed in; the others build their own range
                ' or ignore it.
                Return CalculateEstimatedRevenueAmount(currentJob, dateRangePickerState)
            Case Else
                Throw New NotImplementedException($"System Code ""{columnToCalculate.ToString()}"" not implemented.")
        End Select
    End Function

    ''' <summary>
    ''' Must agree with GetValue: the three date-driven sums and the latest value are reported as
    ''' Decimal?, the description as String and the date as DateTime?.
    ''' </summary>
    Public Function GetReturnType(ByVal columnToCalculate As RevenueColumnCodeEnum) As System.Type
        Select Case columnToCalculate
            Case RevenueColumnCodeEnum.LatestCompletedRevenueActivitiesDescription
                Return GetType(String)
            Case RevenueColumnCodeEnum.LastCompletedActivitiesCompletionDate
                Return GetType(DateTime?)
            Case RevenueColumnCodeEnum.LastCompletedActivitiesRevenueValue, RevenueColumnCodeEnum.RunningTotalRevenue, RevenueColumnCodeEnum.TotalRevenueThisWeek, RevenueColumnCodeEnum.TotalRevenueThisMonth, RevenueColumnCodeEnum.TotalRevenueLastWeek, RevenueColumnCodeEnum.ExpectedRevenueForDateRange
                Return GetType(Decimal?)
            Case Else
                Throw New NotImplementedException($"System Code ""{columnToCalculate.ToString()}"" not implemented.")
        End Select
    End Function

    ''' <summary>
    ''' Chooses currency for every money column and no format for the text and date columns; codes
    ''' not listed raise NotImplementedException.
    ''' </summary>
    Public Function GetNumberOutputFormat(ByVal columnToCalculate As RevenueColumnCodeEnum) As IFunctionOutputFormat.NumberOutputFormatEnum
        Select Case columnToCalculate
            Case RevenueColumnCodeEnum.LatestCompletedRevenueActivitiesDescription, RevenueColumnCodeEnum.LastCompletedActivitiesCompletionDate
                Return IFunctionOutputFormat.NumberOutputFormatEnum.NoFormat
            Case RevenueColumnCodeEnum.LastCompletedActivitiesRevenueValue, RevenueColumnCodeEnum.RunningTotalRevenue, RevenueColumnCodeEnum.TotalRevenueThisWeek, RevenueColumnCodeEnum.TotalRevenueThisMonth, RevenueColumnCodeEnum.TotalRevenueLastWeek, RevenueColumnCodeEnum.ExpectedRevenueForDateRange
                Return IFunctionOutputFormat.NumberOutputFormatEnum.Currency
            Case Else
                Throw New NotImplementedException($"System Code ""{columnToCalculate.ToString()}"" not implemented.")
        End Select
    End Function

    Public Sub AddRequiredRevenueColumns()
        ' Keep this list equal to the one in GetRequiredRevenueColumns, which returns the same
        ' three columns without adding them.
        Dim requiredRevenueColumns As RevenueColumnCodeEnum() = {
            RevenueColumnCodeEnum.LatestCompletedRevenueActivitiesDescription,
            RevenueColumnCodeEnum.LastCompletedActivitiesCompletionDate,
            RevenueColumnCodeEnum.LastCompletedActivitiesRevenueValue
        }
        For Each requiredColumn As RevenueColumnCodeEnum In requiredRevenueColumns
            AddSystemColumn(requiredColumn)
        Next
    End Sub

    Public Function GetRequiredRevenueColumns() As IEnumerable(Of ExecutiveReportColumnSystem)
        Dim requiredRevenueColumns As RevenueColumnCodeEnum() = {
            RevenueColumnCodeEnum.LatestCompletedRevenueActivitiesDescription,
            RevenueColumnCodeEnum.LastCompletedActivitiesCompletionDate,
            RevenueColumnCodeEnum.LastCompletedActivitiesRevenueValue
        }
        ' Found columns come back as the report's own objects; missing ones come back as new
        ' columns that are not added to the report.
        Return requiredRevenueColumns.Select(Function(x) GetSystemReportColumn(x))
    End Function

    Public Sub RemoveAllRevenueReportColumns()
        ' ToList takes a snapshot first so the Columns collection is not changed while it is being
        ' enumerated.
        ParentWorkflowReport.Columns.OfType(Of ExecutiveReportColumnSystem).Where(Function(x) x.SystemColumnDomain = REVENUE_REPORT_COLUMN_DOMAIN).ToList().
            ForEach(Sub(x) ParentWorkflowReport.Columns.Remove(x))
    End Sub

    Public Function GetSystemReportColumn(ByVal revenueColumnCode As RevenueColumnCodeEnum) As ExecutiveReportColumnSystem
        ' ExpectedRevenueForDateRange skips the lookup, so each call for that code builds a fresh
        ' column object.
        If revenueColumnCode <> RevenueColumnCodeEnum.ExpectedRevenueForDateRange Then
            Dim foundColumn As ExecutiveReportColumnSystem = ParentWorkflowReport.Columns.OfType(Of ExecutiveReportColumnSystem).
                FirstOrDefault(Function(c) c.SystemColumnDomain = REVENUE_REPORT_COLUMN_DOMAIN And c.SystemColumnCode = revenueColumnCode)
            ' Returning the existing object keeps Contains, Add and Remove working on the same
            ' instance the report holds.
            If foundColumn IsNot Nothing Then
                Return foundColumn
            End If
        End If
        ' The title is the enum name split at each capital, for example RunningTotalRevenue
        ' becomes "Running Total Revenue".
        Return New ExecutiveReportColumnSystem(REVENUE_REPORT_COLUMN_DOMAIN, revenueColumnCode) With {
            .Title = revenueColumnCode.ToString().ToSpaceSeperatedPascalCaseString(),
            .ParentReport = Me.ParentWorkflowReport
        }
    End Function

    Public Sub AddExpectedRevenueforDateRangeSystemColumn()
        AddSystemColumn(RevenueColumnCodeEnum.ExpectedRevenueForDateRange)
        ' AddSystemColumn only rebuilds the cache when it adds a column, so this rebuild runs even
        ' when nothing was added.
        RecreateRevenueReportColumnCache()
    End Sub

    Public Sub RecreateRevenueReportColumnCache()
        ' The filter compares only the code, not the domain, so any system column with code 21 is
        ' taken in.
        m_RevenueReportSystemColumns = ParentWorkflowReport.Columns.OfType(Of ExecutiveReportColumnSystem).
            Where(Function(c) c.SystemColumnCode = RevenueColumnCodeEnum.ExpectedRevenueForDateRange).
            ToList()
    End Sub

    Private Function GetLatestCompletedRevenueActivities(ByVal forJob As Job) As IEnumerable(Of ExecutiveWorkflowRevenueActivity)
        Dim revenueActivities As ReadOnlyCollection(Of ExecutiveWorkflowRevenueActivity) = RevenueServices.GetRevenueActivities(forJob)
        ' Completed activities are grouped by completion date and the group with the latest date
        ' is returned; if none are complete FirstOrDefault gives Nothing.
        Return revenueActivities.Where(Function(a) a.ParentActivity.IsComplete).GroupBy(Function(x) x.ParentActivity.CompletionDate).OrderByDescending(Function(x) x.Key).FirstOrDefault()
    End Function

    ''' <summary>
    ''' Each actual revenue kind maps to a date range state that the revenue activities test
    ''' against; unknown kinds raise NotImplementedException.
    ''' </summary>
    Private Function GetActualCompletionTimespan(ByVal revenueCalculationType As ActualRevenueCalculationEnum) As DateRangePickerState
        Select Case revenueCalculationType
            Case ActualRevenueCalculationEnum.ActualThisMonth
                Return New DateRangePickerState() With {.Active = True, .PeriodType = DateRangePickerState.PeriodEnum.ThisMonth, .DateType = DateRangePickerState.DateTypeEnum.ActualCompletionDate}
            Case ActualRevenueCalculationEnum.ActualThisWeek
                Return New DateRangePickerState() With {.Active = True, .PeriodType = DateRangePickerState.PeriodEnum.ThisWeek, .DateType = DateRangePickerState.DateTypeEnum.ActualCompletionDate}
            Case ActualRevenueCalculationEnum.ActualLastWeek
                Return New DateRangePickerState() With {.Active = True, .PeriodType = DateRangePickerState.PeriodEnum.ThisWeek, .DateType = DateRangePickerState.DateTypeEnum.LastWeek}
            Case ActualRevenueCalculationEnum.RunningTotal
                ' Inactive means no date limit, so the running total counts every activity that
                ' passes the completion check.
                Return New DateRangePickerState() With {.Active = False}
            Case Else
                Throw New NotImplementedException($"Actual Revenue Calculation ""{revenueCalculationType.ToString()}"" not implemented.")
        End Select
    End Function

    Private Sub AddSystemColumn(ByVal revenueColumnCode As RevenueColumnCodeEnum)
        ' Because the lookup returns the column already in the report when one exists, Contains is
        ' true for it and the column is not added twice.
        Dim existingColumn As ExecutiveReportColumnSystem = GetSystemReportColumn(revenueColumnCode)
        If (Not m_ParentWorkflowReport.Columns.Contains(existingColumn)) Then
            m_ParentWorkflowReport.Columns.Add(existingColumn)
            RecreateRevenueReportColumnCache()
        End If
    End Sub

    Private Sub RemoveSystemColumn(ByVal systemColumnName As RevenueColumnCodeEnum)
        Dim existingColumn As ExecutiveReportColumnSystem = GetSystemReportColumn(systemColumnName)
        If (m_ParentWorkflowReport.Columns.Contains(existingColumn)) Then
            ' The sort is cleared before removal so the column leaves the report with no default
            ' sort set.
            existingColumn.DefaultSort = ExecutiveReportColumn.DefaultSortEnum.None
            m_ParentWorkflowReport.Columns.Remove(existingColumn)
            RecreateRevenueReportColumnCache()
        End If
    End Sub

    Public Overrides ReadOnly Property ShouldSaveEntity As Boolean
        Get
            ' Checks the field, not the property, so asking whether to save does not force the
            ' services to load.
            If (m_RevenueServices IsNot Nothing AndAlso RevenueServices.ShouldSaveEntities) Then Return True
            Return MyBase.ShouldSaveEntity
        End Get
    End Property

    Protected Overrides Sub CancelSaveEntityInternal()
        MyBase.CancelSaveEntityInternal()
        ' Unloaded services have nothing pending, so cancel, end and load steps only reach them
        ' once they exist.
        If (m_RevenueServices IsNot Nothing) Then
            RevenueServices.CancelSaveEntities()
        End If
    End Sub

    Protected Overrides Sub EndSaveEntityInternal()
        MyBase.EndSaveEntityInternal()
        If (m_RevenueServices IsNot Nothing) Then
            RevenueServices.EndSaveEntities()
        End If
        ' Columns may have changed during the save, so the cache is rebuilt from the parent's
        ' current Columns.
        RecreateRevenueReportColumnCache()
    End Sub

    Protected Overrides Sub EndLoadEntityInternal()
        MyBase.EndLoadEntityInternal()
        If (m_RevenueServices IsNot Nothing) Then
            RevenueServices.EndLoadEntities()
        End If
    End Sub

    Protected Overrides Function ShouldPersistEntityToDatabase() As Boolean
        ' Returns False, so this entity itself is not written; its revenue services are saved
        ' through SaveDependencies and SaveDeleted.
        Return False
    End Function

    Public Sub EnsureRevenueServicesAreLateLoaded(Optional ByVal sqlConn As SqlClient.SqlConnection = Nothing, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing)
        ' The helper receives the field, a factory for an empty collection, a loader from the
        ' database and the connection and transaction to use; a suppressor from the collection's
        ' resequencing is passed in as well.
        If LateLoadHelper.EnsureCollectionIsLateLoaded(Of ExecutiveWorkflowRevenueService, ExecutiveWorkflowRevenueServiceCollection, ExecutiveWorkflowRevenueServiceCollection)(Me, Function(sqlCon, sqlTran, token) ExecutiveWorkflowRevenueService.Load(Me, sqlCon, sqlTran), m_RevenueServices, Function() New ExecutiveWorkflowRevenueServiceCollection(Me), RevenueServicesDescriptor, Connectivity.GetConnection(), sqlConn, sqlTrans, Nothing, Function(t) t.ResequenceSuppressor.GetSuppressor()) Then
            ' When the helper returns True, the collection is sorted by the sequence sort order of
            ' the revenue service base type.
            m_RevenueServices.ReSort(ExecutiveWorkflowRevenueServiceBase.GetSequenceSortingSupporter().SortOrderItems.Select(Function(so) so.ToIMultiSortOrderItem()), True)
        End If
    End Sub

    Protected Overrides Function SaveDependencies(ByVal sqlConn As SqlClient.SqlConnection, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Dim retval As Integer = 0
        ' Services never loaded have no changes, so they are skipped; new and changed ones are
        ' saved before deleted ones.
        If (m_RevenueServices IsNot Nothing) Then
            retval += OnSiteBusinessEntityBaseWithSavePattern.SaveEntities(RevenueServices, sqlConn, sqlTrans)
            retval += OnSiteBusinessEntityBaseWithSavePattern.SaveDeleted(RevenueServices, sqlConn, sqlTrans)
        End If
        'There should be nothing tracked otherwise, but might as well call this
        retval += MyBase.SaveDependencies(sqlConn, sqlTrans)
        Return retval
    End Function

    Protected Overrides Function SaveDeleted(ByVal sqlConn As SqlClient.SqlConnection, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Dim retval As Integer = 0
        ' Deleting requires every service to be loaded first, so RemoveAll marks the whole set,
        ' not just the part already in memory.
        EnsureRevenueServicesAreLateLoaded(sqlConn, sqlTrans)
        RevenueServices.RemoveAll()
        ' The count returned adds up the rows affected by the services and by the base.
        retval += OnSiteBusinessEntityBaseWithSavePattern.SaveDeleted(RevenueServices, sqlConn, sqlTrans)
        'There should be nothing tracked otherwise, but might as well call this
        retval += MyBase.SaveDeleted(sqlConn, sqlTrans)
        Return retval
    End Function

    Public Overrides ReadOnly Property HasErrors As Boolean
        Get
            ' Both checks use the fields so reading HasErrors neither loads services nor rebuilds
            ' the column cache.
            If (m_RevenueServices IsNot Nothing AndAlso RevenueServices.HasErrors) Then Return True
            If (m_RevenueReportSystemColumns?.Any(Function(x) x.HasErrors) = True) Then Return True
            Return MyBase.HasErrors
        End Get
    End Property

    Public Overrides Sub Validate()
        MyBase.Validate()
        If (m_RevenueServices IsNot Nothing) Then
            RevenueServices.Validate()
        End If
        ' Goes through the property, so the cache is rebuilt first if it is Nothing and each
        ' cached column is validated.
        RevenueReportSystemColumns?.ForEach(Sub(x) x.Validate())
    End Sub

End Class
