' Tests for permission checks: an entity's tokens and permission retriever weighed against a user's permission
' group, the group's own and inherited grants, and the properties a synchronising gateway locks.
Imports FenvoRix.OnSiteBusinessEntities.Inspections

Public Class PermissionTests

    Private Shared Function UserWith(ParamArray codes As PermissionCodeEnum()) As User
        Dim user As New User
        For Each code In codes
            user.PermissionGroup.InheritPermission(CsPermission.GetPermissionFromCode(code))
        Next
        Return user
    End Function

    <Fact>
    Public Sub UserWarden_InspectionQuestion_NeedsTheConfigurationPermission()
        Dim warden As New UserWarden(Of InspectionQuestion)(New InspectionQuestion.InspectionQuestionBusinessRuleRegulator,
                                                              New InspectionQuestion.InspectionQuestionPermissionRetriever,
                                                              New SystemSingletonPermissionIdConverter)
        Dim question As New InspectionQuestion

        Assert.True(warden.CanCreate(UserWith(PermissionCodeEnum.Configuration_InspectionQuestions), question))
        Assert.True(warden.CanDelete(UserWith(PermissionCodeEnum.Configuration_InspectionQuestions), question))
        Assert.False(warden.CanCreate(UserWith(PermissionCodeEnum.ViewJobs), question))
        Assert.False(warden.CanEditEntity(UserWith(), question))
        ' With no user the permissions are off.
        Assert.True(warden.CanCreate(Nothing, question))
    End Sub

    <Fact>
    Public Sub ClassToken_IsWeighedForTheKindOfWorkItNames()
        Dim milestoneSet As New WhiteboardMilestoneSet
        Dim viewer = UserWith(PermissionCodeEnum.SRC_Whiteboard_Milestone_View)

        Assert.True(OnSiteBusinessEntityBase.CanViewInstance(milestoneSet, viewer.PermissionGroup))
        Assert.False(OnSiteBusinessEntityBase.CanViewInstance(milestoneSet, UserWith().PermissionGroup))
        ' The token is a View token: it does not guard creating.
        Assert.True(OnSiteBusinessEntityBase.CanCreateInstance(milestoneSet, UserWith().PermissionGroup))
        Assert.False(OnSiteBusinessEntityBase.CanViewInstance(Of WhiteboardMilestoneSet)(Nothing, viewer.PermissionGroup))
    End Sub

    <Fact>
    Public Sub PermissionGroup_ParentGroupGrants_AndOwnDenialOnlyCountsWithoutIt()
        Dim permission = CsPermission.GetPermissionFromCode(PermissionCodeEnum.ViewJobs)
        Dim schedulers As New GlobalPermissionGroup With {.Name = "Schedulers"}
        schedulers.InheritPermission(permission)
        Dim user = UserWith()
        user.PermissionGroup.InheritPermission(permission, canAccess:=False)

        Assert.Equal(CsPermissionGroup.PermissionResultEnum.EffectiveDenied, user.PermissionGroup.GetPermissionResult(permission))
        user.PermissionGroup.AddParentPermissionGroup(schedulers)
        Assert.Equal(CsPermissionGroup.PermissionResultEnum.IneffectiveRemove, user.PermissionGroup.GetPermissionResult(permission))
        Assert.True(user.PermissionGroup.HasPermission(PermissionCodeEnum.ViewJobs))
        Assert.True(OnSiteBusinessEntityBase.CanViewInstance(New Job, user.PermissionGroup))
        Assert.False(user.PermissionGroup.HasPermission(PermissionCodeEnum.ModifyJobs))
    End Sub

    <Fact>
    Public Sub Client_GatewayLocksItsOwnSetOfProperties()
        Dim client As New Client
        Assert.True(BusinessEntityBase.CanSetProperty(Function() client.EntityCode))

        client.SynchronisedByGateway = GatewayApplicationEnum.BusinessCraft
        Assert.False(BusinessEntityBase.CanSetProperty(Function() client.EntityCode))
        Assert.False(BusinessEntityBase.CanSetProperty(Function() client.OrganisationName))
        Assert.True(BusinessEntityBase.CanSetProperty(Function() client.Comment))

        ' Jalretor also locks Comment.
        client.SynchronisedByGateway = GatewayApplicationEnum.Jalretor
        Assert.False(BusinessEntityBase.CanSetProperty(Function() client.Comment))
    End Sub

    <Fact>
    Public Sub PermissionGroup_ParentGroupRules_RefuseACycleAndARepeat()
        Dim parent As New GlobalPermissionGroup With {.Name = "Office"}
        Dim child As New GlobalPermissionGroup With {.Name = "Site"}
        child.AddParentPermissionGroup(parent)

        ' No one is logged in, so only OscPermissionGroup's business rules decide.
        Assert.False(BusinessEntityBase.CanAccessMethod(Sub() parent.AddParentPermissionGroup(child)))
        Assert.False(BusinessEntityBase.CanAccessMethod(Sub() child.AddParentPermissionGroup(parent)))
        Assert.False(BusinessEntityBase.CanAccessMethod(Sub() child.AddParentPermissionGroup(child)))
        Assert.True(BusinessEntityBase.CanAccessMethod(Sub() child.AddParentPermissionGroup(New GlobalPermissionGroup)))
    End Sub

    <Fact>
    Public Sub WorkRequest_AndAssister_KeepWhetherAValueWasGiven()
        Dim noValue As New PropertyPermissionAssister("Comment", Nothing, PermissionRequestEnum.SetValue)
        Dim nothingValue As New PropertyPermissionAssister("Comment", Nothing, PermissionRequestEnum.SetValue) With {.Value = Nothing}
        Assert.False(noValue.ConvertToUserWorkRequestDeclaration.IsInputSet)
        Assert.True(nothingValue.ConvertToUserWorkRequestDeclaration.IsInputSet)

        Dim methodAssister = New UserWorkRequestDeclaration("CarbonCopy", PermissionRequestEnum.Access, New Object() {1, "a"}).ConvertToPermissionAssister
        Assert.IsType(Of MethodPermissionAssister)(methodAssister)
        Assert.Equal(New Object() {1, "a"}, DirectCast(methodAssister, MethodPermissionAssister).Arguments)
        Assert.Throws(Of ArgumentException)(Function() New UserWorkRequestDeclaration("X", PermissionRequestEnum.None))
        Assert.Throws(Of NotImplementedException)(Function() New UserWorkRequestDeclaration("X", PermissionRequestEnum.Archive).ConvertToPermissionAssister)
    End Sub

    <Fact>
    Public Sub DynamicPermissions_CustomControlTrees_HangUnderTheirRootsAndAreReused()
        Dim region As New CustomControl(CustomControl.CustomControlTypeEnum.Region)
        Dim field As New CustomControl(CustomControl.CustomControlTypeEnum.Field) With {.ParentControl = region}

        Dim loaded = OscCustomControlPermission.Load(10, {region, field}).ToList
        Assert.Equal(4, loaded.Count) ' an edit tree and a view tree, each a region with its field

        Dim editRoot = CsPermission.GetPermissionFromCode(PermissionCodeEnum.CustomizedFields)
        Dim regionEdit = CsPermission.GetPermissionFromCode("CustomizedFields_" & region.CustomControlID.ToString)
        Dim fieldView = CsPermission.GetPermissionFromCode("CustomizedFields_ReadOnly_" & field.CustomControlID.ToString)
        Assert.Same(editRoot, regionEdit.ParentPermission)
        Assert.Same(regionEdit, CsPermission.GetPermissionFromCode("CustomizedFields_" & field.CustomControlID.ToString).ParentPermission)
        Assert.Equal("CustomizedFields_ReadOnly_" & region.CustomControlID.ToString, fieldView.ParentPermission.PermissionId)

        ' A second load hands back the same permissions and attaches nothing twice.
        Dim reloaded = OscCustomControlPermission.Load(10, {region, field}).ToList
        Assert.Same(regionEdit, reloaded.Single(Function(p) p.PermissionId = regionEdit.PermissionId))
        Assert.Single(editRoot.ChildrenPermissions.Where(Function(p) p Is regionEdit))

        Dim user = UserWith()
        user.PermissionGroup.InheritPermission(fieldView)
        Assert.True(user.PermissionGroup.HasPermission(fieldView))
        Assert.False(user.PermissionGroup.HasPermission(regionEdit))
    End Sub

End Class
