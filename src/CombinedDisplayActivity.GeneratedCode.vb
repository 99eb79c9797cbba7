' Wraps one Activity so it can be shown beside job and defect activities in a single list. The
' generic base type holds three slots, which the constructor fills with the activity itself and
' with its JobActivity and DefectActivity views. The shared descriptors map each display column to
' a property of one slot by pairing that slot's alias with the entity type's own descriptor. A
' column bound to a slot whose view is Nothing therefore has no entity behind it for that row. The
' group passed to the constructor is kept as given and exposed through ActivityGroup.
Imports FenvoRix.Foundation
Partial Public Class CombinedDisplayActivity
    Inherits DynamicEntity(Of Activity, JobActivity, DefectActivity)

    Private m_ActivityGroup As CombinedDisplayActivityGroup
    ''' <summary>
    ''' The activity is stored whole in Entity1, while TryCast leaves Entity2 or Entity3 as Nothing
    ''' instead of throwing when the activity is not that subtype. For example, an activity of
    ''' neither subtype leaves only Entity1 set.
    ''' </summary>
    Public Sub New(ByVal activity As Activity, ByVal activityGroup As CombinedDisplayActivityGroup)
        Me.Entity1 = activity
        Me.Entity2 = TryCast(activity, JobActivity)
        Me.Entity3 = TryCast(activity, DefectActivity)
        Me.m_ActivityGroup = activityGroup
    End Sub
    Public ReadOnly Property ActivityGroup() As CombinedDisplayActivityGroup
        Get
            Return Me.m_ActivityGroup
        End Get
    End Property
    ''' <summary>
    ''' These shared read-only fields are built once, when the type is first used. Each pairs a slot
    ''' alias with a descriptor of that slot's type, for example Entity1Alias with
    ''' Activity.PreferredStartDateDescriptor for the preferred start column.
    ''' </summary>
    Public Shared ReadOnly Activity_PreferredStartDateDescriptor As BusinessEntityPropertyDescriptor = DynamicEntity.GetDynamicBusinessEntityPropertyDescriptor(Entity1Alias, Activity.PreferredStartDateDescriptor)
    Public Shared ReadOnly JobActivity_ContractNo As BusinessEntityPropertyDescriptor = DynamicEntity.GetDynamicBusinessEntityPropertyDescriptor(Entity2Alias, JobActivity.JobContractNoDescriptor)
    Public Shared ReadOnly Activity_Description As BusinessEntityPropertyDescriptor = DynamicEntity.GetDynamicBusinessEntityPropertyDescriptor(Entity1Alias, Activity.DescriptionDescriptor)
    Public Shared ReadOnly Activity_BookedStart As BusinessEntityPropertyDescriptor = DynamicEntity.GetDynamicBusinessEntityPropertyDescriptor(Entity1Alias, Activity.BookedStartDateDescriptor)
    Public Shared ReadOnly Activity_ForecastedStart As BusinessEntityPropertyDescriptor = DynamicEntity.GetDynamicBusinessEntityPropertyDescriptor(Entity1Alias, Activity.ForecastedStartDateDescriptor)
    Public Shared ReadOnly Activity_Start As BusinessEntityPropertyDescriptor = DynamicEntity.GetDynamicBusinessEntityPropertyDescriptor(Entity1Alias, Activity.StartDateDescriptor)
    Public Shared ReadOnly Activity_ForecastedCompletion As BusinessEntityPropertyDescriptor = DynamicEntity.GetDynamicBusinessEntityPropertyDescriptor(Entity1Alias, Activity.ForecastedCompletionDateDescriptor)
    Public Shared ReadOnly Activity_BookedCompletion As BusinessEntityPropertyDescriptor = DynamicEntity.GetDynamicBusinessEntityPropertyDescriptor(Entity1Alias, Activity.BookedCompletionDateDescriptor)
    Public Shared ReadOnly Activity_Completion As BusinessEntityPropertyDescriptor = DynamicEntity.GetDynamicBusinessEntityPropertyDescriptor(Entity1Alias, Activity.CompletionDateDescriptor)
    Public Shared ReadOnly Activity_AheadBehind As BusinessEntityPropertyDescriptor = DynamicEntity.GetDynamicBusinessEntityPropertyDescriptor(Entity1Alias, Activity.WorkDaysAheadOfBaselineDescriptor)
    Public Shared ReadOnly Activity_ServiceProvider As BusinessEntityPropertyDescriptor = DynamicEntity.GetDynamicBusinessEntityPropertyDescriptor(Entity1Alias, Activity.ServiceProviderNameDescriptor)
    Public Shared ReadOnly Activity_User As BusinessEntityPropertyDescriptor = DynamicEntity.GetDynamicBusinessEntityPropertyDescriptor(Entity1Alias, Activity.UserFullNameDescriptor)
    Public Shared ReadOnly Activity_Type As BusinessEntityPropertyDescriptor = DynamicEntity.GetDynamicBusinessEntityPropertyDescriptor(Entity1Alias, Activity.ServiceTypeDescriptionDescriptor)
    ''' <summary>
    ''' The created-on and created-by descriptors come from the common base type but are bound to
    ''' Entity3Alias, so these columns read from the defect slot rather than from Entity1.
    ''' </summary>
    Public Shared ReadOnly DefectActivity_CreatedOn As BusinessEntityPropertyDescriptor = DynamicEntity.GetDynamicBusinessEntityPropertyDescriptor(Entity3Alias, OnSiteBusinessEntityBaseWithSavePattern.CreatedOnDescriptor)
    Public Shared ReadOnly DefectActivity_CreatedBy As BusinessEntityPropertyDescriptor = DynamicEntity.GetDynamicBusinessEntityPropertyDescriptor(Entity3Alias, OnSiteBusinessEntityBaseWithSavePattern.CreatedByDescriptor)
    Public Shared ReadOnly DefectActivity_Detail As BusinessEntityPropertyDescriptor = DynamicEntity.GetDynamicBusinessEntityPropertyDescriptor(Entity3Alias, DefectActivity.DefectDetailDescriptor)
    Public Shared ReadOnly DefectActivity_Action As BusinessEntityPropertyDescriptor = DynamicEntity.GetDynamicBusinessEntityPropertyDescriptor(Entity3Alias, DefectActivity.DefectActionDescriptor)
    Public Shared ReadOnly DefectActivity_Location As BusinessEntityPropertyDescriptor = DynamicEntity.GetDynamicBusinessEntityPropertyDescriptor(Entity3Alias, DefectActivity.DefectLocationsCommaDelimitedDescriptor)
    Public Shared ReadOnly DefectActivity_Category As BusinessEntityPropertyDescriptor = DynamicEntity.GetDynamicBusinessEntityPropertyDescriptor(Entity3Alias, DefectActivity.DefectCategoryDescriptionDescriptor)


End Class
