' Loads people together with their personal, work and postal addresses, resolves each person's
' salesperson from the user list and can also load their workflows. It does all of this inside one
' filter-table scope, so the people loader, the address loaders and the workflow load all read the
' same filtered set. The save overrides order the writes: the personal address is saved before the
' person, loaded child collections are saved after it, and on delete the child rows go first, then
' the person row, then its personal address. Duplicate detection builds one OR query per key
' person from the fields chosen for comparison. It then keeps only the matches that appear in a
' given set of saved people. A separate routine clears a workflow status reference from every
' person row that holds it.
Imports System.Collections.Concurrent
Imports System.Data.SqlClient
Imports FenvoRix.Foundation
Imports System.Text

<ClassPermissionToken(PermissionCodeEnum.PersonView)>
<ClassPermissionToken(PermissionCodeEnum.PersonAdd)>
<ClassPermissionToken(PermissionCodeEnum.PersonEdit)>
<ClassPermissionToken(PermissionCodeEnum.PersonDelete)>
<ClassPermissionToken(PermissionCodeEnum.PersonExport)>
<ClassPermissionToken(PermissionCodeEnum.PersonMerge)>
Partial Public Class Person
  Inherits Contact
  Implements IEmailRecipientContainer, IRootDocumentContainer

  ''' <summary>
  ''' The people loader reads the person rows, and three child Address loaders each read the
  ''' addresses referenced by one of the address columns. Salesperson links and workflows are
  ''' attached after the load. Only then is EndLoadEntity called on each person.
  ''' </summary>
  Public Shared Function Load(Of TPerson As {Person, New})(ByVal loadOptions As PersonLoadOptions, ByVal sqlConn As SqlConnection, Optional ByVal sqlTrans As SqlTransaction = Nothing) As List(Of TPerson)

    ' Built once so that each salesperson lookup below is a dictionary hit rather than a search of
    ' all users. ToDictionary throws if two users share a UserID.
    Dim usersLookupTable = User.AllUsers.ToDictionary(Function(u) u.UserID)

    Dim peopleSearchedViaPIN As New ConcurrentDictionary(Of Guid, Person)
    Dim peopleSearchedViaBarcode As New ConcurrentDictionary(Of Guid, Person)
    Dim peopleSearchedViaRFID As New ConcurrentDictionary(Of Guid, Person)

    ' The filter table only exists inside this Using block. The people load, the address loads and
    ' the workflow load, which receives the same loadOptions, must all run before it ends.
    Using loadOptions.CreateAndPopulateFilterTable(sqlConn, sqlTrans)

      Dim peopleLoadBuilder = GetLoadBuilder(Of TPerson)(sqlConn, sqlTrans)

      ' Join template shared by the three address loaders. <Alias> and <Address> are left in place
      ' here, because each loader fills in its own table alias and the person column that holds
      ' its address key.
      Dim sbPersonDependencyJoin As New StringBuilder(256)
      sbPersonDependencyJoin.AppendLine("INNER JOIN <PersonTable> p ON <Alias>.<AddressID> = p.<Address>")
      ' When a filter table exists, address rows are limited to people in the filter. Without it,
      ' every address referenced by any person row is joined.
      If loadOptions.WasFilterTableCreated Then
        sbPersonDependencyJoin.AppendLine("INNER JOIN <FilteredPersonTable> fp ON p.<PersonID> = fp.<PersonID>")
      End If
      ' StringBuilder.Replace swaps every occurrence, so <PersonID> is filled on both sides of the
      ' filter join. When the filter line was not appended, the last two replacements find
      ' nothing.
      sbPersonDependencyJoin.Replace("<PersonTable>", PERSON_DATABASE_TABLE)
      sbPersonDependencyJoin.Replace("<AddressID>", Address.AddressIDDescriptor.DatabaseColumnName)
      sbPersonDependencyJoin.Replace("<FilteredPersonTable>", loadOptions.FilterTableName)
      sbPersonDependencyJoin.Replace("<PersonID>", PersonIDDescriptor.DatabaseColumnName)

      ' Stores the raw personal address key on each person through loadPersonalAddressID. The
      ' child loader added next reads the address rows themselves.
      peopleLoadBuilder.AddColumn(Of TPerson, Guid?)(PersonalAddressDescriptor, AddressOf loadPersonalAddressID)
      Dim personAddressLoadBuilder = peopleLoadBuilder.AddLoadBuilder(Of Address)(Address.GetLoadBuilder())
      ' Address instances are produced by Address.FindOrCreate, keyed by the address ID column,
      ' instead of by a plain constructor.
      personAddressLoadBuilder.SetBusinessEntityConstructorFunction(Address.AddressIDDescriptor, New Func(Of Guid, Address)(AddressOf Address.FindOrCreate))
      Dim sqlJoin = sbPersonDependencyJoin.ToString()
      ' The alias can only be filled in after the child loader exists, because it comes from that
      ' loader. For example, if the alias is a1, the join becomes "a1.<address ID column> =
      ' p.<personal address column>".
      sqlJoin = sqlJoin.Replace("<Alias>", personAddressLoadBuilder.SqlTableAlias)
      sqlJoin = sqlJoin.Replace("<Address>", PersonalAddressDescriptor.DatabaseColumnName)
      personAddressLoadBuilder.SqlTableJoinQuery = sqlJoin
      ' Address entities are ended by the builder. People are not (see below), because more data
      ' is attached to them after the load.
      personAddressLoadBuilder.EndLoadEntity = True

      peopleLoadBuilder.AddColumn(Of TPerson, Guid?)(Contact.WorkAddressDescriptor, AddressOf loadWorkAddressID)
      Dim workAddressLoadBuilder = peopleLoadBuilder.AddLoadBuilder(Of Address)(Address.GetLoadBuilder())
      workAddressLoadBuilder.SetBusinessEntityConstructorFunction(Address.AddressIDDescriptor, New Func(Of Guid, Address)(AddressOf Address.FindOrCreate))
      ' The template is rebuilt from the StringBuilder because sqlJoin already carries the
      ' personal address alias and column.
      sqlJoin = sbPersonDependencyJoin.ToString()
      sqlJoin = sqlJoin.Replace("<Alias>", workAddressLoadBuilder.SqlTableAlias)
      sqlJoin = sqlJoin.Replace("<Address>", Contact.WorkAddressDescriptor.DatabaseColumnName)
      workAddressLoadBuilder.SqlTableJoinQuery = sqlJoin
      workAddressLoadBuilder.EndLoadEntity = True

      peopleLoadBuilder.AddColumn(Of TPerson, Guid?)(Contact.PostalAddressDescriptor, AddressOf loadPostalAddressID)
      Dim postalAddressLoadBuilder = peopleLoadBuilder.AddLoadBuilder(Of Address)(Address.GetLoadBuilder())
      postalAddressLoadBuilder.SetBusinessEntityConstructorFunction(Address.AddressIDDescriptor, New Func(Of Guid, Address)(AddressOf Address.FindOrCreate))
      ' Same pattern for the postal address: a fresh template, this loader's alias and the postal
      ' address column.
      sqlJoin = sbPersonDependencyJoin.ToString()
      sqlJoin = sqlJoin.Replace("<Alias>", postalAddressLoadBuilder.SqlTableAlias)
      sqlJoin = sqlJoin.Replace("<Address>", Contact.PostalAddressDescriptor.DatabaseColumnName)
      postalAddressLoadBuilder.SqlTableJoinQuery = sqlJoin
      postalAddressLoadBuilder.EndLoadEntity = True

      ' Restricts the person rows themselves to the IDs held in the filter table, matching on the
      ' person ID column in both tables.
      If loadOptions.WasFilterTableCreated Then
        Dim filterJoin As New StringBuilder(64)
        filterJoin.AppendLine("INNER JOIN <FilterTable> ft ON ft.<ID> = <TableAlias>.<ID>")
        filterJoin.Replace("<FilterTable>", loadOptions.FilterTableName)
        filterJoin.Replace("<TableAlias>", peopleLoadBuilder.SqlTableAlias)
        filterJoin.Replace("<ID>", PersonIDDescriptor.DatabaseColumnName)
        peopleLoadBuilder.SqlTableJoinQuery = filterJoin.ToString()
      End If

      ' The loop at the end calls EndLoadEntity on each person once the salesperson and workflows
      ' are in place.
      peopleLoadBuilder.EndLoadEntity = False

      Dim people = peopleLoadBuilder.Load(sqlConn, sqlTrans)

      ' Only people that carry a salesperson ID are visited. If the ID is not among User.AllUsers,
      ' GetValueOrDefault yields Nothing rather than throwing.
      For Each loadedPerson In people.Where(Function(p) p.m_SalespersonID.HasValue)
        loadedPerson.m_Salesperson = IDictionary_Of.GetValueOrDefault(usersLookupTable, loadedPerson.m_SalespersonID.Value)
      Next

      If loadOptions.LoadWorkflows Then

        For Each loadedPerson In people
          ' Runs for every person before the batch workflow load, which then adds each workflow
          ' into its person's Workflows collection.
          loadedPerson.EnsureWorkflowsAreLateLoaded(sqlConn, sqlTrans, True)
        Next

        ' Passing the person load options lets the workflow load use the same filter. The filter
        ' table is still alive at this point.
        Dim pwLoadOptions = New PersonWorkflowLoadOptions With {
          .PersonLoadOptions = loadOptions
        }
        pwLoadOptions.Contacts.AddRange(people)

        ' One query for all people rather than one per person. Each workflow is routed back
        ' through its Person reference.
        For Each loadedWorkflow In PersonWorkflow.Load(pwLoadOptions, sqlConn, sqlTrans)
          loadedWorkflow.Person.Workflows.AddFromDataBase(loadedWorkflow)
        Next

      End If

      For Each loadedPerson In people
        loadedPerson.EndLoadEntity()
      Next

      ' Returning inside Using disposes the filter table after the list is built. The returned
      ' entities no longer depend on it.
      Return people
    End Using

  End Function

  ''' <summary>
  ''' Keep the address keys read with a person, so each address is late-loaded, or filled by the
  ''' address loaders, for its own key.
  ''' </summary>
  Private Shared Sub loadPersonalAddressID(person As Person, personalAddressID As Guid?)
    person.m_PersonalAddressID = personalAddressID
  End Sub

  ''' <summary>
  ''' Load callback for the work address column. Like the personal address callback, it keeps only
  ''' the key.
  ''' </summary>
  Private Shared Sub loadWorkAddressID(person As Person, workAddressID As Guid?)
    person.m_WorkAddressID = workAddressID
  End Sub

  Private Shared Sub loadPostalAddressID(person As Person, postalAddressID As Guid?)
    person.m_PostalAddressID = postalAddressID
  End Sub

  ''' <summary>
  ''' Passes the person-specific category table and person ID column to the shared Contact routine
  ''' and returns its row count.
  ''' </summary>
  Private Function SaveCreatedPersonContactCategoryReference(ByVal contactCategoryToSave As ContactCategory, ByVal sqlCon As SqlConnection, Optional ByVal sqlTrans As SqlTransaction = Nothing) As Integer
    Return SaveCreatedContactContactCategoryReference(contactCategoryToSave, PERSON_CONTACT_CATEGORY_DATABASE_TABLE, PersonContactCategory_PersonID, sqlCon, sqlTrans)
  End Function

  Private Function SaveDeletedPersonContactCategoryReference(ByVal contactCategoryToRemove As ContactCategory, ByVal sqlConn As SqlConnection, ByVal sqlTrans As SqlTransaction) As Integer
    Return SaveDeletedContactContactCategoryReference(contactCategoryToRemove, PERSON_CONTACT_CATEGORY_DATABASE_TABLE, PersonContactCategory_PersonID, sqlConn, sqlTrans)
  End Function

  Protected Overrides Function SaveAntecedences(ByVal sqlConn As SqlConnection, Optional ByVal sqlTrans As SqlTransaction = Nothing) As Integer

    Dim rowsAffected = MyBase.SaveAntecedences(sqlConn, sqlTrans)

    ' Or evaluates both sides. For a new person, the address is saved even while the field is
    ' still Nothing, through the PersonalAddress property. This happens before the person row is
    ' written, so the row can reference the address key.
    If Me.m_PersonalAddress IsNot Nothing Or Me.PersistenceState = IPersistenceState.PersistenceStateEnum.NeedsInsert Then
      rowsAffected += Me.PersonalAddress.SaveEntity(sqlConn, sqlTrans)
    End If

    Return rowsAffected

  End Function


  ''' <summary>
  ''' Only collections that were loaded (field not Nothing) are saved. Collections never touched in
  ''' this session are left alone in the database.
  ''' </summary>
  Protected Overrides Function SaveDependencies(ByVal sqlConn As SqlConnection, Optional ByVal sqlTrans As SqlTransaction = Nothing) As Integer

    Dim rowsAffected = MyBase.SaveDependencies(sqlConn, sqlTrans)

    If Not Me.m_ContactCategories Is Nothing Then

      ' Category inserts run before category deletes. Their row counts are not added to
      ' rowsAffected.
      Me.ContactCategories.InsertBucket.ForEach(Sub(contactCategoryAdded) SaveCreatedPersonContactCategoryReference(contactCategoryAdded, sqlConn, sqlTrans))
      Me.ContactCategories.DeleteBucket.ForEach(Sub(contactCategoryDeleted) SaveDeletedPersonContactCategoryReference(contactCategoryDeleted, sqlConn, sqlTrans))

    End If

    If Not Me.m_JobEnquiries Is Nothing Then
      rowsAffected += Save(Of PersonJobEnquiry)(Me.JobEnquiries, sqlConn, sqlTrans)
    End If

    If Not Me.m_PersonClientRelationships Is Nothing Then
      rowsAffected += Save(Of PersonClientRelationship)(Me.PersonClientRelationships, sqlConn, sqlTrans)
    End If
    If Not Me.m_PersonJobRelationships Is Nothing Then
      rowsAffected += Save(Of PersonJobRelationship)(Me.PersonJobRelationships, sqlConn, sqlTrans)
    End If
    If Not Me.m_PersonPersonRelationships Is Nothing Then
      rowsAffected += Save(Of PersonPersonRelationship)(Me.PersonPersonRelationships, sqlConn, sqlTrans)
    End If
    If Not Me.m_PersonOtherRelationships Is Nothing Then
      rowsAffected += Save(Of PersonOtherRelationship)(Me.PersonOtherRelationships, sqlConn, sqlTrans)
    End If
    If Not Me.m_PersonServiceProviderRelationships Is Nothing Then
      rowsAffected += Save(Of PersonServiceProviderRelationship)(Me.PersonServiceProviderRelationships, sqlConn, sqlTrans)
    End If

    If Not Me.m_PersonSubscriptions Is Nothing Then
      rowsAffected += Save(Of PersonSubscription)(Me.PersonSubscriptions, sqlConn, sqlTrans)
    End If

    Return rowsAffected

  End Function

  ''' <summary>
  ''' Child rows are removed first, each collection being late-loaded if needed, emptied with
  ''' RemoveAll and saved as deletions. Then the base class deletes the person row. Last comes the
  ''' personal address, which the person row references through its key.
  ''' </summary>
  Protected Overrides Function SaveDeleted(ByVal sqlConn As SqlConnection, Optional ByVal sqlTrans As SqlTransaction = Nothing) As Integer

    Dim rowsAffected As Integer = 0

    If Me.m_PersonClientRelationships Is Nothing Then
      Me.EnsurePersonClientRelationshipsAreLateLoaded(sqlConn, sqlTrans)
    End If
    Me.PersonClientRelationships.RemoveAll()
    rowsAffected += Save(Of PersonClientRelationship)(Me.PersonClientRelationships, sqlConn, sqlTrans)

    If Me.m_PersonJobRelationships Is Nothing Then
      Me.EnsurePersonJobRelationshipsAreLateLoaded(sqlConn, sqlTrans)
    End If
    Me.PersonJobRelationships.RemoveAll()
    rowsAffected += Save(Of PersonJobRelationship)(Me.PersonJobRelationships, sqlConn, sqlTrans)

    If Me.m_PersonPersonRelationships Is Nothing Then
      Me.EnsurePersonPersonRelationshipsAreLateLoaded(sqlConn, sqlTrans)
    End If
    Me.PersonPersonRelationships.RemoveAll()
    rowsAffected += Save(Of PersonPersonRelationship)(Me.PersonPersonRelationships, sqlConn, sqlTrans)

    If Me.m_PersonOtherRelationships Is Nothing Then
      Me.EnsurePersonOtherRelationshipsAreLateLoaded(sqlConn, sqlTrans)
    End If

    Me.PersonOtherRelationships.RemoveAll()
    rowsAffected += Save(Of PersonOtherRelationship)(Me.PersonOtherRelationships, sqlConn, sqlTrans)

    If Me.m_PersonServiceProviderRelationships Is Nothing Then
      Me.EnsurePersonServiceProviderRelationshipsAreLateLoaded(sqlConn, sqlTrans)
    End If
    Me.PersonServiceProviderRelationships.RemoveAll()
    rowsAffected += Save(Of PersonServiceProviderRelationship)(Me.PersonServiceProviderRelationships, sqlConn, sqlTrans)

    'Deleting the category references.
    Me.EnsureContactCategoriesAreLateLoaded(sqlConn, sqlTrans)
    ' Categories are late-loaded without the Nothing check used for the other collections. After
    ' RemoveAll, DeleteBucket holds every category to unlink.
    Me.ContactCategories.RemoveAll()
    Me.ContactCategories.DeleteBucket.ForEach(Sub(contactCategoryDeleted) SaveDeletedPersonContactCategoryReference(contactCategoryDeleted, sqlConn, sqlTrans))
    If Me.m_JobEnquiries Is Nothing Then
      Me.EnsureJobEnquiriesAreLateLoaded(sqlConn, sqlTrans)
    End If
    Me.JobEnquiries.RemoveAll()
    rowsAffected += Save(Of PersonJobEnquiry)(Me.JobEnquiries, sqlConn, sqlTrans)

    If Me.m_PersonSubscriptions Is Nothing Then Me.EnsurePersonSubscriptionsAreLateLoaded(sqlConn, sqlTrans)
    Me.PersonSubscriptions.RemoveAll()
    rowsAffected += Save(Of PersonSubscription)(Me.PersonSubscriptions, sqlConn, sqlTrans)

    rowsAffected += MyBase.SaveDeleted(sqlConn, sqlTrans)

    ' The address is loaded here even if it was never touched, so it can be deleted after the
    ' person row is gone.
    Me.EnsurePersonalAddressIsLateLoaded(sqlConn, sqlTrans)
    rowsAffected += OnSiteBusinessEntityBaseWithSavePattern.SaveDeleted(Me.PersonalAddress, sqlConn, sqlTrans)

    Return rowsAffected

  End Function

  ''' <summary>
  ''' Compares the list against itself, so every person in it must already be saved or the overload
  ''' below throws.
  ''' </summary>
  Public Shared Function FindDuplicatePeople(ByVal people As List(Of Person),
                                             ByVal sqlConn As SqlClient.SqlConnection,
                                             Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing,
                                             Optional ByVal fieldsToCompare As PersonDuplicatesFilterFields = Nothing) As List(Of Tuple(Of Person, List(Of Person)))

    Return FindDuplicatePeople(people, people, sqlConn, sqlTrans, fieldsToCompare)

  End Function

  ''' <summary>
  ''' Runs one query per person to search. It drops people with no database hits, then keeps only
  ''' hits found in persistedPeopleToCompare, and drops people left with none. For example, search A
  ''' against {A, B, C}: the query returns {B, X}, where A's own ID was already removed. X is not in
  ''' the compare set, so the result is (A, [B]).
  ''' </summary>
  Public Shared Function FindDuplicatePeople(ByVal peopleToSearch As IEnumerable(Of Person),
                                             ByVal persistedPeopleToCompare As IEnumerable(Of Person),
                                             ByVal sqlConn As SqlClient.SqlConnection,
                                             Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing,
                                             Optional ByVal fieldsToCompare As PersonDuplicatesFilterFields = Nothing) As List(Of Tuple(Of Person, List(Of Person)))

    ' Checked before the empty test, so an unsaved compare entry throws ArgumentException even
    ' when peopleToSearch is also empty.
    If persistedPeopleToCompare.Any(Function(p) p.PersistenceState = IPersistenceState.PersistenceStateEnum.NeedsInsert) Then
      Throw New ArgumentException("All People to Compare must be persisted to the database.", "persistedPeopleToCompare")
    End If

    If peopleToSearch.IsNullOrEmpty Then
      Throw New ArgumentNullException("people", "The people collection cannot be null or empty.")
    End If

    ' ToDictionary throws if the compare set contains the same PersonID twice.
    Dim persistedCompareLookupTable As Dictionary(Of Guid, Person) = persistedPeopleToCompare.ToDictionary(Function(p) p.PersonID)
    ' The query is lazy. FindDuplicatePeopleIDs runs for each person when ToList executes, and
    ' each result is a materialised list, so the Any calls do not re-query.
    Dim results = peopleToSearch.
      Select(Function(keyPerson) New Tuple(Of Person, IEnumerable(Of Guid))(keyPerson, Person.FindDuplicatePeopleIDs(keyPerson, sqlConn, sqlTrans, fieldsToCompare))).
      Where(Function(t) t.Item2.Any()).
      Select(Function(t) New Tuple(Of Person, List(Of Person))(t.Item1, t.Item2.Where(Function(key) persistedCompareLookupTable.ContainsKey(key)).Select(Function(key) persistedCompareLookupTable(key)).ToList()))
    Return (From t In results Where t.Item2.Any()).ToList()

  End Function

  ''' <summary>
  ''' Builds one OR condition per enabled, non-blank field, so a match on any single field counts.
  ''' Returns no IDs without querying when nothing can be compared. The key person's own ID is
  ''' removed from the result.
  ''' </summary>
  Public Shared Function FindDuplicatePeopleIDs(ByVal keyPerson As Person,
                                                ByVal sqlConn As SqlClient.SqlConnection,
                                                Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing,
                                                Optional ByVal fieldsToCompare As PersonDuplicatesFilterFields = Nothing) As IEnumerable(Of Guid)

    If keyPerson Is Nothing Then Throw New ArgumentNullException("keyPerson", "The key person cannot be nothing.")
    ' Without explicit options, the default flags of a new PersonDuplicatesFilterFields decide
    ' what is compared.
    If fieldsToCompare Is Nothing Then fieldsToCompare = New PersonDuplicatesFilterFields

    Dim isFirstNameEmpty = String.IsNullOrWhiteSpace(keyPerson.FirstName)
    Dim isMiddleNamesEmpty = String.IsNullOrWhiteSpace(keyPerson.MiddleNames)
    Dim isLastNameEmpty = String.IsNullOrWhiteSpace(keyPerson.LastName)

    ' A contact field is compared only if it is enabled and the key person has a non-blank value.
    ' Otherwise a blank value would match every person with the same blank.
    Dim emailIsNotNothing = fieldsToCompare.PersonalEmail AndAlso Not String.IsNullOrWhiteSpace(keyPerson.PersonalEmail)
    Dim mobileIsNotNothing = fieldsToCompare.PersonalMobile AndAlso Not String.IsNullOrWhiteSpace(keyPerson.PersonalMobile)
    Dim phoneIsNotNothing = fieldsToCompare.PersonalPhone AndAlso Not String.IsNullOrWhiteSpace(keyPerson.PersonalPhone)
    Dim faxIsNotNothing = fieldsToCompare.PersonalFax AndAlso Not String.IsNullOrWhiteSpace(keyPerson.PersonalFax)

    Dim workEmailIsNotNothing = fieldsToCompare.WorkEmail AndAlso Not String.IsNullOrWhiteSpace(keyPerson.WorkEmail)
    Dim workMobileIsNotNothing = fieldsToCompare.WorkMobile AndAlso Not String.IsNullOrWhiteSpace(keyPerson.WorkMobile)
    Dim workPhoneIsNotNothing = fieldsToCompare.WorkPhone AndAlso Not String.IsNullOrWhiteSpace(keyPerson.WorkPhone)
    Dim workDirectIsNotNothing = fieldsToCompare.WorkDirect AndAlso Not String.IsNullOrWhiteSpace(keyPerson.WorkDirect)
    Dim workFaxIsNotNothing = fieldsToCompare.WorkFax AndAlso Not String.IsNullOrWhiteSpace(keyPerson.WorkFax)

    Dim whereClauses As New List(Of String)

    ' The name condition needs at least one non-blank name part. When all three are blank, it is
    ' skipped entirely.
    If fieldsToCompare.PersonName AndAlso Not (isFirstNameEmpty And isMiddleNamesEmpty And isLastNameEmpty) Then

      ' A blank part matches a NULL or empty column, and a filled part matches its parameter. For
      ' example, with first and last names set and middle names blank, the clause requires equal
      ' first and last names and no middle names.
      Dim nameVal As Func(Of Boolean, String, String) = Function(nameIsNullOrWhiteSpace, namePlaceholder) If(nameIsNullOrWhiteSpace, String.Concat(
                                                                                                             "( p.", namePlaceholder, " IS NULL OR ",
                                                                                                             "p.", namePlaceholder, " = '' )"),
                                                                                                             String.Concat(" p.", namePlaceholder, " = @", namePlaceholder))
      whereClauses.Add("(" & nameVal(isFirstNameEmpty, "<FirstName>") & " AND " & nameVal(isMiddleNamesEmpty, "<MiddleNames>") & " AND " & nameVal(isLastNameEmpty, "<LastName>") & " )")
    End If

    If emailIsNotNothing Then whereClauses.Add("p.<PersonalEmail> = @<PersonalEmail>")
    ' Spaces are stripped on both sides, so "0400 111 222" matches "0400111222". Emails are
    ' compared as they stand.
    If mobileIsNotNothing Then whereClauses.Add("REPLACE(p.<PersonalMobile>,' ','') = REPLACE(@<PersonalMobile>,' ','')")
    If phoneIsNotNothing Then whereClauses.Add("REPLACE(p.<PersonalPhone>,' ','') = REPLACE(@<PersonalPhone>,' ','')")
    If faxIsNotNothing Then whereClauses.Add("REPLACE(p.<PersonalFax>,' ','') = REPLACE(@<PersonalFax>,' ','')")

    If workEmailIsNotNothing Then whereClauses.Add("p.<WorkEmail> = @<WorkEmail>")
    If workMobileIsNotNothing Then whereClauses.Add("REPLACE(p.<WorkMobile>,' ','') = REPLACE(@<WorkMobile>,' ','')")
    If workPhoneIsNotNothing Then whereClauses.Add("REPLACE(p.<WorkPhone>,' ','') = REPLACE(@<WorkPhone>,' ','')")
    If workDirectIsNotNothing Then whereClauses.Add("REPLACE(p.<WorkDirect>,' ','') = REPLACE(@<WorkDirect>,' ','')")
    If workFaxIsNotNothing Then whereClauses.Add("REPLACE(p.<WorkFax>,' ','') = REPLACE(@<WorkFax>,' ','')")

    ' No usable fields means no query and no matches.
    If Not whereClauses.Any() Then Return Enumerable.Empty(Of Guid)()

    Dim sbSelect As New StringBuilder(256)
    sbSelect.Append("SELECT p.<PersonID> ")
    ' NOLOCK reads without shared locks, so rows from uncommitted transactions can appear in the
    ' result.
    sbSelect.Append("FROM <PersonTable> p WITH (NOLOCK) ")
    sbSelect.Append("WHERE " & String.Join(" OR ", whereClauses))
    sbSelect.Replace("<PersonTable>", PERSON_DATABASE_TABLE)
    ' These replacements also turn each @<Token> into @ followed by the column name. That is the
    ' name the parameters added below must carry.
    sbSelect.Replace("<PersonID>", PersonIDDescriptor.DatabaseColumnName)
    sbSelect.Replace("<FirstName>", FirstNameDescriptor.DatabaseColumnName)
    sbSelect.Replace("<MiddleNames>", MiddleNamesDescriptor.DatabaseColumnName)
    sbSelect.Replace("<LastName>", LastNameDescriptor.DatabaseColumnName)
    sbSelect.Replace("<PersonalEmail>", PersonalEmailDescriptor.DatabaseColumnName)
    sbSelect.Replace("<PersonalMobile>", PersonalMobileDescriptor.DatabaseColumnName)
    sbSelect.Replace("<PersonalPhone>", PersonalPhoneDescriptor.DatabaseColumnName)
    sbSelect.Replace("<PersonalFax>", PersonalFaxDescriptor.DatabaseColumnName)
    sbSelect.Replace("<WorkEmail>", Contact.WorkEmailDescriptor.DatabaseColumnName)
    sbSelect.Replace("<WorkMobile>", Contact.WorkMobileDescriptor.DatabaseColumnName)
    sbSelect.Replace("<WorkPhone>", Contact.WorkPhoneDescriptor.DatabaseColumnName)
    sbSelect.Replace("<WorkDirect>", Contact.WorkDirectDescriptor.DatabaseColumnName)
    sbSelect.Replace("<WorkFax>", Contact.WorkFaxDescriptor.DatabaseColumnName)

    Dim personIDsToReturn As New List(Of Guid)

    Using sqlCmd As New SqlCommand(sbSelect.ToString(), sqlConn, sqlTrans)
      sqlCmd.CommandTimeout = OnSiteBusinessEntityBase.Connectivity.QueryTimeout
      ' Parameters mirror the clauses built above. A blank name part gets no parameter because its
      ' clause uses IS NULL / '' instead. If all parts are blank, none is added.
      If fieldsToCompare.PersonName Then
        If Not isFirstNameEmpty Then sqlCmd.Parameters.AddDescriptor(FirstNameDescriptor).Value = keyPerson.FirstName
        If Not isMiddleNamesEmpty Then sqlCmd.Parameters.AddDescriptor(MiddleNamesDescriptor).Value = keyPerson.MiddleNames
        If Not isLastNameEmpty Then sqlCmd.Parameters.AddDescriptor(LastNameDescriptor).Value = keyPerson.LastName
      End If
      If emailIsNotNothing Then sqlCmd.Parameters.AddDescriptor(PersonalEmailDescriptor).Value = keyPerson.PersonalEmail
      If mobileIsNotNothing Then sqlCmd.Parameters.AddDescriptor(PersonalMobileDescriptor).Value = keyPerson.PersonalMobile
      If phoneIsNotNothing Then sqlCmd.Parameters.AddDescriptor(PersonalPhoneDescriptor).Value = keyPerson.PersonalPhone
      If faxIsNotNothing Then sqlCmd.Parameters.AddDescriptor(PersonalFaxDescriptor).Value = keyPerson.PersonalFax
      If workEmailIsNotNothing Then sqlCmd.Parameters.AddDescriptor(Contact.WorkEmailDescriptor).Value = keyPerson.WorkEmail
      If workMobileIsNotNothing Then sqlCmd.Parameters.AddDescriptor(Contact.WorkMobileDescriptor).Value = keyPerson.WorkMobile
      If workPhoneIsNotNothing Then sqlCmd.Parameters.AddDescriptor(Contact.WorkPhoneDescriptor).Value = keyPerson.WorkPhone
      If workDirectIsNotNothing Then sqlCmd.Parameters.AddDescriptor(Contact.WorkDirectDescriptor).Value = keyPerson.WorkDirect
      If workFaxIsNotNothing Then sqlCmd.Parameters.AddDescriptor(Contact.WorkFaxDescriptor).Value = keyPerson.WorkFax

      Using reader = sqlCmd.ExecuteReader()

        If reader.HasRows Then
          ' The ordinal is looked up once and reused for every row.
          Dim ordinalPersonID = reader.GetOrdinal(PersonIDDescriptor)
          While reader.Read
            personIDsToReturn.Add(reader.GetGuid(ordinalPersonID))
          End While
        End If

      End Using

    End Using

    ' List.Remove drops the first occurrence only. The query returns each matching row once, so
    ' this removes the key person when it is already saved and matches itself.
    personIDsToReturn.Remove(keyPerson.PersonID)

    Return personIDsToReturn

  End Function

  ''' <summary>
  ''' Sets the last-status-changed workflow status column to NULL in every person row holding the
  ''' given ID, and returns how many rows changed.
  ''' </summary>
  Public Shared Function RemoveAuditWorkflowStatusID(ByVal workflowStatusIDToNull As Guid, ByVal sqlConn As SqlClient.SqlConnection, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer

    Dim rowsAffected As Integer
    Dim sbUpdateNull As New StringBuilder(256)
    ' The parameter is built from the column descriptor and then given the ID, so the value is
    ' passed as a parameter rather than written into the SQL text.
    Dim valueParam = DataHelperModule.CreateNewSqlParameter(Contact.LastStatusChangedWorkflowWorkflowStatusDescriptor, Nothing, Nothing)
    valueParam.Value = workflowStatusIDToNull

    sbUpdateNull.Append("UPDATE [<Schema>].[<TableName>] SET [<WorkflowStatusIDColumnName>] = NULL WHERE [<WorkflowStatusIDColumnName>] = <ParameterName>")
    sbUpdateNull.Replace("<ParameterName>", valueParam.ParameterName)
    ' The schema comes from the current connectivity settings, not from sqlConn.
    sbUpdateNull.Replace("<Schema>", Connectivity.GetConnection.Schema)
    sbUpdateNull.Replace("<TableName>", PERSON_DATABASE_TABLE)
    sbUpdateNull.Replace("<WorkflowStatusIDColumnName>", Contact.LastStatusChangedWorkflowWorkflowStatusDescriptor.DatabaseColumnName)

    Using sqlcmd As New SqlCommand(sbUpdateNull.GetSelf.ToString, sqlConn, sqlTrans)
      sqlcmd.Parameters.Add(valueParam)
      ' The count covers person rows only. Other tables holding the same status ID are not changed
      ' here.
      rowsAffected = sqlcmd.ExecuteNonQuery
    End Using

    Return rowsAffected

  End Function

End Class
