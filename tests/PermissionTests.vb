' Tests for permission checks: an entity's tokens and permission retriever weighed against a user's permission
' group, the group's own and inherited grants, and the properties a synchronising gateway locks.
Imports FenvoRix.OnSiteBusinessEntities.Inspections

Public Class PermissionTests

    ''' <summary>
    ''' Each code is granted on the user's own permission group. With no codes, the user's group
    ''' grants nothing.
    ''' </summary>
    Private Shared Function UserWith(ParamArray codes As PermissionCodeEnum()) As User
        Dim user As New User
        For Each code In codes
            user.PermissionGroup.InheritPermission(CsPermission.GetPermissionFromCode(code))
        Next
        Return user
    End Function

    <Fact>
    Public Sub UserWarden_InspectionQuestion_NeedsTheConfigurationPermission()
        ' The warden combines the question's business rules, its permission retriever and a
        ' singleton id converter.
        Dim warden As New UserWarden(Of InspectionQuestion)(New InspectionQuestion.InspectionQuestionBusinessRuleRegulator,
                                                              New InspectionQuestion.InspectionQuestionPermissionRetriever,
                                                              New SystemSingletonPermissionIdConverter)
        Dim question As New InspectionQuestion

        ' The configuration permission allows both creating and deleting a question.
        Assert.True(warden.CanCreate(UserWith(PermissionCodeEnum.Configuration_InspectionQuestions), question))
        Assert.True(warden.CanDelete(UserWith(PermissionCodeEnum.Configuration_InspectionQuestions), question))
        ' An unrelated permission does not allow creating one.
        Assert.False(warden.CanCreate(UserWith(PermissionCodeEnum.ViewJobs), question))
        ' A user whose group grants nothing cannot edit the question.
        Assert.False(warden.CanEditEntity(UserWith(), question))
        ' With no user the permissions are off.
        Assert.True(warden.CanCreate(Nothing, question))
    End Sub

    <Fact>
    Public Sub ClassToken_IsWeighedForTheKindOfWorkItNames()
        Dim milestoneSet As New WhiteboardMilestoneSet
        Dim viewer = UserWith(PermissionCodeEnum.SRC_Whiteboard_Milestone_View)

        ' Granting the milestone view permission lets the user view the set; a user without it
        ' cannot.
        Assert.True(OnSiteBusinessEntityBase.CanViewInstance(milestoneSet, viewer.PermissionGroup))
        Assert.False(OnSiteBusinessEntityBase.CanViewInstance(milestoneSet, UserWith().PermissionGroup))
        ' The token is a View token: it does not guard creating.
        Assert.True(OnSiteBusinessEntityBase.CanCreateInstance(milestoneSet, UserWith().PermissionGroup))
        ' A Nothing instance is never viewable, even for a user who holds the permission.
        Assert.False(OnSiteBusinessEntityBase.CanViewInstance(Of WhiteboardMilestoneSet)(Nothing, viewer.PermissionGroup))
    End Sub

    <Fact>
    Public Sub PermissionGroup_ParentGroupGrants_AndOwnDenialOnlyCountsWithoutIt()
        Dim permission = CsPermission.GetPermissionFromCode(PermissionCodeEnum.ViewJobs)
        Dim schedulers As New GlobalPermissionGroup With {.Name = "Schedulers"}
        schedulers.InheritPermission(permission)
        Dim user = UserWith()
        ' The user's own group explicitly denies ViewJobs.
        user.PermissionGroup.InheritPermission(permission, canAccess:=False)

        ' With no parent group, the user's own denial takes effect.
        Assert.Equal(CsPermissionGroup.PermissionResultEnum.EffectiveDenied, user.PermissionGroup.GetPermissionResult(permission))
        user.PermissionGroup.AddParentPermissionGroup(schedulers)
        ' Once a parent group grants ViewJobs, the own denial becomes ineffective and the user has
        ' the permission.
        Assert.Equal(CsPermissionGroup.PermissionResultEnum.IneffectiveRemove, user.PermissionGroup.GetPermissionResult(permission))
        Assert.True(user.PermissionGroup.HasPermission(PermissionCodeEnum.ViewJobs))
        ' ViewJobs is enough to view a new Job.
        Assert.True(OnSiteBusinessEntityBase.CanViewInstance(New Job, user.PermissionGroup))
        ' ViewJobs does not imply ModifyJobs.
        Assert.False(user.PermissionGroup.HasPermission(PermissionCodeEnum.ModifyJobs))
    End Sub

    <Fact>
    Public Sub Client_GatewayLocksItsOwnSetOfProperties()
        Dim client As New Client
        ' A client synchronised by no gateway allows setting its entity code.
        Assert.True(BusinessEntityBase.CanSetProperty(Function() client.EntityCode))

        ' With this gateway, the entity code and organisation name are locked, but Comment stays
        ' settable.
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
        ' Adding the same parent a second time is refused.
        Assert.False(BusinessEntityBase.CanAccessMethod(Sub() child.AddParentPermissionGroup(parent)))
        ' A group may not be its own parent.
        Assert.False(BusinessEntityBase.CanAccessMethod(Sub() child.AddParentPermissionGroup(child)))
        ' A new, unrelated group is accepted as a parent.
        Assert.True(BusinessEntityBase.CanAccessMethod(Sub() child.AddParentPermissionGroup(New GlobalPermissionGroup)))
    End Sub

    <Fact>
    Public Sub WorkRequest_AndAssister_KeepWhetherAValueWasGiven()
        ' The Value property is never assigned here, so the converted request reports no input.
        Dim noValue As New PropertyPermissionAssister("Comment", Nothing, PermissionRequestEnum.SetValue)
        ' Assigning Nothing explicitly counts as input, so "not given" and "given as Nothing" stay
        ' distinct.
        Dim nothingValue As New PropertyPermissionAssister("Comment", Nothing, PermissionRequestEnum.SetValue) With {.Value = Nothing}
        Assert.False(noValue.ConvertToUserWorkRequestDeclaration.IsInputSet)
        Assert.True(nothingValue.ConvertToUserWorkRequestDeclaration.IsInputSet)

        ' Converting a request that carries arguments yields a method assister with those same
        ' arguments.
        Dim methodAssister = New UserWorkRequestDeclaration("CarbonCopy", PermissionRequestEnum.Access, New Object() {1, "a"}).ConvertToPermissionAssister
        Assert.IsType(Of MethodPermissionAssister)(methodAssister)
        Assert.Equal(New Object() {1, "a"}, DirectCast(methodAssister, MethodPermissionAssister).Arguments)
        ' A request kind of None is refused when the declaration is constructed.
        Assert.Throws(Of ArgumentException)(Function() New UserWorkRequestDeclaration("X", PermissionRequestEnum.None))
        ' Archive requests construct fine but cannot be converted to an assister.
        Assert.Throws(Of NotImplementedException)(Function() New UserWorkRequestDeclaration("X", PermissionRequestEnum.Archive).ConvertToPermissionAssister)
    End Sub

    <Fact>
    Public Sub DynamicPermissions_CustomControlTrees_HangUnderTheirRootsAndAreReused()
        Dim region As New CustomControl(CustomControl.CustomControlTypeEnum.Region)
        Dim field As New CustomControl(CustomControl.CustomControlTypeEnum.Field) With {.ParentControl = region}

        ' Each control gets one edit and one view permission, so two controls give four
        ' permissions.
        Dim loaded = OscCustomControlPermission.Load(10, {region, field}).ToList
        Assert.Equal(4, loaded.Count) ' an edit tree and a view tree, each a region with its field

        Dim editRoot = CsPermission.GetPermissionFromCode(PermissionCodeEnum.CustomizedFields)
        ' Edit codes are "CustomizedFields_" plus the control's id; the region's edit permission
        ' hangs directly under the edit root.
        Dim regionEdit = CsPermission.GetPermissionFromCode("CustomizedFields_" & region.CustomControlID.ToString)
        ' View codes are "CustomizedFields_ReadOnly_" plus the id; the field's view permission
        ' hangs under the region's view permission.
        Dim fieldView = CsPermission.GetPermissionFromCode(PermissionCodeEnum.CustomizedFields_ReadOnly.ToString & "_" & field.CustomControlID.ToString)
        Assert.Same(editRoot, regionEdit.ParentPermission)
        Assert.Same(regionEdit, CsPermission.GetPermissionFromCode("CustomizedFields_" & field.CustomControlID.ToString).ParentPermission)
        Assert.Equal(PermissionCodeEnum.CustomizedFields_ReadOnly.ToString & "_" & region.CustomControlID.ToString, fieldView.ParentPermission.PermissionId)

        ' A second load hands back the same permissions and attaches nothing twice.
        Dim reloaded = OscCustomControlPermission.Load(10, {region, field}).ToList
        ' The reload returns the instance already registered, not a new permission with the same
        ' id.
        Assert.Same(regionEdit, reloaded.Single(Function(p) p.PermissionId = regionEdit.PermissionId))
        ' The region's edit permission appears exactly once under the edit root after two loads.
        Assert.Single(editRoot.ChildrenPermissions.Where(Function(p) p Is regionEdit))

        Dim user = UserWith()
        ' Granting only the field's view permission does not grant the region's edit permission.
        user.PermissionGroup.InheritPermission(fieldView)
        Assert.True(user.PermissionGroup.HasPermission(fieldView))
        Assert.False(user.PermissionGroup.HasPermission(regionEdit))
    End Sub

    <Fact>
    Public Sub GatewayLocks_OfJobAndServiceProvider_RefuseTheirFieldsOnSet()
        ' With a gateway set, a job's contract number is locked but its hold note is not.
        Dim job As New Job With {.SynchronisedByGateway = GatewayApplicationEnum.BusinessCraft}
        Assert.False(BusinessEntityBase.CanSetProperty(Function() job.ContractNo))
        Assert.True(BusinessEntityBase.CanSetProperty(Function() job.HoldNote))

        ' A service provider under the same gateway locks its ABN and organisation name but not
        ' Comment.
        Dim provider As New ServiceProvider With {.SynchronisedByGateway = GatewayApplicationEnum.BusinessCraft}
        Assert.False(BusinessEntityBase.CanSetProperty(Function() provider.ABN))
        Assert.False(BusinessEntityBase.CanSetProperty(Function() provider.OrganisationName))
        Assert.True(BusinessEntityBase.CanSetProperty(Function() provider.Comment))
    End Sub

    <Fact>
    Public Sub ListAdds_ReachTheAddRules_AndWholeEntityRequestsDoNot()
        Dim client As New Client With {.SynchronisedByGateway = GatewayApplicationEnum.BusinessCraft}
        ' The Nothing item only names the call being checked. A gateway-synchronised client
        ' refuses additions to its categories, while an unsynchronised client allows them.
        Assert.False(BusinessEntityBase.CanAddItemToList(Sub() client.ContactCategories.Add(Nothing)))
        Dim otherClient As New Client
        Assert.True(BusinessEntityBase.CanAddItemToList(Sub() otherClient.ContactCategories.Add(Nothing)))

        ' Creating or editing the entity as a whole is no list add or property set.
        Assert.True(OnSiteBusinessEntityBase.CanCreateInstance(otherClient))
        Assert.True(OnSiteBusinessEntityBase.CanCreateInstance(New Person))
        Assert.True(OnSiteBusinessEntityBase.CanEditInstance(New ServiceProvider))
    End Sub

    <Fact>
    Public Sub DocumentType_IsVisibleWithThePermissionOfItsType()
        Dim granted As New DocumentType With {.Description = "Plans"}
        Dim other As New DocumentType With {.Description = "Invoices"}
        ' ToList enumerates the whole result, creating a permission for each of the two types.
        OscDocumentTypePermission.Load(20, {granted, other}).ToList()
        Dim user = UserWith()
        ' The granted code is the document-type root code plus "_" plus the type's id; only the
        ' first type's permission is given.
        user.PermissionGroup.InheritPermission(CsPermission.GetPermissionFromCode(OscDocumentTypePermission.DOCUMENT_TYPE_ROOT_PERMISSION_CODE.ToString & "_" & granted.TypeID.ToString))

        Assert.True(OnSiteBusinessEntityBase.CanViewInstance(granted, user.PermissionGroup))
        ' The second type's permission exists but is not granted, so that type is not viewable.
        Assert.False(OnSiteBusinessEntityBase.CanViewInstance(other, user.PermissionGroup))
    End Sub

    <Fact>
    Public Sub CustomFieldTree_ChecksAnswer_AndASavedFieldIsVisibleWithItsViewPermission()
        ' The Job region is read from the database on first use: stand one in.
        GetType(CustomControl).GetFields(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).
            Single(Function(f) f.Name.Contains("GetJobCustomControlRegion")).SetValue(Nothing, New CustomControl(CustomControl.CustomControlTypeEnum.Region))
        Dim region As New CustomControl(CustomControl.CustomControlTypeEnum.Region)
        Dim field As New CustomControl(CustomControl.CustomControlTypeEnum.Field) With {.ParentControl = region}

        ' A field with the default value type allows its style to be set.
        Assert.True(field.IsPropertyAccessible(CustomControl.StyleDescriptor))
        field.ValueType = CustomControl.CustomControlValueTypeEnum.Number
        Assert.False(field.IsPropertyAccessible(CustomControl.StyleDescriptor)) ' style is for text fields only
        ' A region with a field under it reports a viewable child.
        Assert.True(region.ContainsViewableChildNode())

        ' An empty load bracket gives the field the loaded state that the test name calls a saved
        ' field.
        field.BeginLoadEntity()
        field.EndLoadEntity()
        OscCustomControlPermission.Load(30, {region, field}).ToList()
        Dim user = UserWith()
        ' The view code is the custom control view root plus "_" plus the field's id.
        user.PermissionGroup.InheritPermission(CsPermission.GetPermissionFromCode(OscCustomControlPermission.CUSTOM_CONTROL_VIEW_ROOT_NODE.ToString & "_" & field.CustomControlID.ToString))
        Assert.True(OnSiteBusinessEntityBase.CanViewInstance(field, user.PermissionGroup))
        Assert.False(OnSiteBusinessEntityBase.CanViewInstance(field, UserWith().PermissionGroup))
    End Sub

    <Fact>
    Public Sub ActivityLinks_ALoopOrARepeatIsRefusedAtSave_BeforeAnySql()
        Dim job As New Job With {.AllowWorkflowStatusRecalculation = False}
        Dim a As New JobActivity, b As New JobActivity
        job.Activities.Add(a)
        job.Activities.Add(b)
        ' b waits on a; it is associated before any save is attempted.
        Dim bWaitsOnA As New ActivityStartLink(b, a)
        bWaitsOnA.AssociateSourceToDestination()
        ' Beginning the save succeeds because this link closes no loop.
        bWaitsOnA.BeginSaveEntity() ' a new link that closes no loop may be saved
        ' Cancelling keeps the accepted link from being left in a saving state.
        bWaitsOnA.CancelSaveEntity()

        Dim aWaitsOnB As New ActivityStartLink(a, b)
        aWaitsOnB.AssociateSourceToDestination()
        ' a waiting on b would close the loop a, b, a. The connection is never opened, so the
        ' refusal must come before any SQL is run.
        Dim refused = Assert.Throws(Of InvalidOperationException)(Function() aWaitsOnB.SaveEntity(New SqlClient.SqlConnection))
        Assert.Contains("business rules", refused.Message)
        ' A second link of b on a repeats the one already associated.
        Dim repeat As New ActivityStartLink(b, a)
        repeat.AssociateSourceToDestination()
        Assert.Throws(Of InvalidOperationException)(Sub() repeat.BeginSaveEntity())
        ' The refused save leaves the link out of the saving state.
        Assert.False(repeat.IsSaving)
    End Sub

    <Fact>
    Public Sub Activity_CanAddActivityAsSuccessor_RefusesASelfLinkARepeatAndALoop()
        Dim job As New Job With {.AllowWorkflowStatusRecalculation = False}
        Dim a As New JobActivity, b As New JobActivity, c As New JobActivity
        job.Activities.Add(a)
        job.Activities.Add(b)
        job.Activities.Add(c)
        ' Before any links exist, b may follow a.
        Assert.True(a.CanAddActivityAsSuccessor(b))
        a.AddSuccessor(b)
        b.AddSuccessor(c)

        ' An activity cannot follow itself.
        Assert.False(a.CanAddActivityAsSuccessor(a))
        ' b already follows a, so a repeat is refused.
        Assert.False(a.CanAddActivityAsSuccessor(b))
        Assert.False(c.CanAddActivityAsSuccessor(a)) ' a, b, c, a would close a loop
    End Sub

    <Fact>
    Public Sub Calendar_SaveRules_LockTheDefaultActiveCalendar_AndAJobCalendarsName()
        ' On the default calendar, both Active and the default flag are locked.
        Dim defaultCalendar As New NonWorkDayGlobalCalendar With {.DefaultWorkflowTemplateCalendar = True}
        Assert.False(BusinessEntityBase.CanEditProperty(Function() defaultCalendar.Active))
        Assert.False(BusinessEntityBase.CanEditProperty(Function() defaultCalendar.DefaultWorkflowTemplateCalendar))
        Dim other As New NonWorkDayGlobalCalendar
        ' A calendar that is not the default may edit both.
        Assert.True(BusinessEntityBase.CanEditProperty(Function() other.Active))
        Assert.True(BusinessEntityBase.CanEditProperty(Function() other.DefaultWorkflowTemplateCalendar))

        Dim job As New Job
        ' A job's calendar refuses a new Name but accepts a new parent calendar.
        Assert.False(BusinessEntityBase.CanSetProperty(Function() job.WorkflowCalendar.Name))
        Assert.True(BusinessEntityBase.CanSetProperty(Function() job.WorkflowCalendar.ParentCalendar))
    End Sub

    <Fact>
    Public Sub PropertyRules_ThatCompareThePlainRequest_RefuseSetAndEdit()
        ' No user and Nothing for the last argument; the job has no locations.
        Dim inspection As New Inspection(New Job, New InspectionTemplate With {.Name = "Handover"}, Nothing, Nothing)
        Assert.True(BusinessEntityBase.CanEditProperty(Function() inspection.Complete))
        ' Completing with no user uses the one-argument overload.
        inspection.CompleteInspection(Nothing)
        Assert.False(BusinessEntityBase.CanEditProperty(Function() inspection.Complete)) ' Complete may not change once complete

        Dim report As New ExecutiveWorkflowReport(ExecutiveWorkflowReport.ExecutiveWorkflowReportType.Contact)
        ' The report is a contact report, not a job report.
        Assert.False(BusinessEntityBase.CanSetProperty(Function() report.IsRevenueReportEnabled)) ' for job reports only

        Dim column As New ExecutiveReportColumnSystem(ExecutiveReportColumnSystem.SystemColumnDomainEnum.RevenueReport)
        Assert.False(BusinessEntityBase.CanEditProperty(Function() column.DateRangePickerState)) ' edits are always refused
    End Sub

    <Fact>
    Public Sub PermissionGroup_AReloadKeepsAPermissionAddedButNotYetSaved()
        Dim groupID = Guid.NewGuid()
        Dim groups As New DataTable
        groups.Columns.Add(CsPermissionGroup.PermissionGroupIDDescriptor.DatabaseColumnName, GetType(Guid))
        groups.Columns.Add(CsPermissionGroup.SystemCodeDescriptor.DatabaseColumnName, GetType(String))
        groups.Columns.Add(CsPermissionGroup.NameDescriptor.DatabaseColumnName, GetType(String))
        ' The system code is DBNull, and the name identifies the group.
        groups.Rows.Add(groupID, DBNull.Value, "Estimators")
        Dim loadGroups = Function()
                             ' Commands that read from the global group table (matched on "FROM
                             ' <table> ") get the groups table; every other command gets an empty
                             ' one.
                             SqlLoadBuilderBase.CommandReader = Function(command)
                                                                    Return New DataTableReader(If(command.CommandText.Contains("FROM " & GlobalPermissionGroup.GLOBAL_PERMISSION_GROUP_TABLE & " "), groups, New DataTable))
                                                                End Function
                             Try
                                 ' The connection is never opened; every read goes through the
                                 ' reader set above.
                                 Return GlobalPermissionGroup.Load(True, New SqlClient.SqlConnection)
                             Finally
                                 ' The Finally resets the shared reader even if the load throws,
                                 ' so later tests do not read from these tables.
                                 SqlLoadBuilderBase.CommandReader = Nothing
                             End Try
                         End Function
        ' The group is picked out by its ID from the first load.
        Dim estimators = loadGroups().Single(Function(g) g.PermissionGroupID = groupID)
        ' The grant exists only in memory and has not been saved.
        estimators.InheritPermission(CsPermission.GetPermissionFromCode(PermissionCodeEnum.ViewJobs))

        ' Another screen reloads the groups before this one is saved.
        loadGroups()

        Assert.True(estimators.HasPermission(PermissionCodeEnum.ViewJobs))
    End Sub

End Class
