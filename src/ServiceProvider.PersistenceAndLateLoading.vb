' Runs the persistence lifecycle and on-demand loading for a service provider entity. The save,
' cancel and load completion hooks pass each call on to every child collection whose backing field
' is already set, so collections that were never loaded are skipped. Each Ensure method fills a
' field the first time it is asked for, through LateLoadHelper or a hand-built SQL query, using
' either the caller's connection and transaction or a connection of its own. The shared Bulk
' variants serve many providers with one query and hand rows back through a dictionary keyed by
' ServiceProviderID.
Imports FenvoRix.Foundation
Imports System.Text
Imports System.Data.SqlClient
Imports System.Threading

Partial Public Class ServiceProvider
    Inherits Organisation

    ''' <summary>
    ''' Supplies the workflow type that the base contact logic uses for service providers.
    ''' </summary>
    Protected Overrides Function GetNewWorkflow() As ContactWorkflow
        Return New ServiceProviderWorkflow()
    End Function

    ''' <summary>
    ''' A change to the service types list also raises a change for the comma-delimited descriptor,
    ''' because that text is derived from the list and bindings to it would otherwise go stale.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(propertyDescriptor As BusinessEntityPropertyDescriptor, Optional behaviour As BusinessEntityBase.PropertyChangeBehaviourEnum = Nothing)
        MyBase.OnPropertyChanged(propertyDescriptor, behaviour)
        If propertyDescriptor Is ServiceTypesDescriptor Then
            OnPropertyChanged(ServiceTypesCommaDelimitedDescriptor)
        End If
    End Sub

    Public Overrides ReadOnly Property ShouldSaveEntity As Boolean
        Get
            ' The entity needs saving if the base entity does, or if any collection already loaded
            ' has entities to save. A field that is still Nothing was never loaded, so it cannot
            ' hold pending changes and is skipped. Because Or is used rather than OrElse, every
            ' operand is evaluated.
            Return MyBase.ShouldSaveEntity Or (m_StatutoryRequirements IsNot Nothing AndAlso m_StatutoryRequirements.ShouldSaveEntities) Or (m_PersonRelationships IsNot Nothing AndAlso PersonRelationships.ShouldSaveEntities) Or (m_Regions IsNot Nothing AndAlso m_Regions.ShouldSaveEntities)
        End Get
    End Property

    ''' <summary>
    ''' Cancels pending saves on each loaded child collection first and calls the base cancel last,
    ''' the reverse of the order used in EndSaveEntityInternal.
    ''' </summary>
    Protected Overrides Sub CancelSaveEntityInternal()
        If m_PersonRelationships IsNot Nothing Then
            PersonRelationships.CancelSaveEntities()
        End If
        If m_Regions IsNot Nothing Then
            DirectCast(m_Regions, BusinessEntityCollection(Of Region)).CancelSaveEntities()
        End If
        If m_StatutoryRequirements IsNot Nothing Then
            StatutoryRequirements.CancelSaveEntities()
        End If
        If m_ServiceTypes IsNot Nothing Then
            DirectCast(m_ServiceTypes, BusinessEntityCollection(Of ServiceType)).CancelSaveEntities()
        End If
        MyBase.CancelSaveEntityInternal()
    End Sub

    Protected Overrides Sub EndSaveEntityInternal()
        ' Here the base entity finishes its save before the child collections are told to finish
        ' theirs.
        MyBase.EndSaveEntityInternal()
        If m_PersonRelationships IsNot Nothing Then
            PersonRelationships.EndSaveEntities()
        End If
        If m_Regions IsNot Nothing Then
            m_Regions.EndSaveEntities()
        End If
        If m_ServiceTypes IsNot Nothing Then
            ServiceTypes.EndSaveEntities()
        End If
        If m_StatutoryRequirements IsNot Nothing Then
            StatutoryRequirements.EndSaveEntities()
        End If
    End Sub

    Protected Overrides Sub EndLoadEntityInternal()
        ' After the base load completes, each child collection that was already late loaded is
        ' told its load has finished; collections that are still Nothing are left for their Ensure
        ' method to fill.
        MyBase.EndLoadEntityInternal()
        If m_PersonRelationships IsNot Nothing Then
            PersonRelationships.EndLoadEntities()
        End If
        If m_Regions IsNot Nothing Then
            DirectCast(m_Regions, BusinessEntityCollection(Of Region)).EndLoadEntities()
        End If
        If m_StatutoryRequirements IsNot Nothing Then
            StatutoryRequirements.EndLoadEntities()
        End If
        If m_ServiceTypes IsNot Nothing Then
            DirectCast(m_ServiceTypes, BusinessEntityCollection(Of ServiceType)).EndLoadEntities()
        End If
    End Sub

    Protected Overrides ReadOnly Property DatabaseTableName As String
        Get
            ' Names the table that the base persistence code reads and writes for this entity.
            Return SERVICE_PROVIDER_DATABASE_TABLE
        End Get
    End Property

    ''' <summary>
    ''' Loads the service types linked to this provider. The loader reads every service type into a
    ''' dictionary keyed by primary key, then reads this provider's link rows and maps each row's
    ''' ServiceTypeID to its service type. Link rows whose ID has no matching service type are
    ''' dropped without error. The new collection starts with ValidateServiceTypesOnListChange set
    ''' to False, so filling it does not trigger validation.
    ''' </summary>
    Public Sub EnsureServiceTypesIsLateLoaded(Optional ByVal sqlConn As SqlConnection = Nothing, Optional ByVal sqlTrans As SqlTransaction = Nothing)
        If LateLoadHelper.EnsureCollectionIsLateLoaded(Of ServiceType, ServiceTypeReferenceCollection, ServiceTypeReferenceCollection)(Me, Function(conn, tran, token)
                                                                                                                                          Dim allServiceTypes As Dictionary(Of Guid, ServiceType) = ServiceType.Load(conn, tran, Nothing).ToDictionary(Function(x) x.PrimaryKey)

                                                                                                                                          Dim builder As NewSqlLoadBuilder(Of ServiceProviderServiceTypeReferenceLoader) = ServiceProviderServiceTypeReferenceLoader.GetLoadBuilder()
                                                                                                                                          ' Restricts the link rows to those belonging to this
                                                                                                                                          ' provider.
                                                                                                                                          builder.WhereBuilder.Where(ServiceProviderIDDescriptor, Op.Equals, ServiceProviderID)
                                                                                                                                          Dim serviceTypeLoaders As List(Of ServiceProviderServiceTypeReferenceLoader) = builder.Load(conn, tran)

                                                                                                                                          ' For example, link rows for IDs A, B and C where
                                                                                                                                          ' only A and C exist as service types give a
                                                                                                                                          ' collection holding A then C, in link-row order.
                                                                                                                                          Return serviceTypeLoaders.Select(Function(x) x.ServiceTypeID).Where(Function(x) allServiceTypes.ContainsKey(x)).Select(Function(x) allServiceTypes(x))
                                                                                                                                      End Function, m_ServiceTypes, Function() New ServiceTypeReferenceCollection(Me) With {
                                                                                                                                                           .ValidateServiceTypesOnListChange = False}, ServiceTypesDescriptor, Connectivity.GetConnection(), sqlConn, sqlTrans, CancellationToken.None, Nothing) Then
            ' Validation is switched on only when the helper reports a load, so later user edits
            ' are validated but the initial fill is not.
            m_ServiceTypes.ValidateServiceTypesOnListChange = True
        End If
    End Sub

    Public Sub EnsureStatutoryRequirementsIsLateLoaded(Optional ByVal sqlConn As SqlConnection = Nothing, Optional ByVal sqlTrans As SqlTransaction = Nothing)
        ' Loads the requirements belonging to this provider, using the connection, transaction and
        ' token the helper passes to the loader.
        LateLoadHelper.EnsureCollectionIsLateLoaded(Of StatutoryRequirement, BusinessEntityCollection(Of StatutoryRequirement))(Me, Function(conn, tran, token)
                                                                                                                                       Return StatutoryRequirement.Load(Of StatutoryRequirement)(Me, conn, tran)
                                                                                                                                   End Function, m_StatutoryRequirements, StatutoryRequirementsDescriptor, Connectivity.GetConnection(), sqlConn, sqlTrans, CancellationToken.None, Nothing)
    End Sub


    ''' <summary>
    ''' Bulk Ensures that the statutory requirements are late loaded for the pass service providers.
    ''' If any are not yet loaded then they will all be loaded.
    ''' </summary>
    Public Shared Sub BulkEnsureStatutoryRequirementsIsLateloaded(forServiceProivders As IEnumerable(Of ServiceProvider), Optional sqlConn As SqlConnection = Nothing, Optional sqlTrans As SqlTransaction = Nothing)
        ' Only providers whose requirements field is still Nothing are loaded. Providers that
        ' already hold a collection keep it untouched.
        Dim serviceProvidersOutstandingStatutoryRequirements As List(Of ServiceProvider) = forServiceProivders.Where(Function(x) x.m_StatutoryRequirements Is Nothing).ToList()
        If Not serviceProvidersOutstandingStatutoryRequirements.IsNullOrEmpty() Then
            ' Without a caller connection, one is opened and the method calls itself with the
            ' filtered list and no transaction. The recursive call filters again and takes the
            ' Else branch.
            If sqlConn Is Nothing Then
                Using conn As SqlConnection = Connectivity.GetSqlConnection
                    conn.Open()
                    BulkEnsureStatutoryRequirementsIsLateloaded(serviceProvidersOutstandingStatutoryRequirements, conn)
                End Using
            Else
                ' Every outstanding provider first gets an empty collection, so a provider with no
                ' requirement rows still counts as loaded and is skipped by later calls.
                serviceProvidersOutstandingStatutoryRequirements.ForEach(Sub(x) x.m_StatutoryRequirements = New BusinessEntityCollection(Of StatutoryRequirement))
                ' ToDictionary throws if the same ServiceProviderID appears twice in the list.
                Dim dic As Dictionary(Of Guid, ServiceProvider) = serviceProvidersOutstandingStatutoryRequirements.ToDictionary(Function(x) x.ServiceProviderID)
                ' A single query returns pairs of provider ID and requirement. Each pair is added
                ' to its provider's collection, and pairs for IDs not in the dictionary are
                ' ignored.
                For Each l As (Guid, StatutoryRequirement) In StatutoryRequirement.Load(Of StatutoryRequirement)(serviceProvidersOutstandingStatutoryRequirements, sqlConn, sqlTrans)
                    Dim sp As ServiceProvider = Nothing
                    If dic.TryGetValue(l.Item1, sp) Then
                        sp.StatutoryRequirements.AddFromDataBase(l.Item2)
                    End If
                Next
            End If
        End If
    End Sub

    Public Sub EnsureLastTimeUsedInActivityIsLateLoaded()
        ' The flag is checked before a connection is opened, so an already initialised provider
        ' costs no database round trip.
        If m_LastTimeUsedInActivityInitialised Then
            Exit Sub
        End If
        Using conn As SqlConnection = Connectivity.GetSqlConnection
            conn.Open()
            EnsureLastTimeUsedInActivityIsLateLoaded(conn)
        End Using
    End Sub

    ''' <summary>
    ''' Builds a query that finds the latest preferred completion date across this provider's job,
    ''' person and client activities. For each activity, the preferred date is the completion date,
    ''' falling back to the booked date and then the forecasted date through the nested ISNULL.
    ''' </summary>
    Public Sub EnsureLastTimeUsedInActivityIsLateLoaded(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing)
        If m_LastTimeUsedInActivityInitialised Then
            Exit Sub
        End If
        Dim sqlCmd As StringBuilder = New StringBuilder(256)
        sqlCmd.AppendLine("WITH cte_Activities AS (")
        sqlCmd.AppendLine("    SELECT <ServiceProvider>, <MaxPreferredCompletionDate> AS 'MaxPreferredCompletion'")
        sqlCmd.AppendLine("    FROM <JobActivityTable>")
        sqlCmd.AppendLine("    WHERE <ServiceProvider> = @<ServiceProvider>")
        sqlCmd.AppendLine("    GROUP BY <ServiceProvider>")
        ' UNION collapses identical rows from different tables, which cannot change the later MAX.
        sqlCmd.AppendLine("    UNION")
        sqlCmd.AppendLine("    SELECT <ServiceProvider>, <MaxPreferredCompletionDate> AS 'MaxPreferredCompletion'")
        sqlCmd.AppendLine("    FROM <PersonActivityTable>")
        sqlCmd.AppendLine("    WHERE <ServiceProvider> = @<ServiceProvider>")
        sqlCmd.AppendLine("    GROUP BY <ServiceProvider>")
        sqlCmd.AppendLine("    UNION")
        sqlCmd.AppendLine("    SELECT <ServiceProvider>, <MaxPreferredCompletionDate> AS 'MaxPreferredCompletion'")
        sqlCmd.AppendLine("    FROM <ClientActivityTable>")
        sqlCmd.AppendLine("    WHERE <ServiceProvider> = @<ServiceProvider>")
        sqlCmd.AppendLine("    GROUP BY <ServiceProvider>),")
        sqlCmd.AppendLine("cte_MaxCompletionCombined AS (")
        ' Takes the maximum over the three per-table maxima. For example, a job activity booked
        ' for day 5 with no completion date, and a person activity completed on day 10, give day
        ' 10.
        sqlCmd.AppendLine("    SELECT <ServiceProvider>, MAX(MaxPreferredCompletion) AS 'MaxPreferredCompletion'")
        sqlCmd.AppendLine("    FROM cte_Activities")
        sqlCmd.AppendLine("    GROUP BY <ServiceProvider>)")
        sqlCmd.AppendLine("SELECT * FROM cte_MaxCompletionCombined")
        ' StringBuilder.Replace substitutes every occurrence, including the one inside
        ' @<ServiceProvider>, so the parameter name always equals the column name.
        sqlCmd.Replace("<ServiceProvider>", Activity.ServiceProviderDescriptor.DatabaseColumnName)
        sqlCmd.Replace("<JobActivityTable>", "JobActivity")
        sqlCmd.Replace("<PersonActivityTable>", "PersonActivity")
        sqlCmd.Replace("<ClientActivityTable>", "ClientActivity")
        Dim maxPreferredCompletion As String = $"MAX(ISNULL({Activity.CompletionDateDescriptor.DatabaseColumnName}, ISNULL({Activity.BookedCompletionDateDescriptor.DatabaseColumnName}, {Activity.ForecastedCompletionDateDescriptor.DatabaseColumnName})))"
        sqlCmd.Replace("<MaxPreferredCompletionDate>", maxPreferredCompletion)
        Using sqlComm As SqlCommand = New SqlCommand(sqlCmd.ToString, sqlConn, sqlTrans)
            ' The parameter is added from the same descriptor whose column name forms the @ name
            ' in the query text.
            sqlComm.Parameters.AddDescriptor(Activity.ServiceProviderDescriptor).Value = ServiceProviderID
            Using sqlReader As SqlDataReader = sqlComm.ExecuteReader
                ' If the provider has no activities, no row is returned and
                ' m_LastTimeUsedInActivity keeps its current value.
                If sqlReader.Read Then
                    Dim maxPreferredCompletionOrdinal As Integer = sqlReader.GetOrdinal("MaxPreferredCompletion")
                    m_LastTimeUsedInActivity = sqlReader.GetNullableDateTime(maxPreferredCompletionOrdinal)
                End If
            End Using
        End Using
        ' The flag is set only after the query finishes, so a query that throws leaves it False
        ' and the next call tries again.
        m_LastTimeUsedInActivityInitialised = True
    End Sub
    Public Shared Sub BulkEnsureLastTimeUsedInActivityIsLateLoaded(forServiceProviders As IEnumerable(Of ServiceProvider))
        ' For an empty sequence All returns True, so nothing is opened.
        If forServiceProviders.All(Function(x) x.m_LastTimeUsedInActivityInitialised) Then
            Exit Sub
        End If
        Using conn As SqlConnection = Connectivity.GetSqlConnection
            conn.Open()
            BulkEnsureLastTimeUsedInActivityIsLateLoaded(forServiceProviders, conn)
        End Using
    End Sub
    ''' <summary>
    ''' Builds the same aggregation as the single-provider method, but for every provider that has
    ''' activities, with no parameter. The rows are then matched on the client side against the
    ''' requested providers.
    ''' </summary>
    Public Shared Sub BulkEnsureLastTimeUsedInActivityIsLateLoaded(forServiceProviders As IEnumerable(Of ServiceProvider), sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing)
        If forServiceProviders.All(Function(x) x.m_LastTimeUsedInActivityInitialised) Then
            Exit Sub
        End If
        Dim sqlCmd As StringBuilder = New StringBuilder(256)
        sqlCmd.AppendLine("WITH cte_Activities AS (")
        sqlCmd.AppendLine("    SELECT <ServiceProvider>, <MaxPreferredCompletionDate> AS 'MaxPreferredCompletion'")
        sqlCmd.AppendLine("    FROM <JobActivityTable>")
        sqlCmd.AppendLine("    WHERE <ServiceProvider> IS NOT NULL")
        sqlCmd.AppendLine("    GROUP BY <ServiceProvider>")
        sqlCmd.AppendLine("    UNION")
        sqlCmd.AppendLine("    SELECT <ServiceProvider>, <MaxPreferredCompletionDate> AS 'MaxPreferredCompletion'")
        sqlCmd.AppendLine("    FROM <PersonActivityTable>")
        sqlCmd.AppendLine("    WHERE <ServiceProvider> IS NOT NULL")
        sqlCmd.AppendLine("    GROUP BY <ServiceProvider>")
        sqlCmd.AppendLine("    UNION")
        sqlCmd.AppendLine("    SELECT <ServiceProvider>, <MaxPreferredCompletionDate> AS 'MaxPreferredCompletion'")
        sqlCmd.AppendLine("    FROM <ClientActivityTable>")
        sqlCmd.AppendLine("    WHERE <ServiceProvider> IS NOT NULL")
        sqlCmd.AppendLine("    GROUP BY <ServiceProvider>),")
        sqlCmd.AppendLine("cte_MaxCompletionCombined AS (")
        sqlCmd.AppendLine("    SELECT <ServiceProvider>, MAX(MaxPreferredCompletion) AS 'MaxPreferredCompletion'")
        sqlCmd.AppendLine("    FROM cte_Activities")
        sqlCmd.AppendLine("    GROUP BY <ServiceProvider>)")
        sqlCmd.AppendLine("SELECT * FROM cte_MaxCompletionCombined")
        sqlCmd.Replace("<ServiceProvider>", Activity.ServiceProviderDescriptor.DatabaseColumnName)
        sqlCmd.Replace("<JobActivityTable>", "JobActivity")
        sqlCmd.Replace("<PersonActivityTable>", "PersonActivity")
        sqlCmd.Replace("<ClientActivityTable>", "ClientActivity")
        Dim maxPreferredCompletion As String = $"MAX(ISNULL({Activity.CompletionDateDescriptor.DatabaseColumnName}, ISNULL({Activity.BookedCompletionDateDescriptor.DatabaseColumnName}, {Activity.ForecastedCompletionDateDescriptor.DatabaseColumnName})))"
        sqlCmd.Replace("<MaxPreferredCompletionDate>", maxPreferredCompletion)
        ' ToDictionary throws on duplicate provider IDs. Providers that were already initialised
        ' stay in the dictionary, so their values are overwritten by fresh rows.
        Dim dic As Dictionary(Of Guid, ServiceProvider) = forServiceProviders.ToDictionary(Function(x) x.ServiceProviderID)
        Using sqlComm As SqlCommand = New SqlCommand(sqlCmd.ToString, sqlConn, sqlTrans)
            Using sqlReader As SqlDataReader = sqlComm.ExecuteReader
                Dim maxPreferredCompletionOrdinal As Integer = sqlReader.GetOrdinal("MaxPreferredCompletion")
                Dim serviceProviderIDOrdinal As Integer = sqlReader.GetOrdinal(Activity.ServiceProviderDescriptor)
                Dim provider As ServiceProvider = Nothing
                While sqlReader.Read
                    ' GetGuid needs a non-null value, which the IS NOT NULL filters guarantee. A
                    ' requested provider with no activity rows is never marked initialised, so it
                    ' is queried again on the next call.
                    If dic.TryGetValue(sqlReader.GetGuid(serviceProviderIDOrdinal), provider) Then
                        provider.m_LastTimeUsedInActivity = sqlReader.GetNullableDateTime(maxPreferredCompletionOrdinal)
                        provider.m_LastTimeUsedInActivityInitialised = True
                    End If
                End While
            End Using
        End Using
    End Sub

    Public Sub EnsurePersonRelationshipsAreLateLoaded(Optional sqlConn As SqlConnection = Nothing, Optional sqlTrans As SqlTransaction = Nothing, Optional cancellationToken As CancellationToken = Nothing)
        ' The loader reads all regions and passes them, together with this provider, to the
        ' relationship load. The caller's cancellation token is passed through to the helper.
        If (LateLoadHelper.EnsureCollectionIsLateLoaded(Of PersonServiceProviderRelationship, BusinessEntityCollection(Of PersonServiceProviderRelationship))(Me, Function(conn, trans, token)
                                                                                                                                                                 Return PersonServiceProviderRelationship.Load(Me, conn, trans, Region.Load(conn, trans))
                                                                                                                                                             End Function, m_PersonRelationships, PersonRelationshipsDescriptor, Connectivity.GetConnection(), sqlConn, sqlTrans, cancellationToken, Nothing)) Then
            ' The ListChanged handler is attached only when the helper reports a load, which keeps
            ' it from being attached again on calls that find the collection already loaded.
            AddHandler m_PersonRelationships.ListChanged, AddressOf m_PersonRelationships_ListChanged
        End If
    End Sub

    Public Sub EnsureRegionsAreLateLoaded(Optional sqlConn As SqlConnection = Nothing, Optional sqlTrans As SqlTransaction = Nothing)
        ' Loads all regions into a dictionary keyed by primary key, then hands that dictionary to
        ' FilterRegionsByServiceProvider to produce this provider's regions.
        ' CancellationToken.None is passed, so this load cannot be cancelled.
        LateLoadHelper.EnsureCollectionIsLateLoaded(Of Region, BusinessEntityReferenceCollection(Of Region))(Me, Function(sqlCon, sqlTran, cancellationToken)
                                                                                                                 Dim allRegions As Dictionary(Of Guid, Region) = Region.Load(sqlCon, sqlTran).ToDictionary(Function(x) x.PrimaryKey)
                                                                                                                 Return FilterRegionsByServiceProvider(allRegions, sqlCon, sqlTran)
                                                                                                             End Function, m_Regions, RegionsDescriptor, Connectivity.GetConnection(), sqlConn, sqlTrans, CancellationToken.None, Nothing)
    End Sub

    Protected Overrides Function GetOrganisationTypeDomain(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Domain
        ' The connection arguments are ignored, and the domain comes straight from Options.
        Return Options.ServiceProviderOrganisationTypeDomain
    End Function
    Protected Overrides Function GetProblemStateDomain(Optional sqlConn As SqlConnection = Nothing, Optional sqlTrans As SqlTransaction = Nothing) As Domain
        ' Like the organisation type domain, this is read from Options without touching the
        ' database.
        Return Options.ServiceProviderProblemStateDomain
    End Function

End Class
