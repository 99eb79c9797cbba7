Imports FenvoRix.Foundation
Imports System.Drawing

Public MustInherit Class ColumnFormatterTypeFilter
    Inherits OnSiteBusinessEntityBaseWithSavePattern

    ''' <summary>
    ''' Stores a reference to the column formatter it's Filtering for.
    ''' </summary>
    ''' <remarks></remarks>
    Private m_ColumnFormatter As ColumnFormatter

    Public Sub New(ByVal columnFormatter As ColumnFormatter)
        ' Must not be Nothing: description changes and the fallback cell colour both go through
        ' this owner.
        m_ColumnFormatter = columnFormatter
    End Sub

    Public ReadOnly Property ColumnFormatter As ColumnFormatter
        Get
            Return m_ColumnFormatter
        End Get
    End Property

    Private m_ReverseOutcome As Boolean

    <BusinessEntityPropertyDescriptor()>
    Public Property ReverseOutcome As Boolean

        Get
            Return m_ReverseOutcome
        End Get

        Set(value As Boolean)
            If Not Equals(value, m_ReverseOutcome) Then
                m_ReverseOutcome = value

                OnPropertyChanged(ReverseOutcomeDescriptor)
                OnPropertyChanged(FormatterStateDescriptionDescriptor)
            End If
        End Set

    End Property

    Public Shared ReadOnly ReverseOutcomeDescriptor As BusinessEntityPropertyDescriptor = 
        BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ColumnFormatterTypeFilter, Boolean)(Function(cdf As ColumnFormatterTypeFilter) cdf.ReverseOutcome)

    <BusinessEntityPropertyDescriptor()>
    Public MustOverride ReadOnly Property FormatterStateDescription As String

    Public Shared ReadOnly FormatterStateDescriptionDescriptor As BusinessEntityPropertyDescriptor = 
        BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ColumnFormatterTypeFilter, String)(Function(x As ColumnFormatterTypeFilter) x.FormatterStateDescription)

    Public MustOverride ReadOnly Property ColumnFormatterType As ExecutiveReportColumnFilter.ColumnFilterTypeEnum

    ''' <summary>
    ''' The caller's callback is wrapped, not invoked here. The Boolean it receives is fixed by
    ''' GetValuesOutsideOfGroupForForamtting, and it may be Nothing as long as the concrete filter
    ''' never calls the wrapper.
    ''' </summary>
    Public Function ShouldApplyCellColours(ByVal value As Object, ByVal columnValueRetrivalFunction As Func(Of Boolean, IEnumerable(Of Object))) As Boolean

        Return ShouldApplyCellColours_Internal(value, 
            Function() columnValueRetrivalFunction(GetValuesOutsideOfGroupForForamtting)
        )

    End Function

    Protected MustOverride Function ShouldApplyCellColours_Internal(ByVal value As Object, ByVal columnValueRetrivalFunction As Func(Of IEnumerable(Of Object))) As Boolean

    ''' <summary>
    ''' Asks the Filtering whether or not the Filter will handle the reverse outcome internally, with respect to the Value Provided
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    ''' <remarks>This is implemented for the Date Filter, as it's simpler to handle the comparison on the property being tested
    ''' rather than it is to create a block such as "Not withinLastDays and Not withinNextDays" etc</remarks>
    Public MustOverride Function IsReverseHandledInternally(ByVal value As Object) As Boolean

    Public Function GetCellColour(ByVal value As Object, ByVal columnValueRetrivalFunction As Func(Of Boolean, IEnumerable(Of Object))) As Color?

        Return GetCellColour_Internal(value, Function() columnValueRetrivalFunction(GetValuesOutsideOfGroupForForamtting))

    End Function

    Protected MustOverride Function GetValuesOutsideOfGroupForForamtting() As Boolean

    Protected MustOverride Function GetCellColour_Internal(ByVal value As Object, ByVal columnValueRetrivalFunction As Func(Of IEnumerable(Of Object))) As Color?

    ''' <summary>
    ''' Overrides must call this base so the reverse flag and filter type are saved along with their
    ''' own settings.
    ''' </summary>
    Public Overridable Sub PushStateToPersistedObject(ByVal persistedObject As ExecutiveReportColumnFormatter)
        persistedObject.ReverseOutcome = ReverseOutcome
        persistedObject.ColumnFormatterType = ColumnFormatterType
    End Sub

    ''' <summary>
    ''' Only the reverse flag is restored here. ColumnFormatter has already picked this filter class
    ''' from the persisted type before calling this.
    ''' </summary>
    Public Overridable Sub RestoreSettings(ByVal settingsToRestore As ExecutiveReportColumnFormatter)
        ReverseOutcome = settingsToRestore.ReverseOutcome
    End Sub

    ''' <summary>
    ''' Returning False makes ColumnFormatter skip its check that at least one colour is set.
    ''' </summary>
    Public Overridable Function DoesFormatterUseColourProperties() As Boolean

        Return True

    End Function

    Public Overridable Sub ClearCachedValues()

    End Sub

    ''' <summary>
    ''' The base handler runs first. Description changes, matched by reference against the shared
    ''' descriptor, are then forwarded so the owner's Description refreshes.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(ByVal propertyDescriptor As BusinessEntityPropertyDescriptor, Optional ByVal behaviour As PropertyChangeBehaviourEnum = PropertyChangeBehaviourEnum.PerformStandardBehaviour)
        MyBase.OnPropertyChanged(propertyDescriptor, behaviour)
        If propertyDescriptor Is FormatterStateDescriptionDescriptor Then
            ColumnFormatter.RaiseDescriptionPropertyChangedEvent()
        End If
    End Sub

End Class

''' <summary>
''' This class is based on a base type rather than an interface to reduce the amount of code used by most derived
''' classes of ColumnFormatterTypeFilter as most settings and functionality used in those subclasses won't be required.
''' </summary>
''' <typeparam name="TType"></typeparam>
Public MustInherit Class ColumnFormatterTypeFilter(Of TType)
    Inherits ColumnFormatterTypeFilter

    Public Sub New(ByVal columnFormatter As ColumnFormatter)
        MyBase.New(columnFormatter)
    End Sub

    ''' <summary>
    ''' Asks the Filtering whether it supports operations on a particular type
    ''' </summary>
    ''' <param name="nonNullableType">The type of the value, if it's nullable, use the underlying type</param>
    ''' <remarks></remarks>
    Public MustOverride Function IsTypeSupported(ByVal nonNullableType As Type) As Boolean

    Public Function IsObjectEasilyConverted(ByVal objectToCheck As Object) As Boolean

        If objectToCheck Is Nothing Then
            Return True
        End If

        Return IsTypeSupported(If(Nullable.GetUnderlyingType(objectToCheck.GetType), objectToCheck.GetType))

    End Function

    ''' <summary>
    ''' Nothing and unconvertible values return False, so ColumnFormatter applies ReverseOutcome to
    ''' them itself.
    ''' </summary>
    Public Overrides Function IsReverseHandledInternally(ByVal value As Object) As Boolean

        Dim convertedValue As TType = TryConvertObject(value)
        If convertedValue Is Nothing Then
            Return False
        End If

        Return IsReverseOutcomeHandledInternally(convertedValue)

    End Function

    ''' <summary>
    ''' Easy conversion is tried first, so strings are parsed only when IsTypeSupported rejects
    ''' String. Any other unsupported type yields Nothing.
    ''' </summary>
    Private Function TryConvertObject(ByVal value As Object) As TType

        If IsObjectEasilyConverted(value) Then
            Return PerformEasyObjectConversion(value)
        ElseIf TypeOf value Is String Then
            Return TryParseString(If(value Is Nothing, String.Empty, value.ToString))
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' A Nothing cell is passed on as Nothing, so the concrete filter decides how empty cells
    ''' behave. A non-empty value that cannot be converted is never coloured.
    ''' </summary>
    Protected Overrides Function ShouldApplyCellColours_Internal(ByVal value As Object, ByVal columnValueRetrivalFunction As Func(Of IEnumerable(Of Object))) As Boolean

        Dim convertedValue As TType

        If value Is Nothing Then
            convertedValue = Nothing
        Else
            convertedValue = TryConvertObject(value)
            If convertedValue Is Nothing Then
                Return False
            End If
        End If

        ' Other column values are converted only when the filter invokes the callback. Any that
        ' fail conversion arrive as Nothing, mixed in with genuinely empty cells.
        Return ShouldApplyCellColour(convertedValue, 
            Function() From o As Object In columnValueRetrivalFunction() Select TryConvertObject(o)
        )

    End Function

    Protected MustOverride Function ShouldApplyCellColour(ByVal value As TType, ByVal columnValueRetrivalFunction As Func(Of IEnumerable(Of TType))) As Boolean

    ''' <summary>
    ''' This only picks a colour and never evaluates the rule, so callers must check
    ''' ShouldApplyCellColours first. A custom colour from the concrete filter wins over the
    ''' formatter's background colour.
    ''' </summary>
    Protected NotOverridable Overrides Function GetCellColour_Internal(ByVal value As Object, ByVal columnValueRetrivalFunction As Func(Of IEnumerable(Of Object))) As Color?

        Dim convertedValue As TType
        If value Is Nothing Then
            convertedValue = Nothing
        Else
            convertedValue = TryConvertObject(value)
            If convertedValue Is Nothing Then
                Return Nothing
            End If
        End If

        'Get the Colour from the concrete version of the class.
        Dim customCellColour As Color? = GetCustomCellColour(convertedValue, 
            Function() From o As Object In columnValueRetrivalFunction() Select (TryConvertObject(o))
        )

        If customCellColour IsNot Nothing Then
            'If we found a colour we'll just send it back.
            Return customCellColour
        Else
            ' Color.Empty means no background was chosen, so Nothing is returned rather than an
            ' empty colour.
            If ColumnFormatter.CellColour = Color.Empty Then
                Return Nothing
            End If
            Return ColumnFormatter.CellColour
        End If

    End Function

    ''' <summary>
    ''' Override this if a Pre & Post processing step is required insertion.
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overridable Function PerformEasyObjectConversion(ByVal value As Object) As TType

        If value Is Nothing Then
            Return Nothing
        End If

        ' Convert.ChangeType cannot target Nullable(Of T), so the underlying type is used. For
        ' Date? the value is converted to Date and wrapped back into TType on return.
        Dim typeToConvertTo As Type = If(Nullable.GetUnderlyingType(GetType(TType)), GetType(TType))
        Return Convert.ChangeType(value, typeToConvertTo)

    End Function

    Protected MustOverride Function TryParseString(ByVal value As String) As TType

    ''' <summary>
    ''' Provides an oportunity for individual type filters to define their own cell colours
    ''' should they apply.
    ''' </summary>
    ''' <param name="value">The Value of the Cell</param>
    ''' <returns></returns>
    ''' <remarks>Returning Nothing here indicates no Cell Colour needs to be applied.
    ''' </remarks>
    Protected Overridable Function GetCustomCellColour(ByVal value As TType, ByVal columnValueRetrivalFunction As Func(Of IEnumerable(Of TType))) As Color?

        Return Nothing

    End Function

    ''' <summary>
    ''' Return True only when ShouldApplyCellColour already accounts for ReverseOutcome for this
    ''' value. Otherwise ColumnFormatter would reverse the result a second time.
    ''' </summary>
    Protected Overridable Function IsReverseOutcomeHandledInternally(ByVal value As TType) As Boolean

        Return False

    End Function

End Class
