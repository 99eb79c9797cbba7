' Holds the rows of a single group built by ExecutiveWorkflowReportRowsGrouping. It keeps a
' reference back to the grouping collection that created it.
Imports FenvoRix.Foundation

Public Class ExecutiveWorkflowReportGroupedRows
  Inherits ExecutiveWorkflowReportRows

  Private _ParentWorkflowReportGroupingRow As ExecutiveWorkflowReportRowsGrouping

#Region "Constructors"
  Public Sub New(ByVal internalItems As IEnumerable(Of WorkflowReportDataRow), ByVal columnsToDisplay As IEnumerable(Of ExecutiveReportColumnWrapper), ByVal workflowReportGroupingRow As ExecutiveWorkflowReportRowsGrouping)
    MyBase.New(internalItems, columnsToDisplay)
    ' The back-reference lets each group's rows reach the collection that owns them.
    _ParentWorkflowReportGroupingRow = workflowReportGroupingRow
  End Sub
#End Region

#Region "Properties"


  Public ReadOnly Property ParentWorkflowReportGroupingRow As ExecutiveWorkflowReportRowsGrouping
    Get
      Return _ParentWorkflowReportGroupingRow
    End Get
  End Property

#End Region

End Class
