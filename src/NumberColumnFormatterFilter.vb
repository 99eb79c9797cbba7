' Number formatting filter for report columns: it decides whether a numeric cell gets a colour,
' either by testing a condition against fixed thresholds or column statistics, or by mapping the
' value onto a heat map gradient. The condition and up to two threshold values are kept as
' decimals, raise change notifications, and are copied to and from an
' ExecutiveReportColumnFormatter. For the two heat map conditions, GetCustomCellColour calls
' EnsureHeatMapValuesAreCalculated, which fills a lazily created HeatMapColourSpectrum once from
' the column's non-null values. That spectrum then turns each value into a colour.
' ClearCachedValues resets the spectrum's extremes so that the next colour request recalculates
' them.
Imports System.Drawing
Imports FenvoRix.Foundation

Public Class NumberColumnFormatterFilter
    Inherits ColumnFormatterTypeFilter(Of Decimal?)

    ''' <summary>
    ''' Holds a pivot and the column's extreme values on either side of it, and blends colours
    ''' linearly across each side. Values at or above the pivot run from white to the largest-value
    ''' colour, and values below it run from the smallest-value colour to white.
    ''' </summary>
    Private Class HeatMapColourSpectrum
        ''' <summary>
        ''' The owning filter is read only for ReverseOutcome, at the moment a colour is requested,
        ''' so reversing takes effect without rebuilding the spectrum.
        ''' </summary>
        Private m_NumberFormatter As NumberColumnFormatterFilter

        Public Sub New(numberFormatter As NumberColumnFormatterFilter)
            m_NumberFormatter = numberFormatter
        End Sub

        Private Shared ReadOnly PrimaryHeatMapColour As Color = Color.FromArgb(0, 128, 0) 'Green
        Private Shared ReadOnly MiddleHeatMapColour As Color = Color.White
        Private Shared ReadOnly SecondaryHeatMapColor As Color = Color.FromArgb(176, 0, 0) 'Red

        ''' <summary>
        ''' An extreme that is Nothing means the spectrum has not been calculated yet; see
        ''' AreValuesAreCalculated and ClearCachedHeatMapValues.
        ''' </summary>
        Public Property HighestValueAbovePivotPoint As Decimal?
        Public Property SmallestValueBelowPivotPoint As Decimal?

        Public Property PivotPoint As Decimal?

        Private ReadOnly Property LargestValueColour As Color
            Get
                ' With ReverseOutcome off, large values are green and small values red; turning it
                ' on swaps the two ends.
                Return If(m_NumberFormatter.ReverseOutcome = False, PrimaryHeatMapColour, SecondaryHeatMapColor)
            End Get
        End Property

        Private ReadOnly Property SmallestValueColour As Color
            Get
                Return If(m_NumberFormatter.ReverseOutcome = False, SecondaryHeatMapColor, PrimaryHeatMapColour)
            End Get
        End Property

        ''' <summary>
        ''' Example: with pivot 10 and numbers {4, 12, 20}, the highest value above the pivot is 20
        ''' and the smallest below it is 4. If no number lies on one side, that extreme is set to
        ''' the pivot itself. The sequence is enumerated up to four times, so callers pass a
        ''' materialised list.
        ''' </summary>
        Public Sub SetHeatMapExtremeValues(numbers As IEnumerable(Of Decimal))
            Dim valuesAbovePivot = numbers.Where(Function(d) d > PivotPoint.GetValueOrDefault)
            HighestValueAbovePivotPoint = If(valuesAbovePivot.Any, valuesAbovePivot.Max, PivotPoint)

            Dim valuesBelowPivot = numbers.Where(Function(d) d < PivotPoint.GetValueOrDefault)
            SmallestValueBelowPivotPoint = If(valuesBelowPivot.Any, valuesBelowPivot.Min, PivotPoint)
        End Sub

        Public Function AreValuesAreCalculated() As Boolean
            ' Both extremes must be set. SetHeatMapExtremeValues sets both whenever PivotPoint has
            ' a value, because each one falls back to the pivot.
            Return HighestValueAbovePivotPoint.HasValue And SmallestValueBelowPivotPoint.HasValue
        End Function

        ''' <summary>
        ''' Throws if the spectrum is uncalculated or the value lies beyond the calculated extremes.
        ''' If PivotPoint is Nothing, the nullable comparison is not True, so the lower branch runs.
        ''' </summary>
        Public Function GetColourForValue(value As Double) As Color
            ' A value equal to the pivot takes the upper branch and gets proportion 0, which
            ' yields the middle colour (white).
            If value >= PivotPoint Then
                If Not HighestValueAbovePivotPoint.HasValue Then
                    Throw New Exception("HeatMapColourSpectrum HighestValueAbovePivotPoint has not been initialised.")
                End If

                If value > HighestValueAbovePivotPoint.Value Then
                    Throw New Exception("Value is outside the range of the HeatMapColourSpectrum.")
                End If

                Return GetColour(value, PivotPoint.GetValueOrDefault, HighestValueAbovePivotPoint.Value, MiddleHeatMapColour, LargestValueColour)
            Else
                If Not SmallestValueBelowPivotPoint.HasValue Then
                    Throw New Exception("HeatMapColourSpectrum SmallestValueBelowPivotPoint has not been initialised.")
                End If

                If value < SmallestValueBelowPivotPoint.Value Then
                    Throw New Exception("Value is outside the range of the HeatMapColourSpectrum.")
                End If

                Return GetColour(value, SmallestValueBelowPivotPoint.Value, PivotPoint.GetValueOrDefault, SmallestValueColour, MiddleHeatMapColour)
            End If
        End Function

        ''' <summary>
        ''' Linear interpolation per channel from lowColour toward highColour, with alpha fixed at
        ''' 255. When both bounds are equal (a side with no values), it returns lowColour instead of
        ''' dividing by zero.
        ''' </summary>
        Private Function GetColour(value As Double, smallerNumber As Double, largerNumber As Double, lowColour As Color, highColour As Color) As Color
            If smallerNumber = largerNumber Then
                Return lowColour
            Else
                ' Example: value 5 between 0 and 10 gives a proportion of 0.5. From white toward
                ' green, rDiff is CInt(-127.5) = -128 and gDiff is CInt(-63.5) = -64, because CInt
                ' rounds halves to even. The result is (127, 191, 127).
                Dim proportionOfTheWay = (Math.Abs(value - smallerNumber)) / (Math.Abs(largerNumber - smallerNumber))
                Dim rDiff = CInt((CInt(highColour.R) - lowColour.R) * proportionOfTheWay)
                Dim gDiff = CInt((CInt(highColour.G) - lowColour.G) * proportionOfTheWay)
                Dim bDiff = CInt((CInt(highColour.B) - lowColour.B) * proportionOfTheWay)
                Return Color.FromArgb(255, lowColour.R + rDiff, lowColour.G + gDiff, lowColour.B + bDiff)
            End If
        End Function

    End Class

    'Store values as decimals for historic compatibility reasons
    Private m_DecimalValue1 As Decimal?
    ''' <summary>
    ''' Shared descriptor that names this property in OnPropertyChanged notifications.
    ''' </summary>
    Public Shared ReadOnly DecimalValue1Descriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of NumberColumnFormatterFilter, Decimal?)(Function(cnf) cnf.DecimalValue1)
    <BusinessEntityPropertyDescriptor>
    Public Property DecimalValue1 As Decimal?
        Get
            ' The getter never returns Nothing. It returns 0 when the current condition takes no
            ' first value, while the stored number is kept and returns if the condition switches
            ' back.
            Return If(DoesFormatterUseDecimal1(), m_DecimalValue1.GetValueOrDefault, 0)
        End Get
        Set
            ' Compares against the stored field, not the getter. It also notifies
            ' FormatterStateDescription because the description text includes this value.
            If Not Equals(m_DecimalValue1, Value) Then
                m_DecimalValue1 = Value
                OnPropertyChanged(DecimalValue1Descriptor)
                OnPropertyChanged(FormatterStateDescriptionDescriptor)
            End If
        End Set
    End Property

    Private m_DecimalValue2 As Decimal?
    Public Shared ReadOnly DecimalValue2Descriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of NumberColumnFormatterFilter, Decimal?)(Function(cnf) cnf.DecimalValue2)
    <BusinessEntityPropertyDescriptor>
    Public Property DecimalValue2 As Decimal?
        Get
            ' Same masking as DecimalValue1. A stored value shows only for Between and NotBetween.
            Return If(DoesFormatterUseDecimal2(), m_DecimalValue2.GetValueOrDefault, 0)
        End Get
        Set
            If Not Equals(m_DecimalValue2, Value) Then
                m_DecimalValue2 = Value
                OnPropertyChanged(DecimalValue2Descriptor)
                OnPropertyChanged(FormatterStateDescriptionDescriptor)
            End If
        End Set
    End Property

    Private m_DecimalCondition As ExecutiveReportColumnFormatter.DecimalCalculationCondition
    Public Shared ReadOnly DecimalConditionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of NumberColumnFormatterFilter, ExecutiveReportColumnFormatter.DecimalCalculationCondition)(Function(cnf) cnf.DecimalCondition)
    <BusinessEntityPropertyDescriptor>
    Public Property DecimalCondition As ExecutiveReportColumnFormatter.DecimalCalculationCondition
        Get
            Return m_DecimalCondition
        End Get
        Set
            If Not Equals(m_DecimalCondition, Value) Then
                m_DecimalCondition = Value
                OnPropertyChanged(DecimalConditionDescriptor)
                OnPropertyChanged(FormatterStateDescriptionDescriptor)
            End If
        End Set
    End Property

    Public Sub New(columnFormatter As ColumnFormatter)
        MyBase.New(columnFormatter)
    End Sub

    ''' <summary>
    ''' Builds a readable summary from parts joined by spaces: an optional "Not", the condition name
    ''' passed through ToSpaceSeperatedPascalCaseString, an optional "pivot at", then the values
    ''' that the condition uses, formatted with the column's number format.
    ''' </summary>
    Public Overrides ReadOnly Property FormatterStateDescription As String
        Get
            If DecimalCondition = ExecutiveReportColumnFormatter.DecimalCalculationCondition.NotSet Then Return "Not Set"

            Dim sectionsOfDescription As New List(Of String)
            ' Heat maps show reversal by swapping colours rather than by inverting a test, so they
            ' never get the "Not" prefix.
            If ReverseOutcome = True And Not DecimalCondition = ExecutiveReportColumnFormatter.DecimalCalculationCondition.HeatMap And Not DecimalCondition = ExecutiveReportColumnFormatter.DecimalCalculationCondition.HeatMapPivotOnAverage Then
                sectionsOfDescription.Add("Not")
            End If
            sectionsOfDescription.Add(DecimalCondition.ToString().ToSpaceSeperatedPascalCaseString())

            ' Only the fixed-pivot heat map shows a pivot number; HeatMapPivotOnAverage takes no
            ' first value.
            If DecimalCondition = ExecutiveReportColumnFormatter.DecimalCalculationCondition.HeatMap Then
                sectionsOfDescription.Add("pivot at")
            End If

            If DoesFormatterUseDecimal1() Then
                sectionsOfDescription.Add(DecimalValue1.GetValueOrDefault.ToString(GetNumberFormat()))
            End If

            If DoesFormatterUseDecimal2() Then
                sectionsOfDescription.Add("and " & DecimalValue2.GetValueOrDefault.ToString(GetNumberFormat()))
            End If
            Return String.Join(" ", sectionsOfDescription)
        End Get
    End Property

    Public Overrides ReadOnly Property ColumnFormatterType As ExecutiveReportColumnFilter.ColumnFilterTypeEnum
        Get
            Return ExecutiveReportColumnFilter.ColumnFilterTypeEnum.Number
        End Get
    End Property

    Public Overrides Sub ClearCachedValues()
        ClearCachedHeatMapValues()
    End Sub

    Public Function DoesFormatterUseDecimal1() As Boolean
        ' Inverted test: each listed condition derives its threshold from column data or needs
        ' none, so it returns False. Every other condition, including HeatMap (as its pivot),
        ' Between and the standard deviation tests, returns True.
        Return If(DecimalCondition = ExecutiveReportColumnFormatter.DecimalCalculationCondition.AboveAverage Or
               DecimalCondition = ExecutiveReportColumnFormatter.DecimalCalculationCondition.BelowAverage Or
               DecimalCondition = ExecutiveReportColumnFormatter.DecimalCalculationCondition.Duplicate Or
               DecimalCondition = ExecutiveReportColumnFormatter.DecimalCalculationCondition.Unique Or
               DecimalCondition = ExecutiveReportColumnFormatter.DecimalCalculationCondition.AboveMedian Or
               DecimalCondition = ExecutiveReportColumnFormatter.DecimalCalculationCondition.BelowMedian Or
               DecimalCondition = ExecutiveReportColumnFormatter.DecimalCalculationCondition.NotSet Or
               DecimalCondition = ExecutiveReportColumnFormatter.DecimalCalculationCondition.HeatMapPivotOnAverage,
               False, True)
    End Function

    Public Function DoesFormatterUseDecimal2() As Boolean
        Return DecimalCondition = ExecutiveReportColumnFormatter.DecimalCalculationCondition.Between Or
               DecimalCondition = ExecutiveReportColumnFormatter.DecimalCalculationCondition.NotBetween
    End Function

    Public Overrides Function IsTypeSupported(nonNullableType As Type) As Boolean
        ' Callers pass the underlying type with Nullable already removed; these four numeric types
        ' are accepted.
        Return nonNullableType Is GetType(Integer) Or
               nonNullableType Is GetType(Decimal) Or
               nonNullableType Is GetType(Long) Or
               nonNullableType Is GetType(Double)
    End Function

    Public Overrides Sub PushStateToPersistedObject(persistedObject As ExecutiveReportColumnFormatter)
        MyBase.PushStateToPersistedObject(persistedObject)

        ' Writes through the getters, so a value the current condition does not use is persisted
        ' as 0, not as the hidden stored number.
        persistedObject.DecimalValue1 = DecimalValue1
        persistedObject.DecimalValue2 = DecimalValue2
        persistedObject.DecimalCondition = DecimalCondition
    End Sub

    Public Overrides Sub RestoreSettings(settingsToRestore As ExecutiveReportColumnFormatter)
        MyBase.RestoreSettings(settingsToRestore)

        ' Assigns the backing fields directly, so no change notifications are raised during
        ' restore. A missing condition becomes the enum's zero value.
        m_DecimalCondition = settingsToRestore.DecimalCondition.GetValueOrDefault
        m_DecimalValue1 = settingsToRestore.DecimalValue1
        m_DecimalValue2 = settingsToRestore.DecimalValue2
    End Sub

    Public Overrides Function DoesFormatterUseColourProperties() As Boolean
        Return If(DecimalCondition = ExecutiveReportColumnFormatter.DecimalCalculationCondition.HeatMap Or
               DecimalCondition = ExecutiveReportColumnFormatter.DecimalCalculationCondition.HeatMapPivotOnAverage, False, True)
    End Function

    Public Function GetNumberFormat() As String
        ' Nothing is returned for columns that do not return as numbers, and
        ' Decimal.ToString(Nothing) then uses the general format.
        Return If(Not ColumnFormatter.PersistedObject.OwningColumn.ReturnsAsNumber, Nothing, ColumnFormatter.PersistedObject.OwningColumn.GetColumnFormatting)
    End Function

    Protected Overrides Function TryParseString(value As String) As Decimal?
        Dim parsedValue As Decimal
        ' Decimal.TryParse follows the current culture. Text that cannot be parsed yields Nothing,
        ' not 0.
        If Decimal.TryParse(value, parsedValue) Then
            Return parsedValue
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Only the heat map conditions supply their own colour; every other condition returns Nothing
    ''' here.
    ''' </summary>
    Protected Overrides Function GetCustomCellColour(value As Decimal?, columnValueRetrivalFunction As Func(Of IEnumerable(Of Decimal?))) As Color?
        Select Case DecimalCondition
            Case ExecutiveReportColumnFormatter.DecimalCalculationCondition.HeatMap, ExecutiveReportColumnFormatter.DecimalCalculationCondition.HeatMapPivotOnAverage
                If Not value.HasValue Then Return Nothing

                ' The spectrum is calculated on the first heat map cell and reused for later cells
                ' until ClearCachedValues resets it.
                EnsureHeatMapValuesAreCalculated(columnValueRetrivalFunction)

                Return HeatMapColourValues.GetColourForValue(value.GetValueOrDefault)

            Case Else
                Return Nothing
        End Select
    End Function

    'We don't apply colour formatting to null cells by design. However we do have cells which return null which we assign colours to. So we need to ensure we don't reverse these.
    'Therefore heat map cells should handle colour reversing internally.
    Protected Overrides Function IsReverseOutcomeHandledInternally(value As Decimal?) As Boolean
        ' Heat map conditions are listed here because ReverseOutcome is already applied through
        ' the spectrum's colour swap (LargestValueColour and SmallestValueColour).
        Return MyBase.IsReverseOutcomeHandledInternally(value) Or DecimalCondition = ExecutiveReportColumnFormatter.DecimalCalculationCondition.HeatMap Or DecimalCondition = ExecutiveReportColumnFormatter.DecimalCalculationCondition.HeatMapPivotOnAverage Or Not value.HasValue
    End Function

    Protected Overrides Function ShouldApplyCellColour(value As Decimal?, columnValueRetrivalFunction As Func(Of IEnumerable(Of Decimal?))) As Boolean
        ' Null cells are never coloured by the condition tests.
        If Not value.HasValue Then Return False

        Dim cellValue = value.Value
        ' Nulls are filtered out of the column values. The query is lazy, so branches that read it
        ' several times re-run the filter on the retrieved sequence.
        Dim columnValues = columnValueRetrivalFunction.Invoke.Where(Function(cv) cv.HasValue).Select(Function(cv) cv.Value)
        Select Case DecimalCondition
            Case ExecutiveReportColumnFormatter.DecimalCalculationCondition.NotSet
                Return False
            Case ExecutiveReportColumnFormatter.DecimalCalculationCondition.AboveAverage
                ' An empty column compares against 0 instead of calling Average on an empty
                ' sequence.
                Return cellValue > If(columnValues.Any(), columnValues.Average(), 0)
            Case ExecutiveReportColumnFormatter.DecimalCalculationCondition.AboveMedian
                Return cellValue > columnValues.Median
            Case ExecutiveReportColumnFormatter.DecimalCalculationCondition.BelowAverage
                Return cellValue < If(columnValues.Any(), columnValues.Average(), 0)
            Case ExecutiveReportColumnFormatter.DecimalCalculationCondition.BelowMedian
                Return cellValue < columnValues.Median
            Case ExecutiveReportColumnFormatter.DecimalCalculationCondition.Between
                ' Both bounds are exclusive. With 1 and 5, the value 3 matches but 1 and 5 do not.
                ' The NotBetween test below is also strict, so values equal to a bound match
                ' neither condition.
                Return cellValue > DecimalValue1.GetValueOrDefault And cellValue < DecimalValue2.GetValueOrDefault
            Case ExecutiveReportColumnFormatter.DecimalCalculationCondition.Duplicate
                ' Duplicate means more than one column value equals this cell, and Unique means
                ' exactly one does; any other equal value in the column decides between them.
                Return columnValues.Count(Function(v) v = cellValue) > 1
            Case ExecutiveReportColumnFormatter.DecimalCalculationCondition.EqualTo
                Return cellValue = DecimalValue1.GetValueOrDefault
            Case ExecutiveReportColumnFormatter.DecimalCalculationCondition.GreaterThanOrEqualTo
                Return cellValue >= DecimalValue1.GetValueOrDefault
            Case ExecutiveReportColumnFormatter.DecimalCalculationCondition.GreaterThan
                Return cellValue > DecimalValue1.GetValueOrDefault
            Case ExecutiveReportColumnFormatter.DecimalCalculationCondition.LessThan
                Return cellValue < DecimalValue1.GetValueOrDefault
            Case ExecutiveReportColumnFormatter.DecimalCalculationCondition.LessThanOrEqualTo
                Return cellValue <= DecimalValue1.GetValueOrDefault
            Case ExecutiveReportColumnFormatter.DecimalCalculationCondition.NotBetween
                Return cellValue < DecimalValue1.GetValueOrDefault Or cellValue > DecimalValue2.GetValueOrDefault
            Case ExecutiveReportColumnFormatter.DecimalCalculationCondition.NotEqualTo
                Return cellValue <> DecimalValue1.GetValueOrDefault
            Case ExecutiveReportColumnFormatter.DecimalCalculationCondition.Unique
                Return columnValues.Count(Function(v) v = cellValue) = 1
            Case ExecutiveReportColumnFormatter.DecimalCalculationCondition.UnitsAboveStandardDeviation
                ' A value below the average returns False before the deviation is computed.
                ' Otherwise it matches when its distance from the average, in standard deviations,
                ' is less than DecimalValue1. Example: with an average of 4, a cell value of 6 and
                ' StandardDeviation returning 2, the distance is 1, which matches when
                ' DecimalValue1 is greater than 1.
                Dim columnValuesList = columnValues.ToList
                Dim average = If(columnValuesList.Any, columnValuesList.Average, 0)
                If average > cellValue Then Return False

                Dim sd = columnValuesList.StandardDeviation
                Return ((cellValue - average) / sd) < DecimalValue1.GetValueOrDefault
            Case ExecutiveReportColumnFormatter.DecimalCalculationCondition.UnitsBelowStandardDeviation
                ' Mirror of the case above for values at or below the average.
                Dim columnValuesList = columnValues.ToList
                Dim average = If(columnValuesList.Any, columnValuesList.Average, 0)
                If average < cellValue Then Return False

                Dim sd = columnValuesList.StandardDeviation
                Return ((average - cellValue) / sd) < DecimalValue1.GetValueOrDefault
            Case ExecutiveReportColumnFormatter.DecimalCalculationCondition.HeatMapPivotOnAverage
                ' Heat map cells always pass this test; their colour comes from
                ' GetCustomCellColour.
                Return True
            Case ExecutiveReportColumnFormatter.DecimalCalculationCondition.HeatMap
                Return True
            Case Else
                ' Any condition value not listed above fails loudly instead of silently leaving
                ' the cell uncoloured.
                Throw New NotImplementedException("Decimal Calculation " & DecimalCondition & " is not implemented.")
        End Select
    End Function

    Protected Overrides Function GetValuesOutsideOfGroupForForamtting() As Boolean
        ' Returns True only for the two heat map conditions, False for every listed test, and
        ' throws for unlisted condition values.
        Select Case DecimalCondition
            Case ExecutiveReportColumnFormatter.DecimalCalculationCondition.NotSet,
                 ExecutiveReportColumnFormatter.DecimalCalculationCondition.AboveAverage,
                 ExecutiveReportColumnFormatter.DecimalCalculationCondition.AboveMedian,
                 ExecutiveReportColumnFormatter.DecimalCalculationCondition.BelowAverage,
                 ExecutiveReportColumnFormatter.DecimalCalculationCondition.BelowMedian,
                 ExecutiveReportColumnFormatter.DecimalCalculationCondition.Between,
                 ExecutiveReportColumnFormatter.DecimalCalculationCondition.Duplicate,
                 ExecutiveReportColumnFormatter.DecimalCalculationCondition.EqualTo,
                 ExecutiveReportColumnFormatter.DecimalCalculationCondition.GreaterThanOrEqualTo,
                 ExecutiveReportColumnFormatter.DecimalCalculationCondition.GreaterThan,
                 ExecutiveReportColumnFormatter.DecimalCalculationCondition.LessThan,
                 ExecutiveReportColumnFormatter.DecimalCalculationCondition.LessThanOrEqualTo,
                 ExecutiveReportColumnFormatter.DecimalCalculationCondition.NotBetween,
                 ExecutiveReportColumnFormatter.DecimalCalculationCondition.NotEqualTo,
                 ExecutiveReportColumnFormatter.DecimalCalculationCondition.Unique,
                 ExecutiveReportColumnFormatter.DecimalCalculationCondition.UnitsAboveStandardDeviation,
                 ExecutiveReportColumnFormatter.DecimalCalculationCondition.UnitsBelowStandardDeviation
                Return False
            Case ExecutiveReportColumnFormatter.DecimalCalculationCondition.HeatMap, ExecutiveReportColumnFormatter.DecimalCalculationCondition.HeatMapPivotOnAverage
                Return True
            Case Else
                Throw New NotImplementedException("Decimal Calculation " & DecimalCondition & " is not implemented.")
        End Select
    End Function

    Private Sub EnsureHeatMapValuesAreCalculated(columnValueRetrivalFunction As Func(Of IEnumerable(Of Decimal?)))
        ' Recalculates only while an extreme is unset, so the column is read once per cache
        ' lifetime, not once per cell.
        If Not HeatMapColourValues.AreValuesAreCalculated Then
            Dim columnValuesList = columnValueRetrivalFunction.Invoke.Where(Function(cv) cv.HasValue).Select(Function(cv) cv.Value).ToList

            If DecimalCondition = ExecutiveReportColumnFormatter.DecimalCalculationCondition.HeatMapPivotOnAverage Then
                ' Example: non-null values {2, 4, 9} give a pivot of 5, and
                ' SetHeatMapExtremeValues then sets 9 above and 2 below. An empty column pivots at
                ' 0.
                HeatMapColourValues.PivotPoint = If(columnValuesList.IsNullOrEmpty, 0, columnValuesList.Average)
            Else
                ' DecimalValue1 is never Nothing here, because its getter returns the stored value
                ' or 0 for HeatMap.
                HeatMapColourValues.PivotPoint = DecimalValue1
            End If

            ' The same list that set the pivot supplies the extremes, so every column value lies
            ' inside the range checked by GetColourForValue.
            HeatMapColourValues.SetHeatMapExtremeValues(columnValuesList)
        End If
    End Sub

    Private ReadOnly Property HeatMapColourValues As HeatMapColourSpectrum
        Get
            ' Created on first use and then reused, so cached extremes survive between cells.
            If m_HeatMapColourValues Is Nothing Then
                m_HeatMapColourValues = New HeatMapColourSpectrum(Me)
            End If
            Return m_HeatMapColourValues
        End Get
    End Property

    Private m_HeatMapColourValues As HeatMapColourSpectrum
    ''' <summary>
    ''' Clearing only the extremes is enough to make AreValuesAreCalculated False. The fixed-pivot
    ''' heat map keeps PivotPoint, which EnsureHeatMapValuesAreCalculated sets again from
    ''' DecimalValue1 anyway. For other conditions, nothing is cleared.
    ''' </summary>
    Private Sub ClearCachedHeatMapValues()
        If DecimalCondition = ExecutiveReportColumnFormatter.DecimalCalculationCondition.HeatMapPivotOnAverage Then
            HeatMapColourValues.HighestValueAbovePivotPoint = Nothing
            HeatMapColourValues.SmallestValueBelowPivotPoint = Nothing
            HeatMapColourValues.PivotPoint = Nothing
        ElseIf DecimalCondition = ExecutiveReportColumnFormatter.DecimalCalculationCondition.HeatMap Then
            HeatMapColourValues.HighestValueAbovePivotPoint = Nothing
            HeatMapColourValues.SmallestValueBelowPivotPoint = Nothing
        End If
    End Sub

End Class
