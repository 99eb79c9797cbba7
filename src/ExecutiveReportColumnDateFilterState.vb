' Filters nullable Date values by handing both the test and the readable description to a held
' DateRangePickerState. The picker is held WithEvents, so its own changes are re-raised from this
' object as DateRangePickerState and FilterDescription notifications. For XML the picker object is
' excluded and instead travels as a string through SerialisedDateRangePickerState, which
' serialises on read and deserialises on write. Text parsing yields Nothing for anything
' Date.TryParse rejects.
Imports System.ComponentModel
Imports System.IO
Imports System.Xml.Serialization
Imports FenvoRix.Foundation
Public Class ExecutiveReportColumnDateFilterState
  Inherits GenericExecutiveReportColumnFilterState(Of Date?)
  ''' <summary>
  ''' Because the field is WithEvents, assigning a new picker, from the string setter or the clone
  ''' initializer, moves the PropertyChanged handler onto that new instance.
  ''' </summary>
  Private WithEvents m_DateRangePickerState As New DateRangePickerState()
  <XmlIgnore>
  Public ReadOnly Property DateRangePickerState As DateRangePickerState
    Get
      Return m_DateRangePickerState

    End Get
  End Property

  Public Overrides ReadOnly Property FilterType As ExecutiveReportColumnFilter.ColumnFilterTypeEnum
    Get
      Return ExecutiveReportColumnFilter.ColumnFilterTypeEnum.Date

    End Get
  End Property

  ''' <summary>
  ''' XmlSerializer persists the picker through this string. The setter swaps in a new picker object
  ''' without raising any notification for the swap itself.
  ''' </summary>
  Public Property SerialisedDateRangePickerState As String
    Get
      Return DateRangePickerState.Serialise(m_DateRangePickerState)

    End Get
    Set(ByVal value As String)
      m_DateRangePickerState = DateRangePickerState.Deserialise(value)

    End Set
  End Property

  Public Overrides ReadOnly Property FilterDescription As String
    Get
      Return "is " & DateRangePickerState.FriendlyDescription

    End Get
  End Property

  Public Overrides Function MeetsFilter(ByVal valueToCheck As Date?) As Boolean
    Return DateRangePickerState.IsValidDate(valueToCheck, True)

  End Function

  ''' <summary>
  ''' Relays any picker change, because the description is read from the picker.
  ''' </summary>
  Private Sub DateRangePickerState_PropertyChanged(sender As Object, e As EventArgs) Handles m_DateRangePickerState.PropertyChanged
    OnPropertyChanged("DateRangePickerState")
    OnPropertyChanged("FilterDescription")

  End Sub

  Public Shared Function Serialise(ByVal dateFilterState As ExecutiveReportColumnDateFilterState) As String
    If dateFilterState Is Nothing Then
      Throw New ArgumentNullException("dateFilterState", "The filter state cannot be NULL.")

    End If

    Dim results As String = Nothing

    ' Set up the XML serializer for the serialisation of the filter state.
    Dim xmlSerializer As New XmlSerializer(GetType(ExecutiveReportColumnDateFilterState))

    Using stringWriter As New StringWriter
      ' Serialise the filter state to the writer.
      xmlSerializer.Serialize(stringWriter, dateFilterState)

      ' Return the serialised string.
      results = stringWriter.ToString()

    End Using

    Return results

  End Function

  Public Shared Function Deserialise(ByVal serialisedFilterState As String) As ExecutiveReportColumnDateFilterState
    Return ExecutiveReportColumnFilterState.Deserialise(Of ExecutiveReportColumnDateFilterState)(serialisedFilterState)

  End Function

  Protected Overrides Function IsTypeSupported(ByVal nonNullableType As Type) As Boolean
    Return (nonNullableType Is GetType(Date)) Or (nonNullableType Is GetType(Date))

  End Function

  ''' <summary>
  ''' Parsing uses the current culture; blank or unrecognised text gives Nothing instead of
  ''' throwing.
  ''' </summary>
  Protected Overrides Function TryParseString(value As String) As Date?
    Dim results As Date?

    Dim dateTimeResult As Date
    If Date.TryParse(value, dateTimeResult) Then
      results = dateTimeResult

    Else
      results = Nothing

    End If

    Return results

  End Function

  Protected Overrides Function CloneColumnFilterState() As ExecutiveReportColumnFilterState
    ' Setting the field through the initializer attaches the clone's handler to the picker that
    ' Clone returns.
    Return New ExecutiveReportColumnDateFilterState With {.m_DateRangePickerState = DateRangePickerState.Clone(Me.DateRangePickerState)}

  End Function

End Class
