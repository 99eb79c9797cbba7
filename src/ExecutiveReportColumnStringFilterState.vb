' Filters text values by whether they start with, contain or end with TextValue, ignoring case
' under the current culture, and ReverseValue negates the match. Each setter raises its own
' notification only on a real change. A handler on the object's own PropertyChanged then re-raises
' FilterDescription for any of the three inputs. Any source type is accepted, and non-string
' objects become text through ToString. Blank filter text turns the filter off, so every value
' passes.
Imports System.ComponentModel
Imports System.IO
Imports System.Xml.Serialization
Imports FenvoRix.Foundation
Public Class ExecutiveReportColumnStringFilterState
  Inherits GenericExecutiveReportColumnFilterState(Of String)
  Private m_TextValue As String
  Private m_FilterOption As StringFilterOptionEnum
  Private m_ReverseValue As Boolean

  Public Sub New()


  End Sub

  Public Overrides ReadOnly Property FilterType As ExecutiveReportColumnFilter.ColumnFilterTypeEnum
    Get
      Return ExecutiveReportColumnFilter.ColumnFilterTypeEnum.Text

    End Get
  End Property

  Public Property TextValue As String
    Get
      Return m_TextValue

    End Get
    Set(ByVal value As String)
      ' String.Equals compares ordinally, so changing only the letter case still counts as a
      ' change and notifies.
      If String.Equals(value, m_TextValue) = False Then
        m_TextValue = value
        OnPropertyChanged("TextValue")

      End If
    End Set
  End Property

  Public Property FilterOption As StringFilterOptionEnum
    Get
      Return m_FilterOption

    End Get
    Set(ByVal value As StringFilterOptionEnum)
      If Object.Equals(value, m_FilterOption) = False Then
        m_FilterOption = value
        OnPropertyChanged("FilterOption")

      End If
    End Set
  End Property

  Public Property ReverseValue As Boolean
    Get
      Return m_ReverseValue

    End Get
    Set(value As Boolean)
      If Object.Equals(value, m_ReverseValue) = False Then
        m_ReverseValue = value
        OnPropertyChanged("ReverseValue")

      End If
    End Set
  End Property

  Public Overrides ReadOnly Property FilterDescription As String
    Get
      If ReverseValue Then
        ' The negative form is made by replacing phrases in the lowercased option text, so these
        ' Replace targets must match whatever text the enum names produce. A Nothing TextValue
        ' concatenates as an empty string between the quotes.
        Return "does not " + FilterOption.ToString.ToSpaceSeperatedPascalCaseString.ToLower.Replace("starts with", "start with").Replace("contains", "contain").Replace("ends with", "end with") + " """ + TextValue + """"

      Else
        Return FilterOption.ToString.ToSpaceSeperatedPascalCaseString.ToLower + " """ + TextValue + """"

      End If
    End Get
  End Property

  Public Shared Function Deserialise(ByVal serialisedFilterState As String) As ExecutiveReportColumnStringFilterState
    Return ExecutiveReportColumnFilterState.Deserialise(Of ExecutiveReportColumnStringFilterState)(serialisedFilterState)

  End Function

  Private Sub InputValuePropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Handles Me.PropertyChanged
    If String.Equals(e.PropertyName, "FilterOption") Then
      OnPropertyChanged("FilterDescription")

    ElseIf String.Equals(e.PropertyName, "TextValue") Then
      OnPropertyChanged("FilterDescription")

    ElseIf String.Equals(e.PropertyName, "ReverseValue") Then
      OnPropertyChanged("FilterDescription")

    End If
  End Sub

  Public Overrides Function MeetsFilter(ByVal valueToCheck As String) As Boolean
    Dim results As Boolean

    ' Blank filter text matches everything, even when reversed.
    If String.IsNullOrWhiteSpace(TextValue) Then
      results = True

    ElseIf String.IsNullOrWhiteSpace(valueToCheck) Then
      ' A blank value never contains the text, so it matches only when reversed. For example, with
      ' TextValue "ab" and Contains, an empty value fails, and it passes once reversed.
      results = ReverseValue

    Else
      Dim containsFilterValue As Boolean

      ' There is no Case Else, so an undeclared option leaves containsFilterValue False, and
      ' values then match only when reversed.
      Select Case FilterOption
        Case StringFilterOptionEnum.StartsWith
          containsFilterValue = valueToCheck.StartsWith(TextValue, StringComparison.CurrentCultureIgnoreCase)

        Case StringFilterOptionEnum.Contains
          containsFilterValue = valueToCheck.Contains(TextValue, StringComparison.CurrentCultureIgnoreCase)

        Case StringFilterOptionEnum.EndsWith
          containsFilterValue = valueToCheck.EndsWith(TextValue, StringComparison.CurrentCultureIgnoreCase)

      End Select

      If ReverseValue Then
        results = (containsFilterValue = False)

      Else
        results = containsFilterValue

      End If

    End If

    Return results

  End Function

  ''' <summary>
  ''' The persisted properties are TextValue, FilterOption and ReverseValue, the public read/write
  ''' ones.
  ''' </summary>
  Public Shared Function Serialise(ByVal stringFilterState As ExecutiveReportColumnStringFilterState) As String
    If stringFilterState Is Nothing Then
      Throw New ArgumentNullException("stringFilterState", "The filter state cannot be NULL.")

    End If

    Dim results As String = Nothing

    ' Set up the XML serializer for the serialisation of the filter state.
    Dim xmlSerializer As New XmlSerializer(GetType(ExecutiveReportColumnStringFilterState))

    Using stringWriter As New StringWriter
      ' Serialise the filter state to the writer.
      xmlSerializer.Serialize(stringWriter, stringFilterState)

      ' Return the serialised string.
      results = stringWriter.ToString()

    End Using

    Return results

  End Function

  Protected Overrides Function IsTypeSupported(nonNullableType As Type) As Boolean
    ' Every source type is accepted, because any value can be turned into text.
    Return True

  End Function

  Protected Overrides Function TryParseString(value As String) As String
    ' Text passes through unchanged, including Nothing.
    Return value

  End Function

  ''' <summary>
  ''' Nothing stays Nothing; any other object is reduced to its ToString text.
  ''' </summary>
  Protected Overrides Function PerformEasyObjectConversion(value As Object) As String
    If value IsNot Nothing Then
      Return value.ToString()

    End If

    Return Nothing
  End Function

  Protected Overrides Function CloneColumnFilterState() As ExecutiveReportColumnFilterState
    ' The values go through the property setters, so the new instance raises change notifications
    ' while being initialised.
    Return New ExecutiveReportColumnStringFilterState() With {.TextValue = TextValue, .ReverseValue = ReverseValue, .FilterOption = FilterOption}

  End Function

#Region "String Filter Option Enum Class"
  ''' <summary>
  ''' StartsWith is member 0, so it is the option of a new instance.
  ''' </summary>
  Public Enum StringFilterOptionEnum
    StartsWith
    Contains
    EndsWith

  End Enum

#End Region

End Class
