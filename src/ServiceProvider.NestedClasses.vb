' Holds the nested helper types and loader functions of ServiceProvider. The loaders read
' statutory requirements, person relationships and regions inside the caller's connection and
' transaction. ServiceProviderOptions turns configured code values into domains, codes and period
' start dates. The service type collection keeps a weak link back to its provider and can
' revalidate it when the list changes. A link-table loader and several subclasses of calendar,
' event, activity, address and workflow, which mostly switch off database persistence, make up the
' rest. A document permission assister maps document requests to service-provider permission
' codes.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Threading
Imports FenvoRix.Foundation
Imports System.WeakReference
Imports System.Data.SqlTypes
Imports System.IO


Partial Public Class ServiceProvider
    Inherits Organisation

#Region " Constructors "
#End Region ' Constructors

#Region " Loaders "

    Private Function CreateServiceTypeReferences() As ServiceTypeReferenceCollection
        ' The default for ValidateServiceTypesOnListChange is True, but it is switched off here.
        ' List changes still raise the base events, but they neither call ValidateServiceTypes nor
        ' raise the ServiceTypes property change until the flag is set back to True.
        Return New ServiceTypeReferenceCollection(Me) With {.ValidateServiceTypesOnListChange = False}
    End Function

    ''' <summary>
    ''' Reads inside the caller's connection and transaction, with this provider passed as the owner
    ''' of the loaded requirements.
    ''' </summary>
    Private Function LoadStatutoryRequirements2(conn As SqlConnection, tran As SqlTransaction, token As CancellationToken) As IEnumerable(Of StatutoryRequirement)
        Return StatutoryRequirement.Load(Of StatutoryRequirement)(Me, conn, tran)
    End Function

    Private Function LoadPersonRelationships(conn As SqlConnection, trans As SqlTransaction, token As CancellationToken) As IEnumerable(Of PersonServiceProviderRelationship)
        ' Region.Load runs on every call in the same transaction, so the relationship loader gets
        ' the full region list to resolve against.
        Return PersonServiceProviderRelationship.Load(Me, conn, trans, Region.Load(conn, trans))
    End Function

    ''' <summary>
    ''' Loads every region, then keeps the ones FilterRegionsByServiceProvider selects for this
    ''' provider through the same connection and transaction.
    ''' </summary>
    Private Function LoadRegionsByServiceProvider(sqlCon As SqlConnection, sqlTran As SqlTransaction, cancellationToken As CancellationToken) As IEnumerable(Of Region)
        Dim pregions As List(Of Region) = Region.Load(sqlCon, sqlTran)
        ' The regions are keyed by PrimaryKey for lookup during filtering. ToDictionary throws
        ' ArgumentException if two loaded regions share a key.
        Dim pregionsByKey As Dictionary(Of Guid, Region) = pregions.ToDictionary(Function(x) x.PrimaryKey)
        Return FilterRegionsByServiceProvider(pregionsByKey, sqlCon, sqlTran)
    End Function

#End Region ' Loaders

#Region " Extended Properties "

    ''' <summary>
    ''' Option values for service providers, read from code domains. The constructor is Protected
    ''' Friend, so instances come only from within the assembly or from derived types.
    ''' </summary>
    Public Class ServiceProviderOptions
        Inherits Organisation.OrganisationOptions

        Protected Friend Sub New()
        End Sub

        ''' <summary>
        ''' Builds the label from the configured entity term. For example, a term of "Site" yields
        ''' "Site Type".
        ''' </summary>
        Public ReadOnly Property EntityTypeTerm As String
            Get
                Return VocabularyCustomisation.Entity.Term & " Type"
            End Get
        End Property

        Public ReadOnly Property ServiceProviderOrganisationTypeDomain As Domain
            Get
                ' A Static local in an instance property is kept per options instance. GetDomain
                ' runs on the first read only, and later reads return that same cached domain.
                Static _domain As Domain = GetDomain(DomainEnum.ServiceProviderEntityTypes)
                Return _domain
            End Get
        End Property

        Public ReadOnly Property ServiceProviderProblemStateDomain() As Domain
            Get
                ' Cached per instance in the same way as the entity type domain above.
                Static sProblemStateDomain As Domain = GetDomain(DomainEnum.ServiceProviderProblemStates)
                Return sProblemStateDomain
            End Get
        End Property

        Public ReadOnly Property NoEntityTypeCode() As Code
            Get
                ' A sentinel code numbered Integer.MinValue, built directly rather than looked up
                ' with GetCode. Because it is cached, every read on an instance returns the same
                ' object.
                Static sNoTypeCode As New Code(GetDomain(DomainEnum.ServiceProviderEntityTypes), Integer.MinValue)
                Return sNoTypeCode
            End Get
        End Property

        Public ReadOnly Property EntityOkProblemStateCode As Code
            Get
                ' Not cached: GetCode is called on every read.
                Return GetCode(DomainEnum.ServiceProviderProblemStates, Contact.PROBLEM_STATE_ENTITY_OK_CODE_NUMBER)
            End Get
        End Property

        Public ReadOnly Property DefaultServiceProviderSyncToDatabuildCode() As Code
            Get
                Return GetCode(DomainEnum.Databuild, DEFAULT_SERVICE_PROVIDER_SYNC_TO_DATABUILD_CODE_NUMBER)
            End Get
        End Property

        ''' <summary>
        ''' Reads option code 0, where Integer2 picks the period unit and Integer1 the amount, and
        ''' counts back from today. For example, Integer1 = 3 with Weeks gives today minus 21 days.
        ''' Integer1.Value throws if Integer1 has no value. Any unit other than days, weeks or
        ''' months returns Date.MinValue.
        ''' </summary>
        Public Function GetComplianceLeewayStartDate() As Date
            Dim pleewayPeriodCode As Code = GetCode(DomainEnum.ServiceProviderOptions, 0)
            Dim leewayPeriodCodePeriod As PeriodEnum = CType(pleewayPeriodCode.Integer2, PeriodEnum)
            Select Case leewayPeriodCodePeriod
                Case PeriodEnum.Days
                    Return Date.Today.AddDays(pleewayPeriodCode.Integer1.Value * -1)
                Case PeriodEnum.Weeks
                    Return Date.Today.AddDays(pleewayPeriodCode.Integer1.Value * -7)
                Case PeriodEnum.Months
                    Return Date.Today.AddMonths(pleewayPeriodCode.Integer1.Value * -1)
                Case Else
                    Return Date.MinValue
            End Select
        End Function

        ''' <summary>
        ''' Mirrors GetComplianceLeewayStartDate but reads option code 1 and counts forward. For
        ''' example, Integer1 = 2 with Weeks gives today plus 14 days. AddMonths clamps the day to
        ''' the length of the target month.
        ''' </summary>
        Public Function GetLeadUpStartDate() As Date
            ' Set leadup period start date.
            Dim pleadUpPeriodCode As Code = GetCode(DomainEnum.ServiceProviderOptions, 1)
            Dim leadUpPeriodCodePeriod As PeriodEnum = CType(pleadUpPeriodCode.Integer2, PeriodEnum)
            Select Case leadUpPeriodCodePeriod
                Case PeriodEnum.Days
                    Return Date.Today.AddDays(pleadUpPeriodCode.Integer1.Value)
                Case PeriodEnum.Weeks
                    Return Date.Today.AddDays(pleadUpPeriodCode.Integer1.Value * 7)
                Case PeriodEnum.Months
                    Return Date.Today.AddMonths(pleadUpPeriodCode.Integer1.Value)
                Case Else
                    Return Date.MinValue
            End Select
        End Function


    End Class

#End Region ' extended properties

#Region " Service Type Reference "

    ''' <summary>
    ''' Service type references owned by one provider, which revalidate that provider when their
    ''' contents change.
    ''' </summary>
    Private Class ServiceTypeReferenceCollection
        Inherits Global.FenvoRix.Foundation.BusinessEntityReferenceCollection(Of ServiceType)

        ''' <summary>
        ''' The base handler runs first, so list listeners are notified even when validation is
        ''' skipped below.
        ''' </summary>
        Protected Overrides Sub OnListChanged(ByVal e As System.ComponentModel.ListChangedEventArgs)
            MyBase.OnListChanged(e)

            ' Target is Nothing once the provider has been garbage collected.
            Dim pserviceProvider = CType(m_WeakServiceProviderReference.Target, ServiceProvider)

            ' Exits if the provider is gone or validation is switched off. Both parts of the
            ' condition are always evaluated.
            If pserviceProvider Is Nothing Or (Not ValidateServiceTypesOnListChange) Then
                Exit Sub
            End If

            ' Validation runs before the property change is raised, so listeners reacting to
            ' ServiceTypesDescriptor see the validated state.
            pserviceProvider.ValidateServiceTypes()
            pserviceProvider.OnPropertyChanged(pserviceProvider.ServiceTypesDescriptor)

        End Sub

        Public Sub New(serviceProvider As ServiceProvider)
            ' The weak reference means this collection does not by itself keep the provider alive.
            m_WeakServiceProviderReference = New System.WeakReference(serviceProvider)
        End Sub

        Private m_WeakServiceProviderReference As WeakReference

        Public Property ValidateServiceTypesOnListChange As Boolean = True

    End Class

#End Region

#Region " Service Type Reference Loader "

    ''' <summary>
    ''' Row type for the ServiceProviderServiceType link table. Each loaded row pairs one provider
    ''' ID with one service type ID.
    ''' </summary>
    Private Class ServiceProviderServiceTypeReferenceLoader
        Inherits OnSiteBusinessEntityBase

        Private Const SERVICEPROVIDER_SERVICETYPE_REFERENCE_DATABASE_TABLE As String = "ServiceProviderServiceType"

        ''' <summary>
        ''' The descriptor comes from the ServiceTypeID lambda and its SqlDbType.UniqueIdentifier
        ''' attribute, so the column mapping below follows that property.
        ''' </summary>
        Public Shared ReadOnly ServiceTypeIDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ServiceProviderServiceTypeReferenceLoader, Guid)(Function(x) x.ServiceTypeID)

        Public Property ServiceProviderID As Guid

        <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
        Public Property ServiceTypeID As Guid

        Public Shared Function GetLoadBuilder() As NewSqlLoadBuilder(Of ServiceProviderServiceTypeReferenceLoader)
            ' Each row gets a fresh entity from the constructor function, and each AddColumn
            ' setter copies one Guid column into it.
            Dim ploadBuilder As New NewOnSiteSqlLoadBuilder(Of ServiceProviderServiceTypeReferenceLoader)
            With ploadBuilder
                .BusinessEntityConstructorFunction = Function() New ServiceProviderServiceTypeReferenceLoader
                .SqlTable = SERVICEPROVIDER_SERVICETYPE_REFERENCE_DATABASE_TABLE
                ' Reuses ServiceProvider's own ID descriptor, so the link column is matched
                ' through the same descriptor as the provider's key.
                .AddColumn(Of ServiceProviderServiceTypeReferenceLoader, Guid)(ServiceProvider.ServiceProviderIDDescriptor, Sub(r, ValueFromDatabase) r.ServiceProviderID = ValueFromDatabase)
                .AddColumn(Of ServiceProviderServiceTypeReferenceLoader, Guid)(ServiceTypeIDDescriptor, Sub(r, ValueFromDatabase) r.ServiceTypeID = ValueFromDatabase)
            End With
            Return ploadBuilder
        End Function

    End Class

#End Region

#Region " Non Work Day Calendar "
    ''' <summary>
    ''' Calendar used by ServiceProviderWorkflow. New events are the non-persisting event subclass,
    ''' so neither the calendar nor its events are written to the database.
    ''' </summary>
    Private Class NonWorkDayServiceProviderCalendar
        Inherits NonWorkDayWorkflowCalendar

        Public Overrides Function GetNewEvent() As NonWorkDayEvent
            Return New NonWorkDayServiceProviderEvent
        End Function

        Protected Overrides Function ShouldPersistEntityToDatabase() As Boolean
            Return False
        End Function
    End Class
#End Region

#Region " Non Work Day Event "
    ''' <summary>
    ''' Returned by NonWorkDayServiceProviderCalendar.GetNewEvent.
    ''' </summary>
    Private Class NonWorkDayServiceProviderEvent
        Inherits NonWorkDayEvent

        Protected Overrides Function ShouldPersistEntityToDatabase() As Boolean
            Return False
        End Function
    End Class
#End Region

#Region " Service Provider Activity "

    ''' <summary>
    ''' Activity type created by ServiceProviderWorkflow.GetNewWorkflowActivity, which is kept out
    ''' of the database.
    ''' </summary>
    Private Class ServiceProviderActivity
        Inherits ContactActivity

        Protected Overrides Function ShouldPersistEntityToDatabase() As Boolean
            Return False
        End Function
    End Class

#End Region

#Region " Service Provider Addresses "

    Private Class ServiceProviderPostalAddress
        Inherits Address

        ''' <summary>
        ''' Passes False to the same base constructor that ServiceProviderWorkAddress feeds its
        ''' isEditableOffline argument to.
        ''' </summary>
        Public Sub New()
            MyBase.New(False)
        End Sub

        Protected Overrides Function ShouldPersistEntityToDatabase() As Boolean
            Return False
        End Function
    End Class

    ''' <summary>
    ''' Unlike the postal address, this one keeps the base persistence behaviour.
    ''' </summary>
    Private Class ServiceProviderWorkAddress
        Inherits Address

        Public Sub New(isEditableOffline As Boolean)
            MyBase.New(isEditableOffline)
        End Sub

        ''' <summary>
        ''' Permission checks apply to this address only when the request is for
        ''' ViewContactSiteAddress.
        ''' </summary>
        Protected Overrides Function IsPermissionRelevant(permissionAssister As PermissionAssister) As Boolean
            Return permissionAssister.PermissionIs(PermissionCodeEnum.ViewContactSiteAddress)
        End Function
    End Class

#End Region

#Region " Workflow "

    ''' <summary>
    ''' Criteria for a database load. LoadMessages and LoadStatutoryRequirements default to True, so
    ''' callers must opt out to skip those loads.
    ''' </summary>
    Public Class ServiceProviderDatabaseFilter

        Public Property ServiceProviderID As Global.System.Nullable(Of Guid)
        Public Property ServiceProviderIDs As List(Of Guid)
        Public Property WorkflowTemplateID As Global.System.Nullable(Of Guid)
        Public Property JobID As Global.System.Nullable(Of Guid)
        Public Property Client As Client
        Public Property Person As Person
        Public Property MessageContainer As IMessageContainer
        Public Property MessageContainers As List(Of IMessageContainer)
        Public Property LoadMessages As Boolean = True
        Public Property LoadStatutoryRequirements As Boolean = True
    End Class

    ''' <summary>
    ''' Workflow type ServiceProvider, built from in-memory parts: its calendar, activities and the
    ''' workflow itself all return False from ShouldPersistEntityToDatabase.
    ''' </summary>
    Private Class ServiceProviderWorkflow
        Inherits ContactWorkflow

        Public Overrides ReadOnly Property DocumentContainerPrefix As String
            Get
                Throw New NotImplementedException("This feature has not been implemented for class " & Me.GetType.Name & ".")
            End Get
        End Property

        Public Overrides ReadOnly Property DocumentReferenceTable As String
            Get
                Throw New NotImplementedException("This feature has not been implemented for class " & Me.GetType.Name & ".")
            End Get
        End Property

        Public Overrides ReadOnly Property DocumentContainerDescription As String
            Get
                Throw New NotImplementedException("This feature has not been implemented for class " & Me.GetType.Name & ".")
            End Get
        End Property

        Public Overrides ReadOnly Property DocumentContainerId() As String
            Get
                Throw New NotImplementedException("This feature has not been implemented for class " & Me.GetType.Name & ".")
            End Get
        End Property


        Public Overrides Function GetWorkflowType() As Workflow.WorkflowTypeEnum
            Return Workflow.WorkflowTypeEnum.ServiceProvider
        End Function

        Protected Overrides Function GetNewNonWorkDayCalendar() As OnSiteBusinessEntities.NonWorkDayWorkflowCalendar
            Return New NonWorkDayServiceProviderCalendar
        End Function

        ''' <summary>
        ''' Sets the back-reference so each new activity points to the workflow that created it.
        ''' </summary>
        Protected Overrides Function GetNewWorkflowActivity() As ContactActivity
            Dim pnewWorkflowActivity As ContactActivity = New ServiceProviderActivity
            pnewWorkflowActivity.Workflow = Me
            Return pnewWorkflowActivity
        End Function

        Protected Overrides Function ShouldPersistEntityToDatabase() As Boolean
            Return False
        End Function

        Public Overrides Function GetDocumentDirectory() As String
            Throw New NotImplementedException("This feature has not been implemented for class " & Me.GetType.Name & ".")
        End Function

        Public Overrides Function GetPermissionAssister() As IDocumentContainer.DocumentPermissionAssister
            Throw New NotImplementedException("This feature has not been implemented for class " & Me.GetType.Name & ".")
        End Function

        Public Overrides ReadOnly Property CustomControlValueDatabaseTable As String
            Get
                Throw New NotImplementedException("This feature has not been implemented for class " & Me.GetType.Name & ".")
            End Get
        End Property
    End Class

#End Region 'Workflow

End Class


#Region " Document Permission "

Partial Public Class ServiceProvider

    ''' <summary>
    ''' Maps document permission requests on a service provider to provider-specific permission
    ''' codes.
    ''' </summary>
    Private Class ServiceProviderDocumentPermissionAssister
        Inherits IDocumentContainer.DocumentPermissionAssister

        Public Overrides Function GetPermissionCode(permissionAssister As Foundation.PermissionAssister) As Global.System.Nullable(Of Foundation.PermissionCodeEnum)
            ' A non-Nothing answer from the base assister always wins, and the checks below run
            ' only when the base returns Nothing.
            Dim pBaseResponse = MyBase.GetPermissionCode(permissionAssister)
            If pBaseResponse IsNot Nothing Then Return pBaseResponse

            ' Flags are tested in the order View, Create, Modify, Execute, and the first match
            ' returns. For example, a View plus Create request on the document name returns
            ' ViewServiceProviderDocuments.
            If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.View) AndAlso permissionAssister.Name = IDocumentContainer.DocumentPermissionAssister.s_DocumentName Then
                Return PermissionCodeEnum.ViewServiceProviderDocuments
            End If

            If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Create) Then
                If permissionAssister.Name = IDocumentContainer.DocumentPermissionAssister.s_DocumentName Then
                    Return PermissionCodeEnum.AddServiceProviderDocuments
                End If
                If permissionAssister.Name = IDocumentContainer.DocumentPermissionAssister.s_DocumentHistoricFileName Then
                    Return PermissionCodeEnum.AddServiceProviderDocumentHistoricFiles
                End If
            End If

            If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Modify) Then
                ' Modify requests are matched by the names of the document and historic file
                ' property descriptors being changed.
                If permissionAssister.Name = Document.AvailableOfflineDescriptor.Name Then
                    Return PermissionCodeEnum.ChangeServiceProviderDocumentAvailableOffline
                End If
                If permissionAssister.Name = Document.DocumentTypeDescriptor.Name Then
                    Return PermissionCodeEnum.ChangeServiceProviderDocumentType
                End If
                If permissionAssister.Name = DocumentHistoricFile.VersionDescriptor.Name Then
                    Return PermissionCodeEnum.ChangeServiceProviderDocumentVersion
                End If
                If permissionAssister.Name = DocumentHistoricFile.NoteDescriptor.Name Then
                    Return PermissionCodeEnum.ChangeServiceProviderDocumentNote
                End If
                If String.Equals(permissionAssister.Name, Document.DescriptionDescriptor.Name) Then
                    Return PermissionCodeEnum.ChangeServiceProviderDocumentDescription
                End If
            End If

            If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Execute) Then
                ' Execute requests cover document generation by descriptor name and unversioning
                ' by name.
                If permissionAssister.Name = IDocumentContainer.DocumentPermissionAssister.s_DocumentTemplate_GenerateDocumentDescriptor.Name Then
                    Return PermissionCodeEnum.GenerateServiceProviderDocuments
                End If
                If String.Equals(permissionAssister.Name, IDocumentContainer.DocumentPermissionAssister.s_Unversion) Then
                    Return PermissionCodeEnum.UnversionServiceProviderDocuments
                End If
            End If

            ' Nothing means no code applies to this request and name combination.
            Return Nothing
        End Function

    End Class
End Class

#End Region
