' Represents a report row that shows one statistic (sub-total, median, average or standard
' deviation) across the columns of its collection. A column gets a value only if it shows
' statistics and has turned on this particular statistic. The collection calculates that value,
' and the row rounds it to three decimals.
Imports FenvoRix.Foundation

Public Class WorkflowReportStatisticRow
    Inherits WorkflowReportRow

    Private m_StatisticType As StatisticType

    Public Sub New(ByVal statisticType As StatisticType, ByVal owningCollection As ExecutiveWorkflowReportRows)
        MyBase.New(owningCollection)
        m_StatisticType = statisticType
    End Sub

    ''' <summary>
    ''' Both the column's general statistics switch and its flag for this statistic must be on.
    ''' </summary>
    Private Function DoesColumnExpectStatistic(ByVal column As ExecutiveReportColumnWrapper) As Boolean
        If Not column.DoesColumnShowStatisticalInformation Then
            Return False
        End If
        Select Case m_StatisticType
            Case StatisticType.Average
                Return column.ShowAverage
            Case StatisticType.Median
                Return column.ShowMedian
            Case StatisticType.StandardDeviation
                Return column.ShowStandardDeviation
            Case StatisticType.SubTotal
                Return column.ShowSubTotal
            Case Else
                ' Any statistic type without a case throws, so a new enum member needs its own
                ' branch here.
                Throw New NotImplementedException("Statistical Information " & m_StatisticType.ToString & " is not supported.")
        End Select
    End Function

    Public Overrides Function GetColumnValue(ByVal column As ExecutiveReportColumnWrapper) As Object
        If Not DoesColumnExpectStatistic(column) Then
            Return Nothing
        End If
        ' Rounded to three decimals: 2.34567 becomes 2.346. Columns that don't expect the
        ' statistic give Nothing, and the collection is not called for them.
        Return Math.Round(m_OwningCollection.CalculateStatisticForColumn(column, m_StatisticType), 3)
    End Function

    Protected Overrides Function GetColumnDescription() As String
        ' The label comes from the statistic type itself. SubTotal and StandardDeviation carry
        ' Description attributes; Median and Average have none.
        Return m_StatisticType.GetDescriptionOrDefault
    End Function

    Public Enum StatisticType
        <System.ComponentModel.Description("Sub-Total")>
        SubTotal

        Median

        Average

        <System.ComponentModel.Description("Std Dev.")>
        StandardDeviation
    End Enum

End Class
