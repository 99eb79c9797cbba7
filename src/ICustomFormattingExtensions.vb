' Extension helpers that classify an IFunctionOutputFormat's return type as a date or a number and
' turn its settings into .NET standard format strings. Callers can use the Boolean checks to pick
' a formatter. The extension overloads read the format's properties and pass them to enum-based
' overloads that map each value to a specifier, throwing NotImplementedException for unmapped
' values.
Imports FenvoRix.Foundation.TypeExtensions

<HideModuleName>
Public Module ICustomFormattingExtensions

    <Runtime.CompilerServices.Extension()>
    Public Function ReturnsAsDate(thisIServiceFunction As IFunctionOutputFormat) As Boolean
        If thisIServiceFunction.GetReturnType() Is Nothing Then Return False
        Dim referenceType As Type = thisIServiceFunction.GetReturnType()
        ' GetUnderlyingType gives Nothing for a non-nullable type, so If falls back to the type
        ' itself, and both DateTime and DateTime? count as dates.
        Return If(Nullable.GetUnderlyingType(referenceType), referenceType) Is GetType(System.DateTime)
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function GetDateTimeFormatting(thisIExecutiveReportColumnFormat As IFunctionOutputFormat) As String
        Return GetDateTimeFormatting(thisIExecutiveReportColumnFormat.DateTimeFormat)
    End Function

    Public Function GetDateTimeFormatting(thisDateFormat As IFunctionOutputFormat.DateFormatPatternEnum) As String
        Select Case thisDateFormat
            Case IFunctionOutputFormat.DateFormatPatternEnum.ShortDate : Return "d"
            Case IFunctionOutputFormat.DateFormatPatternEnum.GeneralDateTime : Return "G"
            Case IFunctionOutputFormat.DateFormatPatternEnum.MonthYear : Return "y"
            ' Any enum value not listed above throws here instead of returning a default pattern.
            Case Else : Throw New NotImplementedException("Date Format """ & thisDateFormat.ToString() & """ not implemented.")
        End Select
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function ReturnsAsNumber(thisIExecutiveReportColumnFormat As IFunctionOutputFormat) As Boolean
        ' A missing return type yields False before IsNumber is reached.
        If thisIExecutiveReportColumnFormat.GetReturnType() Is Nothing Then Return False
        Return thisIExecutiveReportColumnFormat.GetReturnType().IsNumber()
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function GetNumberFormatting(thisIExecutiveReportColumnFormat As IFunctionOutputFormat) As String
        Return GetNumberFormatting(thisIExecutiveReportColumnFormat.NumberOutputFormat, thisIExecutiveReportColumnFormat.NumberPrecision)
    End Function

    Public Function GetNumberFormatting(thisNumberOutputFormat As IFunctionOutputFormat.NumberOutputFormatEnum,
                                        Optional precision As Integer? = Nothing) As String
        ' Precision 2 with Currency gives "C2". With no precision, Nothing adds no characters, so
        ' "C" alone leaves the digit count to the current culture.
        Dim precisionString As String = If(precision IsNot Nothing, precision.ToString(), Nothing)
        Select Case thisNumberOutputFormat
            Case IFunctionOutputFormat.NumberOutputFormatEnum.Currency : Return "C" & precisionString
            Case IFunctionOutputFormat.NumberOutputFormatEnum.Percentage : Return "P" & precisionString
            Case IFunctionOutputFormat.NumberOutputFormatEnum.NoFormat : Return "N" & precisionString
            Case Else : Throw New NotImplementedException("Number Output Format """ & thisNumberOutputFormat.ToString() & """ not implemented.")
        End Select
    End Function

End Module
