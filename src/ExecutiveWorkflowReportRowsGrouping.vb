' Builds the public row list of a workflow report. When a grouping column is given, rows are split
' by that column's value for their workflow. Each group is emitted as a heading row, then its
' rows, then a blank spacer. An unlabelled-count "Overall" row is appended when any displayed
' column shows statistics. Without a grouping column the base list is used unchanged.
Imports FenvoRix.Foundation
Imports System.Linq

Public Class ExecutiveWorkflowReportRowsGrouping
  Inherits ExecutiveWorkflowReportRows

  Private m_GroupingColumn As ExecutiveReportColumn

#Region "Constructors"
  Public Sub New(ByVal internalItems As IEnumerable(Of Workflow), ByVal columnFilters As IEnumerable(Of WorkflowColumnFilter), ByVal columnsToDisplay As IEnumerable(Of ExecutiveReportColumnWrapper), Optional ByVal groupingColumn As ExecutiveReportColumn = Nothing)
    MyBase.New(internalItems, columnFilters, columnsToDisplay)
    m_GroupingColumn = groupingColumn
    ' The base constructor runs before m_GroupingColumn is set, so the list is rebuilt here once
    ' the grouping column is known.
    RebuildPublicList()
  End Sub
#End Region

#Region "Properties / Fields"

#End Region

#Region "Methods"
  Protected Overrides Function GetItemsForPublicList() As IEnumerable(Of WorkflowReportRow)
    If m_GroupingColumn Is Nothing Then Return MyBase.GetItemsForPublicList

    Dim itemsList As New List(Of WorkflowReportRow)

    ' Groups follow the order in which each value first appears, and values are matched by their
    ' own equality, so Nothing values form one group.
    For Each group In Me.InternalList.GroupBy(Function(wrdr) m_GroupingColumn.GetValue(wrdr.ReferencedWorkflow))
      Dim workflowReportRowCollection =
         New ExecutiveWorkflowReportGroupedRows(group, Me.ColumnsToDisplay, Me)

      ' The heading repeats the group's value and count. Example: three rows whose value is "Open"
      ' produce a heading "Open (3)".
      itemsList.Add(New WorkflowReportGroupingRow(Me, m_GroupingColumn.GetValue(group.First.ReferencedWorkflow), group.Count))
      itemsList.AddRange(workflowReportRowCollection)
      itemsList.Add(New WorkflowReportBlankRow(Me))
    Next

    ' The Overall row is given no count, so its heading shows only "Overall".
    If ColumnsToDisplay.Any(Function(c) c.DoesColumnShowStatisticalInformation) Then itemsList.Add(New WorkflowReportGroupingRow(Me, "Overall"))

    Return itemsList
  End Function

  ''' <summary>
  ''' Every cell of this row is empty; it separates one group from the next.
  ''' </summary>
  Private Class WorkflowReportBlankRow
    Inherits WorkflowReportRow

    Public Sub New(ByVal owningCollection As ExecutiveWorkflowReportRows)
      MyBase.New(owningCollection)
    End Sub

    Public Overrides Function GetColumnValue(ByVal column As ExecutiveReportColumnWrapper) As Object
      Return Nothing
    End Function

  End Class

  ''' <summary>
  ''' Inheriting from the blank row leaves every cell empty, so a heading's text appears only
  ''' through its description.
  ''' </summary>
  Private Class WorkflowReportGroupingRow
    Inherits WorkflowReportBlankRow

    Private m_GroupingColumnValue As Object
    Private m_ItemCount As Integer?

    Public Sub New(ByVal owningCollection As ExecutiveWorkflowReportRows, ByVal groupingColumnValue As Object, Optional itemCount As Integer? = Nothing)
      MyBase.New(owningCollection)
      m_GroupingColumnValue = groupingColumnValue
      m_ItemCount = itemCount
    End Sub

    Protected Overrides Function GetColumnDescription() As String
      Dim strintColumnValue As String = String.Empty
      If m_GroupingColumnValue IsNot Nothing Then
        ' Date and DateTime are the same type in Visual Basic, so both tests check the same thing.
        If TypeOf m_GroupingColumnValue Is DateTime Or TypeOf m_GroupingColumnValue Is Date Then
          Dim dateValue As DateTime = CType(m_GroupingColumnValue, DateTime)
          strintColumnValue = dateValue.ToString
          ' A value at exactly midnight prints as a short date only; any other time prints in
          ' full.
          If dateValue.Hour = 0 And dateValue.Minute = 0 And dateValue.Second = 0 Then
            strintColumnValue = dateValue.ToShortDateString()
          Else
            strintColumnValue = dateValue.ToString
          End If
        Else
          strintColumnValue = m_GroupingColumnValue.ToString
        End If
      End If

      ' Concatenating Nothing adds nothing, so a row without a count shows just its value, and a
      ' Nothing value shows an empty heading.
      Return strintColumnValue + (If(m_ItemCount.HasValue, " (" & m_ItemCount.ToString & ")", Nothing))
    End Function
  End Class

  Public Overrides Function ShouldDescriptionColumnBeVisible() As Boolean
    ' Grouping forces the description column to be visible, because heading rows carry their text
    ' only in it.
    Return MyBase.ShouldDescriptionColumnBeVisible Or m_GroupingColumn IsNot Nothing
  End Function
#End Region

End Class
