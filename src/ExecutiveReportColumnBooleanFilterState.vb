' Filters nullable Boolean column values against one chosen option (True, False, Blank or
' HasValue) and describes that option as readable text. The FilterOption setter raises
' notifications for both itself and FilterDescription, so bound views refresh together. The
' generic base's parsing hooks are overridden so that text which is not a Boolean literal, and
' other objects, become True when non-blank and False otherwise. The state round-trips as XML
' through Serialise and Deserialise, and cloning copies only the option.
Imports System.ComponentModel
Imports System.IO
Imports System.Xml.Serialization
Imports FenvoRix.Foundation
Public Class ExecutiveReportColumnBooleanFilterState
  Inherits GenericExecutiveReportColumnFilterState(Of Boolean?)
  Private m_BooleanFilterOption As BooleanFilterOptionEnum

  Public Sub New()
  End Sub

  Public Overrides ReadOnly Property FilterDescription As String
    Get
      ' The text is built from the enum member's name, so renaming a member changes what users
      ' see.
      Return "Is " + FilterOption.ToString.ToSpaceSeperatedPascalCaseString

    End Get
  End Property

  Public Property FilterOption As BooleanFilterOptionEnum
    Get
      Return m_BooleanFilterOption

    End Get
    Set(ByVal value As BooleanFilterOptionEnum)
      ' Notifications fire only on a real change, and FilterDescription is raised as well because
      ' it is derived from the option.
      If Object.Equals(value, m_BooleanFilterOption) = False Then
        m_BooleanFilterOption = value
        OnPropertyChanged("FilterOption")
        OnPropertyChanged("FilterDescription")

      End If
    End Set
  End Property

  Public Overrides ReadOnly Property FilterType As ExecutiveReportColumnFilter.ColumnFilterTypeEnum
    Get
      Return ExecutiveReportColumnFilter.ColumnFilterTypeEnum.Boolean

    End Get
  End Property

  ''' <summary>
  ''' Nothing matches both Blank and False but never True, while HasValue matches any stored True or
  ''' False.
  ''' </summary>
  Public Overrides Function MeetsFilter(ByVal valueToCheck As Boolean?) As Boolean
    Dim results As Boolean

    Select Case FilterOption
      Case BooleanFilterOptionEnum.Blank
        results = valueToCheck.HasValue = False

      Case BooleanFilterOptionEnum.False
        ' OrElse short-circuits, so Value is read only when a value exists.
        results = (valueToCheck.HasValue = False) OrElse (valueToCheck.Value = False)

      Case BooleanFilterOptionEnum.True
        results = (valueToCheck.HasValue AndAlso valueToCheck.Value = True)

      Case BooleanFilterOptionEnum.HasValue
        results = valueToCheck.HasValue

      Case Else
        ' This is reached only for an enum value outside the declared members, such as one cast
        ' from an integer; & turns the enum into its numeric text.
        Throw New NotImplementedException("Filter Option """ & FilterOption & """ not implemented.")

    End Select

    Return results

  End Function

  ''' <summary>
  ''' XmlSerializer writes public read/write properties, so the option persists through
  ''' FilterOption, and the read-only FilterDescription and FilterType are left out.
  ''' </summary>
  Public Shared Function Serialise(ByVal dateFilterState As ExecutiveReportColumnBooleanFilterState) As String
    If dateFilterState Is Nothing Then
      Throw New ArgumentNullException("dateFilterState", "The filter state cannot be NULL.")

    End If

    Dim results As String = Nothing

    ' Set up the XML serializer for the serialisation of the filter state.
    Dim xmlSerializer As New XmlSerializer(GetType(ExecutiveReportColumnBooleanFilterState))

    Using stringWriter As New StringWriter
      ' Serialise the filter state to the writer.
      xmlSerializer.Serialize(stringWriter, dateFilterState)

      ' Return the serialised string.
      results = stringWriter.ToString()

    End Using

    Return results

  End Function

  ''' <summary>
  ''' Deserialisation is delegated to the shared generic routine, typed to this class.
  ''' </summary>
  Public Shared Function Deserialise(ByVal serialisedFilterState As String) As ExecutiveReportColumnBooleanFilterState
    Return ExecutiveReportColumnFilterState.Deserialise(Of ExecutiveReportColumnBooleanFilterState)(serialisedFilterState)

  End Function

  Protected Overrides Function IsTypeSupported(ByVal nonNullableType As Type) As Boolean
    Return nonNullableType Is GetType(Boolean)

  End Function

  ''' <summary>
  ''' "True" and "false" parse directly, but text such as "yes" or "0" is not a Boolean literal, so
  ''' any non-blank text yields True. Blank text or Nothing yields False, so the result is never
  ''' Nothing.
  ''' </summary>
  Protected Overrides Function TryParseString(value As String) As Boolean?
    Dim results As Boolean?

    Dim boolValue As Boolean
    If Boolean.TryParse(value, boolValue) Then
      results = boolValue

    Else
      results = String.IsNullOrWhiteSpace(value) = False

    End If

    Return results

  End Function

  ''' <summary>
  ''' Nothing, or an object whose text is blank, gives False and anything else gives True, so this
  ''' never produces Nothing.
  ''' </summary>
  Protected Overrides Function PerformLastAttemptConversion(value As Object) As Boolean?
    Return value IsNot Nothing AndAlso String.IsNullOrWhiteSpace(value.ToString) = False

  End Function

  Protected Overrides Function CloneColumnFilterState() As ExecutiveReportColumnFilterState
    ' The field is assigned directly, so no change notifications fire on the copy.
    Return New ExecutiveReportColumnBooleanFilterState With {.m_BooleanFilterOption = FilterOption}

  End Function

  ''' <summary>
  ''' True is member 0, so a new instance whose field was never set filters for True.
  ''' </summary>
  Public Enum BooleanFilterOptionEnum
    [True]
    [False]
    Blank
    HasValue

  End Enum

End Class
