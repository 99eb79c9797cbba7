' Holds one column's formatting rule: a sequence, a cell colour, a font colour, and a
' type-specific state object (a ColumnFormatterTypeFilter subclass) that decides whether a value
' gets coloured. The state is created from the filter type during construction and is rebuilt
' whenever that type changes. Edits raise change notifications through shared descriptors, and
' colour edits also notify ExampleText. A formatter built from an ExecutiveReportColumnFormatter
' copies that record's values in without notifications. PushChangesToPersistedObject writes the
' values back between BeginSaveEntity and EndSaveEntity. Evaluation is delegated to the state, and
' ReverseOutcome inverts the colouring result unless the state handles reversal itself.
Imports FenvoRix.Foundation
Imports System.Drawing

Public Class ColumnFormatter
    Inherits OnSiteBusinessEntityBaseWithSavePattern

    Private m_Sequence As Integer

    <BusinessEntityPropertyDescriptor()>
    Public Property Sequence As Integer
        Get
            Return m_Sequence
        End Get
        Set(ByVal value As Integer)
            ' Assigning the current value raises no notification.
            If Not Equals(value, m_Sequence) Then
                m_Sequence = value

                OnPropertyChanged(SequenceDescriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' The descriptor is built from a lambda over the property, and OnPropertyChanged uses it to
    ''' identify which property changed.
    ''' </summary>
    Public Shared ReadOnly SequenceDescriptor As BusinessEntityPropertyDescriptor =
        BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ColumnFormatter, Integer)(Function(cdf As ColumnFormatter) cdf.Sequence)

    Private m_CellColour As Color

    <BusinessEntityPropertyDescriptor()>
    Public Property CellColour As Color
        Get
            Return m_CellColour
        End Get
        Set(ByVal value As Color)
            If Not Equals(value, m_CellColour) Then
                m_CellColour = value
                OnPropertyChanged(ColourDescriptor)
                ' ExampleText is a constant string, but its preview depends on both colours, so it
                ' is re-notified whenever a colour changes.
                OnPropertyChanged(ExampleTextDescriptor)
            End If
        End Set
    End Property

    Public Shared ReadOnly ColourDescriptor As BusinessEntityPropertyDescriptor =
        BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ColumnFormatter, Color)(Function(cdf As ColumnFormatter) cdf.CellColour)

    Private m_FontColour As Color

    <BusinessEntityPropertyDescriptor()>
    Public Property FontColour As Color
        Get
            Return m_FontColour
        End Get
        Set(ByVal value As Color)
            If Not Equals(value, m_FontColour) Then
                m_FontColour = value
                OnPropertyChanged(FontColourDescriptor)
                OnPropertyChanged(ExampleTextDescriptor)
            End If
        End Set
    End Property

    Public Shared ReadOnly FontColourDescriptor As BusinessEntityPropertyDescriptor =
        BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ColumnFormatter, Color)(Function(cdf As ColumnFormatter) cdf.FontColour)

    Private m_PersistedObject As ExecutiveReportColumnFormatter

    ''' <summary>
    ''' Only the constructors that take a column or a persisted formatter set the backing field, so
    ''' a formatter built from a filter type alone throws here and in PushChangesToPersistedObject.
    ''' </summary>
    Public ReadOnly Property PersistedObject As ExecutiveReportColumnFormatter
        Get
            If m_PersistedObject Is Nothing Then
                Throw New NotSupportedException("Persisted Object Functionality wasn't set up in the constructor.")
            End If
            Return m_PersistedObject
        End Get
    End Property

    Public Sub New(ByVal initialFilterType As ExecutiveReportColumnFilter.ColumnFilterTypeEnum)
        'The order of these properties is critical
        ColumnFormatterType = initialFilterType
    End Sub

    Public Sub New(ByVal owningColumn As ExecutiveReportColumn)

        ' The chained constructor creates the state from the column's default filter type before
        ' the new persisted record is attached.
        Me.New(ExecutiveReportColumnFilter.GetDefaultColumnFilterType(owningColumn))

        m_PersistedObject = New ExecutiveReportColumnFormatter(owningColumn)

    End Sub

    Public Sub New(ByVal referencedFormatter As ExecutiveReportColumnFormatter)

        ' Values are copied into the backing fields rather than through the setters, so loading a
        ' saved formatter raises no change notifications. RestoreSettings runs last because it
        ' needs the state object that Me.New has just created.
        Me.New(referencedFormatter.ColumnFormatterType)
        m_PersistedObject = referencedFormatter
        Me.m_Sequence = referencedFormatter.Sequence
        Me.m_CellColour = referencedFormatter.CellColour
        Me.m_FontColour = referencedFormatter.FontColour
        Me.ColumnFormatterState.RestoreSettings(referencedFormatter)

    End Sub

    ''' <summary>
    ''' This field is replaced as a whole on every type change, which discards the reverse flag and
    ''' any type-specific settings of the previous state.
    ''' </summary>
    Private m_ColumnFormatterState As ColumnFormatterTypeFilter

    Public Property ColumnFormatterState As ColumnFormatterTypeFilter
        Get
            Return m_ColumnFormatterState
        End Get
        Set(ByVal value As ColumnFormatterTypeFilter)
            If Not Equals(m_ColumnFormatterState, value) Then
                m_ColumnFormatterState = value
                OnPropertyChanged(ColumnFormatterDescriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Dictates whether the outcome of evaluating the filter should yield a reversal of the outcome.  True would return
    ''' all values that don't match the specified value/expression or so forth.
    ''' </summary>
    ''' <remarks></remarks>
    Private m_ReverseOutcome As Boolean

    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property ExampleText As String
        Get
            Return "Example Text"
        End Get
    End Property

    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property Description As String
        Get
            ' When the state's description changes, the state calls
            ' RaiseDescriptionPropertyChangedEvent, so bindings to this property are refreshed.
            Return ColumnFormatterState.FormatterStateDescription
        End Get
    End Property

    <BusinessEntityPropertyDescriptor()>
    Public Property ReverseOutcome As Boolean
        Get
            ' The flag lives on the state object, so a type change resets it to the new state's
            ' default of False.
            Return ColumnFormatterState.ReverseOutcome
        End Get

        Set(ByVal value As Boolean)
            ' The state raises its own notifications, and its description change is forwarded back
            ' through RaiseDescriptionPropertyChangedEvent.
            ColumnFormatterState.ReverseOutcome = value
        End Set
    End Property

    <BusinessEntityPropertyDescriptor()>
    Public Property ColumnFormatterType As ExecutiveReportColumnFilter.ColumnFilterTypeEnum
        Get
            Return ColumnFormatterState.ColumnFormatterType
        End Get
        Set(ByVal value As ExecutiveReportColumnFilter.ColumnFilterTypeEnum)
            ' OrElse short-circuits, so the getter, which reads the state, is not called while the
            ' state is still Nothing during construction.
            If ColumnFormatterState Is Nothing OrElse Not Equals(ColumnFormatterType, value) Then
                ' This is False on the first assignment from the constructor, so construction
                ' creates the state without raising any notifications.
                Dim isTypeChange As Boolean = ColumnFormatterState IsNot Nothing
                ResetColumnFormatterState(value)
                If isTypeChange Then
                    OnPropertyChanged(ColumnFormatterDescriptor)
                    OnPropertyChanged(DescriptionDescriptor)
                    OnPropertyChanged(ReverseOutcomeDescriptor)
                End If
            End If
        End Set
    End Property

    Public Sub PushChangesToPersistedObject()

        ' The state pushes its fields first (reverse flag, type and any subclass extras), then
        ' sequence and colours are written, all inside one save bracket.
        BeginSaveEntity()
        ColumnFormatterState.PushStateToPersistedObject(PersistedObject)
        PersistedObject.Sequence = m_Sequence
        PersistedObject.FontColour = m_FontColour
        PersistedObject.CellColour = m_CellColour
        EndSaveEntity()

    End Sub

    Public Shared ReadOnly ColumnFormatterDescriptor As BusinessEntityPropertyDescriptor =
        BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ColumnFormatter, ExecutiveReportColumnFilter.ColumnFilterTypeEnum)(
        Function(cdf As ColumnFormatter) cdf.ColumnFormatterType)

    ''' <summary>
    ''' The state's OnPropertyChanged override calls this method so that description changes reach
    ''' this entity's listeners.
    ''' </summary>
    Public Sub RaiseDescriptionPropertyChangedEvent()

        OnPropertyChanged(DescriptionDescriptor)

    End Sub

    Public Shared ReadOnly DescriptionDescriptor As BusinessEntityPropertyDescriptor =
        BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ColumnFormatter, String)(Function(cdf As ColumnFormatter) cdf.Description)

    Public Shared ReadOnly ReverseOutcomeDescriptor As BusinessEntityPropertyDescriptor =
        BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ColumnFormatter, Boolean)(Function(cdf As ColumnFormatter) cdf.ReverseOutcome)

    Public Shared ReadOnly ExampleTextDescriptor As BusinessEntityPropertyDescriptor =
        BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ColumnFormatter, String)(Function(cdf As ColumnFormatter) cdf.ExampleText)

    Private Sub ResetColumnFormatterState(ByVal type As ExecutiveReportColumnFilter.ColumnFilterTypeEnum)

        ' Each state receives Me so that it can read CellColour and forward description changes.
        ' NoFilter and any unlisted type throw.
        Select Case type
            Case ExecutiveReportColumnFilter.ColumnFilterTypeEnum.Date
                m_ColumnFormatterState = New DateColumnFormatterFilter(Me)
            Case ExecutiveReportColumnFilter.ColumnFilterTypeEnum.Number
                m_ColumnFormatterState = New NumberColumnFormatterFilter(Me)
            Case ExecutiveReportColumnFilter.ColumnFilterTypeEnum.Text
                m_ColumnFormatterState = New TextColumnFormatterFilter(Me)
            Case ExecutiveReportColumnFilter.ColumnFilterTypeEnum.Boolean
                m_ColumnFormatterState = New BooleanColumnFormatterFilter(Me)
            Case ExecutiveReportColumnFilter.ColumnFilterTypeEnum.NoFilter
                Throw New NotSupportedException("Column Filter Type ""No Filter"" isn't supported and will throw a plethora of null reference exceptions.")
            Case Else
                Throw New NotSupportedException("Other Column Filter Types are not supported.")
        End Select

    End Sub

    Public Overridable Sub ClearAllCachedValues()

        ' Guards against a state that has not yet been created. The base state's ClearCachedValues
        ' does nothing.
        If ColumnFormatterState IsNot Nothing Then
            ColumnFormatterState.ClearCachedValues()
        End If

    End Sub

    ''' <summary>
    ''' Asks the Column Formatter whether or not it should apply Cell Colouring to the Specified Value.
    ''' </summary>
    ''' <param name="value">The Value to be tested.  This value should already have</param>
    ''' <param name="columnValueRetrivalFunction">A callback that can be invoked to get values from other cells in the same column</param>
    ''' <returns>A Boolean Flag indicating whether or not cell colouring should be applied.</returns>
    ''' <remarks></remarks>
    Public Overridable Function ShouldApplyCellColouring(ByVal value As Object,
        Optional ByVal columnValueRetrivalFunction As Func(Of Boolean, IEnumerable(Of Object)) = Nothing) As Boolean

        ' The callback may be Nothing. The state wraps it in a lambda that is invoked only if the
        ' type-specific test asks for other cells' values.
        Dim testResult As Boolean = ColumnFormatterState.ShouldApplyCellColours(value, columnValueRetrivalFunction)

        'XOR logic
        If Not ColumnFormatterState.IsReverseHandledInternally(value) And ReverseOutcome Then
            Return Not testResult
        Else
            Return testResult
        End If

    End Function

    Public Overridable Function CalculateCellColour(ByVal value As Object,
        Optional ByVal columnValueRetrivalFunction As Func(Of Boolean, IEnumerable(Of Object)) = Nothing) As Color?

        ' No reversal is applied here. The state returns its own custom colour if it has one,
        ' otherwise CellColour, and returns Nothing when CellColour is Empty or the value cannot
        ' be converted.
        Return ColumnFormatterState.GetCellColour(value, columnValueRetrivalFunction)

    End Function

    ''' <summary>
    ''' Asks the formatter if it uses the Custom Colour Properties or provides its own.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function DoesFormatterUseColourProperties() As Boolean

        ' The base state returns True.
        Return ColumnFormatterState.DoesFormatterUseColourProperties()

    End Function

    Public Overrides Sub Validate()

        MyBase.Validate()
        ValidateColour()

    End Sub

    Private Sub ValidateColour()
        'Leaving a particular colour blank indicates we don't want to set a custom cell colour
        'Make sure at least one of the colours is set.
        If (FontColour = Color.Empty Or FontColour = Nothing) And (CellColour = Color.Empty Or CellColour = Nothing) And DoesFormatterUseColourProperties() Then
            MyBase.SetError(ExampleTextDescriptor, "At least one of either Background Colour or Font Colour must have a value")
        Else
            MyBase.SetError(ExampleTextDescriptor, Nothing)
        End If

        ' These notifications are raised on every validation so that bound colour and preview
        ' controls pick up the error state that was just set or cleared.
        OnPropertyChanged(ColourDescriptor)
        OnPropertyChanged(FontColourDescriptor)
        OnPropertyChanged(ExampleTextDescriptor)
    End Sub


End Class
