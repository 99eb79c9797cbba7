' Loads service providers that match a filter in one batched database read, and saves or deletes a
' provider together with its linked rows. Load first writes the matching IDs into a table
' variable. It then attaches sub-loaders for service type links, statutory requirements, messages
' and work addresses, each joined to that table. Row callbacks gather their results in concurrent
' dictionaries and bags, and these are linked to the loaded providers after the read. SaveDeleted
' clears every child collection before the base delete runs. SaveDependencies runs the base save
' first, then each child collection whose backing field is set.
Option Strict On

Imports FenvoRix.Foundation
Imports System.Text
Imports System.Data.SqlClient
Imports System.Collections.Concurrent
Imports System.Threading
Imports FenvoRix.OnSiteInterfaces
Imports FenvoRix.Configuration

Partial Public Class ServiceProvider
  Inherits Organisation
  Implements IEmailRecipientContainer, IRootDocumentContainer
#Region "Public Methods"

  ''' <summary>
  ''' Loads a BusinessEntityCollection of type ServiceProvider from the database based on the asserted filter.
  ''' </summary>
  ''' <param name="filter">The filter for loading the ServiceProviders (should not be null).</param>
  ''' <param name="sqlConn">The SqlConnection to the database.</param>
  ''' <param name="sqlTrans">Optional parameter containing the SqlTransaction reference if the load is to be performed under a transactional context.</param>
  ''' <returns>A BusinessEntityCollection of ServiceProviders.</returns>
  Protected Overloads Shared Function Load(Of TServiceProvider As {ServiceProvider, New})(ByVal filter As ServiceProviderDatabaseFilter, sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing, Optional cancellationToken As CancellationToken = Nothing) As BusinessEntityCollection(Of TServiceProvider)
#Region "Local Variables"

    Dim loadedServiceProviders_Collection As BusinessEntityCollection(Of TServiceProvider)

#End Region

#Region "Process"

    ' Every cached ServiceType keyed by primary key, so service type link rows can be matched to
    ' objects without another query. It is rebuilt further down if a link names a type that is not
    ' in the cache.
    Dim serviceTypesByID As Dictionary(Of Guid, ServiceType) = DataContext.GetEntities(Of ServiceType)().ToDictionary(Of Guid)(Function(st) st.PrimaryKey)

    loadedServiceProviders_Collection = New BusinessEntityCollection(Of TServiceProvider)
    ' Filled by the main provider column callback as each provider row is read. The message loader
    ' and the address constructor function look providers up here by ID, so both depend on the
    ' provider already being in this dictionary.
    Dim ServiceProvidersById As New ConcurrentDictionary(Of Guid, ServiceProvider)
    Dim CustomControlValueContainers As New ConcurrentDictionary(Of DataKey, ICustomControlValueContainer)
    ' Collects one loader per service type link row during the read. They are matched to providers
    ' only after the load finishes, because the providers are not in the returned collection until
    ' then.
    Dim serviceTypeReferenceLoaders As New ConcurrentBag(Of ServiceProviderServiceTypeReferenceLoader)
    ' Pairs of ServiceProviderID and StatutoryRequirement gathered during the read and attached to
    ' their providers after it.
    Dim StatutoryRequirements2 As New ConcurrentBag(Of KeyValuePair(Of Guid, StatutoryRequirement))

    Dim loadDatabuilder As NewOnSiteSqlLoadBuilder(Of TServiceProvider) = GetLoadBuilder(Of TServiceProvider)(sqlConn, sqlTrans)

    ' Every sub-loader below joins to this table variable, so it must be declared before the
    ' INSERT that fills it and before any loader query runs.
    loadDatabuilder.PreLoadQueryBuilder.AddQuery("DECLARE @FilteredServiceProviders TABLE (ServiceProviderID uniqueidentifier NOT NULL)")
    Dim filterSqlBuilder As New StringBuilder(1024)


    'Filter on ID (if specified)
    filterSqlBuilder.AppendLine("INSERT @FilteredServiceProviders")
    filterSqlBuilder.AppendLine("SELECT ServiceProviderID ")
    filterSqlBuilder.AppendLine("FROM   ServiceProvider ")
    ' The always-true condition lets every optional filter start with AND. If no filter is set,
    ' every ServiceProvider row is inserted into the table variable.
    filterSqlBuilder.AppendLine("WHERE  (1 = 1) ")
    If filter.ServiceProviderID.HasValue Then
      filterSqlBuilder.AppendLine("AND ServiceProviderID = @ServiceProviderID")
      ' Each optional filter adds both its SQL text and its matching parameter to the pre-load
      ' builder, so the parameter exists only when its clause is present.
      loadDatabuilder.PreLoadQueryBuilder.AddParameter("@ServiceProviderID", filter.ServiceProviderID.Value)
    End If

    'Filter on WorkflowTemplateID (if specified)
    If filter.WorkflowTemplateID.HasValue Then
      filterSqlBuilder.AppendLine("AND EXISTS (SELECT NULL ")
      filterSqlBuilder.AppendLine("            FROM   WorkflowTemplateActivity AS wta ")
      filterSqlBuilder.AppendLine("            WHERE  (wta.WorkflowTemplateID = @WorkflowTemplateID) AND (wta.ServiceProviderID = ServiceProvider.ServiceProviderID)) ")

      loadDatabuilder.PreLoadQueryBuilder.AddParameter("@WorkflowTemplateID", filter.WorkflowTemplateID.Value)
    End If

    'Filter on JobID (if specified)
    'Also catches the service providers on forward charge or back charge activities
    If filter.JobID.HasValue Then
      filterSqlBuilder.AppendLine("AND (EXISTS(SELECT NULL ")
      filterSqlBuilder.AppendLine("            FROM Jobs j")
      filterSqlBuilder.AppendLine("                 INNER JOIN JobActivity ja ON ja.JobID = j.JobID")
      filterSqlBuilder.AppendLine("            WHERE (ServiceProvider.ServiceProviderID = ja.ServiceProviderID OR")
      filterSqlBuilder.AppendFormat("                   ServiceProvider.{0} = ja.{1}) AND", ServiceProviderIDDescriptor.DatabaseColumnName, DefectActivity.BackChargedServiceProviderDescriptor.DatabaseColumnName).AppendLine()
      filterSqlBuilder.AppendFormat("                  j.JobId = @JobID)", Job.JobIDDescriptor.DatabaseColumnName).AppendLine()
      filterSqlBuilder.AppendLine("     OR ")
      filterSqlBuilder.AppendLine("     EXISTS(SELECT NULL ")
      filterSqlBuilder.AppendLine("            FROM Jobs j")
      filterSqlBuilder.AppendLine("                 INNER JOIN JobActivity ja ON ja.JobID = j.JobId ")
      filterSqlBuilder.AppendLine("                 INNER JOIN JobActivityMessage jam ON jam.ActivityID = ja.ActivityID ")
      filterSqlBuilder.AppendLine("                 INNER JOIN [Message] m on m.MessageID = jam.MessageID ")
      filterSqlBuilder.AppendLine("            WHERE ServiceProvider.ServiceProviderID = m.ServiceProviderID AND j.JobId = @JobID))")
      loadDatabuilder.PreLoadQueryBuilder.AddParameter("@JobID", filter.JobID.Value)
    End If

    'Filter on Person (if specified)
    If filter.Person IsNot Nothing Then
      filterSqlBuilder.AppendLine("AND EXISTS(SELECT NULL ")
      filterSqlBuilder.AppendLine("            FROM <PersonTable> p")
      filterSqlBuilder.AppendLine("                 INNER JOIN <PersonWorkflowTable> pw ON p.<PersonID> = pw.<Person>")
      filterSqlBuilder.AppendLine("                 INNER JOIN <PersonActivityTable> pa ON pw.<PersonWorkflowID> = pa.<PersonWorkflow>")
      filterSqlBuilder.AppendLine("            WHERE <ServiceProviderTable>.<ServiceProviderID> = pa.<PersonActivityServiceProvider> AND p.<PersonID> = @<PersonID>)")

      ' Placeholders are replaced across the whole builder, not just the clause added above. Each
      ' full token, including its angle brackets, is distinct, so "<PersonID>" and "<Person>" do
      ' not overlap.
      filterSqlBuilder.Replace("<PersonTable>", "Person")
      filterSqlBuilder.Replace("<PersonID>", Person.PersonIDDescriptor.DatabaseColumnName)
      filterSqlBuilder.Replace("<Person>", PersonWorkflow.PersonDescriptor.DatabaseColumnName)
      filterSqlBuilder.Replace("<PersonWorkflowTable>", "PersonWorkflow")
      filterSqlBuilder.Replace("<PersonWorkflowID>", ContactWorkflow.WorkflowIDDescriptor.DatabaseColumnName)
      filterSqlBuilder.Replace("<PersonWorkflow>", PersonActivity.PersonWorkflowDescriptor.DatabaseColumnName)
      filterSqlBuilder.Replace("<PersonActivityTable>", "PersonActivity")
      filterSqlBuilder.Replace("<PersonActivityServiceProvider>", Activity.ServiceProviderDescriptor.DatabaseColumnName)
      filterSqlBuilder.Replace("<ServiceProviderTable>", ServiceProvider.SERVICE_PROVIDER_DATABASE_TABLE)
      filterSqlBuilder.Replace("<ServiceProviderID>", ServiceProviderIDDescriptor.DatabaseColumnName)
      ' The parameter name is "@" followed by the person ID column name, which is exactly what
      ' "@<PersonID>" becomes after the replacement above.
      loadDatabuilder.PreLoadQueryBuilder.AddParameter("@" & Person.PersonIDDescriptor.DatabaseColumnName, filter.Person.PrimaryKey)
    End If

    'Filter on Client (if specified)
    If filter.Client IsNot Nothing Then
      filterSqlBuilder.AppendLine("AND EXISTS(SELECT NULL ")
      filterSqlBuilder.AppendLine("            FROM <ClientTable> c")
      filterSqlBuilder.AppendLine("                 INNER JOIN <ClientWorkflowTable> cw ON c.<ClientID> = cw.<Client>")
      filterSqlBuilder.AppendLine("                 INNER JOIN <ClientActivityTable> ca ON cw.<ClientWorkflowID> = ca.<ClientWorkflow>")
      ' Mirrors the Person filter: a provider passes when any ClientActivity under any workflow of
      ' the given client names it as provider.
      filterSqlBuilder.AppendLine("            WHERE <ServiceProviderTable>.<ServiceProviderID> = ca.<ClientActivityServiceProvider> AND c.<ClientID> = @<ClientID>)")

      filterSqlBuilder.Replace("<ClientTable>", "Client")
      filterSqlBuilder.Replace("<ClientID>", Client.ClientIDDescriptor.DatabaseColumnName)
      filterSqlBuilder.Replace("<Client>", ClientWorkflow.ClientDescriptor.DatabaseColumnName)
      filterSqlBuilder.Replace("<ClientWorkflowTable>", "ClientWorkflow")
      filterSqlBuilder.Replace("<ClientWorkflowID>", ContactWorkflow.WorkflowIDDescriptor.DatabaseColumnName)
      filterSqlBuilder.Replace("<ClientWorkflow>", ClientActivity.ClientWorkflowDescriptor.DatabaseColumnName)
      filterSqlBuilder.Replace("<ClientActivityTable>", "ClientActivity")
      filterSqlBuilder.Replace("<ClientActivityServiceProvider>", Activity.ServiceProviderDescriptor.DatabaseColumnName)
      filterSqlBuilder.Replace("<ServiceProviderTable>", ServiceProvider.SERVICE_PROVIDER_DATABASE_TABLE)
      filterSqlBuilder.Replace("<ServiceProviderID>", ServiceProviderIDDescriptor.DatabaseColumnName)
      ' As with the person filter, the parameter name matches "@<ClientID>" after replacement.
      loadDatabuilder.PreLoadQueryBuilder.AddParameter("@" & Client.ClientIDDescriptor.DatabaseColumnName, filter.Client.PrimaryKey)
    End If

    'Filter on MessageContainer (if specified)
    If filter.MessageContainer IsNot Nothing Then
      filterSqlBuilder.AppendLine("AND ")
      filterSqlBuilder.AppendLine("EXISTS(SELECT NULL ")
      filterSqlBuilder.AppendLine("       FROM <MessageTable> m")
      filterSqlBuilder.AppendLine("            INNER JOIN <MessageReferenceTable> mr ON m.<MessageID> = mr.<MessageID>")
      filterSqlBuilder.AppendLine("       WHERE m.<MessageServiceProvider> = ServiceProvider.<ServiceProviderID> AND mr.<ReferencePrimaryKey> = @<ReferencePrimaryKey>)")

      filterSqlBuilder.Replace("<MessageTable>", "[Message]")
      ' The reference table and its key column come from the filter's message container, so one
      ' clause serves any kind of container that links messages.
      filterSqlBuilder.Replace("<MessageReferenceTable>", filter.MessageContainer.MessageReferenceTable)
      filterSqlBuilder.Replace("<MessageID>", Message.MessageIDDescriptor.DatabaseColumnName)
      filterSqlBuilder.Replace("<MessageServiceProvider>", Message.ServiceProviderDescriptor.DatabaseColumnName)
      filterSqlBuilder.Replace("<ServiceProviderID>", ServiceProviderIDDescriptor.DatabaseColumnName)
      filterSqlBuilder.Replace("<ReferencePrimaryKey>", filter.MessageContainer.MessageContainerPrimaryKeyName)
      ' The parameter is named after the container's primary key column, which matches the
      ' "@<ReferencePrimaryKey>" token after replacement.
      loadDatabuilder.PreLoadQueryBuilder.AddParameter("@" & filter.MessageContainer.MessageContainerPrimaryKeyName, filter.MessageContainer.PrimaryKey)
    End If

    'Filter on ServiceProviderIDs (if specified)
    If filter.ServiceProviderIDs IsNot Nothing AndAlso filter.ServiceProviderIDs.Any Then
      ' Builds one numbered parameter per ID. For three IDs this gives "AND (ServiceProviderID IN
      ' (@SPID0, @SPID1, @SPID2))", with parameters @SPID0 to @SPID2 bound in the same order. A
      ' Nothing or empty list adds no clause at all.
      filterSqlBuilder.Append("AND (ServiceProviderID IN (")
      For i As Integer = 0 To filter.ServiceProviderIDs.Count - 1
        If i > 0 Then
          filterSqlBuilder.Append(", ")
        End If
        filterSqlBuilder.Append("@SPID").Append(i.ToString())
        loadDatabuilder.PreLoadQueryBuilder.AddParameter("@SPID" & i.ToString(), filter.ServiceProviderIDs(i))
      Next
      filterSqlBuilder.AppendLine("))")
    End If

    ' The service type link loader reads rows of the provider-to-service-type link table for the
    ' filtered providers only, through the join set below.
    Dim serviceTypeLoader = loadDatabuilder.AddLoadBuilder(Of ServiceProviderServiceTypeReferenceLoader)(ServiceProviderServiceTypeReferenceLoader.GetLoadBuilder())
    serviceTypeLoader.EndLoadEntity = False
    serviceTypeLoader.SqlTableAlias = "spst"
    ' The callback stores the provider ID on the link loader and keeps the loader for matching
    ' after the read.
    serviceTypeLoader.AddColumn(Of Guid)(ServiceProviderIDDescriptor, Sub(loader, value)
                                                                        loader.ServiceProviderID = value
                                                                        serviceTypeReferenceLoaders.Add(loader)
                                                                      End Sub)
    serviceTypeLoader.SqlTableJoinQuery = String.Format("INNER JOIN @FilteredServiceProviders fsp on fsp.ServiceProviderID = {0}.ServiceProviderID", serviceTypeLoader.SqlTableAlias)
    ' Clearing the local variable does not remove the builder, since loadDatabuilder still holds
    ' it.
    serviceTypeLoader = Nothing


    Dim srBuilder As NewSqlLoadBuilder(Of StatutoryRequirement)
    ' Statutory requirement rows are read only when the filter asks for them, and are collected as
    ' pairs keyed by their provider ID.
    If filter.LoadStatutoryRequirements Then
      srBuilder = loadDatabuilder.AddLoadBuilder(Of StatutoryRequirement)(StatutoryRequirement.GetLoadBuilder(Of StatutoryRequirement)())
      srBuilder.EndLoadEntity = False
      srBuilder.SqlTableAlias = "spsr"
      srBuilder.AddColumn(Of Guid)(StatutoryRequirement.ServiceProviderIDDescriptor, Sub(loader, value)
                                                                                       StatutoryRequirements2.Add(New KeyValuePair(Of Guid, StatutoryRequirement)(value, loader))
                                                                                     End Sub)
      srBuilder.SqlTableJoinQuery = String.Format("INNER JOIN @FilteredServiceProviders fsp on fsp.ServiceProviderID = {0}.ServiceProviderID", srBuilder.SqlTableAlias)
      srBuilder = Nothing
    End If

    Dim messageLoaderBuilder As NewSqlLoadBuilder(Of Message)
    Dim messageSqlBuilder As StringBuilder
    ' Messages are read only when TServiceProvider uses the Messages property for save and the
    ' filter asks for them. The message loader is given ServiceProvidersById so it can reach the
    ' loaded providers.
    If BusinessEntityBase.IsPropertyUsedInClass(GetType(TServiceProvider), Contact.MessagesDescriptor, BusinessEntityBase.IsPropertyUsedIntentEnum.UsedForSave) And filter.LoadMessages Then
      messageLoaderBuilder = loadDatabuilder.AddLoadBuilder(Of Message)(Message.GetLoadBuilder(Of Message)(ServiceProvidersById))
      messageLoaderBuilder.EndLoadEntity = False
      messageLoaderBuilder.SqlTableAlias = "m"
      ' The provider ID is read from the link table alias spm under its own alias, so it does not
      ' clash with columns of the message table itself.
      Dim idColDef As NewSqlLoadBuilder(Of Message).SqlLoadBuilderColumn = messageLoaderBuilder.AddColumn(Of Guid)(ServiceProviderIDDescriptor, Sub(loader, value) loader.ParentServiceProviderID = value)
      idColDef.ColumnAlias = "ParentServiceProviderID"
      idColDef.TableAlias = "spm"

      messageSqlBuilder = New StringBuilder(256)
      messageSqlBuilder.AppendLine()
      ' Messages reach the filtered providers through the ServiceProviderMessage link table. The
      ' result is "INNER JOIN ServiceProviderMessage spm on m.MessageID = spm.MessageID" followed
      ' by the join to @FilteredServiceProviders.
      messageSqlBuilder.AppendFormat("INNER JOIN {0} spm on {1}.MessageID = spm.MessageID", "ServiceProviderMessage", messageLoaderBuilder.SqlTableAlias)
      messageSqlBuilder.AppendLine()
      messageSqlBuilder.Append("INNER JOIN @FilteredServiceProviders fsp ON spm.ServiceProviderID = fsp.ServiceProviderID")

      messageLoaderBuilder.SqlTableJoinQuery = messageSqlBuilder.ToString()
      messageLoaderBuilder = Nothing
    End If

    'Setup the address load for the service providers. This address is a work around
    'for version 2.0.2.5 in terms of allowing the auto postcode update to be working for 
    'the existing service providers data. In the next version, the postcode should not be 
    'placed in the organisation as simple property.
    Dim addressLoaderBuilder As NewSqlLoadBuilder(Of Address) = loadDatabuilder.AddLoadBuilder(Of Address)(Address.GetLoadBuilder)
    addressLoaderBuilder.EndLoadEntity = False
    addressLoaderBuilder.BusinessEntityConstructorFunction = Nothing
    ' Address rows do not create new Address objects. The provider ID read from alias sp selects
    ' the provider's own work address through GetAddress, so each row fills that object in place.
    ' A provider ID that is missing from ServiceProvidersById makes the indexer throw.
    addressLoaderBuilder.SetBusinessEntityConstructorFunction(Of Guid)(ServiceProviderIDDescriptor, Function(value As Guid) GetAddress(ServiceProvidersById(value))).TableAlias = "sp"

    Dim addressSqlBuilder As New StringBuilder(128)
    ' Links each address to the provider row whose work address column holds its address ID, then
    ' limits it to the filtered providers.
    addressSqlBuilder.AppendFormat("INNER JOIN {0} sp ON {1}.{2} = sp.{3}", ServiceProvider.SERVICE_PROVIDER_DATABASE_TABLE, addressLoaderBuilder.SqlTableAlias, Address.AddressIDDescriptor.DatabaseColumnName, Contact.WorkAddressDescriptor.DatabaseColumnName).AppendLine()
    addressSqlBuilder.AppendFormat("INNER JOIN @FilteredServiceProviders fsp ON sp.{0} = fsp.{0}", ServiceProviderIDDescriptor.DatabaseColumnName)
    addressLoaderBuilder.SqlTableJoinQuery = addressSqlBuilder.ToString()
    addressLoaderBuilder = Nothing

    ' The INSERT that fills the table variable is queued after the DECLARE added at the start, so
    ' the table exists before it is filled.
    loadDatabuilder.PreLoadQueryBuilder.AddQuery(filterSqlBuilder.ToString())

    'Create the loader for the ServiceProvider class
    loadDatabuilder.EndLoadEntity = False
    loadDatabuilder.SqlTableAlias = "sp"
    loadDatabuilder.AddColumn(Of Guid)(ServiceProviderIDDescriptor, Sub(servProv, value)
                                                                      ' TryAdd keeps the first object stored for an ID and
                                                                      ' ignores any later one with the same key.
                                                                      ServiceProvidersById.TryAdd(value, servProv)
                                                                    End Sub)
    loadDatabuilder.SqlTableJoinQuery = String.Format("INNER JOIN @FilteredServiceProviders fsp on fsp.ServiceProviderID = {0}.ServiceProviderID", loadDatabuilder.SqlTableAlias)
    loadDatabuilder.CancellationToken = cancellationToken

    'Now perform the load
    loadDatabuilder.Load(sqlConn, sqlTrans)

    ' A cancelled load discards whatever was read and returns a new, empty collection.
    If cancellationToken.IsCancellationRequested Then
      'Return an empty BusinessEntityCollection
      loadedServiceProviders_Collection = New BusinessEntityCollection(Of TServiceProvider)()
    Else
      loadedServiceProviders_Collection.AddRangeFromDatabase(loadDatabuilder.LoadedItems)
      loadDatabuilder = Nothing

      For Each serviceTypeReferencLoader In serviceTypeReferenceLoaders
        Dim matchedServiceProvider As TServiceProvider = Nothing
        Dim matchedServiceType As ServiceType = Nothing
        ' Link rows whose provider is not in the returned collection are skipped.
        If loadedServiceProviders_Collection.GuidIndex.TryGetValue(serviceTypeReferencLoader.ServiceProviderID, matchedServiceProvider) Then
          If Not serviceTypesByID.TryGetValue(serviceTypeReferencLoader.ServiceTypeID, matchedServiceType) Then
            ' A service type missing from the cache causes every service type to be reloaded, and
            ' the lookup is tried again. If the ID is still absent, Item throws
            ' KeyNotFoundException.
            serviceTypesByID = ServiceType.Load(sqlConn, sqlTrans).ToDictionary(Of Guid)(Function(st) st.PrimaryKey)
            matchedServiceType = serviceTypesByID.Item(serviceTypeReferencLoader.ServiceTypeID)
          End If
          matchedServiceProvider.ServiceTypes.AddFromDataBase(matchedServiceType)
        End If
      Next

      If filter.LoadStatutoryRequirements And loadedServiceProviders_Collection.Any Then
        ' Called on each loaded provider, and only when requirements were asked for and at least
        ' one provider was loaded.
        loadedServiceProviders_Collection.ToList.ForEach(Sub(sp) sp.EnsureStatutoryRequirementsIsLateLoaded(sqlConn, sqlTrans))
      End If

      For Each statutoryRequirementLoader In StatutoryRequirements2
        Dim matchedServiceProvider As TServiceProvider = Nothing
        If loadedServiceProviders_Collection.GuidIndex.TryGetValue(statutoryRequirementLoader.Key, matchedServiceProvider) Then
          With matchedServiceProvider.StatutoryRequirements
            ' List-changed events are switched off while each row is added, so filling from the
            ' database does not raise change notifications. They are switched back on after each
            ' add.
            .RaiseListChangedEvents = False
            .AddFromDataBase(statutoryRequirementLoader.Value)
            .RaiseListChangedEvents = True
          End With
        End If
      Next

      ' Runs only when there is at least one provider.
      If loadedServiceProviders_Collection.Any Then
        loadedServiceProviders_Collection.EndLoadEntities()
      End If
    End If

    Return loadedServiceProviders_Collection
#End Region

  End Function

#End Region

  ''' <summary>
  ''' The work address object that a loaded provider's address row fills: the one the provider
  ''' already holds, or else a new one given to it now, so that no separate read is made for it.
  ''' </summary>
  Private Shared Function GetAddress(serviceProvider As ServiceProvider) As Address
    ' Creates and assigns a new work address only when the provider has none. Repeated calls for
    ' the same provider therefore return the same object.
    If serviceProvider.m_WorkAddress Is Nothing Then AssignAddress(serviceProvider, serviceProvider.m_WorkAddress, serviceProvider.GetNewWorkAddress(), WorkAddressDescriptor)
    Return serviceProvider.m_WorkAddress
  End Function

#Region "Protected Methods"
  'Customisations for the Org save functionality.
  Protected Overrides Function SaveDeleted(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
#Region "Local Variables"

    Dim rowsAffected As Integer = 0

#End Region

#Region "Process"

    ' We need these here because DocumentRegisterReference will not delete pending_insert documents.
    EnsureDocumentsAreLateLoaded(sqlConn, sqlTrans)
    ' Regions are loaded so that RemoveAll below marks every stored link, not only the ones
    ' already in memory.
    EnsureRegionsAreLateLoaded(sqlConn, sqlTrans)

    'Need to get rid of these since they are nested and children entities of Organisation
    PersonRelationships.RemoveAll()
    ' Every relationship is marked for removal and then written as a delete before the provider's
    ' own delete work.
    rowsAffected += OnSiteBusinessEntityBaseWithSavePattern.SaveDeleted(Of PersonServiceProviderRelationship)(PersonRelationships, sqlConn, sqlTrans)

    'Need to get rid of these since they are child entities of Organisation
    Documents.RemoveAll()
    ' Documents, messages, service types, regions and statutory requirements are each cleared,
    ' then saved or deleted in turn. The row count of each step is added to the running total.
    rowsAffected += Document.Save(Me, sqlConn, sqlTrans)

    Messages.RemoveAll()
    rowsAffected += OnSiteBusinessEntityBaseWithSavePattern.Save(Messages, sqlConn, sqlTrans)

    'Remove ServiceType and Region entities.
    ServiceTypes.RemoveAll()
    ' Each service type still in the delete bucket has its link row removed through
    ' SaveDeletedServiceTypeReference. The lambda adds each count to rowsAffected.
    ServiceTypes.DeleteBucket.ForEach(Sub(st) rowsAffected += SaveDeletedServiceTypeReference(st, sqlConn, sqlTrans))
    Regions.RemoveAll()
    Regions.DeleteBucket.ForEach(Sub(st) rowsAffected += SaveDeletedRegionRefrence(st, sqlConn, sqlTrans))

    'And OK, I need to bring this guy in here too
    EnsureStatutoryRequirementsIsLateLoaded(sqlConn, sqlTrans)
    ' Requirements are loaded just above so that RemoveAll marks all stored requirements, not only
    ' those already in memory.
    StatutoryRequirements.RemoveAll()
    rowsAffected += StatutoryRequirement.Save(Me, StatutoryRequirements, sqlConn, sqlTrans)

    ' The base class delete runs last, after all of the provider's child rows have been handled.
    rowsAffected += MyBase.SaveDeleted(sqlConn, sqlTrans)

    Return rowsAffected
#End Region

  End Function

  Protected Overrides Function SaveDependencies(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
#Region "Local Variables"

    Dim rowsAffected As Integer

#End Region

#Region "Process"

    ' The base class dependencies are saved first. The provider's own collections follow, and all
    ' row counts are added together.
    rowsAffected = MyBase.SaveDependencies(sqlConn, sqlTrans)

    ' Each collection is saved only when its backing field is set. A collection that was never
    ' created is skipped.
    If m_PersonRelationships IsNot Nothing Then
      rowsAffected += OnSiteBusinessEntityBaseWithSavePattern.Save(PersonRelationships, sqlConn, sqlTrans)
    End If

    If m_ServiceTypes IsNot Nothing Then
      If ServiceTypes.HasPendingInsertedEntities Then
        ' Pending service types each get a link row inserted. Deleted ones have their link row
        ' removed in the next block.
        rowsAffected += ServiceTypes.InsertBucket.Sum(Function(st) SaveCreatedServiceTypeReference(st, sqlConn, sqlTrans))
      End If

      If ServiceTypes.HasDeletedEntities Then
        rowsAffected += ServiceTypes.DeleteBucket.Sum(Function(st) SaveDeletedServiceTypeReference(st, sqlConn, sqlTrans))
      End If
    End If

    If m_StatutoryRequirements IsNot Nothing Then
      ' Statutory requirements are saved as a whole collection, passing this provider as their
      ' owner.
      rowsAffected += StatutoryRequirement.Save(Me, StatutoryRequirements, sqlConn, sqlTrans)
    End If

    If m_Regions IsNot Nothing Then
      If Regions.HasPendingInsertedEntities Then
        ' Regions follow the same insert-then-delete pattern as service types, with one link row
        ' per region.
        rowsAffected += Regions.InsertBucket.Sum(Function(reg) SaveCreatedRegionRefrence(reg, sqlConn, sqlTrans))
      End If

      If Regions.HasDeletedEntities Then
        rowsAffected += Regions.DeleteBucket.Sum(Function(reg) SaveDeletedRegionRefrence(reg, sqlConn, sqlTrans))
      End If
    End If

    Return rowsAffected
#End Region

  End Function

#End Region

#Region "Private Methods"


  ''' <summary>
  ''' Inserts one row in the provider-to-service-type link table, made of this provider's ID and the
  ''' service type's key, and returns the row count.
  ''' </summary>
  Private Function SaveCreatedServiceTypeReference(serviceType As ServiceType, sqlConn As SqlClient.SqlConnection, sqlTrans As SqlClient.SqlTransaction) As Integer
    Dim sqlBuilder As SqlBuilder
    sqlBuilder = New OnSiteSaveCreatedReferenceSqlBuilder

    'ServiceProviderID
    sqlBuilder.AddColumn(ServiceProviderIDDescriptor, ServiceProviderID)
    sqlBuilder.AddColumn(ServiceTypeIDDescriptor, serviceType.PrimaryKey)

    Return sqlBuilder.UpdateDatabase(SERVICE_PROVIDER_SERVICE_TYPE_DATABASE_TABLE, sqlConn, sqlTrans)
  End Function

  Private Function SaveDeletedServiceTypeReference(serviceType As ServiceType, sqlConn As SqlClient.SqlConnection, sqlTrans As SqlClient.SqlTransaction) As Integer
    Dim rowsAffected As Integer
    Using sqlComm As New SqlClient.SqlCommand
      sqlComm.Connection = sqlConn
      sqlComm.Transaction = sqlTrans
      ' The placeholders are each column name prefixed with @. Only the link row for this provider
      ' and this service type is deleted, so the service type itself is kept.
      sqlComm.CommandText = String.Format("DELETE FROM {0} WHERE {1} = @{1} AND {2} = @{2}", ServiceProvider.SERVICE_PROVIDER_SERVICE_TYPE_DATABASE_TABLE, ServiceProviderIDDescriptor.DatabaseColumnName, ServiceTypeIDDescriptor.DatabaseColumnName)

      sqlComm.Parameters.AddDescriptor(ServiceProviderIDDescriptor).Value = ServiceProviderID
      sqlComm.Parameters.AddDescriptor(ServiceTypeIDDescriptor).Value = serviceType.PrimaryKey

      ' The return value is the number of link rows deleted, which is zero if no such link
      ' existed.
      rowsAffected = sqlComm.ExecuteNonQuery()
    End Using

    Return rowsAffected
  End Function

  Private Function IsOrganisationNameUnique(Byval sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Boolean
    ' A provider with no organisation name is treated as unique and no query is run.
    If String.IsNullOrEmpty(OrganisationName) Then
      'could be null in the database if the service provider name has never been filled in
      Return True
    End If

    ' Counts other providers whose organisation name equals this name while their trading name is
    ' empty, or whose trading name equals this name. For example, with this name set to "Acme",
    ' another provider with organisation name "Acme" and trading name "Beta" is not counted, but
    ' one trading as "Acme" is.
    Dim sqlSb As New StringBuilder(256)
    sqlSb.AppendLine("SELECT COUNT(*) ")
    sqlSb.AppendLine("FROM <ServiceProviderTable> sp")
    ' The provider's own row is excluded, so saving an unchanged name does not count as a clash.
    sqlSb.AppendLine("WHERE sp.<ServiceProviderID> <> @<ServiceProviderID> AND")
    sqlSb.AppendLine("      ((sp.<OrganisationName> = @<OrganisationName> AND")
    sqlSb.AppendLine("       (sp.<TradingAsName> IS NULL OR sp.<TradingAsName> = '')) OR")
    sqlSb.AppendLine("       sp.<TradingAsName> = @<OrganisationName>)")

    sqlSb.Replace("<ServiceProviderTable>", SERVICE_PROVIDER_DATABASE_TABLE)
    sqlSb.Replace("<ServiceProviderID>", ServiceProviderIDDescriptor.DatabaseColumnName)
    sqlSb.Replace("<OrganisationName>", OrganisationNameDescriptor.DatabaseColumnName)
    sqlSb.Replace("<TradingAsName>", OrganisationTradingAsNameDescriptor.DatabaseColumnName)

    Using sqlComm As New SqlCommand(sqlSb.ToString, sqlConn, sqlTrans)
      sqlComm.Parameters.AddDescriptor(ServiceProviderIDDescriptor).Value = ServiceProviderID
      sqlComm.Parameters.AddDescriptor(OrganisationNameDescriptor).Value = OrganisationName

      ' The name is unique only when the count is zero.
      Return CInt(sqlComm.ExecuteScalar()) = 0
    End Using
  End Function

  Private Function IsTradingAsNameUnique(Byval sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Boolean
    ' An empty trading name is treated as unique and no query is run.
    If String.IsNullOrEmpty(OrganisationTradingAsName) Then
      'could be null in the database if the service provider name has never been filled in
      Return True
    End If

    Dim sqlSb As New StringBuilder(256)
    sqlSb.AppendLine("SELECT COUNT(*) ")
    sqlSb.AppendLine("FROM ServiceProvider")
    ' This counts other providers' rows whose trading name equals this one. It also counts their
    ' rows whose organisation name equals it while their own trading name is empty.
    sqlSb.AppendFormat("WHERE {0} <> @{0} AND ", ServiceProviderIDDescriptor.DatabaseColumnName)
    sqlSb.AppendFormat("(({0} = @{0}) OR ", OrganisationTradingAsNameDescriptor.DatabaseColumnName)
    sqlSb.AppendFormat("({0} = @{1} AND ({1} IS NULL OR {1} = '')))", OrganisationNameDescriptor.DatabaseColumnName, OrganisationTradingAsNameDescriptor.DatabaseColumnName)
    Using sqlComm As New SqlCommand(sqlSb.ToString, sqlConn, sqlTrans)
      sqlComm.Parameters.AddDescriptor(ServiceProviderIDDescriptor).Value = ServiceProviderID
      sqlComm.Parameters.AddDescriptor(OrganisationTradingAsNameDescriptor).Value = OrganisationTradingAsName
      ' As with the organisation name check, a count of zero means the trading name is unique.
      Return CInt(sqlComm.ExecuteScalar()) = 0
    End Using
  End Function


#End Region

#Region "Is Used"

  Public Function IsUsed() As Boolean
    Dim isUsed_Result As Boolean

    ' Opens and disposes its own connection, then delegates to the overload that takes one.
    Using conn As SqlConnection = OnSiteBusinessEntityBase.Connectivity.GetSqlConnection
      conn.Open()
      isUsed_Result = IsUsed(conn)
    End Using

    Return isUsed_Result
  End Function

  Public Function IsUsed(ByVal sqlConn As SqlConnection) As Boolean
    ' OrElse stops at the first table that refers to the provider. Trimming the brackets passes
    ' Message as the table name. The last check looks at the back-charged provider column of
    ' JobActivity rather than ServiceProviderID.
    Return (DependencyInTable(sqlConn, "WorkflowTemplateActivity") OrElse
            DependencyInTable(sqlConn, "JobActivity") OrElse
            DependencyInTable(sqlConn, "[Message]".Trim("["c, "]"c)) OrElse 'Dependency on message table
            DependencyInTable(sqlConn, "JobDatabuildOrder") OrElse
            DependencyInTable(sqlConn, "PersonActivity") OrElse
            DependencyInTable(sqlConn, "ClientActivity") OrElse
            DependencyInTable(sqlConn, "JobActivity", DefectActivity.BackChargedServiceProviderDescriptor.DatabaseColumnName))
  End Function

  Private Function DependencyInTable(ByVal sqlConn As SqlConnection, ByVal tableName As String, Optional ByVal fieldName As String = "ServiceProviderID") As Boolean
    ' Searches the given column, ServiceProviderID unless another is named, for this provider's
    ' ID.
    Return DoesValueOccurInTable(tableName, fieldName, ServiceProviderID, sqlConn)
  End Function


#End Region

#Region "Region"
  Private Function SaveCreatedRegionRefrence(ByVal region As Region, ByVal sqlConn As SqlClient.SqlConnection, ByVal sqlTrans As SqlClient.SqlTransaction) As Integer
    Dim rowsAffected As Integer = 0
    ' The region and then this provider are saved before the link row, so both rows are written
    ' before the row that holds their keys. All three row counts are added to the result.
    rowsAffected += region.SaveEntity(sqlConn, sqlTrans)
    rowsAffected += SaveEntity(sqlConn, sqlTrans)

    Dim sqlBuilder As New OnSiteSaveCreatedReferenceSqlBuilder

    'ServiceProviderID
    sqlBuilder.AddColumn(ServiceProviderIDDescriptor, ServiceProviderID)
    sqlBuilder.AddColumn(Region.RegionIDDescriptor, region.PrimaryKey)

    ' Inserts the link row pairing this provider's ID with the region's key in the
    ' provider-to-region table.
    rowsAffected += sqlBuilder.UpdateDatabase(SERVICE_PROVIDER_REGION_DATABASE_TABLE, sqlConn, sqlTrans)
    sqlBuilder = Nothing

    Return rowsAffected

  End Function

#End Region

End Class
