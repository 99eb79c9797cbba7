' Formats date cells by testing whether the converted date falls inside a DateRangePickerState
' range. The range's friendly description becomes the formatter description, prefixed with "Not "
' when the outcome is reversed. The range is stored in and restored from
' ExecutiveReportColumnFormatter alongside the base reverse flag and type. A WithEvents handler
' forwards changes in the range's friendly description up to the owning ColumnFormatter's
' Description.
Imports FenvoRix.Foundation

Public Class DateColumnFormatterFilter
    Inherits ColumnFormatterTypeFilter(Of Date?)

    ''' <summary>
    ''' Stores the start and end dates in which the Filter is to apply.
    ''' </summary>
    ''' <remarks></remarks>
    Private WithEvents m_DateRangePickerState As New DateRangePickerState()

    Public Sub New(ByVal columnFormatter As ColumnFormatter)
        MyBase.New(columnFormatter)
        ' New formatters start with an active range. While the range is inactive, the description
        ' shows a warning instead.
        DateRangePickerState.Active = True
    End Sub

    Public Overrides ReadOnly Property FormatterStateDescription As String
        Get
            If Not DateRangePickerState.Active Then
                Return "Warning: No Search Filtering criteria"
            End If
            ' For example, with ReverseOutcome True, the description becomes "Not " followed by
            ' the range's friendly description.
            Return If(ReverseOutcome, "Not ", String.Empty) & DateRangePickerState.FriendlyDescription
        End Get
    End Property

    <BusinessEntityPropertyDescriptor()>
    Public Property DateRangePickerState As DateRangePickerState

        Get
            Return m_DateRangePickerState
        End Get

        Set(ByVal value As DateRangePickerState)
            If Not Equals(value, m_DateRangePickerState) Then
                ' Because the field is WithEvents, this assignment unhooks the handler from the
                ' old range and hooks it to the new one.
                m_DateRangePickerState = value
                OnPropertyChanged(DateRangePickerStateDescriptor)
            End If
        End Set

    End Property

    Public Shared ReadOnly DateRangePickerStateDescriptor As BusinessEntityPropertyDescriptor =
            BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DateColumnFormatterFilter, DateRangePickerState)(
            Function(cdf As DateColumnFormatterFilter) cdf.DateRangePickerState)

    Public Overrides ReadOnly Property ColumnFormatterType As ExecutiveReportColumnFilter.ColumnFilterTypeEnum
        Get
            Return ExecutiveReportColumnFilter.ColumnFilterTypeEnum.Date
        End Get
    End Property

    Public Overrides Function IsTypeSupported(ByVal nonNullableType As Type) As Boolean

        Return GetType(Date) Is nonNullableType Or GetType(Date) Is nonNullableType

    End Function

    Protected Overrides Function TryParseString(ByVal value As String) As Date?

        Dim result As Date
        ' A string that cannot be parsed yields Nothing, so the base class treats the cell as not
        ' coloured.
        If Date.TryParse(value, result) Then
            Return result
        Else
            Return Nothing
        End If

    End Function
    
    Public Overrides Sub PushStateToPersistedObject(ByVal persistedObject As ExecutiveReportColumnFormatter)

        MyBase.PushStateToPersistedObject(persistedObject)
        ' The base call runs first, writing the reverse flag and type before the range is stored.
        persistedObject.StoreDateRangePickerState(DateRangePickerState)

    End Sub

    Public Overrides Sub RestoreSettings(ByVal settingsToRestore As ExecutiveReportColumnFormatter)

        MyBase.RestoreSettings(settingsToRestore)
        ' The value is assigned through the property, so restoring raises a notification and
        ' rewires the event handler.
        DateRangePickerState = settingsToRestore.GetDateRangePickerState()

    End Sub

    Protected Overrides Function ShouldApplyCellColour(ByVal value As Date?, ByVal columnValueRetrivalFunction As Func(Of IEnumerable(Of Date?))) As Boolean

        ' Reversal is not applied here. ColumnFormatter inverts the result afterwards, because
        ' this class does not handle reversal internally.
        Return DateRangePickerState.IsValidDate(value, True)

    End Function

    Private Sub m_DateRangePickerState_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) _
            Handles m_DateRangePickerState.PropertyChanged
        ' Only friendly-description changes are forwarded, so other range edits do not refresh the
        ' formatter description.
        If String.Equals(e.PropertyName, DateRangePickerState.FriendlyDescriptionDescriptor.Name) Then
            OnPropertyChanged(FormatterStateDescriptionDescriptor)
        End If
    End Sub

    Protected Overrides Function GetValuesOutsideOfGroupForForamtting() As Boolean
        ' This value is passed to the column-values callback, which this date test never invokes.
        Return False
    End Function
End Class
