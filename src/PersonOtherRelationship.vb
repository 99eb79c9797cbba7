Imports FenvoRix.Foundation
Imports System.Data.SqlClient
Imports System.Linq.Expressions

Public Class PersonOtherRelationship
  Inherits PersonRelationship

#Region "Class Declarations"

  Public Const PERSON_OTHER_RELATIONSHIP_DATABASE_TABLE = "PersonOtherRelationship"

#End Region
#Region "Property Descriptors"

  Public Shared ReadOnly OtherIDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of PersonOtherRelationship, Guid)(Function(r) r.OtherID)
  Public Shared ReadOnly OtherDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of PersonOtherRelationship, String)(Function(r) r.Other)
#End Region
#Region "Class Variables"

  Private m_OtherID As Guid?
  Private m_Other As String

#End Region
#Region "Constructors"

  Public Sub New(person As Person)
    MyBase.New()
    m_Person = person
  End Sub

  Protected Sub New()
    MyBase.New()
  End Sub

#End Region
#Region "Properties"

  Protected Overrides Function GetNewDataKey() As DataKey
    Dim dataKey = New DataKey(Of Guid, Guid)
    dataKey.Element1 = dataKey.GetNewElement(PersonDescriptor, Person.PrimaryKey)
    dataKey.Element2 = dataKey.GetNewElement(OtherIDDescriptor, OtherID)
    Return dataKey
  End Function

  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
  Public ReadOnly Property OtherID As Guid
    Get
      ' Cached on first read so the ID stays stable. A loaded entity reuses Element2 of its data
      ' key, and a new entity gets a fresh Guid that is then used by GetNewDataKey and the save.
      If Not m_OtherID.HasValue Then m_OtherID = If(IsDataKeyInitialised(), GetDataKey(Of Guid, Guid).Element2.Value, Guid.NewGuid())
      Return m_OtherID.Value
    End Get
  End Property

  <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=200, EditableOffline:=True)>
  Public Property Other As String
    <DebuggerStepThrough>
    Get
      Return m_Other
    End Get
    Set(ByVal value As String)
      ' Trimming happens before the comparison, so a value that differs only by outer spaces
      ' raises no change events. Null stays null, and whitespace-only becomes an empty string.
      If Not String.IsNullOrEmpty(value) Then value = value.Trim()
      If Not String.Equals(value, m_Other) Then
        OnPropertyChanging()
        m_Other = value
        ValidateStringProperty(OtherDescriptor, m_Other)
        OnPropertyChanged(OtherDescriptor)
      End If
    End Set
  End Property

  Public Overrides ReadOnly Property RelationshipAlias As String
    Get
      Return Other
    End Get
  End Property
  Public Overrides ReadOnly Property RelationshipType As String
    Get
      Return "Other"
    End Get
  End Property
  Protected Overrides Function GetDefaultDescription() As String
    Return Options.GetDefaultRelationshipDescription
  End Function

  Protected Overrides Function GetEmailSourceType() As EmailRecipient.EmailSource
    Return EmailRecipient.EmailSource.NoContactType
  End Function

  Protected Overrides Function GetRelatedObjectAsContainer() As IEmailRecipientContainer
    Return Nothing
  End Function

  Protected Overrides ReadOnly Property DatabaseTableName As String
    Get
      Return PERSON_OTHER_RELATIONSHIP_DATABASE_TABLE
    End Get
  End Property
  Public Shared Overloads Function GetLoadBuilder(personLookup As IDictionary(Of Guid, Person)) As SqlLoadBuilderWithContext(Of PersonOtherRelationship)
    Dim builder = GetLoadBuilder(Of PersonOtherRelationship)()

    'Define the database Table that we are querying
    builder.DatabaseTable = PERSON_OTHER_RELATIONSHIP_DATABASE_TABLE
    'Define the data key of this entity - the person ID and the other relationship ID
    With builder.GetAndSetEntityFactory(Of Guid, Guid)(Function() New PersonOtherRelationship, False)
      ' The element order must match GetNewDataKey: Element1 is the person and Element2 is
      ' OtherID.
      .AddDataKeyElement(Of Guid)(PersonDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element1 = valueFromDatabase)
      .AddDataKeyElement(Of Guid)(OtherIDDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element2 = valueFromDatabase)
    End With

    'Add columns that we want to return from the database (in the order we want to add them to the lookup to make life easier later)
    builder.AddColumn(Of Guid, PersonOtherRelationship)(PersonDescriptor, Sub(r, valueFromDatabase) r.m_Person = personLookup(valueFromDatabase)).ColumnAlias = "ContactIDAlias"
    ' The field is written directly, bypassing the setter, so loaded values are neither trimmed
    ' nor validated here.
    builder.AddColumn(Of String, PersonOtherRelationship)(OtherDescriptor, Sub(r, valueFromDatabase) r.m_Other = valueFromDatabase)

    Return builder.GetSelf()
  End Function

  Protected Overrides Function GetSaveBuilder() As SqlBuilder
    Dim builder = MyBase.GetSaveBuilder()

    ' OtherID is the key column that distinguishes several other-relationships held by the same
    ' person.
    builder.AddColumn(OtherIDDescriptor, OtherID).IsPrimaryKeyColumn = True

    AddPostSaveFunctionToColumn(builder.AddColumn(OtherDescriptor, Other), OtherDescriptor)

    Return builder.GetSelf()
  End Function

  Public Shared Overloads Function Load(person As Person, sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As List(Of PersonOtherRelationship)
    Dim personArray() As Person = {person}
    ' A single-entry lookup is enough because the WHERE clause restricts rows to this person.
    Dim builder As SqlLoadBuilderWithContext(Of PersonOtherRelationship) = GetLoadBuilder(personArray.ToDictionary(Function(p) p.PersonID))
    builder.WhereBuilder.Where(PersonDescriptor, Op.Equals, person.PersonID)
    Return builder.Load(sqlConn, sqlTrans)
  End Function

  ''' <summary>
  ''' Load the PersonOtherRelationship classes for a given list of Persons
  ''' </summary>
  ''' <param name="peopleToLoadFor">The list of persons that you want to get the other relationships for</param>
  ''' <param name="sqlConn"></param>
  ''' <param name="sqlTrans"></param>
  ''' <returns></returns>
  Public Shared Overloads Function Load(peopleToLoadFor As IEnumerable(Of Person), sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As List(Of PersonOtherRelationship)
    Dim retval As New List(Of PersonOtherRelationship)
    ' Splits people into batches of 1000 by index \ 1000. For example, 2500 people give batches
    ' 0-999, 1000-1999 and 2000-2499, which means three queries. Each IN list stays well below
    ' SQL Server's limit of 2100 parameters per command.
    For Each subList In peopleToLoadFor.Select(Function(x, i) Tuple.Create(x, i)).GroupBy(Function(x) x.Item2 \ 1000).Select(Function(x) x.Select(Function(z) z.Item1).ToList()).ToList()
      ' The lookup covers every person, not just this batch, so any returned row can resolve its
      ' person. Duplicate PersonIDs make ToDictionary throw.
      Dim builder = GetLoadBuilder(peopleToLoadFor.ToDictionary(Function(p) p.PersonID))

      'Add a parameter for each person in this batch
      Dim parameters = subList.Select(Function(p, i) New SqlParameter($"@{Person.PersonIDDescriptor.DatabaseColumnName}{i.ToString}", p.PersonID))
      builder.WhereBuilder.AddParameters(parameters)
      ' Each name must match a parameter added above, or the IN clause references an undeclared
      ' parameter.
      Dim parameterNameStr As String = String.Join(",", From x In parameters Select x.ParameterName)

      'Add the where clauses to the sql
      builder.WhereBuilder.Where($"{Person.PersonIDDescriptor.DatabaseColumnName} IN ({parameterNameStr})")

      'And then load the other relationships for this batch of persons
      retval.AddRange(builder.Load(sqlConn, sqlTrans))
      builder = Nothing
    Next

    'All done - return the retval
    Return retval
  End Function
  Public Overrides Sub Validate()
    MyBase.Validate()
    ' This re-checks m_Other because loads assign it without going through the property setter.
    ValidateStringProperty(OtherDescriptor, m_Other)
  End Sub

#End Region
#Region "IsPropertyUsedInClass"
  ''' <summary>
  ''' Description2 and SameReturnRelationship are reported as used for this class, and every other
  ''' property defers to the base rule.
  ''' </summary>
  Protected Overloads Shared Function IsPropertyUsedInClass(propertyDescriptor As BusinessEntityPropertyDescriptor, intent As IsPropertyUsedIntentEnum) As Boolean
    'This is used on the mobile side to determine which columns need to be saved & loaded for entity
    If propertyDescriptor Is PersonRelationship.Description2Descriptor Then
      Return True
    ElseIf propertyDescriptor Is PersonRelationship.SameReturnRelationshipDescriptor Then
      Return True
    Else
      Return PersonRelationship.IsPropertyUsedInClass(propertyDescriptor, intent)
    End If
  End Function
#End Region
  ''' <summary>
  ''' The Static local is created once and shared by every call.
  ''' </summary>
  Public Shared Function Options() As PersonOtherRelationshipOptions
    'You can only define consts on primitve types (on MSDN) - So work around is to declare it static in a method scope so you have a single instance
    Static retval As New PersonOtherRelationshipOptions
    Return retval
  End Function
  Public Class PersonOtherRelationshipOptions
    Inherits PersonRelationshipOptions

    Protected Friend Sub New()

    End Sub

    Public Function GetDefaultRelationshipDescription() As String
      Return GetDefaultRelationshipCode(PersonRelationshipTypesEnum.Other).Field1
    End Function

  End Class

End Class
