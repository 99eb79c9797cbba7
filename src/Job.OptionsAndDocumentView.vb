' Supplies the Job class's document permission rules, its option values read from stored domain
' codes, and a combined document view that spans a job and its related master and sub jobs.
' JobOptions reads each setting fresh from a Code fetched through
' OnSiteBusinessEntityBaseOptions.GetCode, and treats a missing value as False, 0 or the enum's
' zero member. MasterSubJobDocumentView gathers the wrapped job, its direct sub jobs and its chain
' of master jobs in its constructor, then builds its document list and email recipients from that
' set. The private Job members at the end feed message views, container view nodes and the
' late-loaded child collections, each passing the job itself to a loader.
Imports System.Data.SqlClient
Imports System.Drawing
Imports FenvoRix.Foundation

Imports data = FenvoRix.Foundation.Data

Partial Public Class Job
  Inherits ProductionWorkflow(Of JobActivity)
  Implements IMessageContainer
  Implements OfflineSyncLog.IOfflineSynchronisable
  Implements ICustomControlValueContainer
  Implements IRootDocumentContainer

#Region " Inner Classes Etc. "
  ''' <summary>
  ''' Maps a document-related permission request to a job-specific permission code, and returns
  ''' Nothing when no rule here applies.
  ''' </summary>
  Friend Class JobAndVariationDocumentPermissionAssister
    Inherits IDocumentContainer.DocumentPermissionAssister
    ''' <summary>
    ''' The checks run in a fixed order: the base class's designated code, then the GenericRead,
    ''' GenericWrite, Property and Other flags. The first match wins, so a request carrying both
    ''' GenericRead and GenericWrite for s_DocumentName gets Read_JobDocument.
    ''' </summary>
    Public Overrides Function GetPermissionCode(ByVal permissionAssister As PermissionAssister) As PermissionCodeEnum?

      Dim designatedCode = MyBase.GetPermissionCode(permissionAssister)
      ' A code already chosen by the base assister overrides every job-specific rule below.
      If designatedCode.HasValue Then Return designatedCode

      If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.GenericRead) Then
        If permissionAssister.Name = s_DocumentName Then Return PermissionCodeEnum.Read_JobDocument
      End If

      If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.GenericWrite) Then
        If permissionAssister.Name = s_DocumentName Then
          Return PermissionCodeEnum.Write_JobDocument
        ElseIf permissionAssister.Name = s_DocumentHistoricFileName Then
          Return PermissionCodeEnum.Write_JobDocumentVersion
        End If
      End If

      If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Property) Then
        If permissionAssister.Name = Document.AvailableOfflineDescriptor.Name Then
          Return PermissionCodeEnum.Write_JobDocumentAvailableOffline
        ElseIf permissionAssister.Name = Document.DocumentTypeDescriptor.Name Then
          Return PermissionCodeEnum.Write_JobDocumentType
        ElseIf permissionAssister.Name = DocumentHistoricFile.VersionDescriptor.Name Then
          Return PermissionCodeEnum.Write_JobDocumentVersionNumber
        ElseIf permissionAssister.Name = DocumentHistoricFile.NoteDescriptor.Name Then
          Return PermissionCodeEnum.Write_JobDocumentNote
        ElseIf String.Equals(permissionAssister.Name, Document.DescriptionDescriptor.Name) Then
          Return PermissionCodeEnum.Write_JobDocumentDescription
        ElseIf permissionAssister.Name = Document.IsSynchronisedWithClientPortalDescriptor.Name Then
          ' Only this property branch needs the proposed value, so the assister is cast to the
          ' property-based type to read it.
          Dim propertyBasedAssister = DirectCast(permissionAssister, PropertyPermissionAssister)
          ' If no value is proposed, no code is returned here. The request then falls through to
          ' the Other check and, failing that, to Nothing.
          If propertyBasedAssister.IsValueSet Then
            ' The code depends on the proposed value, so turning synchronisation on and turning it
            ' off can be granted separately.
            Return If(CBool(propertyBasedAssister.Value), PermissionCodeEnum.Write_JobDocumentIsSynchronised, PermissionCodeEnum.Write_JobDocumentIsNotSynchronised)
          End If
        End If
      End If

      If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Other) Then
        If permissionAssister.Name = s_DocumentTemplate_GenerateDocumentDescriptor.Name Then
          Return PermissionCodeEnum.Execute_JobDocumentTemplate_AddDocument
        ElseIf String.Equals(permissionAssister.Name, s_Unversion) Then
          Return PermissionCodeEnum.Execute_JobDocument_Unversion
        End If
      End If

      ' Nothing means this assister makes no decision, which leaves the outcome to the caller.
      Return Nothing

    End Function
  End Class

  ''' <summary>
  ''' Exposes job-related settings as typed properties. Every getter fetches its Code again on each
  ''' access rather than caching it.
  ''' </summary>
  Public Class JobOptions
    Inherits Workflow.WorkflowOptions

    ''' <summary>
    ''' Protected Friend, so instances are only made within this assembly or by derived classes.
    ''' </summary>
    Protected Friend Sub New()
      '  Intentionally Blank
    End Sub

#Region "Job Workflow Tab Display Options"
    Private ReadOnly Property ShowLateCompletionCode As Code
      Get
        Return OnSiteBusinessEntityBaseOptions.GetCode(DomainEnum.Options, OptionsDomainCodesEnum.ShowLateCompletion)
      End Get
    End Property

    Public ReadOnly Property ShowLateCompletion As Boolean
      Get
        ' An unset Boolean1 reads as False, so late completion stays hidden until the code is set.
        Return ShowLateCompletionCode.Boolean1.GetValueOrDefault
      End Get
    End Property

    Private ReadOnly Property JobHeaderDatesCode As Code
      Get
        Return OnSiteBusinessEntityBaseOptions.GetCode(DomainEnum.JobOptions, JobOptionsDomainCodesEnum.JobHeaderDates)
      End Get
    End Property

    Private ReadOnly Property JobHeaderLightsCode As Code
      Get
        Return OnSiteBusinessEntityBaseOptions.GetCode(DomainEnum.JobOptions, JobOptionsDomainCodesEnum.JobHeaderLights)
      End Get
    End Property

    Public ReadOnly Property JobHeaderTopLightOption As JobHeaderLightsEnum
      Get
        ' The stored integer is converted to the enum, so an unset Integer1 gives the enum member
        ' with value 0.
        Return JobHeaderLightsCode.Integer1.GetValueOrDefault
      End Get
    End Property

    Public ReadOnly Property JobHeaderBottomLightOption As JobHeaderLightsEnum
      Get
        Return JobHeaderLightsCode.Integer2.GetValueOrDefault
      End Get
    End Property

    Public ReadOnly Property JobHeaderDisplayedDateOption As JobHeaderDatesEnum
      Get
        Return JobHeaderDatesCode.Integer1.GetValueOrDefault
      End Get
    End Property

    Public ReadOnly Property JobEarlyLateCalculationDateOption As JobEarlyLateCalculationDatesEnum
      Get
        ' Reads Integer1 of the calculation-dates code, which is separate from the header-dates
        ' code used by JobHeaderDisplayedDateOption.
        Return JobHeaderCalculationsCode.Integer1.GetValueOrDefault
      End Get
    End Property

    Public ReadOnly Property BookedStartDateInfluencesPreferredStartDate As Boolean
      Get
        Return OnSiteBusinessEntityBaseOptions.GetCode(DomainEnum.Options, OptionsDomainCodesEnum.BookedStartDateInfluencesPreferredStartDate).Boolean1.GetValueOrDefault
      End Get
    End Property
#End Region

    Private ReadOnly Property SubJobContractNoOptionsCode As Code
      Get
        Return OnSiteBusinessEntityBaseOptions.GetCode(DomainEnum.JobOptions, JobOptionsDomainCodesEnum.SubJobContractNoOptions)
      End Get
    End Property

    Private ReadOnly Property VariationsKeyOptionsCode As Code
      Get
        Return OnSiteBusinessEntityBaseOptions.GetCode(DomainEnum.Options, OptionsDomainCodesEnum.VariationsKey)
      End Get
    End Property

    Public ReadOnly Property VariationsEnabled As Boolean
      Get
        ' Instead of reading a typed flag, this looks up the entry at 4 in the Options domain and
        ' compares its Field1 with a fixed literal, using an ordinal match.
        Return String.Equals(DomainCollection.Instance()(DomainEnum.Options)(4).Field1, "T20090310N")
      End Get
    End Property

    Private ReadOnly Property CopyJobDatabuildCodeToClientCode As Code
      Get
        Return OnSiteBusinessEntityBaseOptions.GetCode(DomainEnum.Databuild, DatabuildOptionsCodesEnum.PushJobsDBCodeToClient)
      End Get
    End Property

    Public ReadOnly Property ShouldCopyJobDatabuildCodeToClientDatabuildCode As Boolean
      Get
        Return CopyJobDatabuildCodeToClientCode.Boolean1.GetValueOrDefault
      End Get
    End Property

    Private ReadOnly Property ShowMessageAreaCode As Code
      Get
        Return OnSiteBusinessEntityBaseOptions.GetCode(DomainEnum.Options, OptionsDomainCodesEnum.ShowMessageArea)
      End Get
    End Property

    Public ReadOnly Property ShowMessageAreaForVariations As Boolean
      Get
        Return ShowMessageAreaCode.Boolean1.GetValueOrDefault
      End Get
    End Property
    Private ReadOnly Property ShouldWarnOverlappingStoppageCode As Code
      Get
        Return OnSiteBusinessEntityBaseOptions.GetCode(DomainEnum.JobOptions, JobOptionsDomainCodesEnum.WarnOverlappingStoppage)
      End Get
    End Property

    Public ReadOnly Property ShouldWarnOverlappingStoppage As Boolean
      Get
        Return ShouldWarnOverlappingStoppageCode.Boolean1.GetValueOrDefault
      End Get
    End Property

    Private ReadOnly Property ClaimableStoppagesAffectContractCode As Code
      Get
        Return OnSiteBusinessEntityBaseOptions.GetCode(DomainEnum.JobOptions, JobOptionsDomainCodesEnum.ClaimableStoppagesAffectContract)
      End Get
    End Property

    Public ReadOnly Property ShouldClaimableStoppagesAffectContract As Boolean
      Get
        Return ClaimableStoppagesAffectContractCode.Boolean1.GetValueOrDefault
      End Get
    End Property

    Private ReadOnly Property UserChangeMasterSubDefaultCode As Code
      Get
        Return OnSiteBusinessEntityBaseOptions.GetCode(DomainEnum.JobOptions, JobOptionsDomainCodesEnum.UserChangeMasterSubDefault)
      End Get
    End Property

    Public ReadOnly Property UserChangeMasterSubDefault As Boolean
      Get
        Return UserChangeMasterSubDefaultCode.Boolean1.GetValueOrDefault
      End Get
    End Property
    Public ReadOnly Property UseJobLocationsForDefectLocationSource As Boolean
      Get
        Return OnSiteBusinessEntityBaseOptions.GetCode(DomainEnum.JobOptions, JobOptionsDomainCodesEnum.DefectLocationSource).Boolean1.GetValueOrDefault
      End Get
    End Property

    Public ReadOnly Property JobContractNoCode As Code
      Get
        Dim dc = DomainCollection.Instance
        Return OnSiteBusinessEntityBaseOptions.GetCode(DomainEnum.JobOptions, JobOptionsDomainCodesEnum.GenerateContractNo)
      End Get
    End Property

    Public ReadOnly Property IncludeNonWorkDaysInContractEndDateCalculation As Boolean
      Get
        ' This is the inverse of Boolean1 on the contract number code, so an unset flag means
        ' non-work days are included.
        Return Not JobContractNoCode.Boolean1.GetValueOrDefault
      End Get
    End Property

    Public ReadOnly Property ContractNoAutomaticGenerationEnforced As Boolean
      Get
        ' Integer1 on the contract number code acts as a mode: 2 means generation is enforced.
        Return JobContractNoCode.Integer1.GetValueOrDefault = 2
      End Get
    End Property

    Public ReadOnly Property ContractNoAutomaticGenerationEnabled As Boolean
      Get
        ' Both 1 and 2 count as enabled. For example, 1 gives enabled but not enforced, while 0 or
        ' an unset value gives neither.
        Return JobContractNoCode.Integer1.GetValueOrDefault = 2 Or JobContractNoCode.Integer1.GetValueOrDefault = 1
      End Get
    End Property

    Public ReadOnly Property SubJobContractNoPadding As Integer
      Get
        Return SubJobContractNoOptionsCode.Integer2.GetValueOrDefault
      End Get
    End Property

    Public ReadOnly Property SubJobContractNoSeperator As String
      Get
        ' This is returned as stored, so it can be Nothing when Field1 is unset.
        Return SubJobContractNoOptionsCode.Field1
      End Get
    End Property

    Public ReadOnly Property IsAutomaticSubJobContractNoGenerationEnforced As Boolean
      Get
        Return SubJobContractNoOptionsCode.Boolean1.GetValueOrDefault
      End Get
    End Property

    Public ReadOnly Property GenerateJobDatabuildCode_Prefix As String
      Get
        Return GenerateJobDatabuildCodeCode.Field1
      End Get
    End Property

    Public ReadOnly Property GenerateJobDatabuildCode_Suffix As String
      Get
        Return GenerateJobDatabuildCodeCode.Field2
      End Get
    End Property

    Public ReadOnly Property GenerateJobDatabuildCode_ActiveState As JobDatabuildContractGenerationStateEnum
      Get
        Return GenerateJobDatabuildCodeCode.Integer1.GetValueOrDefault
      End Get
    End Property

    Public ReadOnly Property GenerateJobDatabuildCode_AutoGenerate As Boolean
      Get
        Return GenerateJobDatabuildCodeCode.Boolean1.GetValueOrDefault
      End Get
    End Property

    Public ReadOnly Property GenerateJobDatabuildCode_PaddingNumber As Integer
      Get
        Return GenerateJobDatabuildCodeCode.Integer2.GetValueOrDefault
      End Get
    End Property

    Public ReadOnly Property GenerateJobDatabuildCode_NextNumber As Integer
      Get
        ' Integer3 holds the next number for automatic databuild code generation.
        Return GenerateJobDatabuildCodeCode.Integer3.GetValueOrDefault
      End Get
    End Property

    ''' <summary>
    ''' Adds one to the stored next number and saves the code, using the given connection and
    ''' transaction when supplied. An unset number counts as 0, so the first call stores 1, and a
    ''' stored 41 becomes 42.
    ''' </summary>
    Public Sub GenerateJobDatabuildCode_IncrementNumber(Optional sqlConn As SqlConnection = Nothing, Optional sqlTrans As SqlTransaction = Nothing)
      GenerateJobDatabuildCodeCode.Integer3 = GenerateJobDatabuildCodeCode.Integer3.GetValueOrDefault + 1
      GenerateJobDatabuildCodeCode.Save(sqlConn, sqlTrans)
    End Sub

    Public ReadOnly Property GenerateJobDatabuildCodeCode As Code
      Get
        Return OnSiteBusinessEntityBaseOptions.GetCode(DomainEnum.Databuild, DatabuildOptionsCodesEnum.GenerateDatabuildNo)
      End Get
    End Property
    ''' <summary>
    ''' Estimates the longest generated code as prefix length plus suffix length plus padding width.
    ''' For example, prefix "AB", suffix "X" and padding 6 give 9, which is too long when MaxLength
    ''' is below 9. Len returns 0 for a Nothing string, so unset parts add nothing.
    ''' </summary>
    Friend Function IsAutomaticDatabuildOrderFormatTooLong() As Boolean
      Return Len(GenerateJobDatabuildCode_Prefix) + Len(GenerateJobDatabuildCode_Suffix) + GenerateJobDatabuildCode_PaddingNumber > DatabuildCodeDescriptor.MaxLength
    End Function

    ''' <summary>
    ''' Reports a format problem only when gateway synchronisation is on and the active state is
    ''' AutomaticGeneration. reportedError is assigned only on the failing path, so on success the
    ''' caller's variable keeps its previous value.
    ''' </summary>
    Public Function IsAutomaticDatabuildOrderFormatValid(Optional ByRef reportedError As String = Nothing) As Boolean
      If SynchronisedWithDatabuildGateway = False Or GenerateJobDatabuildCode_ActiveState <> JobDatabuildContractGenerationStateEnum.AutomaticGeneration Then
        Return True
      ElseIf IsAutomaticDatabuildOrderFormatTooLong() Then
        reportedError = $"Estimated length of a generated Job Databuild Code is longer than {DatabuildCodeDescriptor.MaxLength.ToString} characters."
        Return False
      Else
        Return True
      End If
    End Function

    Public ReadOnly Property ContractDurationDisplayIntegerFormat As String
      Get
        ' This is a .NET custom numeric format with positive, negative and zero sections. A value
        ' of 5 shows "5 Work Days" and 0 shows "Not Started", while the empty middle section makes
        ' negatives fall back to the first section.
        Return If(UseWorkDaysForContractDates, "0 Work Days;;Not Started", "0 Calendar Days;;Not Started")
      End Get
    End Property

    Public ReadOnly Property ContractDurationDisplayNullFormat As String
      Get
        Return "N/A"
      End Get
    End Property

    Public ReadOnly Property DatabuildOrdersOverviewPollingIntervalCode As Code
      Get
        Return OnSiteBusinessEntityBaseOptions.GetCode(DomainEnum.Databuild, DatabuildOptionsCodesEnum.DatabuildOrdersOverviewPollingInterval)
      End Get
    End Property

    Public ReadOnly Property DatabuildOrdersOverviewPollingInterval As Integer
      Get
        ' An unset Integer1 gives an interval of 0.
        Return DatabuildOrdersOverviewPollingIntervalCode.Integer1.GetValueOrDefault
      End Get
    End Property

    Public ReadOnly Property SyncDatabuildJobContractValuesCode As Code
      Get
        Return OnSiteBusinessEntityBaseOptions.GetCode(DomainEnum.Gateway, GatewayDomainCodesEnum.SyncDatabuildJobContractValues)
      End Get
    End Property

    Public Property ShouldSyncDatabuildJobContractValues As Boolean
      Get
        Return SyncDatabuildJobContractValuesCode.Boolean1.GetValueOrDefault
      End Get
      Set(value As Boolean)
        ' The setter only changes Boolean1 on the fetched Code. It does not save that code.
        SyncDatabuildJobContractValuesCode.Boolean1 = value
      End Set
    End Property
  End Class

#Region "OnSite Client Portal"
  Partial Public Class MasterSubJobDocumentView
    Implements IDocumentContainer
    Implements IEmailRecipientContainer
    Implements IDocumentContainerView

    ''' <summary>
    ''' Holds the same jobs as ExaminedJobs, filled at the end of the constructor.
    ''' </summary>
    Private m_JobsForIEmailComponentContainerImplementation As New List(Of Job)
    ''' <summary>
    ''' Private, so a view can only be created from a job.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' A Nothing job leaves the view with no examined jobs, no documents and an empty primary key.
    ''' </summary>
    Sub New(ByVal wrappedJob As Job)
      _WrappedJob = wrappedJob
      If WrappedJob IsNot Nothing Then
        Dim ExaminedJobsTemp As List(Of Job)

        Dim byteArrayKey As Byte() = WrappedJob.JobID.ToByteArray
        'Last byte should never be 255 as Delphi GUIDs will take account of 255 and wrap the number around jumping two higher (if no number follows) resulting a byte array of 0 for this byte value (even though it's 255 in the original var).
        Dim Byte_15 = byteArrayKey(15)
        ' Shifts only the last byte of the job's ID, so the view's key is never equal to the job's
        ' own key. For example, a last byte of 16 becomes 17, and 255 becomes 254 so the Byte
        ' range is never exceeded.
        byteArrayKey(15) = If(Byte_15 = 255, Byte_15 - 1, Byte_15 + 1)
        _PrimaryKey = New Guid(byteArrayKey)

        ExaminedJobsTemp = New List(Of Job)
        ExaminedJobsTemp.Add(WrappedJob)
        ' Only the direct sub jobs are added here, not sub jobs of sub jobs.
        ExaminedJobsTemp.AddRange(WrappedJob.SubJobs)
        Dim parentJob = WrappedJob.MasterJob
        ' Walks up the master chain until a job has no master, adding each ancestor in turn.
        Do While parentJob IsNot Nothing
          ExaminedJobsTemp.Add(parentJob)
          parentJob = parentJob.MasterJob
        Loop

        _ExaminedJobs = New System.Collections.ObjectModel.ReadOnlyCollection(Of Job)(ExaminedJobsTemp)

        _Documents = New DocumentCollection(wrappedJob)
        ' Jobs are ordered by contract number before their documents are wrapped. Distinct keeps
        ' the first wrapper for each data key, so when several jobs expose a document with the
        ' same key, the job with the lowest contract number supplies it.
        Documents.AddRange(ExaminedJobsTemp.OrderBy(Function(j) j.ContractNo).SelectMany(Function(j)
                                                                                           Dim JobDocumentWrappers = j.Documents.Select(Function(d) New JobDocumentWrapper(j, d)).ToList
                                                                                           ' All wrappers for one job begin loading before any
                                                                                           ' of them ends, so their loads are bracketed
                                                                                           ' together.
                                                                                           JobDocumentWrappers.ForEach(Sub(x) x.BeginLoadEntity())
                                                                                           JobDocumentWrappers.ForEach(Sub(x) x.EndLoadEntity())
                                                                                           Return JobDocumentWrappers
                                                                                         End Function).Distinct(IDataKeySupport.GetComparerByDataKey))
        m_JobsForIEmailComponentContainerImplementation.AddRange(ExaminedJobsTemp)
      End If
    End Sub

    Public ReadOnly Property WrappedJob As Job
    Public ReadOnly Property ExaminedJobs As System.Collections.ObjectModel.ReadOnlyCollection(Of Job)

    ''' <summary>
    ''' The view is identified by the wrapped job's alias.
    ''' </summary>
    Public Function GetAlias() As String Implements IDocumentContainer.GetAlias
      Return WrappedJob.GetAlias
    End Function

    Public ReadOnly Property PrimaryKey As Guid Implements IDocumentContainer.PrimaryKey
    Public ReadOnly Property DocumentContainerDescription As String Implements IDocumentContainer.DocumentContainerDescription
      Get
        If WrappedJob Is Nothing Then Return String.Empty
        ' The wording depends on whether the wrapped job is a master, a sub job or standalone,
        ' matching which related jobs the constructor gathered.
        If WrappedJob.IsMasterJob Then
          Return String.Format("Job Documents for Job [{0}] and all its Sub Jobs", WrappedJob.GetAlias)
        ElseIf WrappedJob.IsSubJob Then
          Return String.Format("Job Documents for Job [{0}] and its Master Job", WrappedJob.GetAlias)
        Else
          Return String.Format("Documents for Job [{0}]", WrappedJob.GetAlias)
        End If
      End Get
    End Property

    ReadOnly Property DocumentContainerId As String Implements IDocumentContainer.DocumentContainerId
      Get
        Throw New Exception("MasterSubJobDocumentView.DocumentContainerId not implimented.")
      End Get
    End Property

    ReadOnly Property DocumentContainerPrimaryKeyName As String Implements IDocumentContainer.DocumentContainerPrimaryKeyName
      Get
        Throw New Exception("MasterSubJobDocumentView.DocumentContainerPrimaryKeyName not implimented.")
      End Get
    End Property

    ReadOnly Property DocumentContainerPrefix As String Implements IDocumentContainer.DocumentContainerPrefix
      Get
        Throw New Exception("MasterSubJobDocumentView.DocumentContainerPrefix not implimented.")
      End Get
    End Property

    ReadOnly Property DocumentReferenceTable() As String Implements IDocumentContainer.DocumentReferenceTable
      Get
        Throw New Exception("MasterSubJobDocumentView.DocumentReferenceTable not implimented.")
      End Get
    End Property

#Region "Documents"
    ''' <summary>
    ''' The collection is built once in the constructor, which is why IsDocumentsInstantiated
    ''' reports True.
    ''' </summary>
    Public ReadOnly Property Documents As DocumentCollection_Base Implements IDocumentContainer.Documents
      Get
        Return _Documents
      End Get
    End Property
    Dim _Documents As DocumentCollection_Base

    Function GetDocumentDirectory() As String Implements IDocumentContainer.GetDocumentDirectory
      Throw New Exception("MasterSubJobDocumentView.GetDocumentDirectory not implimented.")
    End Function

    Function IsDocumentsInstantiated() As Boolean Implements IDocumentContainer.IsDocumentsInstantiated
      Return True
    End Function

    Function CanToggleIsSynchronisedWithClientPortal() As Boolean Implements IDocumentContainer.CanToggleIsSynchronisedWithClientPortal
      Return True
    End Function

    ''' <summary>
    ''' A new assister is returned on each call.
    ''' </summary>
    Function GetPermissionAssister() As IDocumentContainer.DocumentPermissionAssister Implements IDocumentContainer.GetPermissionAssister
      Return New MasterSubJobDocumentPermissionAssister
    End Function

    Sub EnsureDocumentsAreLateLoaded(Optional sqlConn As SqlConnection = Nothing, Optional sqlTrans As SqlTransaction = Nothing) Implements IDocumentContainer.EnsureDocumentsAreLateLoaded
      Throw New Exception("MasterSubJobDocumentView.EnsureDocumentsAreLateLoaded not implimented.")
    End Sub

#End Region

    Public ReadOnly Property IdentifyingString As String Implements IEmailRecipientContainer.IdentifyingString
      Get
        ' The wrapped job's contract number serves as this container's identifying string.
        Return WrappedJob.ContractNo
      End Get
    End Property

    ''' <summary>
    ''' Built lazily from the view's adjusted PrimaryKey under the job ID descriptor, then cached,
    ''' so it does not match the wrapped job's own key.
    ''' </summary>
    Public Property DataKey As Foundation.DataKey Implements IEmailRecipientContainer.DataKey
      Get
        If m_DataKey Is Nothing Then
          m_DataKey = New Foundation.DataKey(Of Guid)() With {
           .Element1 = DataKeyElement(Of Guid).GetElement(Job.JobIDDescriptor, PrimaryKey)}
        End If
        Return m_DataKey
      End Get
      Set(value As Foundation.DataKey)
        Throw New NotImplementedException
      End Set
    End Property
    Private m_DataKey As Foundation.DataKey(Of Guid)

    Public Function GenerateEmailRecipientsWithContainer() As IEnumerable(Of EmailRecipientWithContainer) Implements IEmailRecipientContainer.GenerateEmailRecipientsWithContainer
      ' Merges the recipients of every examined job and drops duplicates with the recipients'
      ' default equality, then returns a materialised list.
      Return ExaminedJobs.SelectMany(Function(j) j.GenerateEmailRecipientsWithContainer()).Distinct.ToList
    End Function

  End Class
#End Region

#End Region

#Region "Public vars and props"

#End Region

#Region "Private vars and properties"

#End Region

#Region "IMessageContainer"

  ''' <summary>
  ''' Delegates to the message, which builds the single container view with this job as the
  ''' container.
  ''' </summary>
  Private ReadOnly Property GetContainerViewForMessage(m As Message) As DocumentContainerView
    Get
      Return m.GetSingleContainerView(Me)
    End Get
  End Property
#End Region

#Region "IDocumentContainerView"
  ''' <summary>
  ''' Creates an identifier node labelled with the master's position, for example i = 2 gives
  ''' "Master 2", wrapping a single container view of the given master job.
  ''' </summary>
  Private ReadOnly Property CreateMasterJobViewNode(mjc As Job, i As Integer) As DocumentContainerView
    Get
      Return DocumentContainerViewNodes.GetIdenfitierNode(Me, {DocumentContainerViewSingle.GetSingleContainerView(Me, mjc)}, {MyBase.GetType()}, $"Master {i.ToString}")
    End Get
  End Property
#End Region

#Region "IEmailRecipientContainer"
  Private ReadOnly Property IsOtherJob(sj As Job) As Boolean
    Get
      'this is not adding the root job (i.e. it is always a sub job)
      Return sj IsNot Me
    End Get
  End Property

  ''' <summary>
  ''' Compares the sub job's master with this job by reference only.
  ''' </summary>
  Private ReadOnly Property HasMasterJobOtherThanThis(sj As Job) As Boolean
    Get
      Return sj.MasterJob IsNot Me
    End Get
  End Property

  ''' <summary>
  ''' This uses the same reference check as HasMasterJobOtherThanThis.
  ''' </summary>
  Private ReadOnly Property HasDifferentMasterJob(sj As Job) As Boolean
    Get
      Return sj.MasterJob IsNot Me
    End Get
  End Property
#End Region

#Region "Late Loaded Properties"
  ''' <summary>
  ''' Each loader below passes this job with the caller's connection and transaction. The
  ''' cancellation token is forwarded only by LoadPersonJobRelationships.
  ''' </summary>
  Private ReadOnly Property LoadCustomControlValues(conn As SqlConnection, trans As SqlTransaction, token As System.Threading.CancellationToken) As IEnumerable(Of CustomControlValue)
    Get
      Return CustomControlValue.Load(Me, conn, trans)
    End Get
  End Property

  Private ReadOnly Property LoadPersonJobRelationships(conn As SqlConnection, trans As SqlTransaction, token As System.Threading.CancellationToken) As IEnumerable(Of PersonJobRelationship)
    Get
      Return PersonJobRelationship.Load(Me, conn, trans, token)
    End Get
  End Property

  Private ReadOnly Property LoadJobStoppageRequests(conn As SqlConnection, trans As SqlTransaction, token As System.Threading.CancellationToken) As IEnumerable(Of JobStoppageRequest)
    Get
      Return JobStoppageRequest.Load(Me, conn, trans)
    End Get
  End Property

  Private ReadOnly Property LoadJobDocumentDatabuildUdfs(conn As SqlConnection, trans As SqlTransaction, token As System.Threading.CancellationToken) As IEnumerable(Of JobDocumentDatabuildUdf)
    Get

      ' Documents are loaded first, because the databuild UDFs loaded below are tied to this job's
      ' documents.
      EnsureDocumentsAreLateLoaded(conn, trans)

      ' The titles are loaded once and handed to the UDF loader, so every UDF can be matched
      ' against the same set.
      Dim titles = DocumentDatabuildUdfTitle.Load(conn, trans)

      Return JobDocumentDatabuildUdf.Load(Me, titles, conn, trans)

    End Get
  End Property

  Private ReadOnly Property LoadLocations(conn As SqlConnection, trans As SqlTransaction, token As System.Threading.CancellationToken) As IEnumerable(Of Location)
    Get
      Return Location.Load(New LocationLoadOptions With {.JobToLoadFor = Me}, conn, trans)
    End Get
  End Property

  Private ReadOnly Property LoadSubJobRelationship(sqlCon As SqlConnection, sqlTran As SqlTransaction, token As System.Threading.CancellationToken) As SubJobRelationship
    Get
      ' Reads the relationship ID through .Value, so the ID must be set before this loader runs.
      Return FenvoRix.OnSiteBusinessEntities.SubJobRelationship.Load(m_SubJobRelationshipID.Value, sqlCon, sqlTran)
    End Get
  End Property

  Private ReadOnly Property LoadMessages(sqlCon As SqlConnection, sqlTran As SqlTransaction, token As System.Threading.CancellationToken) As IEnumerable(Of Message)
    Get
      Return FenvoRix.OnSiteBusinessEntities.Message.Load(Me, sqlCon, sqlTran)
    End Get
  End Property

#End Region

End Class
