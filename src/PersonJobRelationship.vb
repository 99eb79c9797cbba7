' Represents the link between a person and a job as a persisted entity in the
' PersonJobRelationship table, keyed by the pair of person ID and job ID. Loading happens in two
' phases. GetJobReferenceLoadBuilder loads job site addresses with a nested job load, filling a
' job dictionary. GetLoadBuilder then resolves each relationship row's person and job by looking
' up their IDs in the supplied dictionaries, so those dictionaries must already hold every
' referenced ID. Save, cancel and load-completion calls are passed on to the linked job, and
' defaults come from a single shared Options instance.
Imports FenvoRix
Imports System.Collections.Concurrent
Imports FenvoRix.Foundation
Partial Public Class PersonJobRelationship
    Inherits PersonRelationship

    ''' <summary>
    ''' The linked job, set by the public constructor or by the job column callback in
    ''' GetLoadBuilder. The data key, save builder, alias and lifecycle overrides all dereference
    ''' it, so it must be set before any of them run.
    ''' </summary>
    Private m_Job As Job
    Private m_SendToClientPortal As Boolean

#Region " Database "

    Public Const SCHEMA As String = "dbo"
    Public Const PERSON_JOB_RELATIONSHIP_DATABASE_TABLE As String = "PersonJobRelationship"

    ''' <summary>
    ''' Identifies the Job property. The property's attribute maps it to the JobID column, and that
    ''' column name is put into the SQL text built below and into data key element 2.
    ''' </summary>
    Public Shared ReadOnly JobDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of PersonJobRelationship, Job)(Function(r As PersonJobRelationship) r.Job)
    Public Shared ReadOnly SendToClientPortalDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of PersonJobRelationship, Boolean)(Function(r As PersonJobRelationship) r.SendToClientPortal)
#End Region

#Region " Constructor "
    ''' <summary>
    ''' Besides storing the person and job, takes the default preferred communication group from the
    ''' shared options code.
    ''' </summary>
    Public Sub New(ByVal person As Person, ByVal job As Job)
        MyBase.New(person)
        m_Job = job

        Me.PreferredCommunicationGroup = Options().GetDefaultPreferredCommunicationGroup
    End Sub

    ''' <summary>
    ''' Used by the load factory in GetLoadBuilder. Person, job and portal flag are filled
    ''' afterwards by the column callbacks.
    ''' </summary>
    Protected Sub New()
        MyBase.New()
    End Sub
#End Region

#Region "Data Key Methods"

    ''' <summary>
    ''' Element1 is the person key and Element2 the job ID. This is the same order the factory in
    ''' GetLoadBuilder uses, so new and loaded entities produce matching keys.
    ''' </summary>
    Protected Overrides Function GetNewDataKey() As DataKey
        Dim dataKey As New DataKey(Of Guid, Guid)
        dataKey.Element1 = dataKey.GetNewElement(PersonRelationship.PersonDescriptor, Me.Person.PrimaryKey)
        dataKey.Element2 = dataKey.GetNewElement(PersonJobRelationship.JobDescriptor, Me.Job.JobID)
        Return dataKey
    End Function

#End Region

    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="JobID")>
    Public ReadOnly Property Job() As Job
        Get
            Return m_Job
        End Get
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
    Public Property SendToClientPortal() As Boolean
        <DebuggerStepThrough>
        Get
            Return m_SendToClientPortal
        End Get
        Set(ByVal value As Boolean)
            ' Assigning the current value does nothing. Otherwise OnPropertyChanging runs before
            ' the field changes and OnPropertyChanged runs after it.
            If Not Object.Equals(value, m_SendToClientPortal) Then
                MyBase.OnPropertyChanging()
                m_SendToClientPortal = value
                OnPropertyChanged(SendToClientPortalDescriptor, BusinessEntityBase.PropertyChangeBehaviourEnum.None)
            End If
        End Set
    End Property

    Public Overrides ReadOnly Property RelationshipAlias As String
        Get
            Return Me.Job.GetAlias
        End Get
    End Property

    Public Overrides ReadOnly Property RelationshipType As String
        Get
            Return "Job"
        End Get
    End Property

    Protected Overrides Function GetDefaultDescription() As String
        Return Options.GetDefaultRelationshipDescription
    End Function

    Protected Overrides Function GetEmailRelationshipSpecialAdditions(emailRecipient As EmailRecipient) As String
        Return Me.Person.CalculateEmailRecipientRelationshipDescription(emailRecipient)
    End Function

    Protected Overrides Function GetEmailSourceType() As EmailRecipient.EmailSource
        Return EmailRecipient.EmailSource.JobContact
    End Function

    Protected Overrides Function GetRelatedObjectAsContainer() As IEmailRecipientContainer
        Return Me.Job
    End Function

    ''' <summary>
    ''' Does nothing unless a save is in progress. The base state is cancelled first, then the
    ''' job's, because SaveAntecedences saves the job as part of this entity's save.
    ''' </summary>
    Protected Overrides Sub CancelSaveEntityInternal()
        If Me.IsSaving Then
            MyBase.CancelSaveEntityInternal()
            Me.Job.CancelSaveEntity()
        End If
    End Sub

    ''' <summary>
    ''' Completes the save of this entity and then of the job, only while saving, mirroring
    ''' CancelSaveEntityInternal.
    ''' </summary>
    Protected Overrides Sub EndSaveEntityInternal()
        If Me.IsSaving Then
            MyBase.EndSaveEntityInternal()
            Me.Job.EndSaveEntity()
        End If
    End Sub

    Protected Overrides Sub EndLoadEntityInternal()
        ' Either a load or a reload qualifies. Otherwise it returns without touching the base or
        ' the job.
        If Not (Me.IsLoading Or Me.IsReloading) Then
            Exit Sub
        End If

        MyBase.EndLoadEntityInternal()
        Me.Job.EndLoadEntity()
    End Sub

#Region " Data Persistence "
    Protected Overrides ReadOnly Property DatabaseTableName() As String
        Get
            Return PERSON_JOB_RELATIONSHIP_DATABASE_TABLE
        End Get
    End Property

    ''' <summary>
    ''' Builds an Address load restricted to site addresses of jobs that have at least one
    ''' relationship, optionally only for personToLoad, with a nested Job load. Loaded addresses
    ''' fill addressDictionary, which the job builder receives. Loaded jobs fill jobDictionary. The
    ''' caller runs Load on the returned builder, then passes jobDictionary to GetLoadBuilder.
    ''' Throws ArgumentNullException when jobDictionary is Nothing.
    ''' </summary>
    Public Shared Function GetJobReferenceLoadBuilder(ByVal jobDictionary As ConcurrentDictionary(Of Guid, Job), Optional ByVal personToLoad As Person = Nothing) As SqlLoadBuilderWithContext(Of Address)
        If jobDictionary Is Nothing Then
            Throw New ArgumentNullException(NameOf(jobDictionary))
        End If

        Dim addressDictionary As New ConcurrentDictionary(Of Guid, Address)
        Dim loadBuilder As SqlLoadBuilderWithContext(Of Address) = Address.GetLoadBuilder3g
        ' TryAdd keeps the first address for each ID. The join can return the same address once
        ' per job that uses it, and later duplicates are ignored.
        loadBuilder.AddColumn(Of Guid, Address)(Address.AddressIDDescriptor, Sub(address, dbValue) addressDictionary.TryAdd(dbValue, address))

        Dim joinTextBuilder = New Text.StringBuilder(256)
        joinTextBuilder.AppendLine("INNER JOIN <JobTable> j ON <Alias>.<AddressID> = j.<SiteAddress>")
        joinTextBuilder.Replace("<JobTable>", "Jobs")
        joinTextBuilder.Replace("<Alias>", loadBuilder.DatabaseTableAlias)
        joinTextBuilder.Replace("<AddressID>", Address.AddressIDDescriptor.DatabaseColumnName)
        joinTextBuilder.Replace("<SiteAddress>", ProductionWorkflow(Of JobActivity).AddressDescriptor.DatabaseColumnName)
        loadBuilder.DatabaseTableJoinQuery = joinTextBuilder.ToString

        Dim existanceTextBuilder = New Text.StringBuilder(256)
        existanceTextBuilder.AppendLine("EXISTS(SELECT NULL FROM <PersonJobRelationshipTable> pjr WHERE j.<jobJobID> = pjr.<pjrJobID> <PersonFilter>)")
        ' Must run before the <pjrPersonID> and <PersonID> replacements, because those
        ' placeholders only exist once this clause is inserted. With no person, replacing with
        ' Nothing removes the placeholder and the EXISTS stays unfiltered.
        existanceTextBuilder.Replace("<PersonFilter>", If(personToLoad Is Nothing, Nothing, "AND pjr.<pjrPersonID> = '<PersonID>' "))
        existanceTextBuilder.Replace("<PersonJobRelationshipTable>", PERSON_JOB_RELATIONSHIP_DATABASE_TABLE)
        existanceTextBuilder.Replace("<jobJobID>", Job.JobIDDescriptor.DatabaseColumnName)
        existanceTextBuilder.Replace("<pjrJobID>", PersonJobRelationship.JobDescriptor.DatabaseColumnName)
        existanceTextBuilder.Replace("<pjrPersonID>", PersonRelationship.PersonDescriptor.DatabaseColumnName)
        ' Without a person the <PersonID> placeholder was never inserted, so there is nothing to
        ' fill.
        If personToLoad IsNot Nothing Then
            existanceTextBuilder.Replace("<PersonID>", personToLoad.PersonID.ToString)
        End If
        Dim whereBuilder As New SqlWhereBuilder()
        whereBuilder.Where(existanceTextBuilder.ToString)
        loadBuilder.WhereBuilder = whereBuilder

        ' New addresses are created with New Address(False), and each is keyed by its AddressID
        ' alone.
        loadBuilder.GetAndSetEntityFactory(Of Guid)(Function() New Address(False), False).AddDataKeyElement(Of Guid)(Address.AddressIDDescriptor, Sub(ByVal dataKey As DataKey(Of Guid), ByVal valueFromDatabase As DataKeyElement(Of Guid))
                                                                                                                                                          dataKey.Element1 = valueFromDatabase
                                                                                                                                                      End Sub)

        ' The nested job builder receives addressDictionary, the same dictionary this load's
        ' address column callback fills.
        Dim jobLoadBuilder As SqlLoadBuilderWithContext(Of Job) = loadBuilder.AddLoadBuilder(Of Job)(Job.GetLoadBuilder(Nothing, addressDictionary, Nothing, Nothing, Nothing))
        Dim personFilter As String = Nothing
        ' Filters the nested job query to the same person, this time through a named SQL
        ' parameter.
        If personToLoad IsNot Nothing Then
            personFilter = $"AND pjr.{PersonRelationship.PersonDescriptor.DatabaseColumnName} = @{Person.PersonIDDescriptor.DatabaseColumnName}"
            jobLoadBuilder.WhereBuilder.AddParameter($"@{Person.PersonIDDescriptor.DatabaseColumnName}", personToLoad.PersonID)
        End If
        ' Applies the same relationship-existence condition to the job rows, against the job
        ' builder's own alias, so the jobs match the addresses loaded above.
        jobLoadBuilder.WhereBuilder.Where(
            $"EXISTS(SELECT NULL FROM {PERSON_JOB_RELATIONSHIP_DATABASE_TABLE} pjr " &
            $"WHERE {jobLoadBuilder.DatabaseTableAlias}.{Job.JobIDDescriptor.DatabaseColumnName} = " &
            $"pjr.{PersonJobRelationship.JobDescriptor.DatabaseColumnName} {personFilter})"
            )
        ' Each loaded job is collected by JobID. The first instance wins if an ID repeats.
        jobLoadBuilder.AddColumn(Of Guid, Job)(Job.JobIDDescriptor, Sub(job, dbValue) jobDictionary.TryAdd(dbValue, job))

        Return loadBuilder.GetSelf
    End Function


    ''' <summary>
    ''' The person and job callbacks index the lookups directly, so a row whose ID is missing from
    ''' personLookup or jobLookup throws KeyNotFoundException. Row filtering is left to the caller's
    ''' WhereBuilder.
    ''' </summary>
    Public Shared Function GetLoadBuilder(ByVal personLookup As IDictionary(Of Guid, Person), ByVal jobLookup As IDictionary(Of Guid, Job)) As SqlLoadBuilderWithContext(Of PersonJobRelationship)
        Dim loadBuilder As SqlLoadBuilderWithContext(Of PersonJobRelationship) = PersonRelationship.GetLoadBuilder(Of PersonJobRelationship)()
        loadBuilder.DatabaseTable = PERSON_JOB_RELATIONSHIP_DATABASE_TABLE

        Dim entityFactory As LoadBuilderEntityFactory(Of DataKey(Of Guid, Guid), PersonJobRelationship) = loadBuilder.GetAndSetEntityFactory(Of Guid, Guid)(Function() New PersonJobRelationship(), False)
        entityFactory.AddDataKeyElement(PersonRelationship.PersonDescriptor, Sub(ByVal dataKey As DataKey(Of Guid, Guid), ByVal valueFromDatabase As DataKeyElement(Of Guid))
                                                                                 dataKey.Element1 = valueFromDatabase
                                                                             End Sub)
        entityFactory.AddDataKeyElement(PersonJobRelationship.JobDescriptor, Sub(ByVal dataKey As DataKey(Of Guid, Guid), ByVal valueFromDatabase As DataKeyElement(Of Guid))
                                                                                 dataKey.Element2 = valueFromDatabase
                                                                             End Sub)

        loadBuilder.AddColumn(Of Guid, PersonJobRelationship)(PersonRelationship.PersonDescriptor, Sub(ByVal r As PersonJobRelationship, ByVal valueFromDatabase As Guid)
                                                                                                       ' Writes the fields directly rather than through
                                                                                                       ' properties, so no change notification is raised
                                                                                                       ' for person or job.
                                                                                                       r.m_Person = personLookup(valueFromDatabase)
                                                                                                   End Sub).ColumnAlias = "ContactIDAlias"
        loadBuilder.AddColumn(Of Guid, PersonJobRelationship)(PersonJobRelationship.JobDescriptor, Sub(ByVal r As PersonJobRelationship, ByVal valueFromDatabase As Guid)
                                                                                                       r.m_Job = jobLookup(valueFromDatabase)
                                                                                                   End Sub).ColumnAlias = "JobIDAlias"
        ' Unlike person and job, the portal flag goes through the property setter, so a loaded
        ' True value passes through the change-notification path.
        loadBuilder.AddColumn(Of Boolean, PersonJobRelationship)(PersonJobRelationship.SendToClientPortalDescriptor, Sub(r As PersonJobRelationship, dbValue As Boolean) r.SendToClientPortal = dbValue)

        Return loadBuilder.GetSelf
    End Function

    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        Dim saveBuilder As SqlBuilder = MyBase.GetSaveBuilder()
        ' Marking the job column as a primary-key column, alongside the base builder's columns,
        ' identifies the row by the person and job pair.
        saveBuilder.AddColumn(PersonJobRelationship.JobDescriptor, Me.Job.JobID).IsPrimaryKeyColumn = True
        saveBuilder.AddColumn(SendToClientPortalDescriptor, Me.SendToClientPortal)
        Return saveBuilder.GetSelf
    End Function

    ''' <summary>
    ''' First loads only the jobs linked to this person into jobDictionary, then the relationships
    ''' filtered by the same person ID. The relationship rows therefore only reference this person
    ''' and jobs already in the dictionary.
    ''' </summary>
    Public Overloads Shared Function Load(ByVal person As Person, ByVal sqlConn As SqlClient.SqlConnection, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As List(Of PersonJobRelationship)
        Dim jobDictionary As New ConcurrentDictionary(Of Guid, Job)
        Dim jobLoadBuilder As SqlLoadBuilderWithContext(Of Address) = GetJobReferenceLoadBuilder(jobDictionary, personToLoad:=person)
        jobLoadBuilder.Load(sqlConn, sqlTrans)

        Dim peopleDictionary As Dictionary(Of Guid, Person) = {person}.ToDictionary(Function(p) p.PersonID)
        Dim loadBuilder As SqlLoadBuilderWithContext(Of PersonJobRelationship) = GetLoadBuilder(peopleDictionary, jobDictionary)
        loadBuilder.WhereBuilder.Where(PersonRelationship.PersonDescriptor, Op.Equals, person.PersonID)
        Return loadBuilder.Load(sqlConn, sqlTrans)
    End Function

    ''' <summary>
    ''' The job reference load here is unfiltered, so it loads every job that has any relationship.
    ''' People are grouped by index \ 1000. For example, 2500 people give chunks of 1000, 1000 and
    ''' 500, each loaded by its own builder and appended in order. Empty input runs only the job
    ''' load and returns an empty list. Duplicate person IDs within one chunk make ToDictionary
    ''' throw ArgumentException.
    ''' </summary>
    Public Overloads Shared Function Load(ByVal peopleToLoadFor As IEnumerable(Of Person), ByVal sqlConn As SqlClient.SqlConnection, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As List(Of PersonJobRelationship)
        Dim jobDictionary As New ConcurrentDictionary(Of Guid, Job)
        Dim jobLoadBuilder As SqlLoadBuilderWithContext(Of Address) = GetJobReferenceLoadBuilder(jobDictionary, personToLoad:=Nothing)
        jobLoadBuilder.Load(sqlConn, sqlTrans)

        Dim results As New List(Of PersonJobRelationship)
        For Each chunk In peopleToLoadFor.Select(Function(x, i) Tuple.Create(x, i)).GroupBy(Function(x) x.Item2 \ 1000).Select(Function(x) x.Select(Function(z) z.Item1).ToList).ToList
            Dim loadBuilder As SqlLoadBuilderWithContext(Of PersonJobRelationship) = GetLoadBuilder(chunk.ToDictionary(Function(p) p.PersonID), jobDictionary)
            ' Each chunk has its own builder, so parameter names restart at @0 and never exceed
            ' @999.
            Dim params As List(Of SqlClient.SqlParameter) = chunk.Select(Function(p, i) New SqlClient.SqlParameter($"@{i.ToString}", p.PersonID)).ToList
            loadBuilder.WhereBuilder.AddParameters(params)
            ' Joins the parameter names into the IN list, for example "@0,@1,@2" for a chunk of
            ' three people.
            Dim personIDListText As String = String.Join(",", params.Select(Function(x) x.ParameterName))
            loadBuilder.WhereBuilder.Where($"{Person.PersonIDDescriptor.DatabaseColumnName} IN ({personIDListText})")

            results.AddRange(loadBuilder.Load(sqlConn, sqlTrans))
        Next

        Return results
    End Function

    Public Overloads Shared Function Load(ByVal job As Job,
        ByVal sqlConn As SqlClient.SqlConnection,
        Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing,
        Optional ByVal cancellationTokenSource As Threading.CancellationToken = Nothing
        ) As List(Of PersonJobRelationship)

        ' Loads the people linked to this job so the person lookup covers every relationship row.
        ' The job lookup holds only the passed job, which matches the job ID filter below.
        Dim people = Person.Load(Of Person)(New PersonLoadOptions With {.JobID = job.JobID}, sqlConn, sqlTrans)
        Dim peopleDictionary As Dictionary(Of Guid, Person) = people.ToDictionary(Function(p) p.PersonID)
        Dim loadBuilder As SqlLoadBuilderWithContext(Of PersonJobRelationship) = GetLoadBuilder(peopleDictionary, {job}.ToDictionary(Function(j) j.JobID))
        loadBuilder.WhereBuilder.Where(PersonJobRelationship.JobDescriptor, Op.Equals, job.JobID)
        ' The token is handed to the builder unchanged. The default value is an empty token.
        loadBuilder.CancellationToken = cancellationTokenSource
        Return loadBuilder.Load(sqlConn, sqlTrans)
    End Function

    ''' <summary>
    ''' The returned count includes the base antecedents plus whatever the job's own save reports.
    ''' </summary>
    Protected Overrides Function SaveAntecedences(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Dim rowsAffected As Integer = MyBase.SaveAntecedences(sqlConn, sqlTrans)
        rowsAffected += Me.Job.SaveEntity(sqlConn, sqlTrans)
        Return rowsAffected
    End Function

    ''' <summary>
    ''' Shadows the base shared member. PreferredCommunicationGroup and SynchronisedByGateway are
    ''' reported as used whatever the intent, and every other descriptor is decided by
    ''' PersonRelationship.
    ''' </summary>
    Protected Shared Shadows Function IsPropertyUsedInClass(ByVal propertyDescriptor As BusinessEntityPropertyDescriptor, ByVal intent As BusinessEntityBase.IsPropertyUsedIntentEnum) As Boolean
        If propertyDescriptor Is PersonRelationship.PreferredCommunicationGroupDescriptor Then Return True
        If propertyDescriptor Is BusinessEntityBase.SynchronisedByGatewayDescriptor Then Return True

        Return PersonRelationship.IsPropertyUsedInClass(propertyDescriptor, intent)
    End Function

    Private Shared Function GetGatewayTribecaInfinityUnSettableProperties() As HashSet(Of String)
        ' The static local is created once on the first call and then shared. It holds property
        ' names that may not be set while the Tribeca_Infinity gateway synchronises the entity;
        ' here that is only Description.
        Static unSettableProperties As New HashSet(Of String) From
                             {
                                PersonRelationship.DescriptionDescriptor.Name
                             }

        Return unSettableProperties
    End Function

    ''' <summary>
    ''' Base rules are checked first. Afterwards only a Set request is refused, and only when the
    ''' entity is synchronised by that gateway and the property is in the set. For example, setting
    ''' Description on such an entity returns False, while reading it or setting another property
    ''' passes.
    ''' </summary>
    Protected Overrides Function IsBusinessRuleCompliant(ByVal permissionAssister As PermissionAssister) As Boolean
        If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then Return False

        If permissionAssister.PermissionRequest = PermissionRequestEnum.Set _
            AndAlso Me.SynchronisedByGateway.Contains(GatewayApplicationEnum.Tribeca_Infinity) _
            AndAlso GetGatewayTribecaInfinityUnSettableProperties.Contains(permissionAssister.Name) Then Return False

        Return True
    End Function

#End Region

#Region "Options"
    Public Shared Function Options() As PersonJobRelationshipOptions
        ' The static local makes every caller, including each new relationship's constructor,
        ' share one options instance created on first use.
        Static optionsInstance As New PersonJobRelationshipOptions

        Return optionsInstance
    End Function

    Public Class PersonJobRelationshipOptions
        Inherits PersonRelationshipOptions

        Protected Friend Sub New()
            MyBase.New()
        End Sub

        Public Function GetDefaultRelationshipDescription() As String
            ' Uses Field1 of the default relationship code for the Job relationship type.
            Return GetDefaultRelationshipCode(PersonRelationshipTypesEnum.Job).Field1
        End Function

        Public Function GetDefaultPreferredCommunicationGroup() As PreferredCommunicationGroupEnum
            ' Reads Integer2 of the default-preferred-communication options code. A null value
            ' becomes 0 through GetValueOrDefault, which is then cast to the enum.
            Return CType(OnSiteBusinessEntityBaseOptions.GetCode(DomainEnum.Options, OptionsDomainCodesEnum.DefaultPreferredCommunication).Integer2.GetValueOrDefault, PreferredCommunicationGroupEnum)
        End Function
    End Class
#End Region

End Class
