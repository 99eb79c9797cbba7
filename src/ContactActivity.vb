' Defines contact-level activities and the load options that fetch them, layering contact rules
' over the general Activity behaviour. ContactActivity chooses which Activity properties it
' exposes, takes its workflow status from the linked service's contact workflow status, and
' narrows permission and business-rule checks only after the base checks pass.
' ContactActivityLoadOptions adds an optional workflow filter to the base activity query and
' points the base at the contact workflow status descriptor and table.
Imports FenvoRix.Foundation

''' <summary>
''' Base Class for Activities that can happen on User Work Orders or offline, can apply to either a Client or Supplier as a matter of practice.
''' </summary>
<ClassPermissionToken(PermissionCodeEnum.ContactActivity)>
Public MustInherit Class ContactActivity
    Inherits Activity
    Implements OfflineSyncLog.IOfflineSynchronisable

    ''' <summary>
    ''' Whether this class can support a Emailing Service Provider subtype that will post messages to Mailchimp and that Contact's email address.
    ''' </summary>
    Public Overrides Function SupportsEmailingServiceProvider() As Boolean
        Return True
    End Function

    Public Overrides Function GetCalculatableWorkflowStatus() As WorkflowStatus

        ' The null-conditional access yields Nothing when no Service is linked, so callers must
        ' handle a missing status.
        Return Me.Service?.ContactWorkflowStatus

    End Function

    ''' <summary>
    ''' Because this is Shared and Shadows rather than an override, the class named in the call
    ''' decides which version runs; the properties listed here count as used for every intent.
    ''' </summary>
    Protected Shared Shadows Function IsPropertyUsedInClass(propertyDescriptor As BusinessEntityPropertyDescriptor, intent As BusinessEntityBase.IsPropertyUsedIntentEnum) As Boolean

        If propertyDescriptor Is Activity.BookedStartDateDescriptor Then Return True
        If propertyDescriptor Is Activity.StartDateDescriptor Then Return True
        If propertyDescriptor Is Activity.CompletionDateDescriptor Then Return True
        If propertyDescriptor Is Activity.MessagesDescriptor Then Return True
        If propertyDescriptor Is Activity.BookedCompletionDateDescriptor Then Return True
        If propertyDescriptor Is Activity.BaselineOffsetDescriptor Then Return True
        If propertyDescriptor Is Activity.BaselineDurationDescriptor Then Return True
        If propertyDescriptor Is Activity.LinkedAppointmentItemReferenceDescriptor Then Return True

        ' These extra properties count as used only for the AppInterface intent; for other intents
        ' they fall through to Activity's rules below.
        If intent = BusinessEntityBase.IsPropertyUsedIntentEnum.AppInterface Then


            If propertyDescriptor Is Activity.ForecastedStartDateDescriptor Then Return True
            If propertyDescriptor Is Activity.ForecastedCompletionDateDescriptor Then Return True
            If propertyDescriptor Is Activity.LateCompletionDescriptor Then Return True
            If propertyDescriptor Is Activity.NotApplicableDescriptor Then Return True
            If propertyDescriptor Is OnSiteBusinessEntityBaseWithSavePattern.CreatedByDescriptor Then Return True
            If propertyDescriptor Is OnSiteBusinessEntityBaseWithSavePattern.CreatedOnDescriptor Then Return True

        End If

        Return Activity.IsPropertyUsedInClass(propertyDescriptor, intent)

    End Function

    ''' <summary>
    ''' The same member also answers the offline-sync interface's table name, so sync records and
    ''' the database table share one name.
    ''' </summary>
    Protected Overrides ReadOnly Property DatabaseTableName As String Implements OfflineSyncLog.IOfflineSynchronisable.OfflineSyncTableName
        Get
            Return MyBase.DatabaseTableName()
        End Get
    End Property

    Protected Overrides Function IsPermissionRelevant(permissionAssister As PermissionAssister) As Boolean

        If Not MyBase.IsPermissionRelevant(permissionAssister) Then Return False

        ' A parent-level request for ContactActivityCreate is treated as not relevant when
        ' CanCreateInstance accepts this instance; any other request that passed the base check
        ' stays relevant.
        If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.PermissionRequestParent) AndAlso permissionAssister.PermissionIs(PermissionCodeEnum.ContactActivityCreate) AndAlso CanCreateInstance(Of ContactActivity)(Me) Then
            Return False
        End If

        Return True
    End Function

    Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean

        If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then Return False

        If permissionAssister.PermissionRequest = PermissionRequestEnum.PropertyRead Then
            ' Property-read requests are assumed to carry a PropertyPermissionAssister; CType
            ' throws InvalidCastException for any other assister type.
            Dim propAssister = CType(permissionAssister, PropertyPermissionAssister)
            ' Reading Service is refused when the value is a Service whose IsContactService is
            ' False; the final AndAlso means the cast to Service runs only after the TypeOf test
            ' succeeds.
            If String.Equals(permissionAssister.Name, Activity.ServiceDescriptor.Name) And propAssister.IsValueSet And TypeOf propAssister.Value Is Service AndAlso Not CType(propAssister.Value, Service).IsContactService Then
                Return False
            End If
        End If

        Return True
    End Function

End Class

Public MustInherit Class ContactActivityLoadOptions(Of TContactWorkflow As ContactWorkflow)
    Inherits ActivityLoadOptions

    Public Property ShouldCallEndLoadData As Boolean = True
    ''' <summary>
    ''' Sets an activity filter so the DAL only returns the activitys for the specified workflow.
    ''' </summary>
    ''' <remarks>
    ''' If set to something, the workflow is a complete construct and does not need to be called with EndLoadData.
    ''' </remarks>
    Public Property ContactWorkflow As TContactWorkflow

    Protected Overrides Function GetPopulatedQueryBuilder() As LoadOptionsQueryBuilder

        Dim result As LoadOptionsQueryBuilder
        result = MyBase.GetPopulatedQueryBuilder()

        ' With a workflow set, only activities whose workflow column equals that workflow's
        ' primary key are returned; left as Nothing, no workflow filter is added.
        If Me.ContactWorkflow IsNot Nothing Then
            result.AddEqualityFilter(Of Guid)(Me.GetActivityWorkflowDescriptor, Me.ContactWorkflow.PrimaryKey)
        End If

        Return result

    End Function

    ''' <summary>
    ''' Both overrides steer the base class to the contact workflow status, matching
    ''' GetCalculatableWorkflowStatus above.
    ''' </summary>
    Protected Overrides Function GetServiceWorkflowStatusDescriptor() As BusinessEntityPropertyDescriptor
        Return Service.ContactWorkflowStatusDescriptor
    End Function

    Protected Overrides Function GetServiceWorkflowStatusTableName() As String
        Return "ContactWorkflowStatus"
    End Function

End Class
