' Maps ServiceProvider to its SQL table in both directions, layering its own columns over those
' Organisation already handles. GetLoadBuilder starts from the Organisation load builder, keys new
' instances by ServiceProviderID and registers one setter per column, most writing straight into
' backing fields. The Load overloads pass a filter, or a newly constructed one, into the generic
' Load. GetSaveBuilder mirrors this for writes, reading public properties and marking
' ServiceProviderID as the primary key.
Imports System.Drawing
Imports FenvoRix.Foundation
Imports FenvoRix.Foundation.WindowsUI
Imports FenvoRix.Foundation.BusinessRoles

Partial Public Class ServiceProvider
Inherits Organisation
Implements IEmailRecipientContainer, IRootDocumentContainer

#Region "Static Properties"

#End Region

#Region "Constants"
#End Region

#Region "Static Methods"
''' <summary>
''' The New constraint lets the constructor lambda build derived types, so subclasses reuse this
''' column mapping and get instances of their own type.
''' </summary>
Public Shared Function GetLoadBuilder(Of TServiceProvider As {New, ServiceProvider})(ByVal sqlConn As SqlClient.SqlConnection, ByVal Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As NewOnSiteSqlLoadBuilder(Of TServiceProvider)
    ' Starting from the Organisation builder means the inherited columns are registered before the
    ' ServiceProvider ones are added.
    Dim sqlLoadBuilder = Organisation.GetLoadBuilder(Of TServiceProvider)(sqlConn, sqlTrans)
    ' Each row's ServiceProviderID key creates an instance with its data key already set,
    ' before any column setters run on it.
    sqlLoadBuilder.SetBusinessEntityConstructorFunction(ServiceProviderIDDescriptor, Function(k As Guid) New TServiceProvider With {.DataKey = New DataKey(Of Guid)(ServiceProviderIDDescriptor, k)})
    sqlLoadBuilder.SqlTable = SERVICE_PROVIDER_DATABASE_TABLE
    sqlLoadBuilder.AddColumn(ActiveDescriptor, Sub(x As TServiceProvider, v As Boolean) x.m_active = v)
    sqlLoadBuilder.AddColumn(EntityCodeDescriptor, Sub(x As TServiceProvider, v As String) x.m_entityCode = v)
    ' A NULL column becomes Options.NoEntityTypeCode rather than Nothing; a number is resolved
    ' within the ServiceProviderEntityTypes domain.
    sqlLoadBuilder.AddColumn(EntityTypeDescriptor, Sub(x As TServiceProvider, v As Integer?) x.m_EntityType = If(v.HasValue, OnSiteBusinessEntityBaseOptions.GetCode(DomainEnum.ServiceProviderEntityTypes, v.Value), Options.NoEntityTypeCode))
    sqlLoadBuilder.AddColumn(HasLabourCapacityDescriptor, Sub(x As TServiceProvider, v As Boolean) x.m_hasLabourCapacity = v)
    sqlLoadBuilder.AddColumn(IsPlaceholderDescriptor, Sub(x As TServiceProvider, v As Boolean) x.m_isPlaceholder = v)
    sqlLoadBuilder.AddColumn(LabourCapacityDescriptor, Sub(x As TServiceProvider, v As Integer) x.m_labourCapacity = v)
    sqlLoadBuilder.AddColumn(LicenseNumberDescriptor, Sub(x As TServiceProvider, v As String) x.m_LicenseNumber1 = v)
    sqlLoadBuilder.AddColumn(LicenseNumber2Descriptor, Sub(x As TServiceProvider, v As String) x.m_licenseNumber2 = v)
    sqlLoadBuilder.AddColumn(OverrideRequirementsDescriptor, Sub(x As TServiceProvider, v As Boolean) x.m_overrideRequirements = v)
    sqlLoadBuilder.AddColumn(OverrideRequirementsLastUpdatedByDescriptor, Sub(x As TServiceProvider, v As String) x.m_overrideRequirementsLastUpdatedBy = v)
    sqlLoadBuilder.AddColumn(OverrideRequirementsLastUpdatedTimeDescriptor, Sub(x As TServiceProvider, v As Date) x.m_overrideRequirementsLastUpdatedTime = v)
    sqlLoadBuilder.AddColumn(OverrideRequirementsUntilDateDescriptor, Sub(x As TServiceProvider, v As Date?) x.m_overrideRequirementsUntilDate = v)
    ' Unlike most columns here, this and the next go through property setters rather than fields,
    ' so any logic in those setters runs during load.
    sqlLoadBuilder.AddColumn(SynchronisedByGatewayDescriptor, Sub(x As TServiceProvider, v As Integer) x.SynchronisedByGateway = v)
    sqlLoadBuilder.AddColumn(SyncToDatabuildDescriptor, Sub(x As TServiceProvider, v As Boolean) x.SyncToDataBuild = v)
    ' A NULL column leaves the existing document directory number untouched; otherwise only its
    ' Value is assigned and the object is kept.
    sqlLoadBuilder.AddColumn(DocumentDirectoryNumberDescriptor, Sub(x As TServiceProvider, v As Integer?) If v.HasValue Then x.m_DocumentDirectoryNumber.Value = v.Value)
    ' Kept nullable, so a NULL column stays Nothing rather than becoming zero.
    sqlLoadBuilder.AddColumn(WorkReleaseNotificationPreferenceDescriptor, Sub(x As TServiceProvider, v As Integer?) x.m_workReleaseNotificationPreference = v)

    Return sqlLoadBuilder.GetSelf
End Function

''' <summary>
''' Delegates to the filtered overload with a new ServiceProviderDatabaseFilter.
''' </summary>
Public Overloads Shared Function Load(ByVal sqlConn As SqlClient.SqlConnection, ByVal Optional sqlTrans As SqlClient.SqlTransaction = Nothing, ByVal Optional cancellationToken As Threading.CancellationToken = Nothing) As BusinessEntityCollection(Of ServiceProvider)
    Return Load(New ServiceProviderDatabaseFilter(), sqlConn, sqlTrans, cancellationToken)
End Function

Public Overloads Shared Function Load(ByVal filter As ServiceProviderDatabaseFilter, ByVal sqlConn As SqlClient.SqlConnection, ByVal Optional sqlTrans As SqlClient.SqlTransaction = Nothing, ByVal Optional cancellationToken As Threading.CancellationToken = Nothing) As BusinessEntityCollection(Of ServiceProvider)
    ' Fixes the type parameter to ServiceProvider, so the rows come back as base ServiceProvider
    ' instances.
    Return Load(Of ServiceProvider)(filter, sqlConn, sqlTrans, cancellationToken)
End Function

#End Region

#Region "SQL Build Functions"
''' <summary>
''' Extends the base save builder, so the Organisation columns are included along with these.
''' </summary>
Protected Overrides Function GetSaveBuilder() As SqlBuilder
    Dim sqlBuilder As SqlBuilder = MyBase.GetSaveBuilder()

    ' Marking the ID as the primary key identifies the row being written, and it matches the key
    ' the load builder constructs instances from.
    sqlBuilder.AddColumn(ServiceProviderIDDescriptor, Me.ServiceProviderID).IsPrimaryKeyColumn = True
    sqlBuilder.AddColumn(ActiveDescriptor, Me.Active)
    sqlBuilder.AddColumn(EntityCodeDescriptor, Me.EntityCode)
    sqlBuilder.AddColumn(EntityTypeDomainNumberDescriptor, Me.EntityTypeDomainNumber)
    ' No entity type is sent as Integer.MinValue, which SaveIntegerMinValueAsNull stores as NULL.
    ' For example, Nothing saves as NULL, and on load that NULL becomes Options.NoEntityTypeCode.
    sqlBuilder.AddColumn(EntityTypeDescriptor, If(Me.EntityType Is Nothing, Integer.MinValue, Me.EntityType.CodeNumber)).SaveIntegerMinValueAsNull = True
    sqlBuilder.AddColumn(HasLabourCapacityDescriptor, Me.HasLabourCapacity)
    sqlBuilder.AddColumn(IsPlaceholderDescriptor, Me.IsPlaceholder)
    sqlBuilder.AddColumn(LabourCapacityDescriptor, Me.LabourCapacity)
    sqlBuilder.AddColumn(LicenseNumberDescriptor, Me.LicenseNumber)
    sqlBuilder.AddColumn(LicenseNumber2Descriptor, Me.LicenseNumber2)
    sqlBuilder.AddColumn(OverrideRequirementsDescriptor, Me.OverrideRequirements)
    sqlBuilder.AddColumn(OverrideRequirementsLastUpdatedByDescriptor, Me.OverrideRequirementsLastUpdatedBy)
    sqlBuilder.AddColumn(OverrideRequirementsLastUpdatedTimeDescriptor, Me.OverrideRequirementsLastUpdatedTime)
    sqlBuilder.AddColumn(OverrideRequirementsUntilDateDescriptor, Me.OverrideRequirementsUntilDate)
    ' Read through MyBase, matching the property the load builder sets for this column.
    sqlBuilder.AddColumn(SynchronisedByGatewayDescriptor, MyBase.SynchronisedByGateway)
    sqlBuilder.AddColumn(SyncToDatabuildDescriptor, Me.SyncToDatabuild)
    sqlBuilder.AddColumn(WorkReleaseNotificationPreferenceDescriptor, Me.WorkReleaseNotificationPreference)

    Return sqlBuilder.GetSelf()

End Function



#End Region

End Class
