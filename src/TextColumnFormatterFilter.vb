' Colours a string cell when it matches the configured TextToFind under a current-culture,
' case-insensitive comparison. When no text is set, it colours empty cells. TextToFind is trimmed
' on assignment, persisted through the StringValue field and restored through the setter so change
' notifications fire. A private nested helper builds a three-colour heat-map gradient of dark red,
' white and dark green around a pivot. It reads ReverseOutcome from the number formatter it is
' given, which swaps the two end colours.
Imports System.Drawing
Imports FenvoRix.Foundation

Public Class TextColumnFormatterFilter
    Inherits ColumnFormatterTypeFilter(Of String)

    ''' <summary>
    ''' Nothing or empty here means "match empty cells" rather than "match nothing".
    ''' </summary>
    Private m_TextToFind As String

    Public Sub New(columnFormatter As ColumnFormatter)
        MyBase.New(columnFormatter)
    End Sub

    <BusinessEntityPropertyDescriptor>
    Public Property TextToFind As String
        Get
            Return m_TextToFind
        End Get
        Set(value As String)
            ' Only non-empty input is trimmed, so "  abc " is stored as "abc" and whitespace-only
            ' text becomes "".
            If Not String.IsNullOrEmpty(value) Then value = value.Trim
            ' String.Equals treats Nothing and "" as different, so changing between them still
            ' raises notifications.
            If String.Equals(value, Me.m_TextToFind) Then Exit Property
            Me.m_TextToFind = value
            Me.OnPropertyChanged(TextToFindDescriptor)
            Me.OnPropertyChanged(ColumnFormatterTypeFilter.FormatterStateDescriptionDescriptor)
        End Set
    End Property
    ''' <summary>
    ''' The setter above passes this descriptor when raising its change notification.
    ''' </summary>
    Public Shared ReadOnly TextToFindDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of TextColumnFormatterFilter, String)(Function(cdf) cdf.TextToFind)

    Public Overrides ReadOnly Property FormatterStateDescription As String
        Get
            If String.IsNullOrEmpty(Me.TextToFind) Then
                ' With no text, ReverseOutcome False reads "All cells that do not have a value."
                ' and True reads "All cells that have a value."
                Return "All cells that" & If(Me.ReverseOutcome, Nothing, " do not") & " have a value."
            End If
            ' For example, TextToFind "abc" with ReverseOutcome True reads: All cells do not match
            ' the value "abc".
            Return "All cells " & If(Me.ReverseOutcome, "do not ", Nothing) & "match the value """ & Me.TextToFind & """"
        End Get
    End Property

    Public Overrides ReadOnly Property ColumnFormatterType As ExecutiveReportColumnFilter.ColumnFilterTypeEnum
        Get
            Return ExecutiveReportColumnFilter.ColumnFilterTypeEnum.Text
        End Get
    End Property

    Public Overrides Function IsTypeSupported(nonNullableType As System.Type) As Boolean
        Return nonNullableType Is GetType(String)
    End Function

    Public Overrides Sub PushStateToPersistedObject(persistedObject As ExecutiveReportColumnFormatter)
        MyBase.PushStateToPersistedObject(persistedObject)
        persistedObject.StringValue = Me.TextToFind
    End Sub

    Public Overrides Sub RestoreSettings(settingsToRestore As ExecutiveReportColumnFormatter)
        MyBase.RestoreSettings(settingsToRestore)
        Me.TextToFind = settingsToRestore.StringValue
    End Sub

    Protected Overrides Function GetValuesOutsideOfGroupForForamtting() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' An empty TextToFind matches only a Nothing or "" cell. Otherwise an empty cell never
    ''' matches, and non-empty cells go to Equivalent with CurrentCultureIgnoreCase.
    ''' </summary>
    Protected Overrides Function ShouldApplyCellColour(value As String, columnValueRetrivalFunction As Func(Of IEnumerable(Of String))) As Boolean
        If String.IsNullOrEmpty(Me.TextToFind) Then
            Return String.IsNullOrEmpty(value)
        End If
        If String.IsNullOrEmpty(value) Then Return False
        Return Me.TextToFind.Equivalent(value, StringComparison.CurrentCultureIgnoreCase)
    End Function

    ''' <summary>
    ''' Cell strings need no parsing, so they pass through unchanged, including Nothing.
    ''' </summary>
    Protected Overrides Function TryParseString(value As String) As String
        Return value
    End Function

    Private Class HeatMapColourSpectrum
        Private Shared ReadOnly PrimaryHeatMapColour As Color = Color.DarkGreen
        Private Shared ReadOnly MiddleHeatMapColour As Color = Color.White
        Private Shared ReadOnly SecondaryHeatMapColor As Color = Color.DarkRed

        ''' <summary>
        ''' Used only for its ReverseOutcome flag when choosing the end colours.
        ''' </summary>
        Private m_NumberFormatter As NumberColumnFormatterFilter
        Private m_PivotPoint As Decimal?
        Public Sub New(numberFormatter As NumberColumnFormatterFilter)
            Me.m_NumberFormatter = numberFormatter
        End Sub

        ''' <summary>
        ''' Both extremes stay Nothing until SetHeatMapExtremeValues runs, and GetColourForValue
        ''' throws while the one it needs is unset.
        ''' </summary>
        Public Property HighestValueAbovePivotPoint As Decimal?
        Public Property SmallestValueBelowPivotPoint As Decimal?
        Public Property PivotPoint As Decimal?
            Get
                Return m_PivotPoint
            End Get
            Set(value As Decimal?)
                m_PivotPoint = value
            End Set
        End Property

        Private ReadOnly Property LargestValueColour As Color
            Get
                ' Not reversed, the largest values shade toward dark green and the smallest toward
                ' dark red; reversing swaps these.
                Return If(Not Me.m_NumberFormatter.ReverseOutcome, PrimaryHeatMapColour, SecondaryHeatMapColor)
            End Get
        End Property

        Private ReadOnly Property SmallestValueColour As Color
            Get
                Return If(Not Me.m_NumberFormatter.ReverseOutcome, SecondaryHeatMapColor, PrimaryHeatMapColour)
            End Get
        End Property

        ''' <summary>
        ''' A Nothing pivot acts as 0 when splitting. For numbers {-4, 0, 2, 10} and pivot 0, the
        ''' highest is 10 and the smallest is -4, and 0 falls in neither group. A side with no
        ''' numbers takes the pivot itself, so that side spans a single point.
        ''' </summary>
        Public Sub SetHeatMapExtremeValues(numbers As IEnumerable(Of Decimal))
            Dim largerNumbers = numbers.Where(Function(d) d > Me.PivotPoint.GetValueOrDefault)
            Me.HighestValueAbovePivotPoint = If(largerNumbers.Any, largerNumbers.Max, Me.PivotPoint)
            Dim smallerNumbers = numbers.Where(Function(d) d < Me.PivotPoint.GetValueOrDefault)
            Me.SmallestValueBelowPivotPoint = If(smallerNumbers.Any, smallerNumbers.Min, Me.PivotPoint)
        End Sub

        Public Function AreValuesAreCalculated() As Boolean
            Return Me.HighestValueAbovePivotPoint.HasValue And Me.SmallestValueBelowPivotPoint.HasValue
        End Function

        Public Function GetColourForValue(value As Double) As Color
            ' A value equal to the pivot uses the upper half, where its proportion is 0 and it
            ' gets the middle white.
            If value >= Me.PivotPoint.GetValueOrDefault Then
                If Not Me.HighestValueAbovePivotPoint.HasValue Then Throw New Exception("HeatMapColourSpectrum HighestValueAbovePivotPoint has not been initialised.")
                If value > Me.HighestValueAbovePivotPoint.Value Then Throw New Exception("Value is outside the range of the HeatMapColourSpectrum.")
                Return GetColour(value, Me.PivotPoint.GetValueOrDefault, Me.HighestValueAbovePivotPoint.Value, MiddleHeatMapColour, Me.LargestValueColour)
            Else
                If Not Me.SmallestValueBelowPivotPoint.HasValue Then Throw New Exception("HeatMapColourSpectrum SmallestValueBelowPivotPoint has not been initialised.")
                If value < Me.SmallestValueBelowPivotPoint.Value Then Throw New Exception("Value is outside the range of the HeatMapColourSpectrum.")
                Return GetColour(value, Me.SmallestValueBelowPivotPoint.Value, Me.PivotPoint.GetValueOrDefault, Me.SmallestValueColour, MiddleHeatMapColour)
            End If
        End Function

        Private Function GetColour(value As Double,
                                   smallerNumber As Double,
                                   largerNumber As Double,
                                   lowColour As Color,
                                   highColour As Color) As Color
            ' A zero-width range would divide by zero, so the low colour is returned directly.
            If smallerNumber = largerNumber Then
                Return lowColour
            End If
            ' The value lies between the bounds, so the proportion runs from 0 to 1. Example:
            ' bounds 0 and 10, value 5, white (255,255,255) to dark green (0,100,0). The
            ' proportion is 0.5, and CInt rounds half to even: DR = CInt(-127.5) = -128, DG =
            ' CInt(-77.5) = -78 and DB = -128. The result is (127,177,127).
            Dim proportion As Double = (Math.Abs(value - smallerNumber) / Math.Abs(largerNumber - smallerNumber))
            Dim DR As Integer = CInt((CInt(highColour.R) - CInt(lowColour.R)) * proportion)
            Dim DG As Integer = CInt((CInt(highColour.G) - CInt(lowColour.G)) * proportion)
            Dim DB As Integer = CInt((CInt(highColour.B) - CInt(lowColour.B)) * proportion)
            Return Color.FromArgb(255, lowColour.R + DR, lowColour.G + DG, lowColour.B + DB)
        End Function
    End Class
End Class
