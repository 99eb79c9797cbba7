' Links a job activity to the revenue service it contributes to. It works out the revenue share
' and tests completion dates against a date range.
Imports FenvoRix.Foundation

Public Class ExecutiveWorkflowRevenueActivity

  Private m_ParentActivity As JobActivity
  Private m_ParentRevenueService As ExecutiveWorkflowRevenueService

  Public Sub New(ByVal sourceActivity As JobActivity, ByVal parentRevenueService As ExecutiveWorkflowRevenueService)
    m_ParentRevenueService = parentRevenueService
    m_ParentActivity = sourceActivity
  End Sub


  Public ReadOnly Property ParentActivity As JobActivity
    Get
      Return m_ParentActivity
    End Get
  End Property

  Public ReadOnly Property ParentRevenueService As ExecutiveWorkflowRevenueService
    Get
      Return m_ParentRevenueService
    End Get
  End Property

  Public Function GetRevenueValue() As Decimal
    ' The share is the job's contract value excluding GST multiplied by RevenuePercentage as
    ' stored. Example: a contract of 1000 with a RevenuePercentage of 0.25 gives 250.
    Return ParentActivity.Job.ContractValueExGST * ParentRevenueService.RevenuePercentage
  End Function

  Public Function HasCompletedRecentlyInDateRange(ByVal dateRangePickerState As FenvoRix.Foundation.DateRangePickerState) As Boolean
    ' Only activities that are already completed can pass this check.
    If Not ParentActivity.CompletionDate.HasValue Then Return False
    Return dateRangePickerState.IsValidDate(ParentActivity.CompletionDate, True)
  End Function

  Public Function WillBeCompletedInDateRange(ByVal dateRangePickerState As FenvoRix.Foundation.DateRangePickerState) As Boolean
    ' Only activities that are not yet completed are tested, using their preferred date, so for
    ' any one activity at most one of these two checks can be true.
    If ParentActivity.CompletionDate.HasValue Then Return False
    Return dateRangePickerState.IsValidDate(ParentActivity.PreferredCompletionDate, True)
  End Function

End Class
