' Builds the query options for loading client workflows, filling in the client-specific tables and
' descriptors that the inherited contact-workflow loading logic asks for through its overrides.
' GetPopulatedQueryBuilder extends the base builder with up to two restrictions: membership in a
' client filter table, and a free-text MobileApiFilter search. The free-text search is one SQL
' template whose placeholders are replaced with column names and parameter names. Linked client
' load options are reported alongside the base ones.
Imports FenvoRix.Foundation

''' <summary>
''' Defines properties used when loading a collection of ClientWorkflows
''' </summary>
Public Class ClientWorkflowLoadOptions
    Inherits ContactLoadOptions.ContactWorkflowLoadOptions

    Public Property ClientLoadOptions As ClientLoadOptions

    Public Property MobileApiFilter As String

    Protected Overrides Function GetPopulatedQueryBuilder() As LoadOptionsQueryBuilder
        Dim queryBuilder As LoadOptionsQueryBuilder = MyBase.GetPopulatedQueryBuilder()

        ' Restricts rows to workflows whose client appears in the client filter table, but only
        ' once that table has been created.
        If ClientLoadOptions IsNot Nothing AndAlso ClientLoadOptions.WasFilterTableCreated Then
            queryBuilder.AddExistsInTableFilter(ClientLoadOptions.FilterTableName, Client.ClientIDDescriptor, _
                                                ClientWorkflow.ClientDescriptor)
        End If
        If Not MobileApiFilter.IsNullOrEmpty Then
            Dim filterCondition = New System.Text.StringBuilder(256)
            filterCondition.AppendLine("(<PrimaryTableAlias>.<ClientWorkflowName> LIKE '%' + <Parameter> + '%' OR")
            filterCondition.AppendLine("EXISTS(SELECT NULL FROM <ClientTable> c WHERE <PrimaryTableAlias>.<Client> = c.<ClientID> AND c.<OrganisationName> LIKE '%' + <Parameter> + '%') OR")
            filterCondition.AppendLine("EXISTS(SELECT NULL FROM <WorkflowStatusTable> ws WHERE <PrimaryTableAlias>.<WorkflowStatus> = ws.<WorkflowStatusID> AND ws.<WorkflowStatusName> LIKE '%' + <Parameter> + '%') OR")
            filterCondition.AppendLine("EXISTS(SELECT NULL FROM <AddressTable> a WHERE <PrimaryTableAlias>.<Address> = a.<AddressID> AND <SingleLineAddress> LIKE '%' + <AddressParameter> + '%')")

            ' Each Replace matches its whole bracketed token, so <Client> cannot alter <ClientID>
            ' or <ClientTable>, and <Parameter> cannot alter <AddressParameter>.
            filterCondition.Replace("<ClientWorkflowName>", ContactWorkflow.NameDescriptor.DatabaseColumnName)
            ' One parameter holds the raw filter and is shared by the name, organisation and
            ' status conditions.
            filterCondition.Replace("<Parameter>", queryBuilder.AddSqlParameter(MobileApiFilter).ParameterName)

            filterCondition.Replace("<ClientTable>", "Client")
            filterCondition.Replace("<Client>", ClientWorkflow.ClientDescriptor.DatabaseColumnName)
            filterCondition.Replace("<ClientID>", Client.ClientIDDescriptor.DatabaseColumnName)
            filterCondition.Replace("<OrganisationName>", Organisation.OrganisationNameDescriptor.DatabaseColumnName)

            filterCondition.Replace("<WorkflowStatusTable>", "ContactWorkflowStatus")
            filterCondition.Replace("<WorkflowStatus>", Workflow.WorkflowStatusDescriptor.DatabaseColumnName)
            filterCondition.Replace("<WorkflowStatusID>", WorkflowStatus.WorkflowStatusIDDescriptor.DatabaseColumnName)
            filterCondition.Replace("<WorkflowStatusName>", WorkflowStatus.NameDescriptor.DatabaseColumnName)


            ' The address match uses a second parameter with commas removed. For example, "12,
            ' High St" becomes "12 High St" before it is compared with the single-line address
            ' expression.
            filterCondition.Replace("<AddressParameter>", queryBuilder.AddSqlParameter(MobileApiFilter.Replace(",", String.Empty)).ParameterName)
            filterCondition.Replace("<AddressTable>", "[Address]")
            filterCondition.Replace("<Address>", ProductionWorkflow(Of ContactActivity).AddressDescriptor.DatabaseColumnName)
            filterCondition.Replace("<AddressID>", OnSiteBusinessEntities.Address.AddressIDDescriptor.DatabaseColumnName)
            filterCondition.Replace("<SingleLineAddress>", OnSiteBusinessEntities.Address.GetSingleLineAddressQuery("a"))

            ' Finds users in memory whose full name contains the filter, ignoring case under the
            ' current culture. Each match adds its own SQL parameter, and the list keeps the
            ' parameter names, not the IDs.
            Dim AllUsersWithLikenessOfMobileApiFilter As List(Of String) = (From u As User In User.AllUsers Where u.FullName.Contains(MobileApiFilter, StringComparison.CurrentCultureIgnoreCase) _
                                                                     Select queryBuilder.AddSqlParameter(u.UserID).ParameterName).ToList()

            ' The clause is added only when at least one user matched, which avoids an empty IN ()
            ' list.
            If AllUsersWithLikenessOfMobileApiFilter.Any Then
                filterCondition.AppendLine("OR EXISTS(SELECT NULL FROM <ClientActivityTable> ca WHERE <PrimaryTableAlias>.<WorkflowID> = ca.<Workflow> AND ca.UserID IN (<UserIDs>))")
                filterCondition.Replace("<ClientActivityTable>", "ClientActivity")
                filterCondition.Replace("<WorkflowID>", ContactWorkflow.WorkflowIDDescriptor.DatabaseColumnName)
                filterCondition.Replace("<Workflow>", ClientActivity.ClientWorkflowDescriptor.DatabaseColumnName)
                filterCondition.Replace("<UserIDs>", String.Join(",", AllUsersWithLikenessOfMobileApiFilter))
            End If


            ' Closes the parenthesised OR group, so the whole search joins the other filter
            ' conditions as a single term.
            filterCondition.Append(")")
            queryBuilder.FilterConditions.Add(filterCondition.ToString())
        End If

        Return queryBuilder
    End Function

    Protected Overrides Function GetLinkedLoadOptions() As IEnumerable(Of BusinessEntityLoadOptions)
        Dim result As IEnumerable(Of BusinessEntityLoadOptions) = MyBase.GetLinkedLoadOptions()

        ' Union adds ClientLoadOptions to the base linked options and skips it if it is already
        ' present.
        If ClientLoadOptions IsNot Nothing Then
            result = result.Union(New BusinessEntityLoadOptions() {ClientLoadOptions})
        End If
        Return result
    End Function

    Protected Overrides Function GetNewActivityLoadOptions() As ActivityLoadOptions
        Return New ClientActivityLoadOptions()
    End Function

    Protected Overrides Function GetWorkflowIDDescriptor() As BusinessEntityPropertyDescriptor
        Return ContactWorkflow.WorkflowIDDescriptor
    End Function

    Protected Overrides Function GetWorkflowStatusTableName() As String
        Return "ContactWorkflowStatus"
    End Function

    Protected Overrides Function GetWorkflowTableName() As String
        Return "ClientWorkflow"
    End Function

    Public Overrides Function GetActivityWorkflowDescriptor() As BusinessEntityPropertyDescriptor
        Return ClientActivity.ClientWorkflowDescriptor
    End Function

    Protected Overrides Function GetAddressDescriptor() As BusinessEntityPropertyDescriptor
        Return ProductionWorkflow(Of ContactActivity).AddressDescriptor
    End Function

    Protected Overrides Function OwningContactDescriptor() As BusinessEntityPropertyDescriptor
        Return ClientWorkflow.ClientDescriptor
    End Function

End Class
