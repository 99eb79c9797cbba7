' Records that a job's document was linked to a numbered UDF title, as one row of the
' JobDocumentDatabuildUdf table keyed by the job GUID, document GUID and title counter together.
' Loading goes through GetLoadBuilder3g, whose column setters turn the database IDs back into
' objects by looking them up in dictionaries built from collections the caller passes in. So jobs,
' titles and documents must be loaded before these rows. The two Load overloads either restrict
' rows to one job or join a filter table of jobs. Saving writes the three IDs as a composite
' primary key, and creating or deleting a row is refused while offline.
#Region " Option Statements "

Option Explicit On
Option Strict On

#End Region 'Option Statements

Imports FenvoRix.Foundation
Imports FenvoRix.Foundation.BusinessEntityUtilities
Imports FenvoRix.Foundation.BusinessEntityUtilities.DatabaseLoader

Public Class JobDocumentDatabuildUdf
  Inherits OnSiteBusinessEntityBaseWithSavePattern

  ''' <summary>
  ''' These fields have no property setters; only the public constructor or the load builder's
  ''' column setters fill them.
  ''' </summary>
  Private m_Job As Job
  Private m_Document As Document
  Private m_DocumentDatabuildUdfTitle As DocumentDatabuildUdfTitle

  Public Const JOB_DOCUMENT_DATABUILD_UDF_TABLE As String = "JobDocumentDatabuildUdf"

  Public Shared ReadOnly JobDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobDocumentDatabuildUdf, Job)(Function(x) x.Job)
  Public Shared ReadOnly DocumentDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobDocumentDatabuildUdf, Document)(Function(x) x.Document)
  Public Shared ReadOnly DocumentDatabuildUdfTitleDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobDocumentDatabuildUdf, DocumentDatabuildUdfTitle)(Function(x) x.DocumentDatabuildUdfTitle)

#Region " Constructors "

  ''' <summary>
  ''' The load factory calls this parameterless constructor and fills the fields afterwards through
  ''' the column setters.
  ''' </summary>
  Private Sub New()
    MyBase.new()
  End Sub

  Public Sub New(job As Job, document As Document, documentDatabuildUdfTitle As DocumentDatabuildUdfTitle)

    ' The arguments are stored without checks, but GetNewDataKey dereferences all three, so
    ' passing Nothing would raise a NullReferenceException there.
    Me.New()

    m_Job = job
    m_Document = document
    m_DocumentDatabuildUdfTitle = documentDatabuildUdfTitle

  End Sub

#Region " DataKey "

  ''' <summary>
  ''' The element order here (job, document, counter) and the generic types match the
  ''' AddDataKeyElement calls in GetLoadBuilder3g, so new and loaded entities build keys the same
  ''' way.
  ''' </summary>
  Protected Overrides Function GetNewDataKey() As DataKey
    Dim key As New DataKey(Of Guid, Guid, Integer)
    key.Element1 = key.GetNewElement(JobDescriptor, Job.JobID)
    key.Element2 = key.GetNewElement(DocumentDescriptor, Document.DocumentID)
    key.Element3 = key.GetNewElement(DocumentDatabuildUdfTitleDescriptor, DocumentDatabuildUdfTitle.UdfCounter)
    Return key
  End Function

#End Region 'DataKey

#End Region 'Constructors

#Region " Properties "

  ''' <summary>
  ''' Gets the Job for this JobDocumentDatabuildUdf.
  ''' </summary>
  ''' 
  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, IsForeignKey:=True, DatabaseColumnName:="JobID")>
  Public ReadOnly Property Job As Job
    Get
      Return m_Job
    End Get
  End Property

  ''' <summary>
  ''' Gets the Document for this JobDocumentDatabuildUdf.
  ''' </summary>
  ''' 
  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, IsForeignKey:=True, DatabaseColumnName:="DocumentID")>
  Public ReadOnly Property Document As Document
    Get
      Return m_Document
    End Get
  End Property

  ''' <summary>
  ''' The title is stored as its integer UdfCounter rather than a GUID, which is why the third key
  ''' element is an Integer.
  ''' </summary>
  <BusinessEntityPropertyDescriptor(SqlDbType.Int, IsForeignKey:=True, DatabaseColumnName:="UdfCounter")>
  Public ReadOnly Property DocumentDatabuildUdfTitle As DocumentDatabuildUdfTitle
    Get
      Return m_DocumentDatabuildUdfTitle
    End Get
  End Property

  Public Function GetCreatedTooltip() As String
    ' "d" gives the short date and "T" the long time in the current culture, producing three
    ' lines: a heading, the date and time, then the creator.
    Return $"Sent to Databuild:{vbCrLf}  On {CreatedOn:d} at {CreatedOn:T}{vbCrLf}  By {CreatedBy}"
  End Function

#End Region 'Properties

#Region " Database Operations "

  Protected Overrides ReadOnly Property DatabaseTableName As String
    Get
      Return JOB_DOCUMENT_DATABUILD_UDF_TABLE
    End Get
  End Property

  ''' <summary>
  ''' Creates a SqlLoadBuilder for this object.
  ''' </summary>
  ''' 
  Public Shared Function GetLoadBuilder3g(loadedJobs As IEnumerable(Of Job),
                                          allUdfTitles As IEnumerable(Of DocumentDatabuildUdfTitle),
                                          allReleventDocuments As IEnumerable(Of Document)) As SqlLoadBuilderWithContext(Of JobDocumentDatabuildUdf)

    Dim builder As SqlLoadBuilderWithContext(Of JobDocumentDatabuildUdf) = OnSiteBusinessEntityBaseWithSavePattern.GetLoadBuilder3G(Of JobDocumentDatabuildUdf)()

    builder.DatabaseTable = JOB_DOCUMENT_DATABUILD_UDF_TABLE

    ' Every entity comes from the private constructor. Its three foreign keys are assigned later
    ' by the AddColumn setters below.
    Dim loadBuilderEntityFactory = builder.GetAndSetEntityFactory(
      Of Guid, Guid, Integer)(
        Function()
          Return New JobDocumentDatabuildUdf
        End Function, False)

    ' Element1 through Element3 are filled in the same order that GetNewDataKey uses.
    loadBuilderEntityFactory.AddDataKeyElement(JobDescriptor,
      Sub(ByVal x As DataKey(Of Guid, Guid, Integer), ByVal valueFromDatabase As DataKeyElement(Of Guid))
        x.Element1 = valueFromDatabase
      End Sub)

    loadBuilderEntityFactory.AddDataKeyElement(DocumentDescriptor,
      Sub(ByVal x As DataKey(Of Guid, Guid, Integer), ByVal valueFromDatabase As DataKeyElement(Of Guid))
        x.Element2 = valueFromDatabase
      End Sub)

    loadBuilderEntityFactory.AddDataKeyElement(DocumentDatabuildUdfTitleDescriptor,
      Sub(ByVal x As DataKey(Of Guid, Guid, Integer), ByVal valueFromDatabase As DataKeyElement(Of Integer))
        x.Element3 = valueFromDatabase
      End Sub)

    ' ToDictionary throws if loadedJobs repeats a JobID. The setter throws KeyNotFoundException
    ' for any row whose job is not in loadedJobs, so the query must return only rows for passed
    ' jobs.
    Dim jobGetter = loadedJobs.
      ToDictionary(Function(x) x.JobID)
    builder.AddColumn(JobDescriptor,
                      Sub(ByVal x As JobDocumentDatabuildUdf, ByVal valueFromDatabase As Guid)
                        x.m_Job = jobGetter(valueFromDatabase)
                      End Sub)

    ' The same rules hold for titles: duplicate UdfCounter values in allUdfTitles throw, and every
    ' counter found in the table must be present.
    Dim udfTitleGetter = allUdfTitles.
      ToDictionary(Function(x) x.UdfCounter)
    builder.AddColumn(DocumentDatabuildUdfTitleDescriptor,
                      Sub(ByVal x As JobDocumentDatabuildUdf, ByVal valueFromDatabase As Integer)
                        x.m_DocumentDatabuildUdfTitle = udfTitleGetter(valueFromDatabase)
                      End Sub)

    ' Documents are grouped by ID and the first of each group is kept, so the same document passed
    ' twice does not make ToDictionary throw. For example, three entries where two share an ID
    ' give a dictionary of two.
    Dim docGetter = allReleventDocuments.
      GroupBy(Function(x) x.DocumentID).
      Select(Function(x) x.First).
      ToDictionary(Function(x) x.DocumentID)
    builder.AddColumn(DocumentDescriptor,
                      Sub(ByVal x As JobDocumentDatabuildUdf, ByVal valueFromDatabase As Guid)
                        x.m_Document = docGetter(valueFromDatabase)
                      End Sub)

    Return builder.GetSelf

  End Function

  ''' <summary>
  ''' All three columns are flagged as primary key, so the row is identified by the whole job,
  ''' document and title triple.
  ''' </summary>
  Protected Overrides Function GetSaveBuilder() As SqlBuilder
    Dim builder As SqlBuilder = MyBase.GetSaveBuilder()

    builder.AddColumn(JobDescriptor, Job.JobID).IsPrimaryKeyColumn = True
    builder.AddColumn(DocumentDatabuildUdfTitleDescriptor, DocumentDatabuildUdfTitle.UdfCounter).IsPrimaryKeyColumn = True
    builder.AddColumn(DocumentDescriptor, Document.DocumentID).IsPrimaryKeyColumn = True

    Return builder.GetSelf
  End Function

  Public Shared Function Load(forJob As Job, allUdfTitles As IEnumerable(Of DocumentDatabuildUdfTitle), sqlconn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As List(Of JobDocumentDatabuildUdf)
    ' This runs before forJob.Documents is read, so the document dictionary is built from the
    ' job's loaded documents.
    forJob.EnsureDocumentsAreLateLoaded(sqlconn, sqlTrans)
    Dim builder = GetLoadBuilder3g({forJob}, allUdfTitles, forJob.Documents)
    ' Restricting to this job means the one-entry job dictionary covers every returned row.
    builder.WhereBuilder.Where(JobDescriptor, Op.Equals, forJob.JobID)
    Return builder.Load(sqlconn, sqlTrans)
  End Function

  Public Shared Function Load(loadOptions As JobLoadOptions,
                              loadedJobs As IEnumerable(Of Job),
                              allUdfTitles As IEnumerable(Of DocumentDatabuildUdfTitle),
                              allReleventDocuments As IEnumerable(Of Document),
                              sqlconn As SqlClient.SqlConnection,
                              Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As List(Of JobDocumentDatabuildUdf)
    Dim builder = GetLoadBuilder3g(loadedJobs, allUdfTitles, allReleventDocuments)

    ' Without a filter table no join is added, so every row in the table is read. Any row whose
    ' job is missing from loadedJobs would then fail in the job lookup.
    If loadOptions.WasFilterTableCreated Then
      ' The inner join keeps only rows whose JobID appears in the filter table, matched through
      ' Job's own JobID column name.
      builder.DatabaseTableJoinQuery = $"INNER JOIN {loadOptions.FilterTableName} jf ON " &
                                       $"{builder.DatabaseTableAlias}.{JobDescriptor.DatabaseColumnName} = jf.{Job.JobIDDescriptor.DatabaseColumnName}"
    End If

    Return builder.Load(sqlconn, sqlTrans)
  End Function


  ''' <summary>
  ''' This is Shared and Shadows rather than Overrides. CreatedBy and CreatedOn count as used for
  ''' every intent, and all other descriptors are decided by the base class.
  ''' </summary>
  Protected Shared Shadows Function IsPropertyUsedInClass(propertyDescriptor As BusinessEntityPropertyDescriptor, intent As IsPropertyUsedIntentEnum) As Boolean
    If propertyDescriptor Is CreatedByDescriptor Then Return True ' This is stored in JobDocument table and never updated
    If propertyDescriptor Is CreatedOnDescriptor Then Return True ' This is stored in JobDocument table and never updated

    ' Does parent method say this field is readonly?
    Return OnSiteBusinessEntityBaseWithSavePattern.IsPropertyUsedInClass(propertyDescriptor, intent)
  End Function

  ''' <summary>
  ''' Gets the PermissionRetriever for this class.
  ''' </summary>
  Protected Overrides Function GetNewPermissionRetriever() As PermissionRetriever
    Return New JobDocumentDatabuildUdfPermissionRetriever
  End Function

  ''' <summary>
  ''' The base rules are checked first. Create and Delete fail while offline, and every other
  ''' request that the base accepts is allowed.
  ''' </summary>
  Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean
    If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then Return False

    If permissionAssister.PermissionRequest = PermissionRequestEnum.Create AndAlso OnSiteBusinessEntityBase.Connectivity.IsOffline() Then Return False
    If permissionAssister.PermissionRequest = PermissionRequestEnum.Delete AndAlso OnSiteBusinessEntityBase.Connectivity.IsOffline() Then Return False

    Return True
  End Function

#End Region 'Database Operations

#Region " Permissions "

  ''' <summary>
  ''' This maps the create and delete checks to their own permission codes, passed as the enum
  ''' member names.
  ''' </summary>
  Private Class JobDocumentDatabuildUdfPermissionRetriever
    Inherits PermissionRetriever(Of JobDocumentDatabuildUdf)

    Protected Overrides Function GetCreatePermissionId(businessEntity As JobDocumentDatabuildUdf, permissionAssister As PermissionAssister) As String
      Return PermissionCodeEnum.CreateJobDocumentDatabuildUdf.ToString()
    End Function

    Protected Overrides Function GetDeletePermissionId(businessEntity As JobDocumentDatabuildUdf, permissionAssister As PermissionAssister) As String
      Return PermissionCodeEnum.DeleteJobDocumentDatabuildUdf.ToString()
    End Function

  End Class 'JobDocumentDatabuildUdfPermissionRetriever

#End Region 'Permissions

End Class 'JobDocumentDatabuildUdf
