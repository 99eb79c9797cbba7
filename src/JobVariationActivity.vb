' Represents an activity that belongs to a job variation rather than directly to a job. The
' variation is held in the inherited Workflow member, and the owning job, parent workflow ID and
' description are all derived from it. The variation can only be assigned while the activity is
' new and unsaved, and GetSaveBuilder writes its ID only on that first insert, so the link is
' fixed once persisted. Description reads JobVariation.Options on each call, and the business-rule
' check also reads Connectivity. The activity reports no databuild orders and is never master/sub
' bulk changeable.
Imports System.Data.SqlClient
Imports FenvoRix.Foundation

<ClassPermissionToken(Foundation.PermissionCodeEnum.CreateJobVariationActivity)>
<ClassPermissionToken(Foundation.PermissionCodeEnum.ReadJobVariationActivity)>
Public Class JobVariationActivity
  Inherits JobActivity

#Region "Fields/Constants"

#End Region

#Region "Contructors/Finalizers/Factories"


#End Region

#Region "Properties"
  ''' <summary>
  ''' Prefixes the base description with the variation number and a suffix chosen by the display
  ''' option, and returns the base text unchanged when there is no variation. For example, variation
  ''' 1234 with suffix "R7" and base text "Paint walls" gives "[1,234:R7] Paint walls" under a
  ''' culture that groups digits with commas.
  ''' </summary>
  Public Overrides ReadOnly Property Description As String
    <DebuggerStepThrough>
    Get
      If Me.Variation Is Nothing Then
        Return MyBase.Description
      End If
      Return String.Format("[{0:N0}:{1}] {2}", Me.Variation.VariationNumber, Me.GetVariationActivityDescriptionSuffix(), MyBase.Description)
    End Get
  End Property

  ''' <summary>
  ''' Always reports False, and values assigned through the setter are discarded, so the flag cannot
  ''' be turned on for this activity type.
  ''' </summary>
  Public Overrides Property MasterSubBulkChangeable As Boolean
    Get
      Return False
    End Get
    Set(value As Boolean)

    End Set
  End Property

  ''' <summary>
  ''' The job is derived from the variation, so reading it requires Variation to be set, and
  ''' assigning it always throws NotSupportedException.
  ''' </summary>
  Public Overrides Property Job As Job
    <DebuggerStepThrough>
    Get
      Return Me.Variation.ParentJob
    End Get
    Set(value As Job)
      Throw New NotSupportedException("Setting a JobVariationActivity's owning Job through the property setter is not supported. This is Calculated by the Variations ParentJob.")
    End Set
  End Property

  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="VariationID")>
  Public Property Variation As JobVariation
    <DebuggerStepThrough>
    Get
      ' The variation lives in the inherited Workflow member, so Variation and Workflow refer to
      ' the same object.
      Return Me.Workflow
    End Get
    Set(value As JobVariation)
      If value IsNot Me.Variation Then
        ' Assigning the same instance does nothing. Changing it on anything other than a new,
        ' unsaved activity throws, which keeps the VariationID written by GetSaveBuilder from
        ' going stale.
        If Me.PersistenceState <> IPersistenceState.PersistenceStateEnum.NewNonPersistent Then
          Throw New InvalidOperationException("Can only set the " & JobVariationActivity.VariationDescriptor.Name & " property when the PersistanceState = Created.")
        Else
          OnPropertyChanging()
          Me.Workflow = value
          OnPropertyChanged(JobVariationActivity.VariationDescriptor)
          ' Description is built from the variation's number and reference or summary, so
          ' listeners to it are notified as well.
          OnPropertyChanged(Activity.DescriptionDescriptor)
        End If
      End If
    End Set
  End Property

  Public Shared ReadOnly VariationDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobVariationActivity, JobVariation)(Function(jva As JobVariationActivity) jva.Variation)

  <BusinessEntityPropertyDescriptor()>
  Public Overrides ReadOnly Property DatabuildOrders As IEnumerable(Of JobDatabuildOrder)
    Get
      Return Enumerable.Empty(Of JobDatabuildOrder)()
    End Get
  End Property

#End Region

#Region "Methods"

  ''' <summary>
  ''' Get Variation Activity Description Suffix which can be specified from the Lookup Options
  ''' </summary>
  Private Function GetVariationActivityDescriptionSuffix() As String
    ' Lookup UserInterface options.
    Dim vaDescriptionForDisplay As VariationActivityDescriptionDisplay = JobVariation.Options.VariationActivityDescriptionDisplay
    ' The option is read on every call, so changing JobVariation.Options changes existing
    ' descriptions. Only Reference and Summary are handled; any other value throws
    ' NotImplementedException.
    Select Case vaDescriptionForDisplay
      Case VariationActivityDescriptionDisplay.Reference
        Return Me.Variation?.Reference
      Case VariationActivityDescriptionDisplay.Summary
        Return Me.Variation?.Summary
      Case Else
        Throw New NotImplementedException("Value """ & JobVariation.Options.VariationActivityDescriptionDisplay.ToString() & """ of Enumerable ""VariationActivityDescriptionDisplay not supported.")
    End Select
  End Function

  Protected Overrides Function GetJobActivityType() As JobActivity.JobActivityTypeEnum
    Return JobActivity.JobActivityTypeEnum.JobVariationActivity
  End Function

  Protected Overrides Function GetNewCarbonCopyActivity() As Activity
    Return New JobVariationActivity
  End Function

  Protected Overrides Function IsCarbonCopyable() As Boolean
    Return True
  End Function

  Public Overrides Function GetParentWorkflowID() As Guid
    ' Requires Variation, since Job is read through the variation's ParentJob.
    Return Me.Job.JobID
  End Function

  Protected Overrides Function GetSaveBuilder() As SqlBuilder
    GetSaveBuilder = MyBase.GetSaveBuilder()

    ' The VariationID column is added only for the first insert. The Variation setter forbids
    ' changes after that, so later saves never need to write it.
    If Me.PersistenceState = IPersistenceState.PersistenceStateEnum.NewNonPersistent Then
      GetSaveBuilder.AddColumn(JobVariationActivity.VariationDescriptor, Me.Variation.VariationId)
    End If
    Return FenvoRix.Foundation.ObjectExtensions.GetSelf(GetSaveBuilder)
  End Function

  Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As Foundation.PermissionAssister) As Boolean

    ' Runs the base rules first, then adds three refusals: creating or deleting while Connectivity
    ' reports offline, and a master/sub bulk change of Service to a service that is not a
    ' job-variation service.
    If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then
      Return False
    End If

    If permissionAssister.PermissionRequest = PermissionRequestEnum.Create AndAlso Connectivity.IsOffline Then
      Return False
    End If

    If permissionAssister.PermissionRequest = PermissionRequestEnum.Delete AndAlso Connectivity.IsOffline Then
      Return False
    End If

    If permissionAssister.PermissionRequest = PermissionRequestEnum.MasterSubBulkChange Then
      ' For a bulk-change request the assister must be a PropertyPermissionAssister, or DirectCast
      ' throws InvalidCastException.
      Dim psAssister As PropertyPermissionAssister = DirectCast(permissionAssister, PropertyPermissionAssister)
      ' A bulk change of any other property, or one with no value or a non-Service value, passes
      ' this check.
      If String.Equals(permissionAssister.Name, Activity.ServiceDescriptor.Name) And psAssister.IsValueSet And (TypeOf psAssister.Value Is Service) AndAlso Not (DirectCast(psAssister.Value, Service).IsJobVariationService) Then
        Return False
      End If
    End If


    Return True

  End Function

#End Region

End Class
