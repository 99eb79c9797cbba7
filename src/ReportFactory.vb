' Builds a service provider compliance table with one row per provider. Each row holds the
' provider's code, preferred name and sorted service types, plus one string column per active
' statutory requirement, filled with "Expired", the expiry date or nothing. Rows are mapped back
' to their providers, and totals per compliance state plus a compliant percentage are stored with
' the table. The private constructor means callers use the single shared instance from
' ComplianceReport.
Imports FenvoRix.Foundation
Imports OfficeOpenXml
Imports OfficeOpenXml.Style
Imports FenvoRix.Foundation.OnSite.ExecutiveMIReport

Public Class ExecutiveServiceProviderComplianceReport
    Inherits ExecutiveServiceProviderReport

    Public Const PREFERRED_NAME_COLUMN_NAME As String = "Service Provider"
    Public Const SERVICE_TYPES_COLUMN_NAME As String = "Service Types"
    ''' <summary>
    ''' Shared rather than Const because the heading is built at run time from the vocabulary term
    ''' for an entity.
    ''' </summary>
    Public Shared ENTITY_CODE_COLUMN_NAME As String = VocabularyCustomisation.Entity.Term & " Code"

    Private Sub New()
    End Sub

    Public Shared ReadOnly Property ComplianceReport As ExecutiveServiceProviderComplianceReport
        Get
            ' A Static local is created on first access and then reused, so every caller gets the
            ' same report object.
            Static _ComplianceReport As New ExecutiveServiceProviderComplianceReport With {.Name = "Service Provider Compliance Report"}
            Return _ComplianceReport
        End Get
    End Property

    Public Overrides Function GetReportData(reportDataSource As System.Collections.IEnumerable) As ExecutiveReportGeneratedData

        ' OfType silently drops anything that is not a ServiceProvider, so such items are never
        ' counted in the totals.
        Dim entitylist As List(Of ServiceProvider) = reportDataSource.OfType(Of ServiceProvider).ToList

        Dim reportData As New ExecutiveServiceProviderComplianceReportGeneratedData
        reportData.DataTable = New System.Data.DataTable("Service Provider Compliance Report")
        reportData.RowDictionary = New Dictionary(Of System.Data.DataRow, ServiceProvider)

        ' The order of this list sets the order of the requirement columns, and ocrcols is filled
        ' in step with it so both can share one index.
        Dim ocrlist As List(Of Code) = ServiceProvider.StatutoryRequirement.Options.OrderedActiveStatutoryRequirements

        'setup the columns used in the table
        Dim ENTITY_CODE_COL As DataColumn = reportData.DataTable.Columns.Add(ENTITY_CODE_COLUMN_NAME) : ENTITY_CODE_COL.Caption = ENTITY_CODE_COLUMN_NAME
        Dim PREFERRED_NAME_COL As DataColumn = reportData.DataTable.Columns.Add(PREFERRED_NAME_COLUMN_NAME) : PREFERRED_NAME_COL.Caption = PREFERRED_NAME_COLUMN_NAME
        Dim SERVICE_TYPES_COL As DataColumn = reportData.DataTable.Columns.Add(SERVICE_TYPES_COLUMN_NAME) : SERVICE_TYPES_COL.Caption = SERVICE_TYPES_COLUMN_NAME

        Dim ocrcols As New List(Of DataColumn)

        ' This runs before the requirement columns exist, so it only affects the first three
        ' columns.
        For Each col As DataColumn In reportData.DataTable.Columns
            col.DataType = GetType(String)
        Next

        For Each ocr As Code In ocrlist
            ' Each column is named after the requirement's Field1, so two requirements with the
            ' same Field1 would make Columns.Add throw.
            Dim c As DataColumn = reportData.DataTable.Columns.Add(ocr.Field1) : c.Caption = ocr.Field1 : c.DataType = GetType(String) : c.AllowDBNull = True
            ocrcols.Add(c)
        Next

        For Each entity As ServiceProvider In entitylist

            Dim row As Data.DataRow = reportData.DataTable.NewRow()

            row.Item(ENTITY_CODE_COL) = entity.EntityCode
            row.Item(PREFERRED_NAME_COL) = entity.OrganisationPreferredName
            row.Item(SERVICE_TYPES_COL) = entity.ServiceTypes.ToCommaSeperatedStringAscending(Function(st) st.Description)

            For counter As Integer = 0 To ocrlist.Count - 1
                ' Is compares references, so a provider's requirement matches only if it holds the
                ' same Code instance as the options list. The first match wins.
                Dim sr As ServiceProvider.StatutoryRequirement = entity.StatutoryRequirements.FirstOrDefault(Function(statRec) statRec.StatutoryRequirementCode Is ocrlist(counter))

                Dim reqColumn As DataColumn = ocrcols(counter)
                Dim reqVal As String = Nothing
                If sr IsNot Nothing Then
                    ' Expired takes precedence over the date. With no record, or no expiry date,
                    ' the cell stays Nothing.
                    If sr.GetRequirementState() = ServiceProvider.StatutoryRequirement.RequirementStateEnum.Expired Then
                        reqVal = "Expired"
                    ElseIf sr.ExpiryDate.HasValue Then
                        reqVal = sr.ExpiryDate.Value.ToShortDateString
                    End If
                End If
                row.Item(reqColumn) = reqVal
            Next

            reportData.DataTable.Rows.Add(row)
            ' Keyed by the row instance, so callers can find the provider behind any table row.
            reportData.RowDictionary.Add(row, entity)
        Next

        With reportData
            .TotalServiceProviderCount = entitylist.Count
            ' Both Compliant and CompliantLeadUp count as compliant. Providers in any other state
            ' add only to the overall total.
            .TotalCompliantServiceProviderCount = entitylist.Where(Function(sp) sp.ComplianceState = ServiceProvider.ComplianceStateEnum.Compliant Or sp.ComplianceState = ServiceProvider.ComplianceStateEnum.CompliantLeadUp).Count
            .TotalLeewayServiceProviderCount = entitylist.Where(Function(sp) sp.ComplianceState = ServiceProvider.ComplianceStateEnum.ComplianceLeeway).Count
            .TotalNonCompliantServiceProviderCount = entitylist.Where(Function(sp) sp.ComplianceState = ServiceProvider.ComplianceStateEnum.NonCompliant).Count

            ' An empty list reports 100 percent instead of dividing by zero.
            If .TotalServiceProviderCount = 0 Then
                .TotalCompliancePercentage = 100
            Else
                ' Uses floating-point division. For example, 7 compliant out of 9 gives 77.777...,
                ' which rounds to 77.78.
                .TotalCompliancePercentage = Decimal.Round(CDec(.TotalCompliantServiceProviderCount / .TotalServiceProviderCount * 100), 2)
            End If
        End With

        Return reportData
    End Function

End Class

''' <summary>
''' Returned by GetReportData, which fills the table, the row-to-provider map and the totals in a
''' single pass.
''' </summary>
Public Class ExecutiveServiceProviderComplianceReportGeneratedData
    Inherits ExecutiveReportGeneratedData

    Public Property RowDictionary As Dictionary(Of DataRow, ServiceProvider)

    Public Property TotalServiceProviderCount As Integer
    Public Property TotalCompliantServiceProviderCount As Integer
    Public Property TotalLeewayServiceProviderCount As Integer
    Public Property TotalNonCompliantServiceProviderCount As Integer
    Public Property TotalCompliancePercentage As Decimal

End Class
