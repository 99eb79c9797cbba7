' Abstract base entity for a configurable control that the user labels, gives a tooltip, marks as
' required to some level and allows or blocks offline editing. The requirement level, offline flag
' and label are stored on the descriptor supplied by each subclass, while the tooltip lives in a
' field here. Each setter trims or compares before storing and raises change notification only on
' a real change. The load and save builders map the same four columns, the property-used check
' claims them, and the business-rule check refuses read-only requests for the requirement level.
Imports FenvoRix.Foundation

Public MustInherit Class CustomisableControl
    Inherits OnSiteBusinessEntityBaseWithSavePattern

    Protected Sub New()
    End Sub

    ''' <summary>
    ''' These descriptors identify the four columns in load, save, validation and change
    ''' notification, and are compared by reference in IsPropertyUsedInClass.
    ''' </summary>
    Public Shared Shadows ReadOnly BusinessRequirementDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CustomisableControl, ValidationRequirementEnum)(Function(cc) cc.BusinessRequirement)
    Public Shared Shadows ReadOnly IsEditableOfflineDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CustomisableControl, Boolean)(Function(cc) cc.IsEditableOffline)
    Public Shared Shadows ReadOnly LabelDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CustomisableControl, String)(Function(cc) cc.Label)
    Public Shared Shadows ReadOnly TooltipDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CustomisableControl, String)(Function(cc) cc.Tooltip)

    ''' <summary>
    ''' Backs BusinessRequirement, IsEditableOffline and Label, so it must return an object before
    ''' any of those properties is read or set.
    ''' </summary>
    Public MustOverride ReadOnly Property DataValidationDescriptor As BusinessEntityPropertyDescriptor

#Region " ValidationRequirement "

    ''' <summary>
    ''' Gets or sets how important this custom control is as part of the data collection.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(System.Data.SqlDbType.Int, IsNullable:=True)>
    Public Property [BusinessRequirement] As [ValidationRequirementEnum]
        Get
            Return Me.DataValidationDescriptor.BusinessRequirement
        End Get
        Set(ByVal value As [ValidationRequirementEnum])
            ' Setting the same level again raises no change notification.
            If Not Object.Equals(value, Me.DataValidationDescriptor.BusinessRequirement) Then
                Me.DataValidationDescriptor.BusinessRequirement = value
                Me.OnPropertyChanged(BusinessRequirementDescriptor)
            End If

        End Set
    End Property

#End Region

#Region " EditableOffline "

    ''' <summary>
    ''' Gets or sets if this control is editable offline.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(System.Data.SqlDbType.Bit, IsNullable:=True)>
    Public Property [IsEditableOffline] As Boolean
        Get
            Return Me.DataValidationDescriptor.EditableOffline
        End Get
        Set(ByVal value As Boolean)
            If Not Object.Equals(value, Me.IsEditableOffline) Then
                Me.DataValidationDescriptor.EditableOffline = value
                Me.OnPropertyChanged(IsEditableOfflineDescriptor)
            End If

        End Set
    End Property

#End Region

#Region " Label "

    ''' <summary>
    ''' Gets or sets the logical name.
    ''' </summary>
    ''' <returns>The name of the custom field.</returns>
    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=50)>
    Public Property [Label] As String
        Get
            Return Me.DataValidationDescriptor.FriendlyName
        End Get
        Set(value As String)
            ' Null and empty values are kept as they are; otherwise "  Name " is stored as "Name",
            ' so setting it again with extra spaces raises no change.
            If Not String.IsNullOrEmpty(value) Then value = value.Trim
            If Not String.Equals(value, Me.Label) Then
                Me.DataValidationDescriptor.FriendlyName = value
                ' The trimmed value is stored before it is validated.
                Me.ValidateStringProperty(LabelDescriptor, Me.Label)
                Me.OnPropertyChanged(LabelDescriptor)
                ' Tooltip listeners are also notified, without a value change, whenever the label
                ' changes.
                Me.OnPropertyChanged(TooltipDescriptor, BusinessEntityBase.PropertyChangeBehaviourEnum.NotifyOnly)
            End If
        End Set
    End Property

#End Region

#Region " Tooltip "

    ''' <summary>
    ''' The only one of the four columns held on this class rather than on the data validation
    ''' descriptor.
    ''' </summary>
    Private m_Tooltip As String

    ''' <summary>
    ''' Gets or sets the tooltip for the custom field.
    ''' </summary>
    ''' <remarks>
    ''' The tooltip is the help text for the custom field and is shown
    ''' when the mouse is hovered over the label.
    ''' </remarks>
    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, IsNullable:=True, MaxLength:=200)>
    Public Property [Tooltip] As String
        <DebuggerStepThrough()>
        Get
            Return Me.m_Tooltip
        End Get
        Set(value As String)
            If Not String.IsNullOrEmpty(value) Then value = value.Trim
            If Not String.Equals(value, Me.m_Tooltip) Then
                Me.m_Tooltip = value
                Me.ValidateStringProperty(TooltipDescriptor, Me.m_Tooltip)
                Me.OnPropertyChanged(TooltipDescriptor)
            End If
        End Set
    End Property

#End Region

    Protected Shared Shadows Function GetLoadBuilder(Of TCustomisableControl As CustomisableControl)() As SqlLoadBuilderWithContext(Of TCustomisableControl)
        ' Each column is read back through its property setter, so loading goes through the same
        ' trimming, validation and change checks as user edits.
        Dim loadBuild = OnSiteBusinessEntityBaseWithSavePattern.GetLoadBuilder3G(Of TCustomisableControl)()

        ' A NULL requirement in the database leaves the current level untouched; any other integer
        ' is cast to the enum.
        loadBuild.AddColumn(BusinessRequirementDescriptor, Sub(cc As TCustomisableControl, valueFromDatabase As Integer?) If valueFromDatabase.HasValue Then cc.BusinessRequirement = CType(valueFromDatabase.Value, ValidationRequirementEnum))
        loadBuild.AddColumn(IsEditableOfflineDescriptor, Sub(cc As TCustomisableControl, valueFromDatabase As Boolean) cc.IsEditableOffline = valueFromDatabase)
        loadBuild.AddColumn(LabelDescriptor, Sub(cc As TCustomisableControl, valueFromDatabase As String) cc.Label = valueFromDatabase)
        loadBuild.AddColumn(TooltipDescriptor, Sub(cc As TCustomisableControl, valueFromDatabase As String) cc.Tooltip = valueFromDatabase)

        Return loadBuild.GetSelf()
    End Function

    Protected Overrides Function GetSaveBuilder() As SqlBuilder

        ' The base columns come first and the four columns of this class are added after them.
        Dim sqlBuild = MyBase.GetSaveBuilder()
        sqlBuild.AddColumn(BusinessRequirementDescriptor, Me.BusinessRequirement)
        sqlBuild.AddColumn(IsEditableOfflineDescriptor, Me.IsEditableOffline)
        sqlBuild.AddColumn(LabelDescriptor, Me.Label)
        sqlBuild.AddColumn(TooltipDescriptor, Me.Tooltip)

        Return sqlBuild.GetSelf
    End Function

    Protected Shared Shadows Function IsPropertyUsedInClass(propertyDescriptor As BusinessEntityPropertyDescriptor, intent As IsPropertyUsedIntentEnum) As Boolean
        ' The four columns declared on this class answer True whatever the intent. Every other
        ' descriptor is passed on to the base class.
        If propertyDescriptor Is CustomisableControl.BusinessRequirementDescriptor Then
            Return True
        ElseIf propertyDescriptor Is CustomisableControl.IsEditableOfflineDescriptor Then
            Return True
        ElseIf propertyDescriptor Is CustomisableControl.LabelDescriptor Then
            Return True
        ElseIf propertyDescriptor Is CustomisableControl.TooltipDescriptor Then
            Return True
        Else
            ' Descriptors from subclasses or the base class are decided by the base class.
            Return OnSiteBusinessEntityBaseWithSavePattern.IsPropertyUsedInClass(propertyDescriptor, intent)
        End If
    End Function

    Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean

        ' A refusal from the base class ends the check before the read-only rule is applied.
        If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then Return False

        'Business requirement is not read only for custom fields.
        If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.ReadOnly) AndAlso
            DirectCast(permissionAssister, PropertyPermissionAssister).Name = CustomisableControl.BusinessRequirementDescriptor.Name Then

            ' A read-only request for the requirement level is refused, whatever the data requirement.
            Return False
        End If
        ' Every other request that the base class allows is allowed here too.
        Return True
    End Function

    ''' <summary>
    ''' Validates itself.
    ''' </summary>
    ''' <remarks>
    ''' Child items will be validated by the Foundation.
    ''' </remarks>
    Public Overrides Sub Validate()
        ' The base validation runs first; then the label and tooltip get the same string checks
        ' that their setters apply.
        MyBase.Validate()
        Me.ValidateStringProperty(LabelDescriptor, Me.Label)
        Me.ValidateStringProperty(TooltipDescriptor, Me.Tooltip)
    End Sub

End Class
