' Links a Person to a Job as a job enquiry stored in the PersonJobEnquiry table, and loads those
' links from either side. Each Load overload first loads the entities on the other side of the
' link and indexes them by ID. It then builds a loader whose column setters attach those cached
' entities to each row. The shared GetLoadBuilder3g supplies the table name and the entity
' factory, with its two-part Guid key. Each overload adds only the column setters and the WHERE
' filter for its own side.
Imports System.Collections.Concurrent
Imports FenvoRix.Foundation

<ClassPermissionToken(PermissionCodeEnum.InquiryPermission)>
Partial Public Class PersonJobEnquiry
    Inherits JobEnquiry(Of Person)

    Public Const PERSON_JOB_ENQUIRY_DATABASE_TABLE As String = "PersonJobEnquiry"

    ''' <summary>
    ''' Descriptor for PersonID. It is also returned from GetContactIDDescriptor, so the base class
    ''' resolves its contact column through it.
    ''' </summary>
    Public Shared ReadOnly PersonIDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of PersonJobEnquiry, Guid)(Function(e) e.PersonID)

    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="PersonID")>
    Public ReadOnly Property PersonID As Guid
        Get
            ' The person ID is the generic contact ID held by the base class, shown under a
            ' person-specific name and column.
            Return ContactID
        End Get
    End Property


    Protected Overrides Function GetContactIDDescriptor() As BusinessEntityPropertyDescriptor
        Return PersonIDDescriptor
    End Function

    ''' <summary>
    ''' Private, so new instances come only from CreateNewPersonJobEnquiry or from the load
    ''' builder's factory.
    ''' </summary>
    Private Sub New()

    End Sub

    Public Shared Function CreateNewPersonJobEnquiry(person As Person, job As Job) As PersonJobEnquiry
        Return New PersonJobEnquiry() With {.Job = job, .Contact = person}
    End Function

    Protected Overrides ReadOnly Property DatabaseTableName As String
        Get
            Return PERSON_JOB_ENQUIRY_DATABASE_TABLE
        End Get
    End Property

    Protected Shared Function GetLoadBuilder3g() As SqlLoadBuilderWithContext(Of PersonJobEnquiry)
        Dim loadBuilder As SqlLoadBuilderWithContext(Of PersonJobEnquiry) = OnSiteBusinessEntityBaseWithSavePattern.GetLoadBuilder3G(Of PersonJobEnquiry)()
        loadBuilder.DatabaseTable = PERSON_JOB_ENQUIRY_DATABASE_TABLE
        ' The factory keys entities by a two-Guid data key, with JobID as the first element and
        ' PersonID as the second.
        With loadBuilder.GetAndSetEntityFactory(Of Guid, Guid)(Function() New PersonJobEnquiry, False)
            .AddDataKeyElement(Of Guid)(JobIDDescriptor, Sub(dataKey, valueFromDatabase) DirectCast(dataKey, DataKey(Of Guid)).Element1 = valueFromDatabase)
            .AddDataKeyElement(Of Guid)(PersonIDDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element2 = valueFromDatabase)
        End With
        Return loadBuilder.GetSelf
    End Function

    Public Overloads Shared Function Load(personToPopulate As Person, sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As List(Of PersonJobEnquiry)
        ' The person's jobs are loaded shallowly before the enquiry rows, because the JobID setter
        ' below resolves each row through this dictionary. ToDictionary throws if two jobs share a
        ' JobID.
        Dim jobsToPopulate As JobCollection = FenvoRix.OnSiteBusinessEntities.Job.Load(New JobLoadOptions With {.PersonJobInquirer = personToPopulate}, Workflow.LoadTypeEnum.Shallow, sqlConn, sqlTrans, Nothing)
        Dim jobDictionary As Dictionary(Of Guid, Job) = jobsToPopulate.ToDictionary(Function(j) j.JobID)

        Dim loadBuilder As SqlLoadBuilderWithContext(Of PersonJobEnquiry) = GetLoadBuilder3g()

        ' Every row already matches this person because of the WHERE filter, so the column value
        ' is ignored and the passed instance is reused.
        loadBuilder.AddColumn(Of Guid, PersonJobEnquiry)(PersonIDDescriptor, Sub(o, v) o.Contact = personToPopulate)
        ' Throws KeyNotFoundException if an enquiry row names a job that the job load above did
        ' not return.
        loadBuilder.AddColumn(Of Guid, PersonJobEnquiry)(JobIDDescriptor, Sub(o, v) o.Job = jobDictionary.Item(v))

        loadBuilder.WhereBuilder.Where(PersonIDDescriptor, Op.Equals, personToPopulate.PersonID)
        Return loadBuilder.Load(sqlConn, sqlTrans)
    End Function

    Public Overloads Shared Function Load(jobToPopulate As Job, sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As List(Of PersonJobEnquiry)
        ' Mirror of the person overload: the inquiring persons are loaded first so that each row's
        ' PersonID can be resolved to a Person instance.
        Dim personsToPopulate As List(Of Person) = Person.Load(Of Person)(sqlConn, sqlTrans, New PersonOldLoadOptions With {.InquirersForJob = jobToPopulate})
        Dim personDictionary As ConcurrentDictionary(Of Guid, Person) = personsToPopulate.ToConcurrentDictionary(Function(p) p.PersonID)

        Dim loadBuilder As SqlLoadBuilderWithContext(Of PersonJobEnquiry) = GetLoadBuilder3g

        ' Throws KeyNotFoundException if a row's PersonID is not among the persons loaded above.
        loadBuilder.AddColumn(Of Guid, PersonJobEnquiry)(PersonIDDescriptor, Sub(o, v) o.Contact = personDictionary.Item(v))
        loadBuilder.AddColumn(Of Guid, PersonJobEnquiry)(JobIDDescriptor, Sub(o, v) o.Job = jobToPopulate)

        loadBuilder.WhereBuilder.Where(JobIDDescriptor, Op.Equals, jobToPopulate.JobID)
        Return loadBuilder.Load(sqlConn, sqlTrans)
    End Function

End Class
