Imports System.Text
Imports FenvoRix.Foundation
Public Class CustomControlValueDatabaseFilter

    ''' <summary>
    ''' Create a filter for a specific Custom Control.
    ''' </summary>
    ''' <param name="customField"></param>
    Public Sub New(customField As CustomControl)
        Me.CustomField = customField
    End Sub

    ''' <summary>
    ''' Builds a filter based on the database value.
    ''' </summary>
    ''' <param name="customField"></param>
    ''' <param name="databaseValue"></param>
    Public Sub New(customField As CustomControl, databaseValue As String)
        ' This must run first so CustomField is set before the DatabaseValue setter reads its
        ' ValueType.
        Me.New(customField)
        Me.DatabaseValue = databaseValue
    End Sub

    Private _CustomField As CustomControl

    ''' <summary>
    ''' The related <see cref="CustomControl"/> item that the filter relates to.
    ''' </summary>
    Public Property CustomField As CustomControl
        Get
            Return _CustomField
        End Get
        Set(value As CustomControl)
            _CustomField = value
        End Set
    End Property

    Private _Value As Object

    ''' <summary>
    ''' The filter value to apply.
    ''' 
    ''' For number and text boxes this will just be the value.
    ''' 
    ''' Date and Time based boxes will most likely contain DateRange
    ''' </summary>
    Public Property Value As Object
        Get
            Return _Value
        End Get
        Set(value As Object)
            _Value = value
        End Set
    End Property

    ''' <summary>
    ''' String representation of filter values to the database.
    ''' </summary>
    ''' <returns></returns>
    Public Property DatabaseValue As String
        Get
            ' This is not stored. It is rebuilt from Value on every read, and a write replaces
            ' Value.
            Return Serialise(Me)
        End Get
        Set(value As String)
            DeSerialise(Me, value)
        End Set
    End Property

    ''' <summary>
    ''' Label of the filter.
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property Label As String
        Get
            ' This throws if CustomField is Nothing.
            Return Me.CustomField.Label
        End Get
    End Property

    ''' <summary>
    ''' Serialise filters into a database state.
    ''' </summary>
    ''' <param name="customControlDatabaseFilter"></param>
    ''' <returns></returns>
    Public Shared Function Serialise(customControlDatabaseFilter As CustomControlValueDatabaseFilter) As String
        If customControlDatabaseFilter Is Nothing Then
            Throw New ArgumentNullException("customControlDatabaseFilter", "The filter state cannot be NULL.")
        End If

        ' Date ranges use their own string form. Any other value goes through CStr.
        If TypeOf customControlDatabaseFilter.Value Is DateRangePickerState Then
            Return DateRangePickerState.Serialise(DirectCast(customControlDatabaseFilter.Value, DateRangePickerState))
        Else
            Return CStr(customControlDatabaseFilter.Value)
        End If

    End Function

    ''' <summary>
    ''' Generates a database filter value from the provided data.
    ''' </summary>
    ''' <param name="customControl"></param>
    ''' <param name="value"></param>
    ''' <returns></returns>
    Public Shared Function DeSerialise(customControl As CustomControl, value As Object) As CustomControlValueDatabaseFilter
        Return DeSerialise(New CustomControlValueDatabaseFilter(customControl), value)
    End Function

    ''' <summary>
    ''' Generates a database filter value from the provided data.
    ''' </summary>
    ''' <param name="customControlDatabaseFilter"></param>
    ''' <param name="value"></param>
    ''' <returns></returns>
    Public Shared Function DeSerialise(customControlDatabaseFilter As CustomControlValueDatabaseFilter, value As Object) As CustomControlValueDatabaseFilter
        If customControlDatabaseFilter Is Nothing Then
            Throw New ArgumentNullException("customControl", "The Custom Control cannot be nothing.")
        End If

        ' CustomField must be set, because the stored string is parsed according to its ValueType.
        Select Case customControlDatabaseFilter.CustomField.ValueType
            Case CustomControl.CustomControlValueTypeEnum.Date,
                 CustomControl.CustomControlValueTypeEnum.DateAndTime
                ' A Nothing value leaves the existing Value unchanged for date fields. Other types
                ' take Nothing as given.
                If value IsNot Nothing Then customControlDatabaseFilter.Value = DateRangePickerState.Deserialise(value.ToString())
            Case Else
                customControlDatabaseFilter.Value = value
        End Select

        Return customControlDatabaseFilter
    End Function

    ''' <summary>
    ''' Get an sql filter condition based on the filter supplied.
    ''' </summary>
    ''' <param name="customFieldFilters"></param>
    ''' <param name="containerTableAlias"></param>
    ''' <param name="containerPrimaryKeyColumn"></param>
    ''' <param name="customControlValueTableName"></param>
    ''' <returns></returns>
    Public Shared Function GetCustomFieldFilter(customFieldFilters As List(Of CustomControlValueDatabaseFilter), containerTableAlias As String, containerPrimaryKeyColumn As String, customControlValueTableName As String) As String
        ' Every filter is appended to this one builder and each Replace call acts on the whole
        ' text, so a filter's own placeholders must be filled in before the next filter is
        ' appended. With an empty list the result is "()".
        Dim bob = New StringBuilder(64)

        For Each databaseFilter In customFieldFilters
            ' A Nothing or empty-string value means "no value", which matches records whose value
            ' row is NULL or that have no row for this control.
            Dim isValueProvided As Boolean = databaseFilter.Value IsNot Nothing AndAlso Not Object.Equals(databaseFilter.Value, String.Empty)
            ' Placeholders shared by all filters (table, alias, key column, ID column) stay in the
            ' text until the loop ends and are then filled in once.
            bob.Append("EXISTS (SELECT NULL FROM <CustomControlValueTableName> ccv WHERE ccv.<CustomControlID> = <CustomControlIDValue> AND <Alias>.<PrimaryKeyColumn> = ccv.<PrimaryKeyColumn> AND ccv.<ValueColumn> <Condition>)")
            If Not isValueProvided Then
                bob.Append("OR NOT EXISTS (SELECT NULL FROM <CustomControlValueTableName> ccv WHERE ccv.<CustomControlID> = <CustomControlIDValue> AND <Alias>.<PrimaryKeyColumn> = ccv.<PrimaryKeyColumn>) ")
                ' This runs before the Select Case, so that case's Condition replacement has
                ' nothing left to replace and no value is inserted.
                bob.Replace("<Condition>", "IS NULL")
            End If
            ' Filters are joined with OR, so a record matching any one of them passes.
            If databaseFilter IsNot customFieldFilters.Last() Then bob.AppendLine(" OR ")

            Select Case databaseFilter.CustomField.ValueType
                Case CustomControl.CustomControlValueTypeEnum.Text, CustomControl.CustomControlValueTypeEnum.Email, CustomControl.CustomControlValueTypeEnum.Url, CustomControl.CustomControlValueTypeEnum.UncPath
                    bob.Replace("<ValueColumn>", CustomControlValue.TextDescriptor.DatabaseColumnName)
                    ' Text-like fields match on substring, while single dates and numbers need an
                    ' exact match.
                    bob.Replace("<Condition>", "LIKE '%' + <CustomFieldValue> + '%'")
                Case CustomControl.CustomControlValueTypeEnum.Date, CustomControl.CustomControlValueTypeEnum.DateAndTime
                    ' A date range, as DeSerialise makes for these fields, is matched on its bounds,
                    ' which are written in as literals like the other values here.
                    Dim dateRange = TryCast(databaseFilter.Value, DateRangePickerState)
                    If dateRange IsNot Nothing Then
                        Dim dateQuery = dateRange.GetSqlDateQuery("ccv.<ValueColumn>")
                        For Each bound In dateQuery.SqlParameters.OrderByDescending(Function(p) p.ParameterName.Length)
                            dateQuery.SqlString = dateQuery.SqlString.Replace(bound.ParameterName, DataHelperModule.GetSqlValueAsString(bound.Value))
                        Next
                        bob.Replace("ccv.<ValueColumn> <Condition>", dateQuery.SqlString)
                    End If
                    bob.Replace("<ValueColumn>", CustomControlValue.DateDescriptor.DatabaseColumnName)
                    bob.Replace("<Condition>", "= <CustomFieldValue>")
                Case CustomControl.CustomControlValueTypeEnum.Number, CustomControl.CustomControlValueTypeEnum.Currency
                    bob.Replace("<ValueColumn>", CustomControlValue.NumberDescriptor.DatabaseColumnName)
                    bob.Replace("<Condition>", "= <CustomFieldValue>")
            End Select

            bob.Replace("<CustomFieldValue>", DataHelperModule.GetSqlValueAsString(databaseFilter.Value))
            bob.Replace("<CustomControlIDValue>", DataHelperModule.GetSqlValueAsString(databaseFilter.CustomField.CustomControlID))
        Next

        bob.Replace("<CustomControlValueTableName>", customControlValueTableName)
        bob.Replace("<Alias>", containerTableAlias)
        bob.Replace("<PrimaryKeyColumn>", containerPrimaryKeyColumn)
        bob.Replace("<CustomControlID>", CustomControl.CustomControlIDDescriptor.DatabaseColumnName)

        Return "(" & bob.ToString & ")"
    End Function

End Class
