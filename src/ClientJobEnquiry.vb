' Links a client to a job it enquired about, stored as one row per client and job in the
' ClientJobEnquiry table, with the client held as the base class's contact. The private
' constructor means instances come from CreateNewClientJobEnquiry or from the two Load overloads.
' Each Load first fetches the other side of the link in bulk into a dictionary keyed by ID. It
' then takes a builder from GetLoadBuilder, adds column setters that either look the object up in
' that dictionary or reuse the object passed in, filters on the passed object's ID and runs on the
' given connection and optional transaction.
Imports FenvoRix.Foundation

Public Class ClientJobEnquiry
  Inherits JobEnquiry(Of Client)

  ''' <summary>
  ''' Kept private so that only the factory method and the loader's entity factory in GetLoadBuilder
  ''' can create instances.
  ''' </summary>
  Private Sub New()

  End Sub

  ''' <summary>
  ''' GetContactIDDescriptor hands this to the base class, so the base's contact ID is read and
  ''' written through the ClientID column.
  ''' </summary>
  Public Shared ReadOnly ClientIDDescriptor As BusinessEntityPropertyDescriptor =
                                                  BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ClientJobEnquiry, Guid)(Function(cje) cje.ClientID)

  Public Const CLIENT_JOB_ENQUIRY_DATABASE_TABLE As String = "ClientJobEnquiry"

#Region " Public new ClientID property "

  <BusinessEntityPropertyDescriptor(System.Data.SqlDbType.UniqueIdentifier)>
  Public Overloads ReadOnly Property ClientID As Guid
    Get
      ' The same value as the base contact's ID under a client name; Overloads hides the base
      ' member rather than overriding it.
      Return MyBase.ContactID
    End Get
  End Property

#End Region

#Region " Protected Overridable Property Descriptors "

  Protected Overrides Function GetContactIDDescriptor() As BusinessEntityPropertyDescriptor
    Return ClientJobEnquiry.ClientIDDescriptor
  End Function

#End Region

#Region " Public shared Create New Job Enquiry "

  Public Shared Function CreateNewClientJobEnquiry(ByVal client As Client, ByVal job As Job) As ClientJobEnquiry

    Dim newClientJobEnquiry As ClientJobEnquiry = New ClientJobEnquiry()
    newClientJobEnquiry.Job = job
    newClientJobEnquiry.Contact = client

    Return newClientJobEnquiry

  End Function

#End Region

#Region " Abstract Property Implementations "

  Protected Overrides ReadOnly Property DatabaseTableName As String
    Get
      Return CLIENT_JOB_ENQUIRY_DATABASE_TABLE
    End Get
  End Property

#End Region

#Region " Sql Load Methods "

  Protected Shared Function GetLoadBuilder() As SqlLoadBuilderWithContext(Of ClientJobEnquiry)

    Dim loadBuilder As SqlLoadBuilderWithContext(Of ClientJobEnquiry) = OnSiteBusinessEntityBaseWithSavePattern.GetLoadBuilder3G(Of ClientJobEnquiry)()
    loadBuilder.DatabaseTable = CLIENT_JOB_ENQUIRY_DATABASE_TABLE

    ' Each row is keyed by the pair (job ID as Element1, client ID as Element2), so one client and
    ' job pair maps to one entity.
    loadBuilder.GetAndSetEntityFactory(Of Guid, Guid)(Function() New ClientJobEnquiry,
                                                      False).
                AddDataKeyElement(Of Guid)(JobIDDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element1 = valueFromDatabase).
                AddDataKeyElement(Of Guid)(ClientIDDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element2 = valueFromDatabase)

    Return loadBuilder.GetSelf()

  End Function

  Public Shared Function Load(ByVal clientToPopulate As Client, ByVal sqlConn As SqlClient.SqlConnection, Optional ByVal sqlTrans As SQLClient.SqlTransaction = Nothing) _
                             As List(Of ClientJobEnquiry)

    Dim LoadOptions As New JobLoadOptions() With {.ClientJobInquirer = clientToPopulate}
    Dim allJobs = Job.Load(LoadOptions, Workflow.LoadTypeEnum.Shallow, sqlConn, sqlTrans)
    ' ToDictionary throws if two loaded jobs share a JobID.
    Dim jobDictionary = allJobs.ToDictionary(Function(j) j.JobID)

    Dim loadBuilder As SqlLoadBuilderWithContext(Of ClientJobEnquiry) = GetLoadBuilder()
    ' The column value is ignored: the Where filter below limits rows to this client, so every row
    ' gets the same passed-in instance.
    loadBuilder.AddColumn(Of Guid)(ClientIDDescriptor, Sub(ce, valueFromDatabase) ce.Contact = clientToPopulate)
    ' The indexer throws KeyNotFoundException if a row names a job missing from the jobs loaded
    ' above.
    loadBuilder.AddColumn(Of Guid)(JobIDDescriptor, Sub(ce, valueFromDatabase) ce.Job = jobDictionary(valueFromDatabase))
    loadBuilder.WhereBuilder.Where(ClientIDDescriptor, OpEquals, clientToPopulate.ClientID)

    Return loadBuilder.Load(sqlConn, sqlTrans)

  End Function

  Public Shared Function Load(ByVal jobToPopulate As Job, ByVal sqlConn As SqlClient.SqlConnection, Optional ByVal sqlTrans As SQLClient.SqlTransaction = Nothing) _
                             As List(Of ClientJobEnquiry)


    Dim loadOptions As New ClientOldLoadOptions() With {.InquirersForJob = jobToPopulate}

    Dim allClients = Client.Load(loadOptions, sqlConn, sqlTrans)
    Dim clientDictionary = allClients.ToDictionary(Function(c) c.ClientID)

    Dim loadBuilder As SqlLoadBuilderWithContext(Of ClientJobEnquiry) = GetLoadBuilder()
    ' The indexer throws if a row's ClientID is not among the clients loaded for this job.
    loadBuilder.AddColumn(Of Guid)(ClientIDDescriptor, Sub(ce, valueFromDatabase) ce.Contact = clientDictionary(valueFromDatabase))
    loadBuilder.AddColumn(Of Guid)(JobIDDescriptor, Sub(ce, valueFromDatabase) ce.Job = jobToPopulate)
    loadBuilder.WhereBuilder.Where(JobEnquiry(Of Client).JobIDDescriptor, OpEquals, jobToPopulate.JobID)

    Return loadBuilder.Load(sqlConn, sqlTrans)

  End Function

#End Region

End Class
