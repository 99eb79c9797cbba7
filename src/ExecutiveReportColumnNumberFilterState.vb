' Filters nullable Decimal values with a comparison option (greater, less, between, equal or
' blank) against one or two bound numbers, and ReverseValue can negate the result. Each setter
' raises its own notification only on a real change. A handler on the object's own PropertyChanged
' then raises FilterDescription for any of the four inputs, so the text stays in step.
' FilterOption also raises PrimaryNumberNeeded and SecondaryNumberNeeded, which tell the UI which
' bounds the option uses. The description formats numbers with the format supplied by
' ParentColumnFilter.
Imports System.ComponentModel
Imports System.IO
Imports System.Xml.Serialization
Imports FenvoRix.Foundation
Public Class ExecutiveReportColumnNumberFilterState
  Inherits GenericExecutiveReportColumnFilterState(Of Decimal?)
  Private m_ReverseValue As Boolean
  ''' <summary>
  ''' Both bounds start at 0, so Between with the defaults matches nothing, because a value cannot
  ''' be both above and below 0.
  ''' </summary>
  Private m_PrimaryNumber As Decimal? = 0D
  Private m_SecondaryNumber As Decimal? = 0D
  Private m_NumberFilterOption As NumberFilterOptionEnum

  Public Sub New()


  End Sub

  Public Overrides ReadOnly Property FilterType As ExecutiveReportColumnFilter.ColumnFilterTypeEnum
    Get
      Return ExecutiveReportColumnFilter.ColumnFilterTypeEnum.Number

    End Get
  End Property

  Public Property ReverseValue As Boolean
    Get
      Return m_ReverseValue

    End Get
    Set(ByVal value As Boolean)
      If Object.Equals(value, m_ReverseValue) = False Then
        m_ReverseValue = value
        OnPropertyChanged("ReverseValue")

      End If
    End Set
  End Property

  Public Property PrimaryNumber As Decimal?
    Get
      Return m_PrimaryNumber

    End Get
    Set(ByVal value As Decimal?)
      If Object.Equals(value, m_PrimaryNumber) = False Then
        m_PrimaryNumber = value
        OnPropertyChanged("PrimaryNumber")

      End If
    End Set
  End Property

  ''' <summary>
  ''' Every option except Blank compares against PrimaryNumber.
  ''' </summary>
  Public ReadOnly Property PrimaryNumberNeeded As Boolean
    Get
      Return Not (FilterOption = NumberFilterOptionEnum.Blank)

    End Get
  End Property

  Public Property SecondaryNumber As Decimal?
    Get
      Return m_SecondaryNumber

    End Get
    Set(ByVal value As Decimal?)
      If Object.Equals(value, m_SecondaryNumber) = False Then
        m_SecondaryNumber = value
        OnPropertyChanged("SecondaryNumber")

      End If
    End Set
  End Property

  Public ReadOnly Property SecondaryNumberNeeded As Boolean
    Get
      ' Only Between uses the upper bound.
      Return (FilterOption = NumberFilterOptionEnum.Between)

    End Get
  End Property

  Public Property FilterOption As NumberFilterOptionEnum
    Get
      Return m_NumberFilterOption

    End Get
    Set(ByVal value As NumberFilterOptionEnum)
      If Object.Equals(value, m_NumberFilterOption) = False Then
        m_NumberFilterOption = value
        ' The Needed flags are raised first. The FilterOption notification that follows then
        ' triggers FilterDescription through InputValuePropertyChanged.
        OnPropertyChanged("PrimaryNumberNeeded")
        OnPropertyChanged("SecondaryNumberNeeded")
        OnPropertyChanged("FilterOption")

      End If
    End Set
  End Property

  ''' <summary>
  ''' The parts are joined with spaces: "is" or "is not", then the operator words from the enum name
  ''' (omitted for Blank), then "blank" or the formatted primary number, and for Between "and" plus
  ''' the secondary number. For example, a reversed Blank gives "is not blank".
  ''' </summary>
  Public Overrides ReadOnly Property FilterDescription As String
    Get
      Dim descriptionParts As New List(Of String)()

      ' Get the positive/negative description.
      descriptionParts.Add(If(ReverseValue, "is not", "is"))

      If FilterOption <> NumberFilterOptionEnum.Blank Then
        ' Get the filter operator description.
        descriptionParts.Add(FilterOption.ToString.ToSpaceSeperatedPascalCaseString.ToLower)

      End If

      ' A bound that is Nothing is shown as 0 through GetValueOrDefault.
      descriptionParts.Add(If(FilterOption = NumberFilterOptionEnum.Blank, "blank", PrimaryNumber.GetValueOrDefault.ToString(ParentColumnFilter.GetNumberFormat)))
      If FilterOption = NumberFilterOptionEnum.Between Then
        descriptionParts.Add("and")
        descriptionParts.Add(SecondaryNumber.GetValueOrDefault.ToString(ParentColumnFilter.GetNumberFormat))

      End If

      Return String.Join(" ", descriptionParts)

    End Get
  End Property

  ''' <summary>
  ''' The handler listens to this object's own events. FilterDescription is not one of the names it
  ''' checks, so raising it does not loop back here.
  ''' </summary>
  Private Sub InputValuePropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Handles Me.PropertyChanged
    If String.Equals(e.PropertyName, "FilterOption") Then
      OnPropertyChanged("FilterDescription")

    ElseIf String.Equals(e.PropertyName, "PrimaryNumber") Then
      OnPropertyChanged("FilterDescription")

    ElseIf String.Equals(e.PropertyName, "SecondaryNumber") Then
      OnPropertyChanged("FilterDescription")

    ElseIf String.Equals(e.PropertyName, "ReverseValue") Then
      OnPropertyChanged("FilterDescription")

    End If
  End Sub

  ''' <summary>
  ''' With Between, Primary 10 and Secondary 20, a value of 15 passes but 10, 20 and Nothing fail,
  ''' because both bounds are strict. Bounds left as Nothing compare as 0.
  ''' </summary>
  Public Overrides Function MeetsFilter(ByVal valueToCheck As Decimal?) As Boolean
    Dim results As Boolean

    ' There is no Case Else, so an undeclared option leaves the result False before reversal, and
    ' True when reversed.
    Select Case FilterOption
      Case NumberFilterOptionEnum.Between
        ' Non-short-circuiting And evaluates every part, which is harmless because
        ' GetValueOrDefault does not throw on Nothing.
        results = (valueToCheck.HasValue) And (valueToCheck.GetValueOrDefault > PrimaryNumber.GetValueOrDefault) And (valueToCheck.GetValueOrDefault < SecondaryNumber.GetValueOrDefault)

      Case NumberFilterOptionEnum.EqualTo
        results = (valueToCheck.HasValue) And (valueToCheck.GetValueOrDefault = PrimaryNumber.GetValueOrDefault)

      Case NumberFilterOptionEnum.GreaterThan
        results = (valueToCheck.HasValue) And (valueToCheck.GetValueOrDefault > PrimaryNumber.GetValueOrDefault)

      Case NumberFilterOptionEnum.LessThan
        results = (valueToCheck.HasValue) And (valueToCheck.GetValueOrDefault < PrimaryNumber.GetValueOrDefault)

      Case NumberFilterOptionEnum.Blank
        results = Not (valueToCheck.HasValue)

    End Select

    ' Negation runs after the comparison, so a reversed comparison matches Nothing and a reversed
    ' Blank matches any present value.
    If ReverseValue Then
      Return Not results

    Else
      Return results

    End If
  End Function

  ''' <summary>
  ''' The persisted properties are the public read/write ones: ReverseValue, PrimaryNumber,
  ''' SecondaryNumber and FilterOption.
  ''' </summary>
  Public Shared Function Serialise(ByVal numberFilterState As ExecutiveReportColumnNumberFilterState) As String
    If numberFilterState Is Nothing Then
      Throw New ArgumentNullException("numberFilterState", "The filter state cannot be NULL.")

    End If

    Dim results As String = Nothing

    ' Set up the XML serializer for the serialisation of the filter state.
    Dim xmlSerializer As New XmlSerializer(GetType(ExecutiveReportColumnNumberFilterState))

    Using stringWriter As New StringWriter
      ' Serialise the filter state to the writer.
      xmlSerializer.Serialize(stringWriter, numberFilterState)

      ' Return the serialised string.
      results = stringWriter.ToString()

    End Using

    Return results

  End Function

  Public Shared Function Deserialise(ByVal serialisedFilterState As String) As ExecutiveReportColumnNumberFilterState
    Return ExecutiveReportColumnFilterState.Deserialise(Of ExecutiveReportColumnNumberFilterState)(serialisedFilterState)

  End Function

  Protected Overrides Function IsTypeSupported(ByVal nonNullableType As Type) As Boolean
    ' Only Integer, Double, Decimal and Long qualify; a type such as Single is rejected.
    Return (nonNullableType Is GetType(Integer)) Or (nonNullableType Is GetType(Double)) Or (nonNullableType Is GetType(Decimal)) Or (nonNullableType Is GetType(Long))

  End Function

  ''' <summary>
  ''' Parsing uses the current culture. Unparseable text gives Nothing, which only Blank matches
  ''' when not reversed.
  ''' </summary>
  Protected Overrides Function TryParseString(value As String) As Decimal?
    Dim results As Decimal?

    Dim decimalValue As Decimal
    If Decimal.TryParse(value, decimalValue) Then
      results = decimalValue

    Else
      results = Nothing

    End If

    Return results

  End Function

  Protected Overrides Function CloneColumnFilterState() As ExecutiveReportColumnFilterState
    ' The values go through the property setters, so the new instance raises change notifications
    ' while being initialised.
    Return New ExecutiveReportColumnNumberFilterState With {.ReverseValue = ReverseValue, .PrimaryNumber = PrimaryNumber, .SecondaryNumber = SecondaryNumber, .FilterOption = FilterOption}

  End Function

#Region "Number Filter Option Enum Class"
  ''' <summary>
  ''' GreaterThan is member 0, so it is the option of a new instance.
  ''' </summary>
  Public Enum NumberFilterOptionEnum
    GreaterThan
    LessThan
    Between
    EqualTo
    Blank

  End Enum

#End Region

End Class
