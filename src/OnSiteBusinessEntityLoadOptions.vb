Imports System.Collections.Generic
Imports FenvoRix.Foundation
Imports System.Text

''' <summary>
''' Base for on-site load options. It adds custom-field filtering as an EXISTS subquery on a
''' custom control value table joined by the container's primary key.
''' </summary>
Public MustInherit Class OnSiteBusinessEntityLoadOptions
    Inherits BusinessEntityLoadOptions

    Protected Shared Sub AddCustomFieldsFilter(ByVal queryBuilder As LoadOptionsQueryBuilder, ByVal customFieldFilters As List(Of CustomControlValueDatabaseFilter), ByVal containerTableAlias As String, ByVal containerPrimaryKeyColumn As String, ByVal customControlValueTableName As String)
        ' A null or empty filter list adds no condition and no parameters, so nothing is
        ' filtered.
        If customFieldFilters.IsNullOrEmpty Then Exit Sub

        Dim orConditionStrings As New List(Of String)
        Dim orDoesNotExistConditionStrings As New List(Of String)

        For Each customFieldFilter As CustomControlValueDatabaseFilter In customFieldFilters
            ' Nothing unless the filter value is a date range picker state.
            Dim DateSearchState As Foundation.DateRangePickerState = TryCast(customFieldFilter.Value, Foundation.DateRangePickerState)
            Dim IsDateSearchStateEqualToInterval As Boolean = DateSearchState IsNot Nothing AndAlso DateSearchState.Active AndAlso DateSearchState.DateType = Foundation.DateRangePickerState.DateTypeEnum.Interval

            Dim filteringForEmptyCustomControlValueRecord As Boolean = (customFieldFilter.Value Is Nothing OrElse Equals(customFieldFilter.Value, String.Empty)) AndAlso Not IsDateSearchStateEqualToInterval

            Dim customControlIDParameter As String = queryBuilder.AddSqlParameter(customFieldFilter.CustomField.CustomControlID).ParameterName

            'template
            Dim mandatoryConditionString As New StringBuilder(128)
            ' Each filter becomes one OR branch. <CustomControlID> stays a placeholder here
            ' and is filled in once for the whole condition at the end, after the branches are
            ' joined.
            mandatoryConditionString.Append("ccv.<CustomControlID> = <CustomControlIDParameter> AND <ValueCondition>").AppendLine()
            mandatoryConditionString.Replace("<CustomControlIDParameter>", customControlIDParameter)

            ' An empty value matches rows whose value is
            ' NULL. The NOT EXISTS branch added below also matches containers that have no
            ' value row at all for this control.
            If filteringForEmptyCustomControlValueRecord Then
                'if searching for empty record value we have to add a condition specifically for this above the condition specifically looking for the search value (which should be excluded in this case)
                mandatoryConditionString.Replace("<ValueCondition>", "ccv.<ValueColumn> IS NULL")
                orDoesNotExistConditionStrings.Add("ccv.<CustomControlID> = " & customControlIDParameter)
            End If

            ' <ValueCondition> must be replaced before <ValueColumn> and <CustomFieldValue>,
            ' because the condition text itself brings in those placeholders. If the
            ' empty-record condition is already in place, the condition replacement here finds
            ' nothing and only the column name is filled in.
            Select Case customFieldFilter.CustomField.ValueType
                Case CustomControl.CustomControlValueTypeEnum.Text, CustomControl.CustomControlValueTypeEnum.Email, CustomControl.CustomControlValueTypeEnum.Url, CustomControl.CustomControlValueTypeEnum.UncPath
                    mandatoryConditionString.Replace("<ValueCondition>", "ccv.<ValueColumn> LIKE '%' + <CustomFieldValue> + '%'")
                    mandatoryConditionString.Replace("<ValueColumn>", CustomControlValue.TextDescriptor.DatabaseColumnName)
                Case CustomControl.CustomControlValueTypeEnum.Date, CustomControl.CustomControlValueTypeEnum.DateAndTime
                    If DateSearchState IsNot Nothing Then
                        ' The date query brings its own parameters, so they go straight into
                        ' the filter parameters and no <CustomFieldValue> parameter is added
                        ' below.
                        Dim searchDateRangeConditionSqlStringWithParameters As SqlStringWithParameters = DateSearchState.GetSqlDateQuery("ccv.<ValueColumn>")
                        queryBuilder.FilterParameters.AddRange(searchDateRangeConditionSqlStringWithParameters.SqlParameters)
                        mandatoryConditionString.Replace("<ValueCondition>", searchDateRangeConditionSqlStringWithParameters.SqlString)
                    End If
                    mandatoryConditionString.Replace("<ValueColumn>", CustomControlValue.DateDescriptor.DatabaseColumnName)
                Case CustomControl.CustomControlValueTypeEnum.Number, CustomControl.CustomControlValueTypeEnum.Currency
                    mandatoryConditionString.Replace("<ValueCondition>", "ccv.<ValueColumn> = <CustomFieldValue>")
                    mandatoryConditionString.Replace("<ValueColumn>", CustomControlValue.NumberDescriptor.DatabaseColumnName)
            End Select

            If Not filteringForEmptyCustomControlValueRecord And DateSearchState Is Nothing Then
                'only add a custom field value if we expect data in the custom control value, e.g. if we are not looking for an empty record
                'also only add db parameters which are not search dates to the filter paramters because search dates parameters have already been added above to allow for dynamic sql
                mandatoryConditionString.Replace("<CustomFieldValue>", queryBuilder.AddSqlParameter(customFieldFilter.Value).ParameterName)
            End If

            orConditionStrings.Add(mandatoryConditionString.ToString)
        Next

        ' Example with a text filter on control A and an empty filter on control B: EXISTS
        ' (... AND (ccv.id = pA AND ccv.text LIKE '%' + pValue + '%' OR ccv.id = pB AND
        ' ccv.text IS NULL)) OR NOT EXISTS (... AND (ccv.id = pB)). A container passes when
        ' any single filter matches.
        Dim sb As New StringBuilder(128)

        sb.Append("EXISTS (SELECT NULL FROM <CustomControlValueTableName> ccv").AppendLine()
        sb.Append("        WHERE ccv.<PrimaryKeyColumn> = <Alias>.<PrimaryKeyColumn> AND (")
        sb.Append(String.Join(" OR ", orConditionStrings))
        sb.Append(")") 'end of where
        sb.Append(")") 'end of exists
        If orDoesNotExistConditionStrings.Any Then
            'if searching for empty record value we simply negate it with a does not exist subquery
            sb.AppendLine(" OR ")
            sb.Append("NOT EXISTS (SELECT NULL FROM <CustomControlValueTableName> ccv").AppendLine()
            sb.Append("            WHERE ccv.<PrimaryKeyColumn> = <Alias>.<PrimaryKeyColumn> AND (")
            sb.Append(String.Join(" OR ", orDoesNotExistConditionStrings))
            sb.Append(")") 'end of where
            sb.Append(")") 'end of exists
        End If

        'replace placeholder strings
        sb.Replace("<CustomControlValueTableName>", customControlValueTableName)
        sb.Replace("<Alias>", containerTableAlias)
        sb.Replace("<PrimaryKeyColumn>", containerPrimaryKeyColumn)
        sb.Replace("<CustomControlID>", CustomControl.CustomControlIDDescriptor.DatabaseColumnName)

        queryBuilder.FilterConditions.Add(sb.ToString)
    End Sub

    ''' <summary>
    ''' Every command built for these load options uses the configured query timeout.
    ''' </summary>
    Protected Overrides Function GetSqlCommand() As System.Data.SqlClient.SqlCommand
        Return New System.Data.SqlClient.SqlCommand With {
            .CommandTimeout = OnSiteBusinessEntityBase.Connectivity.QueryTimeout
            }
    End Function
End Class
