' Keeps a service provider's region links, validation results, permission checks and gateway
' property locks in line with the database and with the provider's child collections. Validate
' opens a connection and hands it to ValidateInternal, which runs the base checks, then the name
' uniqueness queries, then the collection and field checks, and raises OnEntityChanged last.
' IsBusinessRuleCompliant tests each flag in the permission request against offline state, the
' name sets of each synchronising gateway, and duplicate people. Options, the ID comparer, the
' gateway name sets and the preferred-name sorter are kept in Static locals, so every caller
' shares one instance of each.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Text
Imports System.Threading
Imports FenvoRix.Foundation

Partial Public Class ServiceProvider
    Inherits Organisation

#Region "Class Only Data Element Factories"

#Region "Region Data Element Factories"
    ''' <summary>
    ''' Deletes the link row between this provider and the given region, using the caller's
    ''' connection and transaction so the delete commits or rolls back with the rest of the caller's
    ''' work. It returns the affected row count: 0 when no link exists, 1 for a single link.
    ''' </summary>
    Private Function SaveDeletedRegionRefrence(ByVal region As Region,
                                               ByVal sqlConn As SqlConnection,
                                               ByVal sqlTrans As SqlTransaction) As Integer

        Dim deletedRows As Integer = 0

        Using command As New SqlCommand
            command.Connection = sqlConn
            command.Transaction = sqlTrans

            Dim commandTextBuilder As New Text.StringBuilder
            ' Only table and column identifiers are substituted into the text; both values go in
            ' as parameters below.
            commandTextBuilder.Append("DELETE FROM <TableName> WHERE <ServiceProviderIDColumn> = @ServiceProviderID AND <RegionIDColumn> = @RegionID")

            commandTextBuilder.Replace("<TableName>", SERVICE_PROVIDER_REGION_DATABASE_TABLE)
            commandTextBuilder.Replace("<ServiceProviderIDColumn>", "ServiceProviderID")
            commandTextBuilder.Replace("<RegionIDColumn>", "RegionID")

            command.Parameters.AddWithValue("@ServiceProviderID", ServiceProviderID)
            command.Parameters.AddWithValue("@RegionID", region.PrimaryKey)

            command.CommandText = commandTextBuilder.ToString
            ' ExecuteNonQuery returns the number of rows the DELETE removed, which becomes the
            ' result.
            deletedRows += command.ExecuteNonQuery

        End Using

        Return deletedRows
    End Function

    ''' <summary>
    ''' Builds a loader over the provider-region link table for this provider. It does not construct
    ''' new Region objects; each row's RegionID is looked up in the caller's dictionary, so the
    ''' loaded list holds the same instances the caller passed in. With a standard Dictionary, a
    ''' link row whose RegionID is missing from it throws KeyNotFoundException during the load.
    ''' </summary>
    Private Function GetServiceProviderRegionsFilterLoadBuilder(ByVal regionDictionary As IDictionary(Of Guid, Region)) As NewSqlLoadBuilder(Of Region)

        Dim sqlLoadBuilder As NewOnSiteSqlLoadBuilder(Of Region)

        sqlLoadBuilder = New NewOnSiteSqlLoadBuilder(Of Region) With {.BeginLoadEntity = False,
                                                                      .EndLoadEntity = False,
                                                                      .SqlTable = SERVICE_PROVIDER_REGION_DATABASE_TABLE}
        ' Restricts the link rows to those belonging to this provider's ServiceProviderID.
        sqlLoadBuilder.WhereBuilder.Where(ServiceProviderIDDescriptor, Op.Equals, ServiceProviderID)

        'Each loaded row supplies a RegionID, which is resolved to the Region held in the dictionary
        sqlLoadBuilder.SetBusinessEntityConstructorFunction(Of Guid)(Region.RegionIDDescriptor, Function(regionID As Guid) regionDictionary(regionID))

        Return sqlLoadBuilder.GetSelf()

    End Function

    ''' <summary>
    ''' Given every candidate region keyed by ID, returns only those linked to this provider. The
    ''' transaction is optional, so the load can run on its own or inside the caller's transaction.
    ''' </summary>
    Private Function FilterRegionsByServiceProvider(ByVal regionDictionary As IDictionary(Of Guid, Region),
                                                    ByVal sqlConn As SqlConnection,
                                                    Optional ByVal sqlTrans As SqlTransaction = Nothing) As List(Of Region)

        Dim regionList As List(Of Region)
        Dim sqlLoadBuilder As NewSqlLoadBuilder(Of Region)

        sqlLoadBuilder = GetServiceProviderRegionsFilterLoadBuilder(regionDictionary)

        regionList = sqlLoadBuilder.Load(sqlConn, sqlTrans)

        Return regionList

    End Function

#End Region

#End Region

#Region "Overridden Properties"


    ''' <summary>
    ''' Copies the base sub-collections with ToList so two more can be appended. Person
    ''' relationships and statutory requirements then take part in data validation alongside
    ''' whatever the base class supplies.
    ''' </summary>
    Protected Overrides Function GetDataValidationSubCollections() As IEnumerable(Of Tuple(Of BusinessEntityPropertyDescriptor, IEnumerable(Of BusinessEntityBase)))
        Dim subCollections = MyBase.GetDataValidationSubCollections.ToList
        subCollections.Add(Tuple.Create(Of BusinessEntityPropertyDescriptor, IEnumerable(Of BusinessEntityBase))(PersonRelationshipsDescriptor, m_PersonRelationships))
        subCollections.Add(Tuple.Create(Of BusinessEntityPropertyDescriptor, IEnumerable(Of BusinessEntityBase))(StatutoryRequirementsDescriptor, m_StatutoryRequirements))
        Return subCollections
    End Function


    ''' <summary>
    ''' The uniqueness checks need the database, so this overload opens its own connection for the
    ''' duration of ValidateInternal and disposes it afterwards.
    ''' </summary>
    Public Overrides Sub Validate()

        Using sqlConn As SqlConnection = OnSiteBusinessEntityBase.Connectivity.GetSqlConnection

            sqlConn.Open()

            ValidateInternal(sqlConn)

        End Using

    End Sub

    ''' <summary>
    ''' Takes an already open connection and an optional transaction, so a caller in the middle of a
    ''' save can validate against uncommitted rows. OnEntityChanged runs only after every check
    ''' below has set or cleared its errors.
    ''' </summary>
    Protected Overridable Sub ValidateInternal(ByVal sqlConn As SqlConnection, Optional ByVal sqlTrans As SqlTransaction = Nothing)

        MyBase.Validate()

        ValidateOrganisationName(sqlConn, sqlTrans)

        ValidateOrganisationTradingAsName(sqlConn, sqlTrans)

        ValidateServiceTypes()

        ValidatePersonRelationships()

        Me.StatutoryRequirements.Validate()

        Me.ValidateStringProperty(EntityCodeDescriptor, m_EntityCode)
        Me.ValidateStringProperty(LicenseNumberDescriptor, m_LicenseNumber1)
        Me.ValidateStringProperty(LicenseNumber2Descriptor, m_LicenseNumber2)

        Me.ValidateIntegerProperty(LabourCapacityDescriptor, m_LabourCapacity)

        ValidateEntityTypeProperty()

        OnEntityChanged()

    End Sub

    ''' <summary>
    ''' Queries for uniqueness only when the name passed its string check and the trading-as name is
    ''' blank. For example, with name "A" and trading-as "" the name "A" must be unique; with
    ''' trading-as "B" this query is skipped and "B" is checked by the next method instead.
    ''' </summary>
    Private Sub ValidateOrganisationName(ByVal sqlConn As SqlConnection, Optional ByVal sqlTrans As SqlTransaction = Nothing)

        Me.ValidateStringProperty(Organisation.OrganisationNameDescriptor, OrganisationName)

        ' Plain And evaluates both operands; the result is the same as with AndAlso here.
        If Not HasError(Organisation.OrganisationNameDescriptor) And String.IsNullOrWhiteSpace(OrganisationTradingAsName) Then

            If Not IsOrganisationNameUnique(sqlConn, sqlTrans) Then

                SetError(Organisation.OrganisationNameDescriptor, "This is the Service Providers Preferred Name and it is not Unique, another Service Provider is already using this Preferred Name")

            End If

        End If

    End Sub


    ''' <summary>
    ''' Queries for trading-as uniqueness whenever the string check left no error on that property.
    ''' Both name checks use the same message, since whichever name is checked is the one treated as
    ''' preferred.
    ''' </summary>
    Private Sub ValidateOrganisationTradingAsName(ByVal sqlConn As SqlConnection, Optional ByVal sqlTrans As SqlTransaction = Nothing)

        Me.ValidateStringProperty(Organisation.OrganisationTradingAsNameDescriptor, OrganisationTradingAsName)

        If Not HasError(Organisation.OrganisationTradingAsNameDescriptor) Then

            If Not IsTradingAsNameUnique(sqlConn, sqlTrans) Then

                SetError(Organisation.OrganisationTradingAsNameDescriptor, "This is the Service Providers Preferred Name and it is not Unique, another Service Provider is already using this Preferred Name")

            End If

        End If

    End Sub

    ''' <summary>
    ''' The one-argument SetError is the passing branch, while the failing branch carries a message.
    ''' With zero service types and the default bypass of False the error is set; a subclass
    ''' returning True from BypassValidateServiceTypes passes even with none.
    ''' </summary>
    Private Sub ValidateServiceTypes()

        If ServiceTypes.Any OrElse BypassValidateServiceTypes() Then
            SetError(ServiceTypesDescriptor)
        Else
            SetError(ServiceTypesDescriptor, "A ServiceProvider must contain at least 1 ServiceType.")
        End If

    End Sub

    Private Sub ValidateEntityTypeProperty()

        ' Is compares references, so the flag is True only when EntityType is the exact
        ' NoEntityTypeCode instance held by the shared Options.
        ValidateNullableProperty(EntityTypeDescriptor, EntityType Is Options.NoEntityTypeCode)

    End Sub

    ''' <summary>
    ''' Derived classes override this to waive the at-least-one service type rule.
    ''' </summary>
    Protected Overridable Function BypassValidateServiceTypes() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Also runs from the person-relationships ListChanged handler. It validates the collection
    ''' when it exists and then mirrors its HasErrors and HasWarnings onto this descriptor. A
    ''' Nothing message is passed when the collection is absent or clean.
    ''' </summary>
    Protected Overridable Sub ValidatePersonRelationships()
        If m_PersonRelationships IsNot Nothing Then m_PersonRelationships.Validate()
        SetError(PersonRelationshipsDescriptor, If(m_PersonRelationships IsNot Nothing AndAlso PersonRelationships.HasErrors, "PersonRelationships contains errors.", Nothing))
        SetWarning(PersonRelationshipsDescriptor, If(m_PersonRelationships IsNot Nothing AndAlso PersonRelationships.HasWarnings, "PersonRelationships contains warnings.", Nothing))
    End Sub

    Public Function PeopleHaveErrors() As Boolean
        ' Each Person is converted to Contact so Contact's HasErrors is used; CType throws
        ' InvalidCastException for a Person that is not a Contact.
        If m_PersonRelationships IsNot Nothing Then Return PersonRelationships.Any(Function(pr) CType(pr.Person, Contact).HasErrors)
        Return False
    End Function

    Public Function PeopleHaveWarnings() As Boolean
        If m_PersonRelationships IsNot Nothing Then Return PersonRelationships.Any(Function(pr) pr.Person.HasWarnings)
        Return False
    End Function

    ''' <summary>
    ''' Builds a report in this order: a header at the given indentation when the provider or its
    ''' people have errors, then the base report, then custom-field and people lines one level
    ''' deeper, and each failing person's full name two levels deeper.
    ''' </summary>
    Public Overrides Function GetVerboseError(Optional indentation As Integer = 0) As StringBuilder

        Dim verboseStringBuilder As New StringBuilder
        ' Plain Or calls PeopleHaveErrors even when the provider itself already has errors.
        If DirectCast(Me, Contact).HasErrors Or PeopleHaveErrors() Then
            verboseStringBuilder.Append(vbTab.Repeat(indentation))
            verboseStringBuilder.AppendLine("Errors exist in the Following Service Provider, Name: " & Me.IdentifyingString & " Code: " & EntityCode)
        End If

        Dim subIndentation As String = vbTab.Repeat(indentation + 1)
        ' The base report is appended at the caller's indentation, directly after the header.
        verboseStringBuilder.Append(MyBase.GetVerboseError(indentation))

        If CustomControlValues IsNot Nothing Then
            If CustomControlValues.HasErrors Then
                verboseStringBuilder.Append(subIndentation)
                verboseStringBuilder.AppendLine("- The Service Providers Custom Fields have errors.")
            End If
        End If
        ' The same test as in the header, so the people section appears only when the header about
        ' people was written.
        If PeopleHaveErrors() Then
            verboseStringBuilder.Append(subIndentation)
            verboseStringBuilder.AppendLine("- The Service Providers People have errors:")
            For Each personRelationship In PersonRelationships
                If CType(personRelationship.Person, Contact).HasErrors Then
                    verboseStringBuilder.Append(vbTab.Repeat(indentation + 2))
                    verboseStringBuilder.AppendLine("- " & personRelationship.Person.FullName)
                End If
            Next
        End If
        Return verboseStringBuilder

    End Function


    ''' <summary>
    ''' Shadows Organisation's shared version. It compares descriptor instances with Is, so only
    ''' these exact objects match. Created-by, created-on and problem-state descriptors always count
    ''' as used, and workflow and last-status-change descriptors never do, whatever the intent.
    ''' Everything else is decided by Organisation.
    ''' </summary>
    Protected Shared Shadows Function IsPropertyUsedInClass(ByVal propertyDescriptor As BusinessEntityPropertyDescriptor, ByVal intent As BusinessEntityBase.IsPropertyUsedIntentEnum) As Boolean

        If propertyDescriptor Is ServiceProvider.CreatedByDescriptor Then
            Return True
        ElseIf propertyDescriptor Is ServiceProvider.CreatedOnDescriptor Then
            Return True
        ElseIf propertyDescriptor Is Contact.ProblemStateDescriptor Then
            Return True
        ElseIf propertyDescriptor Is Contact.ProblemStateDomainNumberDescriptor Then
            Return True
        ElseIf propertyDescriptor Is Contact.ProblemStateLastUpdatedByDescriptor Then
            Return True
        ElseIf propertyDescriptor Is Contact.ProblemStateLastUpdatedOnDescriptor Then
            Return True
        ElseIf propertyDescriptor Is Contact.WorkflowsDescriptor Then
            Return False
        ElseIf propertyDescriptor Is Contact.LastStatusChangedStatusWorkflowNameDescriptor Then
            Return False
        ElseIf propertyDescriptor Is Contact.LastStatusChangedWorkflowChangedByDescriptor Then
            Return False
        ElseIf propertyDescriptor Is Contact.LastStatusChangedWorkflowChangedOnDescriptor Then
            Return False
        ElseIf propertyDescriptor Is Contact.LastStatusChangedWorkflowWorkflowStatusDescriptor Then
            Return False
        Else

            Return Organisation.IsPropertyUsedInClass(propertyDescriptor, intent)
        End If

    End Function

#End Region

#Region "Options Access Method"


    ''' <summary>
    ''' VB initialises a Static local once, with thread-safe initialisation, so every call and every
    ''' provider shares this one options object.
    ''' </summary>
    Public Shared Function Options() As ServiceProviderOptions

        Static s_Options As ServiceProviderOptions = New ServiceProviderOptions

        Return s_Options

    End Function

#End Region

#Region "Equality Comparer Factory Methods"

    ''' <summary>
    ''' Equality rests only on ServiceProviderID, so two separate instances loaded for the same
    ''' provider compare equal and hash alike. The comparer is built once and shared.
    ''' </summary>
    Public Shared Shadows Function GetComparerByServiceProviderID() As CustomisableEqualityComparer(Of ServiceProvider)

        Static s_ServiceProviderEqualityComparer As New CustomisableEqualityComparer(Of ServiceProvider) With {
            .ValueEqualsFunction = Function(x, y) x.ServiceProviderID = y.ServiceProviderID,
            .GetHashCodeFunction = Function(obj) obj.ServiceProviderID.GetHashCode}

        Return s_ServiceProviderEqualityComparer

    End Function

#End Region

#Region " List Changed Events "

    ''' <summary>
    ''' Revalidates on every add, remove or item change in the relationships list, so the
    ''' descriptor's error and warning stay current before listeners are told it changed.
    ''' </summary>
    Private Sub m_PersonRelationships_ListChanged(sender As Object, e As ListChangedEventArgs)

        ValidatePersonRelationships()

        OnPropertyChanged(PersonRelationshipsDescriptor)

    End Sub

    ''' <summary>
    ''' Wired by Handles, so it runs for every ListChanged on the requirements collection.
    ''' </summary>
    Private Sub m_StatutoryRequirements_ListChanged(sender As Object, e As ListChangedEventArgs) Handles m_StatutoryRequirements.ListChanged

        Me.StatutoryRequirements.Validate()
        OnPropertyChanged(StatutoryRequirementsDescriptor)
        ' Hmmm we should be passing down this buff as a contants from the Core but perhaps not while so intrinsically tied to the SR Class for the moment
        OnPropertyChanged(ComplianceStateDescriptor)
        ' The compliance state and its display string are announced as well, so anything bound to
        ' them refreshes when the requirements list changes.
        OnPropertyChanged(ComplianceStateDisplayStringDescriptor)
    End Sub

#End Region

#Region "Gateway unsettable property sets"

    ''' <summary>
    ''' Names of properties locked for providers synchronised by this gateway.
    ''' IsBusinessRuleCompliant refuses a delete request whose name is in the set. The Static set is
    ''' built once and returned as a shared instance, so a caller that changed it would change it
    ''' for everyone.
    ''' </summary>
    Private Shared Function GetGatewayBusinessCraftUnSettableProperties() As HashSet(Of String)
        Static Val As New HashSet(Of String) From {EntityCodeDescriptor.Name,
                                                   OrganisationNameDescriptor.Name,
                                                   WorkPhoneDescriptor.Name,
                                                   WorkFaxDescriptor.Name,
                                                   ABNDescriptor.Name}

        Return Val
    End Function

    ''' <summary>
    ''' Holds the Databuild-locked names: the entity code and the sync flag itself.
    ''' </summary>
    Private Shared Function GetGatewayDatabuildUnSettableProperties() As HashSet(Of String)
        Static Val As New HashSet(Of String) From {EntityCodeDescriptor.Name,
                                                   SyncToDatabuildDescriptor.Name}

        Return Val
    End Function

    ''' <summary>
    ''' Holds the widest lock set, which takes in licences, the Active flag, entity type and
    ''' regions.
    ''' </summary>
    Private Shared Function GetGatewaySapEcmZaldatecUnSettableProperties() As HashSet(Of String)
        Static Val As New HashSet(Of String) From {EntityCodeDescriptor.Name,
                                                   OrganisationNameDescriptor.Name,
                                                   OrganisationTradingAsNameDescriptor.Name,
                                                   WorkPhoneDescriptor.Name,
                                                   WorkFaxDescriptor.Name,
                                                   ABNDescriptor.Name,
                                                   LicenseNumberDescriptor.Name,
                                                   LicenseNumber2Descriptor.Name,
                                                   ActiveDescriptor.Name,
                                                   EntityTypeDescriptor.Name,
                                                   RegionsDescriptor.Name
                                                   }
        Return Val
    End Function

    ''' <summary>
    ''' Holds the AchieveZoho locks, which unlike the others include service types.
    ''' </summary>
    Private Shared Function GetGatewayAchieveZohoUnSettableProperties() As HashSet(Of String)
        Static Val As New HashSet(Of String) From {EntityCodeDescriptor.Name,
                                       OrganisationNameDescriptor.Name,
                                       OrganisationTradingAsNameDescriptor.Name,
                                       WorkPhoneDescriptor.Name,
                                       ABNDescriptor.Name,
                                       RegionsDescriptor.Name,
                                       ServiceTypesDescriptor.Name
                                       }
        Return Val
    End Function

#End Region

#Region "Overridden Methods"

    ''' <summary>
    ''' A request is relevant only if the base agrees. When the request equals EditExistingRequest
    ''' or CreateNewRequest, it must also pass the salesperson check, which accepts either the
    ''' any-provider code or the if-salesperson code. Other requests need only the base check.
    ''' </summary>
    Protected Overrides Function IsPermissionRelevant(permissionAssister As PermissionAssister) As Boolean

        If Not MyBase.IsPermissionRelevant(permissionAssister) Then Return False

        If permissionAssister.PermissionRequest = PermissionRequestEnum.EditExistingRequest Or
            permissionAssister.PermissionRequest = PermissionRequestEnum.CreateNewRequest Then
            If Not AreSalespersonPermissionsRelevent(permissionAssister,
                                               PermissionCodeEnum.ServiceProviderCreateEditAny,
                                               PermissionCodeEnum.ServiceProviderCreateEditIfSalesperson,
                                               Nothing) Then Return False
        End If


        Return True

    End Function

    ''' <summary>
    ''' Each flag is tested with HasFlag, so a combined request must satisfy the rule for every flag
    ''' it carries, and the first failing rule returns False. Being offline blocks
    ''' unique-description checks, adds, deletes, actions and opens.
    ''' </summary>
    Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean

        If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then Return False

        'Offline Checks
        If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.UniqueDescriptionCheck) Then
            If OnSiteBusinessEntityBase.Connectivity.IsOffline Then Return False
        End If

        If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.AddToCollectionRequest) Then
            ' A provider synchronised by SapEcmZaldatec may not gain statutory requirements or
            ' service types. Other collections fall through to the offline check.
            If Me.SynchronisedByGateway.Contains(GatewayApplicationEnum.SapEcmZaldatec) Then
                Select Case permissionAssister.Name
                    Case ServiceProvider.StatutoryRequirementsDescriptor.Name
                        Return False
                    Case ServiceProvider.ServiceTypesDescriptor.Name
                        Return False
                End Select
            End If
            ' Collection names not blocked above still fail while offline.
            If OnSiteBusinessEntityBase.Connectivity.IsOffline Then Return False
        End If

        ' Every gateway that synchronises the provider adds its own locks, so a provider synced by
        ' several gateways is blocked on the union of their sets. For example, a provider synced
        ' only by Databuild cannot take a delete request for SyncToDatabuild, while WorkPhone goes
        ' on to the offline check.
        If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.DeleteRequest) Then
            If Me.SynchronisedByGateway.Contains(GatewayApplicationEnum.BusinessCraft) Then
                If GetGatewayBusinessCraftUnSettableProperties.Contains(permissionAssister.Name) Then Return False
            End If
            If Me.SynchronisedByGateway.Contains(GatewayApplicationEnum.Databuild) Then
                If GetGatewayDatabuildUnSettableProperties.Contains(permissionAssister.Name) Then Return False
            End If
            If Me.SynchronisedByGateway.Contains(GatewayApplicationEnum.SapEcmZaldatec) Then
                If GetGatewaySapEcmZaldatecUnSettableProperties.Contains(permissionAssister.Name) Then Return False
            End If
            If Me.SynchronisedByGateway.Contains(GatewayApplicationEnum.AchieveZoho) Then
                If GetGatewayAchieveZohoUnSettableProperties.Contains(permissionAssister.Name) Then Return False
            End If
            If OnSiteBusinessEntityBase.Connectivity.IsOffline Then Return False
        End If

        If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.EditExistingRequest) Then
            'This code has  been added to prevent the Editing a ServiceProvider (PersonRelationship) and changing the Person attached to a PeronRelationship
            'To a Person who is already a PersonRelationships Person, the PeronRelationshipID must Unique
            'For example if we have 3 PersonRelationships each with a unique PersonID and we set the PersonRelationship(2).Person = PersonRelationship(3).Person(or(1).Person)
            'this was is going to stop the relationship being Saved

            Dim propertyPermissionAssister = CType(permissionAssister, PropertyPermissionAssister)
            Dim propertyDescriptor As BusinessEntityPropertyDescriptor

            ' Finds the descriptor by name among those registered for the runtime type, so the
            ' identity test below matches only the person-relationships property.
            propertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptors(Me.GetType).GetValueOrDefault(permissionAssister.Name)

            If propertyDescriptor Is ServiceProvider.PersonRelationshipsDescriptor AndAlso propertyPermissionAssister.IsValueSet Then

                ' The incoming value may be a Person or a whole relationship; for a relationship,
                ' its Person is used, and any other value is refused.
                Dim selectrdPerson As Person = TryCast(propertyPermissionAssister.Value, Person)

                If selectrdPerson Is Nothing Then

                    Dim savingPersonRelationship As PersonServiceProviderRelationship = TryCast(propertyPermissionAssister.Value, PersonServiceProviderRelationship)

                    If savingPersonRelationship Is Nothing Then
                        Return False
                    End If

                    selectrdPerson = savingPersonRelationship.Person

                End If

                ' A relationship without a person is refused as well.
                If selectrdPerson Is Nothing Then
                    Return False
                Else

                    'At this point is the Person we are trying to add to be part of this PersonRelationships live on another Relationship of this SP, if so error

                    If Me.PersonRelationships.Any(Function(sp) sp.Person.PersonID = selectrdPerson.PersonID) Then
                        ' Matching is by PersonID, not by reference. With people A, B and C
                        ' already related, a value of B is refused and a new person D is allowed.
                        Return False
                    End If

                End If

            End If

        End If

        ' Actions and opening an existing record both need the database, so either flag fails
        ' while offline.
        If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.ActionRequest) Or permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.OpenExistingRequest) Then
            If OnSiteBusinessEntityBase.Connectivity.IsOffline Then Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' The sorter is held only through a WeakReference, so it can be collected when nothing uses it
    ''' and is rebuilt on the next call. The function name serves as the local variable, and the
    ''' instance from StoreUnlessCached is the one returned.
    ''' </summary>
    Public Shared Function GetSortByOrganisationPreferredNameAscending() As SortingSupporter(Of ServiceProvider)

        Static s_ClientPreferredNamesSortingSupporter As New WeakReference(Nothing)

        GetSortByOrganisationPreferredNameAscending = DirectCast(s_ClientPreferredNamesSortingSupporter.Target, SortingSupporter(Of ServiceProvider))

        If GetSortByOrganisationPreferredNameAscending Is Nothing Then
            GetSortByOrganisationPreferredNameAscending = SortingSupporter(Of ServiceProvider).Create(Organisation.OrganisationPreferredNameDescriptor.Name, System.ComponentModel.ListSortDirection.Ascending)
            GetSortByOrganisationPreferredNameAscending = StoreUnlessCached(s_ClientPreferredNamesSortingSupporter, GetSortByOrganisationPreferredNameAscending)
        End If

        Return GetSortByOrganisationPreferredNameAscending

    End Function

#End Region

    ''' <summary>
    ''' Loads every service type into a dictionary by PrimaryKey, then this provider's reference
    ''' rows, and maps each row's ServiceTypeID to its instance in reference-row order. IDs with no
    ''' loaded service type are dropped. ToDictionary throws ArgumentException if two service types
    ''' share a key. The result is a lazy LINQ query over the two lists already in memory.
    ''' </summary>
    Private Function LoadServiceTypes(conn As SqlConnection, tran As SqlTransaction, token As CancellationToken) As IEnumerable(Of ServiceType)

        Dim serviceTypesById As Dictionary(Of Guid, ServiceType) = ServiceType.Load(conn, tran, Nothing).ToDictionary(Function(x) x.PrimaryKey)

        Dim referenceLoadBuilder As NewSqlLoadBuilder(Of ServiceProviderServiceTypeReferenceLoader) = ServiceProviderServiceTypeReferenceLoader.GetLoadBuilder()
        referenceLoadBuilder.WhereBuilder.Where(ServiceProviderIDDescriptor, Op.Equals, ServiceProviderID)

        Dim references As List(Of ServiceProviderServiceTypeReferenceLoader) = referenceLoadBuilder.Load(conn, tran)

        Return references.Select(Function(x) x.ServiceTypeID).Where(Function(serviceTypeID) serviceTypesById.ContainsKey(serviceTypeID)).Select(Function(serviceTypeID) serviceTypesById(serviceTypeID))

    End Function

End Class
