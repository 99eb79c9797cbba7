' Models a relationship row linking two people, with the inherited Person on one end and Person2
' on the other, keyed by both people's primary keys. Loading runs in two passes: the people
' involved are loaded first into a dictionary keyed by PersonID, and the relationship load builder
' then resolves both ID columns through that dictionary, so relationships share Person instances.
' The ViewFromPerspectiveOfPerson1 flag decides which end counts as the related person for the
' alias, description and email container. Save, load-end and cancel hooks forward to Person2 so
' that it goes through the same entity lifecycle as the relationship.
Imports System.Text
Imports FenvoRix.Foundation

Public Class PersonPersonRelationship
  Inherits PersonRelationship

  Public Const PERSON_PERSON_RELATIONSHIP_DATABASE_TABLE As String = "PersonPersonRelationship"

#Region "Constructor"

  Public Sub New(person As Person,
                 person2 As Person)
    MyBase.New(person)
    m_Person2 = person2
  End Sub

  ''' <summary>
  ''' Used by the load factory, which leaves Person and Person2 as Nothing until the column setters
  ''' in GetLoadBuilder fill them.
  ''' </summary>
  Protected Sub New()
    ''Required for the load process
  End Sub

  ''' <summary>
  ''' Builds a two-part key in a fixed order: Person's key in Element1 and Person2's in Element2.
  ''' The load factory in GetLoadBuilder fills the elements in the same order.
  ''' </summary>
  Protected Overrides Function GetNewDataKey() As DataKey
    Dim key As DataKey(Of Guid, Guid) = New DataKey(Of Guid, Guid)
    key.Element1 = key.GetNewElement(PersonDescriptor, Person.PrimaryKey)
    key.Element2 = key.GetNewElement(Person2Descriptor, Person2.PrimaryKey)
    Return key
  End Function

#End Region

#Region "Properties and Methods"

  ''' <summary>
  ''' The person who shares a relationship with Person.
  ''' </summary>
  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="Person2ID")>
  Public ReadOnly Property Person2 As Person
    Get
      Return m_Person2
    End Get
  End Property

  Public Shared ReadOnly Person2Descriptor As BusinessEntityPropertyDescriptor =
    BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of PersonPersonRelationship, Person)(Function(r) r.Person2)

  ''' <summary>
  ''' Description2 is used only when Person2 is the parent and SameReturnRelationship is False. In
  ''' every other case the base description applies.
  ''' </summary>
  Public Overrides ReadOnly Property RelationshipDescription As String
    Get
      If Not ViewFromPerspectiveOfPerson1 _
        And Not SameReturnRelationship Then
        Return Description2
      Else
        Return MyBase.RelationshipDescription
      End If
    End Get
  End Property

  ''' <summary>
  ''' The alias always comes from the end that is not the perspective person. With the default of
  ''' True, that is Person2.
  ''' </summary>
  Public Overrides ReadOnly Property RelationshipAlias As String
    Get
      If Not ViewFromPerspectiveOfPerson1 Then
        Return Person.GetAlias()
      Else
        Return Person2.GetAlias()
      End If
    End Get
  End Property

  Public Overrides ReadOnly Property RelationshipType As String
    Get
      ' NameOf yields the enum member's name as text, "Person", rather than its numeric value.
      Return NameOf(PersonRelationship.PersonRelationshipOptions.PersonRelationshipTypesEnum.Person)
    End Get
  End Property

  ''' <summary>
  ''' Indicates whether this relationship is being used to represent Person2's relationship to the person using
  ''' the app. This will generally be true, but since it is an app preference, there are situations in which you
  ''' know the relationship was used in the Person2 direction and wish to handle it as such.
  ''' </summary>
  Public ReadOnly Property ViewFromPerspectiveOfPerson1 As Boolean
    Get
      Return m_ViewFromPerspectiveOfPerson1
    End Get
  End Property

  ''' <summary>
  ''' True by default, so an instance built with the public constructor views from Person. Only
  ''' Load(parentPerson) reassigns it after loading.
  ''' </summary>
  Private m_ViewFromPerspectiveOfPerson1 As Boolean = True
  Private m_Person2 As Person
#End Region

#Region "Internal Framework Code that the User Does Not Need or Want to See"

  Protected Overrides Function GetDefaultDescription() As String
    Return Options.GetDefaultRelationshipDescription()
  End Function

  Protected Overrides Function GetEmailSourceType() As EmailRecipient.EmailSource
    Return EmailRecipient.EmailSource.Person
  End Function

  ''' <summary>
  ''' Follows the same rule as RelationshipAlias, so email recipients come from the other person.
  ''' </summary>
  Protected Overrides Function GetRelatedObjectAsContainer() As IEmailRecipientContainer
    If Not ViewFromPerspectiveOfPerson1 Then
      Return Person
    Else
      Return Person2
    End If
  End Function

  ''' <summary>
  ''' Person2 is cancelled only while a save is in progress, and this happens after the base cancel.
  ''' </summary>
  Protected Overrides Sub CancelSaveEntityInternal()
    If IsSaving Then
      MyBase.CancelSaveEntityInternal()
      Person2.CancelSaveEntity()
    End If
  End Sub

  Protected Overrides Sub EndSaveEntityInternal()
    If IsSaving Then
      MyBase.EndSaveEntityInternal()
      Person2.EndSaveEntity()
    End If
  End Sub

  ''' <summary>
  ''' The base step and Person2's EndLoadEntity are skipped unless a load or reload is in progress.
  ''' </summary>
  Protected Overrides Sub EndLoadEntityInternal()
    If Not IsLoading And Not IsReloading Then
      Exit Sub
    End If
    MyBase.EndLoadEntityInternal()
    Person2.EndLoadEntity()
  End Sub

  Protected Overrides ReadOnly Property DatabaseTableName As String
    Get
      Return PERSON_PERSON_RELATIONSHIP_DATABASE_TABLE
    End Get
  End Property

  ''' <summary>
  ''' The caller's dictionary must contain every PersonID found in either column. The column setters
  ''' index it directly, so a missing ID makes the Dictionary indexer throw KeyNotFoundException.
  ''' </summary>
  Public Overloads Shared Function GetLoadBuilder(personLookup As IDictionary(Of Guid, Person)) As SqlLoadBuilderWithContext(Of PersonPersonRelationship)
    Dim builder As SqlLoadBuilderWithContext(Of PersonPersonRelationship) = PersonRelationship.GetLoadBuilder(Of PersonPersonRelationship)()

    builder.DatabaseTable = PERSON_PERSON_RELATIONSHIP_DATABASE_TABLE

    ' The factory starts from the protected constructor. The key elements read the same two
    ' descriptors as the columns below, in the same order as GetNewDataKey.
    With builder.GetAndSetEntityFactory(Of Guid, Guid)(Function() New PersonPersonRelationship, False)
      .AddDataKeyElement(Of Guid)(PersonDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element1 = valueFromDatabase)
      .AddDataKeyElement(Of Guid)(Person2Descriptor, Sub(dataKey, valueFromDatabase) dataKey.Element2 = valueFromDatabase)
    End With

    ' This column and the Person2 column get distinct aliases, because both are selected in the
    ' same query.
    builder.AddColumn(Of Guid, PersonPersonRelationship)(PersonDescriptor, Sub(r, valueFromDatabase) r.m_Person = personLookup(valueFromDatabase)).ColumnAlias =
      "PersonIDAlias"

    builder.AddColumn(Of Guid, PersonPersonRelationship)(Person2Descriptor, Sub(r, valueFromDatabase) r.m_Person2 = personLookup(valueFromDatabase)).ColumnAlias =
      "Person2IDAlias"

    Return builder.GetSelf
  End Function

  Protected Overrides Function GetSaveBuilder() As SqlBuilder
    Dim builder As SqlBuilder = MyBase.GetSaveBuilder

    ' Person2's column is flagged as a key column alongside the base class's columns, matching the
    ' two-part key from GetNewDataKey.
    builder.AddColumn(Person2Descriptor, Person2.PrimaryKey).IsPrimaryKeyColumn = True

    Return builder.GetSelf
  End Function

  ''' <summary>
  ''' Loads every relationship in which parentPerson sits on either end. Both ends reference the
  ''' caller's parentPerson object, or a single shared instance of the other person.
  ''' </summary>
  Public Overloads Shared Function Load(parentPerson As Person,
                               sqlConn As SqlClient.SqlConnection,
                               Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As List(Of PersonPersonRelationship)

    Dim people As Dictionary(Of Guid, Person) = New Dictionary(Of Guid, Person)
    Dim personLoader As NewOnSiteSqlLoadBuilder(Of Person) = Person.GetLoadBuilder(Of Person)(sqlConn, sqlTrans)


    Dim clause As StringBuilder = New StringBuilder(128)

    ' The subquery matches people related in either direction. Either the parent is in the Person
    ' column and this person is in Person2, or the reverse. The placeholders are replaced with
    ' real table and column names below.
    clause.AppendLine("EXISTS (SELECT NULL FROM <RelationshipTable> r WHERE (r.<Person> = <PersonIDValue> AND <Alias>.<PersonID> = r.<Person2>) OR ")
    clause.AppendLine("                                                     (r.<Person2> = <PersonIDValue> AND <Alias>.<PersonID> = r.<Person>))")

    clause.Replace("<RelationshipTable>", PERSON_PERSON_RELATIONSHIP_DATABASE_TABLE)
    clause.Replace("<Alias>", personLoader.SqlTableAlias)
    clause.Replace("<PersonID>", Person.PersonIDDescriptor.DatabaseColumnName)
    ' This replacement runs after <PersonID> has already been replaced, so it cannot touch that
    ' longer placeholder.
    clause.Replace("<Person>", PersonDescriptor.DatabaseColumnName)
    clause.Replace("<Person2>", Person2Descriptor.DatabaseColumnName)
    clause.Replace("<PersonIDValue>", GetSqlValueAsString(parentPerson.PrimaryKey))

    personLoader.WhereBuilder.Where(clause.ToString)

    Dim loadList As List(Of Person) = personLoader.Load(sqlConn, sqlTrans)

    'Add the people in the list to our dictionary
    people = loadList.ToDictionary(Function(p) p.PersonID)
    personLoader = Nothing
    ' The parent is added after the query so that relationship rows pointing at the parent resolve
    ' to the caller's object.
    people.Add(parentPerson.PersonID, parentPerson)

    Dim builder As SqlLoadBuilderWithContext(Of PersonPersonRelationship) = GetLoadBuilder(people)
    'Where clause need to check both sides of the people
    builder.WhereBuilder.Where(PersonDescriptor, Op.Equals, parentPerson.PersonID)
    ' With OrWhere, a row matches when the parent appears in either column.
    builder.WhereBuilder.OrWhere(Person2Descriptor, Op.Equals, parentPerson.PersonID)

    Dim loadList2 As List(Of PersonPersonRelationship) = builder.Load(sqlConn, sqlTrans)

    For Each ppr As PersonPersonRelationship In loadList2
      ' The comparison uses reference equality. It works because the lookup dictionary hands out
      ' parentPerson itself for the parent's ID.
      ppr.m_ViewFromPerspectiveOfPerson1 = ppr.Person Is parentPerson
    Next

    Return loadList2
  End Function

  ''' <summary>
  ''' Loads relationships for many people in batches. Passed-in Person objects take the place of
  ''' freshly loaded ones that have the same PersonID. Duplicate PersonIDs in peopleToLoadFor make
  ''' ToDictionary throw.
  ''' </summary>
  Public Overloads Shared Function Load(peopleToLoadFor As IEnumerable(Of Person),
                               sqlConn As SqlClient.SqlConnection,
                               Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As List(Of PersonPersonRelationship)
    Dim personLookup As Dictionary(Of Guid, Person) = peopleToLoadFor.ToDictionary(Function(x) x.PersonID)

    'Use the person objects that were passed in, not the ones we loaded directly from the database
    Dim relatedPeople As IEnumerable(Of Person) = Person.Load(Of Person)(New PersonLoadOptions,
                                                              sqlConn,
                                                              sqlTrans).Select(Function(p)
                                                                                 ' Picks the caller's instance when one exists,
                                                                                 ' otherwise the newly loaded person. The Select is
                                                                                 ' lazy and runs once, when ToDictionary enumerates
                                                                                 ' it.
                                                                                 Dim existingPerson As Person = Nothing
                                                                                 If personLookup.TryGetValue(p.PersonID, existingPerson) Then
                                                                                   Return existingPerson
                                                                                 Else
                                                                                   Return p
                                                                                 End If
                                                                               End Function)

    Dim people As Dictionary(Of Guid, Person) = relatedPeople.ToDictionary(Function(x) x.PersonID)

    Dim loadList As List(Of PersonPersonRelationship) = New List(Of PersonPersonRelationship)

    'Break the people into groups of 1000 to stay under the DB parameter limit
    For Each group As List(Of Person) In peopleToLoadFor.
                                          Select(Function(x, i) Tuple.Create(x, i)).
                                          GroupBy(Function(x) x.Item2 \ 1000).
                                          Select(Function(x) x.Select(Function(z) z.Item1).ToList).
                                          ToList

      ' A new builder is made for each batch, so its WHERE clause and parameters hold only that
      ' batch.
      Dim builder As SqlLoadBuilderWithContext(Of PersonPersonRelationship) = GetLoadBuilder(people)

      ' The index restarts at 0 in every batch, so names run from "@" plus the column name plus
      ' "0" up to "999" at most.
      Dim inParams As IEnumerable(Of SqlClient.SqlParameter) =
        group.Select(Function(p, i) New SqlClient.SqlParameter(String.Format("@{0}{1}",
                                                                             Person.PersonIDDescriptor.DatabaseColumnName,
                                                                             i.ToString),
                                                               p.PersonID))
      builder.WhereBuilder.AddParameters(inParams)

      ' Joins the parameter names into the IN list. For a batch of 3 this gives three names
      ' separated by commas.
      Dim inClause As String = String.Join(",", inParams.Select(Function(x) x.ParameterName))
      builder.WhereBuilder.Where(String.Format("{0} IN ({1})",
                                               Person.PersonIDDescriptor.DatabaseColumnName,
                                               inClause))

      loadList.AddRange(builder.Load(sqlConn, sqlTrans))
      builder = Nothing
    Next
    Return loadList
  End Function


  Protected Overrides Function SaveAntecedences(sqlConn As SqlClient.SqlConnection,
                                                Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer

    ' Returns the base class's count plus the count from saving Person2 through the same
    ' connection and transaction.
    Return MyBase.SaveAntecedences(sqlConn, sqlTrans) +
      Person2.SaveEntity(sqlConn, sqlTrans)
  End Function
#End Region

#Region "Generated Code -- Do Not Modify!"
  Protected Shared Shadows Function IsPropertyUsedInClass(propertyDescriptor As BusinessEntityPropertyDescriptor,
                                                          intent As IsPropertyUsedIntentEnum) As Boolean
    ' Select Case True takes the first case whose condition is True. The two Description2 and
    ' SameReturnRelationship properties count as used here, and any other descriptor is deferred
    ' to the base class.
    Select Case True
      Case propertyDescriptor Is PersonRelationship.Description2Descriptor : Return True
      Case propertyDescriptor Is PersonRelationship.SameReturnRelationshipDescriptor : Return True
      Case Else
        Return PersonRelationship.IsPropertyUsedInClass(propertyDescriptor, intent)
    End Select
  End Function

  ''' <summary>
  ''' The Static local is created on the first call. After that, every caller shares that single
  ''' options instance, which hides the base class's Options.
  ''' </summary>
  Public Shared Shadows Function Options() As PersonPersonRelationshipOptions
    Static relationshipOptions As PersonPersonRelationshipOptions = New PersonPersonRelationshipOptions
    Return relationshipOptions
  End Function

  Public Class PersonPersonRelationshipOptions
    Inherits PersonRelationship.PersonRelationshipOptions

    ''' <summary>
    ''' Protected Friend keeps creation inside this assembly and derived types, so Options is the
    ''' usual way to reach an instance.
    ''' </summary>
    Protected Friend Sub New()
    End Sub

    Public Function GetDefaultRelationshipDescription() As String
      Return GetDefaultRelationshipCode(PersonRelationshipTypesEnum.Person).Field1 'Describes Person 2 to person
    End Function
  End Class

#End Region

End Class
