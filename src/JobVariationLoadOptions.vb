' Holds the search criteria for loading job variations and turns them into filters on a
' LoadOptionsQueryBuilder. GetPopulatedQueryBuilder starts from the builder populated by the
' ProductionWorkflowLoadOptions base and appends conditions for each criterion that is set. An
' empty string or an empty or Nothing list adds no filter. User-entered values go in as SQL
' parameters, while column names come from the JobVariation, Code and base-entity descriptors. The
' <PrimaryTableAlias> and <Schema> tokens are left unreplaced in the text. The overrides at the
' end point the workflow loading at the JobVariation table, and at VariationActivityLoadOptions
' for the variations' activities.
Imports System.Text
Imports FenvoRix.Foundation

Public Class JobVariationLoadOptions
  Inherits ProductionWorkflowLoadOptions

#Region "Properties"
  Public Property OnlyIncludeJobsWithVariations As Boolean

  ''' <summary>
  ''' Specifies whether only load JobVariationActivities for Accepted Variations
  ''' </summary>
  ''' <remarks>
  ''' The VariationApprovalState of the JobVariation has been Accepted.
  ''' </remarks>
  Public Property OnlyLoadAcceptedVariationActivities As Boolean

  ''' <summary>
  ''' Partial-match filter on the variation summary; Nothing or an empty string means no filter.
  ''' </summary>
  Public Property Summary As String

  Public Property Reference As String  ' User input is job.reference like '%XYZ%'
  Public Property Description As New List(Of String) 'userinput is a collection. job.description like '%XYZ%'




  ''' <summary>
  ''' Date and number range states. The first seven are passed straight to the builder's range
  ''' filters, while VariationMarkUpEx and VariationFinalCost are filtered on values computed in
  ''' SQL.
  ''' </summary>
  Public Property VariationCreatedOn As DateRangePickerState
  Public Property VariationLastUpdatedOn As DateRangePickerState
  Public Property VariationApprovalLastUpdatedOn As DateRangePickerState
  Public Property VariationStartDate As DateRangePickerState
  Public Property VariationCostEx As NumberRangePickerState
  Public Property VariationMarkUp As NumberRangePickerState
  Public Property VariationMarkUpEx As NumberRangePickerState
  Public Property VariationGst As NumberRangePickerState
  Public Property VariationFinalCost As NumberRangePickerState
  Public Property VariationCreatedBy As List(Of String) 'User input is text entered on SP "_Dashboard" search filter. jv.CreatedBy like "%userinput%"
  Public Property VariationLastUpdatedBy As List(Of String) 'User input is text entered on SP "_Dashboard" search filter. jv.LastUpdatedBy like "%userinput%"
  Public Property VariationApprovalLastUpdatedBy As List(Of String) 'User input is text entered on SP "_Dashboard" search filter. jv.ApprovalStateLastUpdatedBy like "%userinput%"
  ''' <summary>
  ''' Approval codes to match. The list may also hold the JobVariation marker codes AnyApproval,
  ''' AllActiveApprovals, AllInactiveApprovals and AllAcceptedApprovals, which
  ''' GetPopulatedQueryBuilder turns into broader filters instead of code matches.
  ''' </summary>
  Public Property VariationApprovals As List(Of Code)
  Public Property VariationReasons As List(Of Code)



  Public Property InvoiceNumber As String

  ''' <summary>
  ''' Nothing leaves invoicing unfiltered; True or False filters the invoiced flag to 1 or 0.
  ''' </summary>
  Public Property Invoiced As Boolean?

#End Region


#Region "Methods"


  Public Function GetFilterTableQuery() As String
    Dim listOfColumnAliases As New List(Of String)
    Dim joinStringBuilder As New StringBuilder(64)
    Dim fullQueryStringBuilder As New StringBuilder(128)
    GetFilterTableQuery = fullQueryStringBuilder.ToString()
  End Function

  ''' <summary>
  ''' Extends the base builder by adding the parent job descriptor to its primary key columns and
  ''' appending a condition for each set criterion, then returns the same builder instance.
  ''' </summary>
  Protected Overrides Function GetPopulatedQueryBuilder() As LoadOptionsQueryBuilder
    GetPopulatedQueryBuilder = MyBase.GetPopulatedQueryBuilder()

    GetPopulatedQueryBuilder.PrimaryKeyColumns.Add(JobVariation.ParentJobDescriptor)


    ' The template is filled by replacing named tokens: the column name comes from the descriptor,
    ' and the value becomes a parameter name from AddSqlParameter. For Summary "pipe", the
    ' condition matches any summary containing "pipe".
    If Not String.IsNullOrEmpty(Me.Summary) Then
      Dim sb As New StringBuilder(128)
      sb.Append("<PrimaryTableAlias>.<SummaryColumn> LIKE '%' + <Summary> + '%'")
      sb.Replace("<SummaryColumn>", JobVariation.SummaryDescriptor.DatabaseColumnName)
      sb.Replace("<Summary>", GetPopulatedQueryBuilder.AddSqlParameter(Me.Summary).ParameterName)
      GetPopulatedQueryBuilder.FilterConditions.Add(sb.ToString)
    End If


    ' Same token-replacement pattern as Summary, applied to the reference column.
    If Not String.IsNullOrEmpty(Me.Reference) Then
      Dim sb As New StringBuilder(128)
      sb.Append("<PrimaryTableAlias>.<ReferenceColumn> LIKE '%' + <Reference> + '%'")
      sb.Replace("<ReferenceColumn>", JobVariation.ReferenceDescriptor.DatabaseColumnName)
      sb.Replace("<Reference>", GetPopulatedQueryBuilder.AddSqlParameter(Me.Reference).ParameterName)
      GetPopulatedQueryBuilder.FilterConditions.Add(sb.ToString)
    End If

    ' Each description becomes a separate entry in FilterConditions, unlike the by-user lists
    ' below, which join their values with OR into one entry.
    If Not ICollectionExtensions.IsNullOrEmpty(Me.Description) Then
      For Each d As String In Me.Description
        Dim sb As New StringBuilder(128)
        sb.Append("<PrimaryTableAlias>.<DescriptionColumn> LIKE '%' + <Description> + '%'")
        sb.Replace("<DescriptionColumn>", JobVariation.DescriptionDescriptor.DatabaseColumnName)
        sb.Replace("<Description>", GetPopulatedQueryBuilder.AddSqlParameter(d).ParameterName)
        GetPopulatedQueryBuilder.FilterConditions.Add(sb.ToString)
      Next
    End If

    ' Created and last-updated dates use the shared base-entity columns and the start date uses
    ' the Workflow descriptor; the remaining ranges use JobVariation's own columns.
    GetPopulatedQueryBuilder.AddDateRangeFilter(OnSiteBusinessEntityBaseWithSavePattern.CreatedOnDescriptor, VariationCreatedOn)
    GetPopulatedQueryBuilder.AddDateRangeFilter(OnSiteBusinessEntityBaseWithSavePattern.LastUpdatedOnDescriptor, VariationLastUpdatedOn)
    GetPopulatedQueryBuilder.AddDateRangeFilter(JobVariation.ApprovalStateLastUpdatedOnDescriptor, VariationApprovalLastUpdatedOn)
    GetPopulatedQueryBuilder.AddDateRangeFilter(Workflow.StartDateDescriptor, VariationStartDate)
    GetPopulatedQueryBuilder.AddNumberRangeFilter(JobVariation.CostExGstDescriptor, VariationCostEx)
    GetPopulatedQueryBuilder.AddNumberRangeFilter(JobVariation.MarkUpPercentageDescriptor, VariationMarkUp)
    GetPopulatedQueryBuilder.AddNumberRangeFilter(JobVariation.GstDescriptor, VariationGst)
    ' The marked-up cost and the final cost have no column of their own, so their ranges are
    ' put on the stored cost, mark-up and GST, worked out as JobVariation works them out.
    Dim markedUpCostExGst As String = String.Format("ROUND(<PrimaryTableAlias>.[{0}] * (1 + <PrimaryTableAlias>.[{1}]), 3)", JobVariation.CostExGstDescriptor.DatabaseColumnName, JobVariation.MarkUpPercentageDescriptor.DatabaseColumnName)
    ' Each tuple pairs a range with the SQL expression it constrains. For example, cost 100,
    ' mark-up 0.15 and GST 11.5 give a marked-up cost of ROUND(100 * 1.15, 3) = 115 and a final
    ' cost of 126.5, so a final-cost range from 120 to 130 keeps that row.
    For Each costRange In {(VariationMarkUpEx, markedUpCostExGst), (VariationFinalCost, markedUpCostExGst & " + <PrimaryTableAlias>.[" & JobVariation.GstDescriptor.DatabaseColumnName & "]")}
      ' An unset or inactive range adds nothing. For an active one, the picker state builds the
      ' condition and its parameters, and the parameters are added to FilterParameters separately
      ' because AddFilter receives only the SQL text.
      If costRange.Item1 IsNot Nothing AndAlso costRange.Item1.Active Then
        Dim costCondition As SqlStringWithParameters = costRange.Item1.GetSqlNumberQuery(costRange.Item2)
        GetPopulatedQueryBuilder.AddFilter(costCondition.SqlString)
        GetPopulatedQueryBuilder.FilterParameters.AddRange(costCondition.SqlParameters)
      End If
    Next


    ' Each name gets its own parameter, and the LIKE conditions are joined with OR into a single
    ' entry, so a variation matches if its creator contains any entered text. A Nothing entry
    ' becomes an empty string, and '%' + '' + '%' matches every non-null value.
    If Not VariationCreatedBy.IsNullOrEmpty() Then
      Dim sb As New StringBuilder(128)
      Dim createdByConditions As New List(Of String)
      For Each createdBy As String In VariationCreatedBy
        createdByConditions.Add("<PrimaryTableAlias>.<VariationCreatedByColumn> LIKE '%' + " & GetPopulatedQueryBuilder.AddSqlParameter(If(createdBy, String.Empty)).ParameterName & " + '%'")
      Next
      sb.Append(String.Join(" OR ", createdByConditions))
      sb.Replace("<VariationCreatedByColumn>", JobVariation.CreatedByDescriptor.DatabaseColumnName)
      GetPopulatedQueryBuilder.FilterConditions.Add(sb.ToString())
    End If

    ' Same OR pattern as VariationCreatedBy, applied to the shared last-updated-by column.
    If Not VariationLastUpdatedBy.IsNullOrEmpty() Then
      Dim sb As New StringBuilder(128)
      Dim lastUpdatedByConditions As New List(Of String)
      For Each lastUpdatedBy As String In VariationLastUpdatedBy
        lastUpdatedByConditions.Add("<PrimaryTableAlias>.<VariationLastUpdatedByColumn> LIKE '%' + " & GetPopulatedQueryBuilder.AddSqlParameter(If(lastUpdatedBy, String.Empty)).ParameterName & " + '%'")
      Next
      sb.Append(String.Join(" OR ", lastUpdatedByConditions))
      sb.Replace("<VariationLastUpdatedByColumn>", OnSiteBusinessEntityBaseWithSavePattern.LastUpdatedByDescriptor.DatabaseColumnName)
      GetPopulatedQueryBuilder.FilterConditions.Add(sb.ToString())
    End If

    ' Same OR pattern, applied to JobVariation's approval-state last-updated-by column.
    If Not VariationApprovalLastUpdatedBy.IsNullOrEmpty() Then
      Dim sb As New StringBuilder(128)
      Dim approvalLastUpdatedByConditions As New List(Of String)
      For Each approvalLastUpdatedBy As String In VariationApprovalLastUpdatedBy
        approvalLastUpdatedByConditions.Add("<PrimaryTableAlias>.<VariationApprovalLastUpdatedByColumn> LIKE '%' + " & GetPopulatedQueryBuilder.AddSqlParameter(If(approvalLastUpdatedBy, String.Empty)).ParameterName & " + '%'")
      Next
      sb.Append(String.Join(" OR ", approvalLastUpdatedByConditions))
      sb.Replace("<VariationApprovalLastUpdatedByColumn>", JobVariation.ApprovalStateLastUpdatedByDescriptor.DatabaseColumnName)
      GetPopulatedQueryBuilder.FilterConditions.Add(sb.ToString())
    End If


    'Invoice Number is a user input that is searched as a partial match and this is called in the Dashboard search filter for a job variation. 
    If Not String.IsNullOrEmpty(Me.InvoiceNumber) Then
      Dim sb As New StringBuilder(128)
      sb.Append("<PrimaryTableAlias>.<InvoiceNumberColumn> LIKE '%' + <InvoiceNumber> + '%'")
      sb.Replace("<InvoiceNumberColumn>", JobVariation.InvoiceNumberDescriptor.DatabaseColumnName)
      sb.Replace("<InvoiceNumber>", GetPopulatedQueryBuilder.AddSqlParameter(Me.InvoiceNumber).ParameterName)
      GetPopulatedQueryBuilder.FilterConditions.Add(sb.ToString)
    End If


    ' An empty or Nothing list, or the AnyApproval marker anywhere in it, disables approval
    ' filtering entirely.
    If Not VariationApprovals.IsNullOrEmpty AndAlso Not VariationApprovals.Contains(JobVariation.AnyApproval) Then
      ' Each marker present adds its own EXISTS test. The test joins the variation's approval
      ' state and domain to the Code table and checks a column on the matching code row: Boolean1
      ' = 1 here, Boolean1 = 0 for AllInactiveApprovals and Integer2 = 0 for AllAcceptedApprovals.
      If VariationApprovals.Contains(JobVariation.AllActiveApprovals) Then
        Dim existsSubQuery As New StringBuilder(256)
        existsSubQuery.AppendLine("EXISTS(SELECT NULL FROM <Schema>.<JobVariationTable> jv2")
        existsSubQuery.Append("INNER JOIN <Schema>.<Code> c ON jv2.<VariationApprovalCode> = c.<CodeNumber> AND ")
        existsSubQuery.AppendLine("jv2.<VariationApprovalDomain> = c.<DomainNumber>")
        existsSubQuery.AppendLine("WHERE c.<Boolean1> = 1 AND jv2.<VariationId> = <PrimaryTableAlias>.<VariationId>)")
        ' Table names are literal while column names come from descriptors. The subquery is
        ' correlated on the variation ID, so it tests the same row as the outer query.
        existsSubQuery.Replace("<JobVariationTable>", "JobVariation")
        existsSubQuery.Replace("<Code>", "Code")
        existsSubQuery.Replace("<VariationApprovalCode>", JobVariation.ApprovalStateDescriptor.DatabaseColumnName)
        existsSubQuery.Replace("<CodeNumber>", Code.CodeNumberDescriptor.DatabaseColumnName)
        existsSubQuery.Replace("<VariationApprovalDomain>", JobVariation.ApprovalDomainDescriptor.DatabaseColumnName)
        existsSubQuery.Replace("<DomainNumber>", Code.DomainDescriptor.DatabaseColumnName)
        existsSubQuery.Replace("<Boolean1>", Code.Boolean1Descriptor.DatabaseColumnName)
        existsSubQuery.Replace("<VariationId>", JobVariation.VariationIdDescriptor.DatabaseColumnName)
        GetPopulatedQueryBuilder.AddFilter(existsSubQuery.ToString())
      End If

      If VariationApprovals.Contains(JobVariation.AllInactiveApprovals) Then
        Dim existsSubQuery As New StringBuilder(256)
        existsSubQuery.AppendLine("EXISTS(SELECT NULL FROM <Schema>.<JobVariationTable> jv2")
        existsSubQuery.Append("INNER JOIN <Schema>.<Code> c ON jv2.<VariationApprovalCode> = c.<CodeNumber> AND ")
        existsSubQuery.AppendLine("jv2.<VariationApprovalDomain> = c.<DomainNumber>")
        existsSubQuery.AppendLine("WHERE c.<Boolean1> = 0 AND jv2.<VariationId> = <PrimaryTableAlias>.<VariationId>)")
        existsSubQuery.Replace("<JobVariationTable>", "JobVariation")
        existsSubQuery.Replace("<Code>", "Code")
        existsSubQuery.Replace("<VariationApprovalCode>", JobVariation.ApprovalStateDescriptor.DatabaseColumnName)
        existsSubQuery.Replace("<CodeNumber>", Code.CodeNumberDescriptor.DatabaseColumnName)
        existsSubQuery.Replace("<VariationApprovalDomain>", JobVariation.ApprovalDomainDescriptor.DatabaseColumnName)
        existsSubQuery.Replace("<DomainNumber>", Code.DomainDescriptor.DatabaseColumnName)
        existsSubQuery.Replace("<Boolean1>", Code.Boolean1Descriptor.DatabaseColumnName)
        existsSubQuery.Replace("<VariationId>", JobVariation.VariationIdDescriptor.DatabaseColumnName)
        GetPopulatedQueryBuilder.AddFilter(existsSubQuery.ToString())
      End If

      ' Same subquery shape as the two above, but tests Integer2 on the code row instead of
      ' Boolean1.
      If VariationApprovals.Contains(JobVariation.AllAcceptedApprovals) Then
        Dim existsSubQuery As New StringBuilder(256)
        existsSubQuery.AppendLine("EXISTS(SELECT NULL FROM <Schema>.<JobVariationTable> jv2")
        existsSubQuery.Append("INNER JOIN <Schema>.<Code> c ON jv2.<VariationApprovalCode> = c.<CodeNumber> AND ")
        existsSubQuery.AppendLine("jv2.<VariationApprovalDomain> = c.<DomainNumber>")
        existsSubQuery.AppendLine("WHERE c.<Integer2> = 0 AND jv2.<VariationId> = <PrimaryTableAlias>.<VariationId>)")
        existsSubQuery.Replace("<JobVariationTable>", "JobVariation")
        existsSubQuery.Replace("<Code>", "Code")
        existsSubQuery.Replace("<VariationApprovalCode>", JobVariation.ApprovalStateDescriptor.DatabaseColumnName)
        existsSubQuery.Replace("<CodeNumber>", Code.CodeNumberDescriptor.DatabaseColumnName)
        existsSubQuery.Replace("<VariationApprovalDomain>", JobVariation.ApprovalDomainDescriptor.DatabaseColumnName)
        existsSubQuery.Replace("<DomainNumber>", Code.DomainDescriptor.DatabaseColumnName)
        existsSubQuery.Replace("<Integer2>", Code.Integer2Descriptor.DatabaseColumnName)
        existsSubQuery.Replace("<VariationId>", JobVariation.VariationIdDescriptor.DatabaseColumnName)
        GetPopulatedQueryBuilder.AddFilter(existsSubQuery.ToString())
      End If

      'If a specific Code exists in VariationApprovals, create filter for those approvals
      If VariationApprovals.Except(New Code() {JobVariation.AllInactiveApprovals, JobVariation.AllActiveApprovals, JobVariation.AllAcceptedApprovals}).Any Then
        ' Any entry other than the three excluded markers becomes an IN filter on the approval
        ' state code number, together with any EXISTS filters added above.
        GetPopulatedQueryBuilder.AddIDInCollectionFilter(JobVariation.ApprovalStateDescriptor, VariationApprovals.Except(New Code() {JobVariation.AllInactiveApprovals, JobVariation.AllActiveApprovals, JobVariation.AllAcceptedApprovals}).Select(Function(c) c.CodeNumber), "<PrimaryTableAlias>")
      End If
    End If 'End of if clause for _VariationApprovals

    ' Reason codes are matched by code number alone through an IN filter on the reason column.
    If Not VariationReasons.IsNullOrEmpty Then
      GetPopulatedQueryBuilder.AddIDInCollectionFilter(JobVariation.ReasonDescriptor, VariationReasons.Select(Function(c) c.CodeNumber), "<PrimaryTableAlias>")
    End If

    If Me.Invoiced.HasValue Then
      ' The nullable flag maps True to 1 and False to 0 for the equality test.
      GetPopulatedQueryBuilder.AddEqualityFilter(JobVariation.HasBeenInvoicedDescriptor, If(Me.Invoiced.Value, 1, 0))
    End If

  End Function

#End Region


#Region "Overridden functions for Fleet, Tree, or Job Variation "
  ''' <summary>
  ''' Activities are linked to their workflow through VariationDescriptor, the same descriptor the
  ''' nested load options return.
  ''' </summary>
  Public Overrides Function GetActivityWorkflowDescriptor() As BusinessEntityPropertyDescriptor
    Return JobVariationActivity.VariationDescriptor
  End Function

  ''' <summary>
  ''' Activities of the loaded variations are read with the nested VariationActivityLoadOptions.
  ''' </summary>
  Protected Overrides Function GetNewActivityLoadOptions() As ActivityLoadOptions
    Return New VariationActivityLoadOptions()
  End Function

  ''' <summary>
  ''' Each workflow row is identified by the variation ID column of the JobVariation table named
  ''' below.
  ''' </summary>
  Protected Overrides Function GetWorkflowIDDescriptor() As BusinessEntityPropertyDescriptor
    Return JobVariation.VariationIdDescriptor
  End Function

  Protected Overrides Function GetWorkflowTableName() As String
    Return "JobVariation"
  End Function

  Protected Overrides Function GetWorkflowStatusTableName() As String
    Throw New NotImplementedException
  End Function

  Protected Overrides Function WorkflowNameDescriptor() As BusinessEntityPropertyDescriptor
    Throw New NotImplementedException
  End Function

  Protected Overrides Function GetAddressDescriptor() As BusinessEntityPropertyDescriptor
    Throw New NotImplementedException
  End Function


#End Region


#Region "Nested class to provide overridden ActivityLoadOptions"
  ''' <summary>
  ''' Points activity loading at the JobActivity and JobActivityPredecessor tables. Each activity is
  ''' tied to its variation through VariationDescriptor, and service status is read from
  ''' WorkflowStatus through Service.WorkflowStatusDescriptor.
  ''' </summary>
  Public Class VariationActivityLoadOptions
    Inherits ActivityLoadOptions

    Public Overrides Function GetActivityTableName() As String
      Return "JobActivity"
    End Function

    Public Overrides Function GetActivityWorkflowDescriptor() As BusinessEntityPropertyDescriptor
      Return JobVariationActivity.VariationDescriptor
    End Function

    Protected Overrides Function GetPredecessorTableName() As String
      Return "JobActivityPredecessor"
    End Function

    Protected Overrides Function GetServiceWorkflowStatusTableName() As String
      Return "WorkflowStatus"
    End Function

    Protected Overrides Function GetServiceWorkflowStatusDescriptor() As BusinessEntityPropertyDescriptor
      Return Service.WorkflowStatusDescriptor
    End Function
  End Class
#End Region

End Class
