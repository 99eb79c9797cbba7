' Links a Person to an EmailingList as a subscription stored in the PersonSubscription table, and
' loads those links from either side. GetLoadBuilder supplies the table name and a factory keyed
' by the emailing list ID and the person ID. Each Load overload loads the entities on the other
' side of the link first and indexes them by ID. Its column setters then assign the cached
' instances straight to the backing fields. The WHERE clause limits rows to the side that was
' passed in.
Imports System.Collections.Concurrent
Imports FenvoRix.Foundation

Partial Public Class PersonSubscription
    Inherits Subscription(Of Person)

    Public Const PERSON_SUBSCRIPTION_DATABASE_TABLE As String = "PersonSubscription"

    ''' <summary>
    ''' Describes ContactID. Because of the attribute on the override below, it maps to the PersonID
    ''' column.
    ''' </summary>
    Public Shared ReadOnly ContactIDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of PersonSubscription, Guid)(Function(ps) ps.ContactID)

    Private Sub New()

    End Sub

    ''' <summary>
    ''' Overridden only so that the inherited contact ID can carry the PersonID column mapping; the
    ''' value still comes from the base class.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="PersonID")>
    Public Overrides ReadOnly Property ContactID As Guid
        Get
            Return MyBase.ContactID
        End Get
    End Property

    Public Shared Function CreateNewPersonSubscription(person As Person, emailingList As EmailingList) As PersonSubscription
        ' Sets the backing fields directly rather than going through properties.
        Return New PersonSubscription() With {.m_Contact = person, .m_EmailingList = emailingList}
    End Function

    Protected Overrides ReadOnly Property DatabaseTableName As String
        Get
            Return PERSON_SUBSCRIPTION_DATABASE_TABLE
        End Get
    End Property

    Protected Shared Function GetLoadBuilder() As SqlLoadBuilderWithContext(Of PersonSubscription)
        Dim loadBuilder As SqlLoadBuilderWithContext(Of PersonSubscription) = Subscription(Of Person).GetLoadBuilder(Of PersonSubscription)()
        loadBuilder.DatabaseTable = PERSON_SUBSCRIPTION_DATABASE_TABLE
        ' The data key uses the emailing list ID as its first element and the person ID as its
        ' second.
        With loadBuilder.GetAndSetEntityFactory(Of Guid, Guid)(Function() New PersonSubscription, False)
            .AddDataKeyElement(Of Guid)(EmailingListIDDescriptor, Sub(dataKey, valueFromDatabase) DirectCast(dataKey, DataKey(Of Guid)).Element1 = valueFromDatabase)
            .AddDataKeyElement(Of Guid)(ContactIDDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element2 = valueFromDatabase)
        End With
        Return loadBuilder.GetSelf
    End Function

    Public Overloads Shared Function Load(personToPopulate As Person, sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As List(Of PersonSubscription)
        ' Emailing lists are loaded before the subscription rows, because the EmailingListID
        ' setter below looks each row up in this dictionary.
        Dim emailingListsToPopulate As EmailingListCollection = FenvoRix.OnSiteBusinessEntities.EmailingList.Load(sqlConn, sqlTrans)
        Dim emailingListsDictionary As Dictionary(Of Guid, EmailingList) = emailingListsToPopulate.ToDictionary(Function(el) el.EmailingListID)

        Dim loadBuilder As SqlLoadBuilderWithContext(Of PersonSubscription) = GetLoadBuilder()
        ' The WHERE filter guarantees the row belongs to this person, so the column value is
        ' unused.
        loadBuilder.AddColumn(Of Guid, PersonSubscription)(ContactIDDescriptor, Sub(ps, v) ps.m_Contact = personToPopulate)
        ' Throws KeyNotFoundException if a subscription references an emailing list that
        ' EmailingList.Load did not return.
        loadBuilder.AddColumn(Of Guid, PersonSubscription)(EmailingListIDDescriptor, Sub(ps, v) ps.m_EmailingList = emailingListsDictionary.Item(v))

        loadBuilder.WhereBuilder.Where(ContactIDDescriptor, Op.Equals, personToPopulate.PersonID)
        Return loadBuilder.Load(sqlConn, sqlTrans)
    End Function

    Public Overloads Shared Function Load(emailingListToPopulate As EmailingList, sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As List(Of PersonSubscription)
        ' The persons subscribed to this list are loaded first, so that each row's person ID can
        ' be resolved through the dictionary.
        Dim personsToPopulate As List(Of Person) = Person.Load(Of Person)(sqlConn, sqlTrans, New PersonOldLoadOptions With {.EmailingList = emailingListToPopulate})
        Dim personDictionary As ConcurrentDictionary(Of Guid, Person) = personsToPopulate.ToConcurrentDictionary(Function(p) p.PersonID)

        Dim loadBuilder As SqlLoadBuilderWithContext(Of PersonSubscription) = GetLoadBuilder()
        ' Throws KeyNotFoundException if a row's person ID is not among the persons loaded above.
        loadBuilder.AddColumn(Of Guid, PersonSubscription)(ContactIDDescriptor, Sub(ps, v) ps.m_Contact = personDictionary.Item(v))
        loadBuilder.AddColumn(Of Guid, PersonSubscription)(EmailingListIDDescriptor, Sub(ps, v) ps.m_EmailingList = emailingListToPopulate)

        loadBuilder.WhereBuilder.Where(EmailingListIDDescriptor, Op.Equals, emailingListToPopulate.EmailingListID)
        Return loadBuilder.Load(sqlConn, sqlTrans)
    End Function

End Class
