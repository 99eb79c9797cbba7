' Helpers for activity reporting functions: reading a named date from an activity, counting days
' between two dates, and generating functions for custom fields. GetDateFrom and GetDaysBetween
' are chosen by string codes, and a missing date passes through as Nothing rather than an error.
' Custom-field functions are built from a control's child fields and added to the caller's list.
Partial Public Class SystemFunction
    Inherits [Function]

#Region "Methods"

    ''' <summary>
    ''' Guarded codes return Nothing when the activity is not booked, has not started, or lacks the
    ''' date.
    ''' </summary>
    Private Function GetDateFrom(activity As Activity, systemCode As String) As DateTime?
        Select Case systemCode
            Case "BookedStartDate"
                If activity.IsBooked Then Return activity.BookedStartDate
            Case "ForecastedStartDate"
                Return activity.ForecastedStartDate
            Case "StartDate"
                If activity.HasStarted Then Return activity.StartDate
            Case "ForecastedCompletionDate"
                Return activity.ForecastedCompletionDate
            Case "CompletionDate"
                If activity.CompletionDate.HasValue Then Return activity.CompletionDate
            Case "JobStart"
                Return activity.Workflow.StartDate
            Case "PreferredStartDate"
                Return activity.PreferredStartDate
            Case "PreferredCompletionDate"
                Return activity.PreferredCompletionDate
            Case "BookedCompletionDate"
                If activity.BookedCompletionDate.HasValue Then Return activity.BookedCompletionDate
            Case "BaselineStartDate"
                ' The activity's own baseline copy; it must have one.
                Return activity.BaselineActivity.PreferredStartDate
            Case "BaselineCompletionDate"
                Return activity.BaselineActivity.PreferredCompletionDate
        End Select

        ' Reached for unknown codes and for guards that failed.
        Return Nothing
    End Function

    Private Function GetDaysBetween(fromDate As DateTime?, toDate As DateTime?, daysBetweenCalculationSystemCode As String, workflowCalendar As NonWorkDayWorkflowCalendar, useDurationInsteadOfDaysBetwen As Boolean) As Integer?
        ' A missing date on either side gives Nothing rather than a count.
        If Not fromDate.HasValue Or Not toDate.HasValue Then Return Nothing

        Select Case daysBetweenCalculationSystemCode
            Case "CalendarDaysBetween"
                Dim fallBackDifference = (toDate.Value - fromDate.Value).Days
                ' Days truncates partial days; dates two days apart give 2, or 3 as a duration,
                ' and reversed give -2, or -3.
                Return fallBackDifference + If(useDurationInsteadOfDaysBetwen, If(fallBackDifference >= 0, 1, -1), 0)
            Case "WorkDaysBetween"
                ' Skipping non-work days is left to the workflow calendar.
                Dim daysBetween = workflowCalendar.DifferenceInWorkDays(fromDate.Value, toDate.Value)
                Return daysBetween + If(useDurationInsteadOfDaysBetwen, If(daysBetween >= 0, 1, -1), 0)
            Case Else
                ' An unknown calculation code is treated as a configuration error.
                Throw New ArgumentException("Executive Reporter could not translate Calculation Property in function ""GetDaysBetween"" for " & daysBetweenCalculationSystemCode & ".", "daysBetweenCalculationSystemCode")
        End Select
    End Function

    Private Shared Sub AddCustomFieldFunctionsToList(Of TFuncParameter)(customControl As CustomControl, nameTemplate As String, descriptionTemplate As String, systemCodeTemplate As String, customValueContainerOrErrorMessageFunction As Func(Of TFuncParameter, Object), category As FunctionCategory, systemFunctions As List(Of SystemFunction))
        ' Fields whose value is itself a function call are skipped.
        Dim newCustomFieldFunctions = customControl.GetAllChildCustomFields().Where(Function(cf) cf.ValueType <> CustomControl.CustomControlValueTypeEnum.FunctionCall).Select(Function(cf) New SystemCustomControlFunction(Of TFuncParameter)(cf, nameTemplate, descriptionTemplate, systemCodeTemplate, customValueContainerOrErrorMessageFunction)).ToList()

        ' The category is optional; without it the functions only join the returned list.
        If Not category Is Nothing Then
            category.Functions.AddRangeFromDatabase(newCustomFieldFunctions)
        End If
        systemFunctions.AddRange(newCustomFieldFunctions)
    End Sub

#End Region

End Class
