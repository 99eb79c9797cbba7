' Decides whether a nullable Boolean cell should be coloured by comparing it with one chosen
' expectation: True, False or Empty. The expectation lives in a single field behind a property
' that raises change notifications both for itself and for the state description whose text
' depends on it. PushStateToPersistedObject and RestoreSettings copy it to and from the persisted
' formatter after the base class handles its shared settings. TryParseString turns an unparseable
' string into Nothing.
Imports FenvoRix.Foundation

Public Class BooleanColumnFormatterFilter
    Inherits ColumnFormatterTypeFilter(Of Boolean?)

    Private m_ExpectedBooleanValue As BooleanColumnFormatterFilter.ExepectedBooleanValueEnum
    ''' <summary>
    ''' Descriptor built from the property lambda; the setter passes it to OnPropertyChanged to
    ''' identify which property changed.
    ''' </summary>
    Public Shared ReadOnly ExpectedBooleanValueDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of BooleanColumnFormatterFilter, BooleanColumnFormatterFilter.ExepectedBooleanValueEnum)(Function(bcf) bcf.ExpectedBooleanValue)
    Public Sub New(columnFormatter As ColumnFormatter)
        MyBase.New(columnFormatter)
    End Sub
    Public Overrides ReadOnly Property ColumnFormatterType As ExecutiveReportColumnFilter.ColumnFilterTypeEnum
        Get
            Return ExecutiveReportColumnFilter.ColumnFilterTypeEnum.Boolean
        End Get
    End Property
    Public Overrides ReadOnly Property FormatterStateDescription As String
        Get
            ' Concatenating Nothing adds no text, so ReverseOutcome True with an expectation of
            ' False gives "Boolean values that are not False".
            Return "Boolean values that are " & If(Me.ReverseOutcome, "not ", Nothing) & Me.ExpectedBooleanValue.ToString
        End Get
    End Property
    <BusinessEntityPropertyDescriptor>
    Public Property ExpectedBooleanValue As BooleanColumnFormatterFilter.ExepectedBooleanValueEnum
        Get
            Return m_ExpectedBooleanValue
        End Get
        Set(value As BooleanColumnFormatterFilter.ExepectedBooleanValueEnum)
            ' Assigning the current value raises no notifications.
            If value <> Me.m_ExpectedBooleanValue Then
                Me.m_ExpectedBooleanValue = value
                Me.OnPropertyChanged(ExpectedBooleanValueDescriptor)
                Me.OnPropertyChanged(ColumnFormatterTypeFilter.FormatterStateDescriptionDescriptor)
            End If
        End Set
    End Property

    Public Overrides Function IsTypeSupported(nonNullableType As System.Type) As Boolean
        Return nonNullableType Is GetType(Boolean)
    End Function

    Public Overrides Sub PushStateToPersistedObject(persistedObject As ExecutiveReportColumnFormatter)
        MyBase.PushStateToPersistedObject(persistedObject)
        persistedObject.ExpectedBooleanValue = Me.ExpectedBooleanValue
    End Sub

    Public Overrides Sub RestoreSettings(settingsToRestore As ExecutiveReportColumnFormatter)
        MyBase.RestoreSettings(settingsToRestore)
        ' Goes through the property setter, so notifications fire only if the restored value
        ' differs.
        Me.ExpectedBooleanValue = settingsToRestore.ExpectedBooleanValue
    End Sub

    Protected Overrides Function GetValuesOutsideOfGroupForForamtting() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Object.Equals boxes the nullable, so a Nothing cell never equals True or False and matches
    ''' only the Empty case. An enum value outside the three members, such as a cast integer,
    ''' reaches Case Else and throws.
    ''' </summary>
    Protected Overrides Function ShouldApplyCellColour(value As Boolean?, columnValueRetrivalFunction As Func(Of IEnumerable(Of Boolean?))) As Boolean
        Select Case Me.ExpectedBooleanValue
            Case BooleanColumnFormatterFilter.ExepectedBooleanValueEnum.Empty
                Return Not value.HasValue
            Case BooleanColumnFormatterFilter.ExepectedBooleanValueEnum.False
                Return Object.Equals(value, False)
            Case BooleanColumnFormatterFilter.ExepectedBooleanValueEnum.True
                Return Object.Equals(value, True)
            Case Else
                Throw New NotImplementedException
        End Select
    End Function

    ''' <summary>
    ''' Boolean.TryParse ignores case, so "true" and "FALSE" parse, while text such as "yes" returns
    ''' Nothing.
    ''' </summary>
    Protected Overrides Function TryParseString(value As String) As Boolean?
        Dim boolValue As Boolean
        If Boolean.TryParse(value, boolValue) Then
            Return boolValue
        End If
        Return Nothing
    End Function

    Public Enum ExepectedBooleanValueEnum
        [True]
        [False]
        Empty
    End Enum

End Class
