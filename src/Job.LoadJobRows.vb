' Builds Job entities from the rows of a SQL data reader, one job per row, with each job's address
' read from the same row. Foreign keys for client, workflow status, region and global calendar are
' resolved against lookup collections supplied by the caller. Every job is added to allLoadedJobs
' by JobID, and also to filteredJobs when its row's MeetsFilterCriteria flag is true.
' Master/sub-job links are held back until every row has been read, so a master can appear after
' its sub-jobs. Sub-jobs are then attached to their masters, and the method returns the size of
' allLoadedJobs, or 0 if cancelled.
Imports System.Xml.Serialization
Imports System.Threading
Imports FenvoRix.Foundation
Imports FenvoRix.Foundation.Messaging
Imports FenvoRix.OnSiteBusinessEntities.OfflineSyncLog
Imports FenvoRix.Foundation.Services

Partial Public Class Job

  Inherits ProductionWorkflow(Of JobActivity)

#Region " Property Descriptors "

#End Region

  ' = Persistence Code ================================================================

  ' ===================================================================================
  Private Shared Function LoadJobs(sqlReader As SqlClient.SqlDataReader,
                                   jobLoadType As LoadTypeEnum,
                                   workflowStatusDictionary As IDictionary(Of Guid, WorkflowStatus),
                                   clientDictionary As Dictionary(Of Guid, Client),
                                   filteredJobs As JobCollection,
                                   allLoadedJobs As Dictionary(Of Guid, Job),
                                   regions As List(Of Region),
                                   globalCalendars As BusinessEntityCollection(Of NonWorkDayGlobalCalendar),
                                   cancellationTokenSource As CancellationTokenSource) As Integer
    ' Lookup of global calendars by PrimaryKey; OfType skips any entry in globalCalendars that is
    ' not a NonWorkDayCalendar. ToDictionary throws ArgumentException if two calendars share a
    ' PrimaryKey, so the load fails before any row is read.
    Dim nonWorkDayGlobalCalendarsDictionary As Dictionary(Of Guid, NonWorkDayCalendar) = (From nonWorkDayGlobalCalendar In globalCalendars.OfType(Of NonWorkDayCalendar)()
                                                                                         Select nonWorkDayGlobalCalendar
                                                                                         ).ToDictionary(Function(calendar) calendar.PrimaryKey,
                                                                                                        Function(calendar) calendar
                                                                                                       )

    ' Maps each sub-job instance to the JobID of its master. Links are resolved only after the
    ' read loop, because the master's row may come later in the result set.
    Dim subJobToMasterJobRelationship As New Dictionary(Of Job, Guid)

    With sqlReader
      ' All column ordinals are resolved once, before the loop. GetOrdinal throws
      ' IndexOutOfRangeException if the query does not return a column with one of these names, so
      ' every column listed here must be present in the result set.
      Dim orDinalOfJobId As Integer = .GetOrdinal(Job.JobIDDescriptor)
      Dim orDinalOfContractNo As Integer = .GetOrdinal(Job.ContractNoDescriptor)
      Dim ordinalOfClientID As Integer = .GetOrdinal(Job.ClientDescriptor)
      Dim orDinalOfStartDate As Integer = .GetOrdinal(Workflow.StartDateDescriptor)
      Dim orDinalOfWorkflowStatus As Integer = .GetOrdinal(Workflow.WorkflowStatusDescriptor)
      Dim orDinalOfWorkflowStatusLastUpdatedBy As Integer = .GetOrdinal(Workflow.WorkflowStatusLastUpdatedByDescriptor)
      Dim orDinalOfWorkflowStatusLastUpdatedOn As Integer = .GetOrdinal(Workflow.WorkflowStatusLastUpdatedOnDescriptor)
      Dim orDinalOfRegionId As Integer = .GetOrdinal(Job.RegionDescriptor)
      Dim orDinalOfDocumentDirectoryNumber As Integer = .GetOrdinal(Job.DocumentDirectoryNumberDescriptor)
      Dim orDinalOfDuration As Integer = .GetOrdinal(Workflow.ContractDurationDescriptor)
      Dim orDinalOfContractStartDate As Integer = .GetOrdinal(Workflow.ContractStartDateDescriptor)
      Dim orDinalOfContractEndDate As Integer = .GetOrdinal(Workflow.ContractEndDateDescriptor)
      Dim orDinalOfCalculation As Integer = .GetOrdinal(Workflow.ContractCalculationDescriptor)
      Dim orDinalOfContractStartUsesTriggerActivities As Integer = .GetOrdinal(Workflow.ContractStartUsesTriggerActivitiesDescriptor)
      Dim orDinalOfContractStartIsOffset As Integer = .GetOrdinal(Workflow.ContractStartIsOffsetDescriptor)
      Dim orDinalOfContractStartOffset As Integer = .GetOrdinal(Workflow.ContractStartOffsetDescriptor)
      Dim orDinalOfContractCompareToActivity As Integer = .GetOrdinal(Workflow.ContractCompareToActivityDescriptor)
      Dim orDinalOfContractStartDateFixed As Integer = .GetOrdinal(Workflow.ContractStartDateFixedDescriptor)
      Dim orDinalOfContractDurationFixed As Integer = .GetOrdinal(Workflow.ContractDurationFixedDescriptor)
      Dim orDinalOfContractEndDateFixed As Integer = .GetOrdinal(Workflow.ContractEndDateFixedDescriptor)
      Dim orDinalOfTotalAllowance As Integer = .GetOrdinal(Workflow.ContractEotAllowanceDaysDescriptor)
      Dim orDinalOfSelectedSections As Integer = .GetOrdinal(Workflow.ContractActiveSectionsDescriptor)
      Dim orDinalOfContractValueExGST As Integer = .GetOrdinal(Job.ContractValueExGSTDescriptor)
      Dim orDinalOfContractValueIncGST As Integer = .GetOrdinal(Job.ContractValueIncGSTDescriptor)
      Dim orDinalOfMaximumActivityPreferredCompletionDate As Integer = .GetOrdinal(Job.MaximumActivityPreferredCompletionDateDescriptor)
      Dim orDinalOfGlobalCalendar As Int32 = .GetOrdinal(Workflow.GlobalCalendarDescriptor)
      Dim orDinalOfMasterJobID As Int32 = .GetOrdinal(Job.MasterJobDescriptor)
      Dim orDinalOfSubJobNumber As Int32 = .GetOrdinal(Job.SubJobNumberDescriptor)
      Dim orDinalOfDatabuildCode As Int32 = .GetOrdinal(Job.DatabuildCodeDescriptor)
      Dim orDinalOfDatabuildCompany As Int32 = .GetOrdinal(Job.DatabuildCompanyDescriptor)

      ' Gateway columns for the job itself; the address has its own gateway column further down.
      Dim orDinalOfSynchronisedByGateway As Integer = .GetOrdinal(BusinessEntityBase.SynchronisedByGatewayDescriptor)
      Dim orDinalOfGatewayProblem As Integer = .GetOrdinal(Job.GatewayProblemDescriptor)
      Dim orDinalOfGatewayWithProblem As Integer = .GetOrdinal(Job.GatewayWithProblemDescriptor)
      Dim orDinalOfSubJobRelationshipID As Integer = .GetOrdinal(Job.SubJobRelationshipDescriptor)
      Dim orDinalOfSubJobSequence As Integer = .GetOrdinal(Job.SubJobSequenceDescrpitor)

      '>>>>Address Ordinals
      Dim ordinalOfAddressPrimarayKey As Integer = .GetOrdinal(Job.AddressDescriptor)
      ' Address fields come from the same result set as the job, so the query must join each job
      ' to its address and return one row per job.
      Dim orDinalOfAddress1 As Integer = .GetOrdinal(FenvoRix.OnSiteBusinessEntities.Address.Address1Descriptor)
      Dim orDinalOfAddress2 As Integer = .GetOrdinal(FenvoRix.OnSiteBusinessEntities.Address.Address2Descriptor)
      Dim orDinalOfSuburb As Integer = .GetOrdinal(FenvoRix.OnSiteBusinessEntities.Address.SuburbDescriptor)
      Dim orDinalOfState As Integer = .GetOrdinal(FenvoRix.OnSiteBusinessEntities.Address.StateDescriptor)
      Dim orDinalOfPostCode As Integer = .GetOrdinal(FenvoRix.OnSiteBusinessEntities.Address.PostCodeDescriptor)
      Dim orDinalOfCountry As Integer = .GetOrdinal(FenvoRix.OnSiteBusinessEntities.Address.CountryDescriptor)
      Dim ordinalOfAddressLotNumber As Integer = .GetOrdinal(FenvoRix.OnSiteBusinessEntities.Address.LotNumberDescriptor)
      Dim ordinalOfAddressDpLotNumber As Integer = .GetOrdinal(FenvoRix.OnSiteBusinessEntities.Address.DpLotNumberDescriptor)
      Dim ordinalOfAddressBlockNumber As Integer = .GetOrdinal(FenvoRix.OnSiteBusinessEntities.Address.BlockNumberDescriptor)
      Dim ordinalOfAddressSectionNumber As Integer = .GetOrdinal(FenvoRix.OnSiteBusinessEntities.Address.SectionNumberDescriptor)
      Dim ordinalOfAddressPoBoxNumber As Integer = .GetOrdinal(FenvoRix.OnSiteBusinessEntities.Address.PoBoxNumberDescriptor)
      Dim orDinalOfAddressPropertyName As Integer = .GetOrdinal(FenvoRix.OnSiteBusinessEntities.Address.PropertyNameDescriptor)
      Dim orDinalOfAddressMapFriendlyName As Integer = .GetOrdinal(FenvoRix.OnSiteBusinessEntities.Address.MapFriendlyAddressDescriptor)
      ' Looked up by a separate name from orDinalOfSynchronisedByGateway, so the address and the
      ' job each read their own gateway value.
      Dim OrDinalOfAddressSynchronisedByGateway As Integer = .GetOrdinal(ADDRESS_SYNCHRONISED_BY_GATEWAY_VALUE)

      Dim orDinalOfLastUpdatedOn As Int32 = .GetOrdinal(OnSiteBusinessEntityBaseWithSavePattern.LastUpdatedOnDescriptor)
      Dim orDinalOfLastUpdatedBy As Int32 = .GetOrdinal(OnSiteBusinessEntityBaseWithSavePattern.LastUpdatedByDescriptor)
      Dim orDinalOfNextAutoVariationReference As Int32 = .GetOrdinal(Job.NextAutoVariationReferenceDescriptor)
      Dim orDinalOfHoldStartDate As Int32 = .GetOrdinal(Job.HoldStartDateDescrpitor)
      Dim orDinalOfHoldEndDate As Int32 = .GetOrdinal(Job.HoldEndDateDescrpitor)
      Dim orDinalOfHoldNote As Int32 = .GetOrdinal(Job.HoldNoteDescrpitor)
      ' A per-row flag computed by the query, not a stored job property. It decides membership of
      ' filteredJobs only; allLoadedJobs gets every row regardless.
      Dim ordinalOfMeetsFilterCriteria As Int32 = .GetOrdinal("MeetsFilterCriteria")
      While .Read()
        ' Checked once per row. On cancellation the method returns 0 at once and skips the sub-job
        ' linking below, but jobs already added to filteredJobs and allLoadedJobs stay there.
        If cancellationTokenSource IsNot Nothing AndAlso cancellationTokenSource.IsCancellationRequested Then Return 0
        Dim myJob As New Job
        myJob.BeginLoadEntity()
        myJob.LoadType = jobLoadType
        myJob.m_NextAutoVariationReference = .GetInt32(orDinalOfNextAutoVariationReference)
        myJob.m_WorkflowID = .GetGuid(orDinalOfJobId)
        myJob.ContractNo = .GetString(orDinalOfContractNo)
        ' When the client id is not in clientDictionary, TryGetValue sets its ByRef argument to
        ' Nothing, and VB then writes that back through the Client property. The job is left with
        ' no client rather than failing.
        clientDictionary.TryGetValue(.GetGuid(ordinalOfClientID), myJob.Client)
        myJob.StartDate = .GetDateTime(orDinalOfStartDate)
        ' The same rule applies here: an unknown status id leaves m_WorkflowStatus as Nothing.
        workflowStatusDictionary.TryGetValue(.GetGuid(orDinalOfWorkflowStatus), myJob.m_WorkflowStatus)
        myJob.m_WorkflowStatusLastUpdatedBy = .GetNullableString(orDinalOfWorkflowStatusLastUpdatedBy)
        Dim workflowDateLastUpdatedOn As Date? = .GetNullableDateTime(orDinalOfWorkflowStatusLastUpdatedOn)
        ' SqlDataReader returns DateTime values with an unspecified Kind, which ToLocalTime treats
        ' as UTC. This column is therefore stored as UTC and shown in local time. When it is null,
        ' the field keeps its default.
        If workflowDateLastUpdatedOn.HasValue Then myJob.m_WorkflowStatusLastUpdatedOn = workflowDateLastUpdatedOn.Value.ToLocalTime()
        myJob.m_HoldStartDate = .GetNullableDateTime(orDinalOfHoldStartDate)
        myJob.m_HoldEndDate = .GetNullableDateTime(orDinalOfHoldEndDate)
        myJob.m_HoldNote = .GetNullableString(orDinalOfHoldNote)
        ' A null region maps to EmptyRegion. A non-null id that is not in regions makes First
        ' throw InvalidOperationException, which ends the whole load. The lambda calls GetGuid
        ' again for each region it compares.
        myJob.Region = If(.IsDBNull(orDinalOfRegionId), FenvoRix.OnSiteBusinessEntities.Region.EmptyRegion, regions.First(Function(regionItem) regionItem.PrimaryKey = .GetGuid(orDinalOfRegionId)))
        Dim documentDirectoryNumber As Integer? = .GetNullableInt32(orDinalOfDocumentDirectoryNumber)
        ' Sets the Value of the existing m_DocumentDirectoryNumber object instead of replacing it.
        ' A null column leaves that object's current value unchanged.
        If documentDirectoryNumber.HasValue Then myJob.m_DocumentDirectoryNumber.Value = documentDirectoryNumber.Value
        myJob.ContractDuration = .GetNullableInt32(orDinalOfDuration)
        myJob.ContractStartDate = .GetNullableDateTime(orDinalOfContractStartDate)
        myJob.ContractEndDate = .GetNullableDateTime(orDinalOfContractEndDate)
        myJob.m_SubJobSequence = .GetNullableInt32(orDinalOfSubJobSequence)
        ' CType converts the stored integer to the enum without checking its range, so an
        ' undefined number is kept as that number.
        myJob.m_ContractCalculation = CType(.GetInt32(orDinalOfCalculation), ContractCalculationEnum)
        myJob.m_ContractStartUsesTriggerActivities = .GetNullableBoolean(orDinalOfContractStartUsesTriggerActivities)
        myJob.m_ContractStartIsOffset = .GetNullableBoolean(orDinalOfContractStartIsOffset)
        myJob.m_ContractStartOffset = .GetNullableInt32(orDinalOfContractStartOffset)
        myJob.m_ContractCompareToActivity = .GetNullableBoolean(orDinalOfContractCompareToActivity)
        myJob.m_ContractDurationFixed = .GetNullableInt32(orDinalOfContractDurationFixed)
        myJob.m_ContractStartDateFixed = .GetNullableDateTime(orDinalOfContractStartDateFixed)
        myJob.m_ContractEndDateFixed = .GetNullableDateTime(orDinalOfContractEndDateFixed)
        myJob.m_ContractActiveSections = CType(.GetInt32(orDinalOfSelectedSections), ContractActiveSectionsEnum)
        myJob.LastUpdatedBy = .GetString(orDinalOfLastUpdatedBy)
        ' Converted from UTC like the status timestamp. The hold and contract dates above are
        ' stored exactly as read, with no conversion.
        myJob.LastUpdatedOn = .GetDateTime(orDinalOfLastUpdatedOn).ToLocalTime
        myJob.ContractValueExGST = .GetDecimal(orDinalOfContractValueExGST)
        myJob.ContractValueIncGST = .GetDecimal(orDinalOfContractValueIncGST)

        ' Read with non-nullable getters, as are ContractNo, StartDate, LastUpdatedOn/By and the
        ' GST values. A null in any of these columns makes the reader throw instead of falling
        ' back to a default.
        myJob.ContractEotAllowanceDays = .GetInt32(orDinalOfTotalAllowance)
        myJob.m_EndDate = .GetDateTime(orDinalOfMaximumActivityPreferredCompletionDate)
        ' A null calendar id falls back to Guid.Empty before the lookup. Any id that is not in the
        ' calendar lookup leaves GlobalCalendar as Nothing, written back through the property like
        ' Client.
        nonWorkDayGlobalCalendarsDictionary.TryGetValue(.GetGuid(orDinalOfGlobalCalendar, Guid.Empty), myJob.GlobalCalendar)

        ' The key is the Job instance just created, so Add cannot hit a duplicate key. Only the
        ' master's id is kept here; the object link is made after the loop.
        If Not .IsDBNull(orDinalOfMasterJobID) Then subJobToMasterJobRelationship.Add(myJob, .GetGuid(orDinalOfMasterJobID))
        If Not .IsDBNull(orDinalOfSubJobNumber) Then myJob.m_SubJobNumber = .GetInt32(orDinalOfSubJobNumber)
        If Not .IsDBNull(orDinalOfSubJobRelationshipID) Then myJob.m_SubJobRelationshipID = .GetGuid(orDinalOfSubJobRelationshipID)
        ' DatabuildCode falls back to String.Empty and DatabuildCompany to Nothing. Code that
        ' checks one of them against null or empty must allow for this difference.
        myJob.DatabuildCode = .GetString(orDinalOfDatabuildCode, String.Empty)
        myJob.m_DatabuildCompany = .GetString(orDinalOfDatabuildCompany, Nothing)

        ' Both gateway values use the same GatewayApplicationEnum but come from separate columns:
        ' the gateway that synchronised the job and the gateway that reported a problem.
        myJob.SynchronisedByGateway = CType(.GetInt32(orDinalOfSynchronisedByGateway), GatewayApplicationEnum)
        myJob.GatewayProblem = .GetString(orDinalOfGatewayProblem, String.Empty)
        myJob.GatewayWithProblem = CType(.GetInt32(orDinalOfGatewayWithProblem), GatewayApplicationEnum)

        '>>>> Address 
        myJob.Address.DataKey = New DataKey(Of Guid) With {.Element1 = .GetNewElement(Of Guid)(FenvoRix.OnSiteBusinessEntities.Address.AddressIDDescriptor, sqlReader.GetGuid(ordinalOfAddressPrimarayKey))}
        myJob.Address.Address1 = .GetString(orDinalOfAddress1, Nothing)
        myJob.Address.Address2 = .GetString(orDinalOfAddress2, Nothing)
        myJob.Address.Suburb = .GetString(orDinalOfSuburb, Nothing)
        myJob.Address.State = .GetString(orDinalOfState, Nothing)
        myJob.Address.PostCode = .GetString(orDinalOfPostCode, Nothing)
        myJob.Address.Country = .GetString(orDinalOfCountry, Nothing)
        myJob.Address.LotNumber = .GetString(ordinalOfAddressLotNumber, Nothing)
        myJob.Address.DpLotNumber = .GetString(ordinalOfAddressDpLotNumber, Nothing)
        myJob.Address.BlockNumber = .GetString(ordinalOfAddressBlockNumber, Nothing)
        myJob.Address.SectionNumber = .GetString(ordinalOfAddressSectionNumber, Nothing)
        myJob.Address.PoBoxNumber = .GetString(ordinalOfAddressPoBoxNumber, Nothing)
        myJob.Address.PropertyName = .GetString(orDinalOfAddressPropertyName, Nothing)
        myJob.Address.MapFriendlyAddress = .GetString(orDinalOfAddressMapFriendlyName, Nothing)
        myJob.Address.SynchronisedByGateway = CType(.GetInt32(OrDinalOfAddressSynchronisedByGateway), GatewayApplicationEnum)

        ' Only rows flagged by the query enter filteredJobs, and they go through AddFromDataBase
        ' rather than a plain add.
        If .GetBoolean(ordinalOfMeetsFilterCriteria) Then filteredJobs.AddFromDataBase(myJob)
        ' Add throws ArgumentException if JobID is already a key. That includes jobs that were in
        ' allLoadedJobs before this call, so a repeated job aborts the load partway.
        allLoadedJobs.Add(myJob.JobID, myJob)

      End While

      ' Runs only after every row is read, so each master that is present is already in
      ' allLoadedJobs. Masters that were in allLoadedJobs before this call can be matched too.
      For Each subJobtoMasterJob As KeyValuePair(Of Job, Guid) In subJobToMasterJobRelationship
        Dim masterJob As Job = Nothing
        ' When the master id matches no loaded job, the sub-job is left unattached and no error is
        ' raised.
        If allLoadedJobs.TryGetValue(subJobtoMasterJob.Value, masterJob) Then
          masterJob.AddSubJob(subJobtoMasterJob.Key)
          ' A sub-job inherits its master's workflow calendar only when it has no parent calendar
          ' already. For example, sub-job A under master M gets A.WorkflowCalendar.ParentCalendar
          ' = M.WorkflowCalendar, but a parent calendar that is already set is kept.
          If subJobtoMasterJob.Key.WorkflowCalendar.ParentCalendar Is Nothing Then
            subJobtoMasterJob.Key.WorkflowCalendar.ParentCalendar = masterJob.WorkflowCalendar
          End If
        End If
      Next

      ' The temporary lookups are emptied and released once linking is done; nothing outside this
      ' method holds them.
      nonWorkDayGlobalCalendarsDictionary.Clear()
      nonWorkDayGlobalCalendarsDictionary = Nothing
      subJobToMasterJobRelationship.Clear()
      subJobToMasterJobRelationship = Nothing
      ' The count covers everything in allLoadedJobs, including entries the caller added before
      ' this call, not just the rows read here.
      Return allLoadedJobs.Count
    End With

  End Function

End Class
