' Represents a report row that wraps one workflow. Cell values come from the column's own function
' applied to this row, and cell colours come from the column's formatters. The formatters can ask
' for comparison values either from this row's collection or, when that collection is a grouped
' one with a parent grouping row, from that parent row.
Imports System.Drawing

Public Class WorkflowReportDataRow
    Inherits WorkflowReportRow

    Private m_ReferencedWorkflow As Workflow

    Public Sub New(referencedWorkflow As Workflow, ByVal owningCollection As ExecutiveWorkflowReportRows)
        MyBase.New(owningCollection)
        m_ReferencedWorkflow = referencedWorkflow
    End Sub

    Public Overrides Function GetColumnValue(column As ExecutiveReportColumnWrapper) As Object
        ' The column works out the value from this row, and callers can reach the workflow through
        ' ReferencedWorkflow.
        Return column.GetFunctionValue(Me)
    End Function

    Public Function ReferencedWorkflow() As Workflow
        Return m_ReferencedWorkflow
    End Function

    Protected Overrides Function GetColourInformation(ByVal column As ExecutiveReportColumnWrapper, value As Object) As (BackgroundColour As Color?, ForegroundColour As Color?)
        Dim colours As (BackgroundColour As Color?, ForegroundColour As Color?) = MyBase.GetColourInformation(column, value)
        If colours.BackgroundColour.HasValue AndAlso colours.BackgroundColour.Value <> Color.Empty Then
            'if we already assigned a colour (typically set from the column summary) use the one we've already determined
            Return colours
        End If
        ' With no column, Nothing gives a tuple whose two colours are both empty.
        If column Is Nothing Then
            Return Nothing
        End If
        ' The formatters receive a callback that returns the values to compare against; its
        ' Boolean argument picks a wider or a narrower set of values.
        Return column.ColumnFormatters.CalculateCellColours(value, Function(x) GetValuesForColumn(column, x))
    End Function

    Private Function GetValuesForColumn(forColumn As ExecutiveReportColumnWrapper, getAllWorkflows As Boolean) As IEnumerable(Of Object)
        ' With getAllWorkflows set, a grouped collection's parent grouping row supplies the
        ' values. If it has no parent, or the collection is not grouped, the owning collection is
        ' used.
        If getAllWorkflows Then
            Dim groupedCollection = TryCast(m_OwningCollection, ExecutiveWorkflowReportGroupedRows)
            Dim parentRowItem = groupedCollection?.ParentWorkflowReportGroupingRow
            Dim dataSource = If(parentRowItem IsNot Nothing, parentRowItem, m_OwningCollection)

            Return dataSource.GetValuesForColumn(forColumn)
        Else
            Return m_OwningCollection.GetValuesForColumn(forColumn)
        End If
    End Function

End Class
