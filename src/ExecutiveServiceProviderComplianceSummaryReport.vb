' Builds a compliance summary for service providers as a DataTable with one row per provider, plus
' totals computed over all the providers it was given. Only one instance exists, reached through
' ComplianceSummaryReport. GetReportData drops any input items that are not ServiceProvider. It
' then adds typed columns and fills one row per provider. Each row is also recorded in
' RowDictionary so it can be traced back to its provider. Finally it computes the aggregate counts
' and percentages on the generated-data object it returns.
Imports FenvoRix.Foundation

Public Class ExecutiveServiceProviderComplianceSummaryReport
    Inherits ExecutiveServiceProviderReport

    ''' <summary>
    ''' The instance is created when the type is initialised, and the constructor is private, so
    ''' this is the only instance; the display name is set through the initializer.
    ''' </summary>
    Private Shared s_ComplianceSummaryReport As New ExecutiveServiceProviderComplianceSummaryReport With {.Name = "Service Provider Compliance Summary Report"}

    Private Sub New()
    End Sub

#Region "Name Columns"
#End Region 'Name Columns

#Region "Report Data Columns"
    Private Const TOTAL_REQUIREMENTS_COLUMN_NAME As String = "TotalRequirements"
    Private Const COMPLIANT_REQUIREMENTS_COLUMN_NAME As String = "CompliantRequirements"
    Private Const LEEWAY_REQUIREMENTS_COLUMN_NAME As String = "LeewayRequirements"
    Private Const EXPIRED_REQUIREMENTS_COLUMN_NAME As String = "ExpiredRequirements"
    Private Const UNCOLLECTED_REQUIREMENTS_COLUMN_NAME As String = "UncollectedRequirements"
    Private Const PERCENT_COMPLIANCE_COLUMN_NAME As String = "PercentCompliance"

#End Region 'Report Data Columns

#Region "Properties"
    Public Shared ReadOnly Property ComplianceSummaryReport As ExecutiveServiceProviderComplianceSummaryReport
        Get
            Return s_ComplianceSummaryReport
        End Get
    End Property
#End Region 'Properties

#Region "Methods"
    Public Overrides Function GetReportData(ByVal reportDataSource As IEnumerable) As ExecutiveReportGeneratedData
        ' OfType silently skips items of any other type, so the rows and every total below count
        ' only ServiceProvider items.
        Dim filteredServiceProviders As List(Of ServiceProvider) = reportDataSource.OfType(Of ServiceProvider).ToList

        Dim reportData As New ExecutiveServiceProviderComplianceSummaryReportGeneratedData

        reportData.DataTable = New DataTable("Service Provider Compliance Summary Report")
        reportData.RowDictionary = New Dictionary(Of DataRow, ServiceProvider)

        'Add columns here
        Dim preferredNameColumn As DataColumn = reportData.DataTable.Columns.Add(Organisation.OrganisationPreferredNameDescriptor.Name)
        ' The name column takes its name from the descriptor's Name rather than from one of the
        ' constants below.
        preferredNameColumn.DataType = GetType(String)

        Dim totalRequirementsColumn As DataColumn = reportData.DataTable.Columns.Add(TOTAL_REQUIREMENTS_COLUMN_NAME)
        totalRequirementsColumn.DataType = GetType(Integer)

        Dim compliantRequirementsColumn As DataColumn = reportData.DataTable.Columns.Add(COMPLIANT_REQUIREMENTS_COLUMN_NAME)
        compliantRequirementsColumn.DataType = GetType(Integer)

        Dim leewayRequirementsColumn As DataColumn = reportData.DataTable.Columns.Add(LEEWAY_REQUIREMENTS_COLUMN_NAME)
        leewayRequirementsColumn.DataType = GetType(Integer)

        Dim expiredRequirementsColumn As DataColumn = reportData.DataTable.Columns.Add(EXPIRED_REQUIREMENTS_COLUMN_NAME)
        expiredRequirementsColumn.DataType = GetType(Integer)

        Dim uncollectedRequirementsColumn As DataColumn = reportData.DataTable.Columns.Add(UNCOLLECTED_REQUIREMENTS_COLUMN_NAME)
        uncollectedRequirementsColumn.DataType = GetType(Integer)

        Dim percentComplianceColumn As DataColumn = reportData.DataTable.Columns.Add(PERCENT_COMPLIANCE_COLUMN_NAME)
        percentComplianceColumn.DataType = GetType(Single)

        For Each serviceProvider As ServiceProvider In filteredServiceProviders
            ' Computed once so the compliant count column and the percentage for this row use the
            ' same value.
            Dim compliantCount As Integer = serviceProvider.StatutoryRequirements.Where(Function(sr) sr.IsCompliant).Count

            Dim newRow As DataRow = reportData.DataTable.NewRow()

            newRow.Item(preferredNameColumn) = serviceProvider.OrganisationPreferredName
            newRow.Item(totalRequirementsColumn) = serviceProvider.StatutoryRequirements.Count
            newRow.Item(compliantRequirementsColumn) = compliantCount
            ' A requirement is counted here only when GetRequirementState returns
            ' ComplianceLeeway; the expired and uncollected columns below match their own states
            ' in the same way.
            newRow.Item(leewayRequirementsColumn) = serviceProvider.StatutoryRequirements.Where(Function(sr) sr.GetRequirementState = ServiceProvider.StatutoryRequirement.RequirementStateEnum.ComplianceLeeway).Count
            newRow.Item(expiredRequirementsColumn) = serviceProvider.StatutoryRequirements.Where(Function(sr) sr.GetRequirementState = ServiceProvider.StatutoryRequirement.RequirementStateEnum.Expired).Count
            newRow.Item(uncollectedRequirementsColumn) = serviceProvider.StatutoryRequirements.Where(Function(sr) sr.GetRequirementState = ServiceProvider.StatutoryRequirement.RequirementStateEnum.Uncollected).Count
            ' A provider with no requirements shows 100. VB's / on integers gives a Double, so 3
            ' compliant of 4 gives 0.75, which becomes 75.00 after multiplying by 100 and rounding
            ' to 2 places.
            newRow.Item(percentComplianceColumn) = Decimal.Round(If(serviceProvider.StatutoryRequirements.Count = 0, 100D, CDec(compliantCount / serviceProvider.StatutoryRequirements.Count) * 100D), 2)

            ' NewRow only creates a detached row, so Rows.Add is what puts it in the table. Each
            ' NewRow call gives a distinct object, so the dictionary key on the next line never
            ' repeats.
            reportData.DataTable.Rows.Add(newRow)
            reportData.RowDictionary.Add(newRow, serviceProvider)
        Next

        With reportData
            .TotalServiceProviderCount = filteredServiceProviders.Count
            ' These provider totals come from each provider's own ComplianceState, not from the
            ' per-requirement counts in the rows.
            .TotalCompliantServiceProviderCount = filteredServiceProviders.Where(Function(sp) sp.ComplianceState = ServiceProvider.ComplianceStateEnum.Compliant).Count
            .TotalLeewayServiceProviderCount = filteredServiceProviders.Where(Function(sp) sp.ComplianceState = ServiceProvider.ComplianceStateEnum.ComplianceLeeway).Count
            .TotalNonCompliantServiceProviderCount = filteredServiceProviders.Where(Function(sp) sp.ComplianceState = ServiceProvider.ComplianceStateEnum.NonCompliant).Count
            ' Weighted by provider: 2 compliant providers out of 8 gives 25.00. An empty input
            ' gives 100.
            .TotalCompliancePercentage = If(.TotalServiceProviderCount = 0, 100D, Decimal.Round(CDec(.TotalCompliantServiceProviderCount / .TotalServiceProviderCount) * 100D, 2))
            .TotalRequirements = filteredServiceProviders.Sum(Function(sp) sp.StatutoryRequirements.Count)
            .CompliantRequirements = filteredServiceProviders.Sum(Function(sp) sp.StatutoryRequirements.Where(Function(sr) sr.IsCompliant).Count)
            ' The leeway total uses IsInLeeway, while the per-row leeway column compares
            ' GetRequirementState with ComplianceLeeway.
            .LeewayRequirements = filteredServiceProviders.Sum(Function(sp) sp.StatutoryRequirements.Where(Function(sr) sr.IsInLeeway).Count)
            .ExpiredRequirements = filteredServiceProviders.Sum(Function(sp) sp.StatutoryRequirements.Where(Function(sr) sr.GetRequirementState = ServiceProvider.StatutoryRequirement.RequirementStateEnum.Expired).Count)
            .UncollectedRequirements = filteredServiceProviders.Sum(Function(sp) sp.StatutoryRequirements.Where(Function(sr) sr.GetRequirementState = ServiceProvider.StatutoryRequirement.RequirementStateEnum.Uncollected).Count)
            ' Weighted by requirement rather than by provider. For example, providers with 1 of 1
            ' and 0 of 3 compliant give 1 of 4, which is 25.00, not the 50 you would get by
            ' averaging their row percentages. It is 100 when there are no requirements.
            .AverageCompliance = Decimal.Round(If(.TotalRequirements = 0, 100D, CDec(.CompliantRequirements / .TotalRequirements) * 100D), 2)
        End With

        Return reportData
    End Function
#End Region 'Methods
End Class

''' <summary>
''' Holds the result of the compliance summary: the table inherited from the base class, the
''' row-to-provider map, and the aggregate figures that GetReportData fills in.
''' </summary>
Public Class ExecutiveServiceProviderComplianceSummaryReportGeneratedData
    Inherits ExecutiveReportGeneratedData
    Public Sub New()
    End Sub

#Region "Properties"
    ''' <summary>
    ''' Keyed by the DataRow instances in DataTable, so a row taken from the table can be mapped
    ''' back to the ServiceProvider it was built from.
    ''' </summary>
    Public Property RowDictionary As Dictionary(Of DataRow, ServiceProvider)

    Public Property TotalServiceProviderCount As Integer
    Public Property TotalCompliantServiceProviderCount As Integer
    Public Property TotalLeewayServiceProviderCount As Integer
    Public Property TotalNonCompliantServiceProviderCount As Integer
    Public Property TotalCompliancePercentage As Decimal

    Public Property TotalRequirements As Integer
    Public Property CompliantRequirements As Integer
    Public Property LeewayRequirements As Integer
    Public Property ExpiredRequirements As Integer
    Public Property UncollectedRequirements As Integer
    Public Property AverageCompliance As Decimal

#End Region 'Properties

End Class
