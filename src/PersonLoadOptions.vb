' Builds the query that selects Person rows (alias p) for loading, adding an optional name
' substring match, an equality filter on PersonID and existence filters through the client, job
' and service-provider relationship tables. The remaining overrides give the base contact options
' the person-specific tables and descriptors for subscriptions, job enquiries, workflows, custom
' control values and contact categories. PersonDuplicatesFilterFields is a set of ten flags that
' all default to True.
Imports FenvoRix.Foundation
Imports System.Text

Public Class PersonLoadOptions
  Inherits ContactLoadOptions

  Public Property PersonName As String
  Public Property PersonID As Guid?
  Public Property ClientID As Guid?
  Public Property JobID As Guid?
  Public Property ServiceProviderID As Guid?

  Protected Overrides Function GetPopulatedQueryBuilder() As BusinessEntityLoadOptions.LoadOptionsQueryBuilder
    ' The base builder is filled first, and the primary table and key are set on top of it.
    Dim queryBuilder = MyBase.GetPopulatedQueryBuilder()
    queryBuilder.PrimaryTable = New BusinessEntityLoadOptions.LoadOptionsQueryBuilderTable() With {.TableName = "Person", .TableAlias = "p"}
    queryBuilder.PrimaryKeyColumns.Add(Person.PersonIDDescriptor)

    ' A blank or whitespace-only name adds no condition.
    If Not String.IsNullOrWhiteSpace(PersonName) Then
      Dim firstNameColumn As String = Person.FirstNameDescriptor.DatabaseColumnName
      Dim middleNamesColumn As String = Person.MiddleNamesDescriptor.DatabaseColumnName
      Dim lastNameColumn As String = Person.LastNameDescriptor.DatabaseColumnName
      Dim sb As New StringBuilder(128)
      ' Joins the name parts with spaces and skips NULL parts through COALESCE, e.g. "Ann", NULL,
      ' "Lee" gives "Ann Lee ", which is then matched as a substring. The search text goes in as a
      ' SQL parameter rather than being spliced into the SQL.
      sb.AppendLine("(COALESCE(p.<FirstName> + ' ', '') + COALESCE(p.<MiddleNames> + ' ', '') + COALESCE(p.<LastName>, '') LIKE '%' + <PersonFullName> + '%')")
      sb.Replace("<FirstName>", firstNameColumn)
      sb.Replace("<MiddleNames>", middleNamesColumn)
      sb.Replace("<LastName>", lastNameColumn)
      sb.Replace("<PersonFullName>", queryBuilder.AddSqlParameter(PersonName).ParameterName)
      queryBuilder.FilterConditions.Add(sb.ToString)

    End If

    queryBuilder.AddEqualityFilter(Of Guid?)(Person.PersonIDDescriptor, PersonID)

    ' Each of these keeps persons who have a row in the named relationship table linking their
    ' PersonID to the given client, job or service provider.
    queryBuilder.AddExistsInTableFilter("PersonClientRelationship", Person.PersonIDDescriptor, PersonRelationship.PersonDescriptor, PersonClientRelationship.ClientDescriptor, ClientID)
    queryBuilder.AddExistsInTableFilter("PersonJobRelationship", Person.PersonIDDescriptor, PersonRelationship.PersonDescriptor, PersonJobRelationship.JobDescriptor, JobID)
    queryBuilder.AddExistsInTableFilter("PersonServiceProviderRelationship", Person.PersonIDDescriptor, PersonRelationship.PersonDescriptor, PersonServiceProviderRelationship.ServiceProviderDescriptor, ServiceProviderID)

    Return queryBuilder
  End Function

#Region "Begin Contact Load Options Implimentation"

  Protected Overrides Function GetContactIDDescriptor() As BusinessEntityPropertyDescriptor
    Return Person.PersonIDDescriptor
  End Function

  Protected Overrides Function GetSubscriptionContactIDDescriptor() As BusinessEntityPropertyDescriptor
    Return PersonSubscription.ContactIDDescriptor
  End Function

  Protected Overrides Function GetSubscriptionTableName() As String
    Return "PersonSubscription"
  End Function

  Protected Overrides Function GetJobEnquiryContactIDDescriptor() As BusinessEntityPropertyDescriptor
    Return PersonJobEnquiry.PersonIDDescriptor
  End Function

  Protected Overrides Function GetJobEnquiryTableName() As String
    Return "PersonJobEnquiry"
  End Function

  Protected Overrides Function GetWorkflowContactDescriptor() As BusinessEntityPropertyDescriptor
    Return PersonWorkflow.PersonDescriptor
  End Function

  Protected Overrides Function GetNewWorkflowLoadOptions() As ContactWorkflowLoadOptions
    Return New PersonWorkflowLoadOptions()
  End Function

  Protected Overrides Function GetCustomControlValueTableName() As String
    Return "PersonCustomControlValue"
  End Function

  Protected Overrides Function ContactCategoryIDDescriptor() As BusinessEntityPropertyDescriptor
    Return Person.PersonContactCategory_PersonID
  End Function

  Protected Overrides Function ContactCategoryTable() As String
    Return "PersonContactCategory"
  End Function

#End Region

End Class

''' <summary>
''' Every flag defaults to True, so a new instance has all ten enabled and callers switch off the
''' ones they don't want.
''' </summary>
Public Class PersonDuplicatesFilterFields

  Public Property PersonName As Boolean = True
  Public Property PersonalEmail As Boolean = True
  Public Property PersonalMobile As Boolean = True
  Public Property PersonalPhone As Boolean = True
  Public Property PersonalFax As Boolean = True
  Public Property WorkEmail As Boolean = True
  Public Property WorkMobile As Boolean = True
  Public Property WorkPhone As Boolean = True
  Public Property WorkDirect As Boolean = True
  Public Property WorkFax As Boolean = True

End Class
