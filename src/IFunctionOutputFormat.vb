' Describes how a function's result is formatted: as a number style, as a date pattern, or with an
' optional precision.
Imports System.ComponentModel

Public Interface IFunctionOutputFormat

    Property NumberOutputFormat As NumberOutputFormatEnum

    Enum NumberOutputFormatEnum
        NoFormat
        Percentage
        Currency
    End Enum

    Property DateTimeFormat As DateFormatPatternEnum

    Enum DateFormatPatternEnum
        ''' <summary>
        ''' The Description attributes from System.ComponentModel supply the display text for each
        ''' pattern.
        ''' </summary>
        <Description("Date")> ShortDate
        <Description("Date and Time")> GeneralDateTime
        <Description("Only Month and Year")> MonthYear
    End Enum

    Property NumberPrecision As Integer?

    Function GetNumberPrecisionError() As String

    Function GetReturnType() As Type

End Interface
