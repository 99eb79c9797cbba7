Imports System.ComponentModel

''' <summary>
''' The in-memory behaviour of src's entities on the entity core: property changes and state,
''' validation, descriptors, collections, sequencing and sorting.
''' </summary>
Public Class CoreTests

    Private Shared Function LoadedRegion(description As String) As Region
        Dim r As New Region
        r.BeginLoadEntity()
        r.Description = description
        r.EndLoadEntity()
        Return r
    End Function

    <Fact>
    Public Sub ChangingALoadedRegionRaisesPropertyChangedAndMarksItModified()
        Dim r = LoadedRegion("North")
        Assert.Equal(IPersistenceState.PersistenceStateEnum.Clean, r.PersistenceState)
        Dim changed As New List(Of String)
        AddHandler r.PropertyChanged, Sub(s, e) changed.Add(e.PropertyName)

        r.Description = " North "   ' trimmed to the same text: no change
        Assert.Empty(changed)
        Assert.False(r.IsDirty)

        r.Active = True
        Assert.Equal({"Active"}, changed)
        Assert.Equal(IPersistenceState.PersistenceStateEnum.Modified, r.PersistenceState)
        Assert.True(r.HasPropertyChanged(Region.ActiveDescriptor))
        Assert.False(r.HasPropertyChanged(Region.DescriptionDescriptor))
    End Sub

    <Fact>
    Public Sub UnassignedDescriptorsAreTakenFromTheirPropertyAndAttribute()
        Dim r As New Region
        Assert.Equal("ParentRegionID", Region.ParentRegionDescriptor.DatabaseColumnName)
        Assert.Equal(150, Region.DescriptionDescriptor.MaxLength)
        Assert.Equal("RegionID", Region.RegionIDDescriptor.Name)
        ' A descriptor is the same object wherever it is asked for.
        Assert.Same(Region.DescriptionDescriptor, BusinessEntityPropertyDescriptor.GetPropertyDescriptors(GetType(Region))("Description"))
    End Sub

    <Fact>
    Public Sub DescriptionLongerThanItsColumnIsAnErrorUntilShortened()
        Dim r As New Region With {.Description = New String("x"c, 151)}
        Assert.True(r.HasError(Region.DescriptionDescriptor))
        Assert.True(r.HasErrors)
        r.Description = New String("x"c, 150)
        Assert.False(r.HasError(Region.DescriptionDescriptor))
    End Sub

    <Fact>
    Public Sub RemovingALoadedEntityFromACollectionMarksItDeletedAndRemovingANewOneDropsIt()
        Dim loaded = LoadedRegion("North")
        Dim fresh As New Region With {.Description = "South"}
        Dim regions As New BusinessEntityCollection(Of Region)
        Dim events As New List(Of ListChangedType)
        AddHandler regions.ListChanged, Sub(s, e) events.Add(e.ListChangedType)
        regions.AddFromDatabase(loaded)
        regions.Add(fresh)
        Assert.Equal({fresh}, regions.InsertBucket)

        regions.Remove(loaded)
        regions.Remove(fresh)

        Assert.Equal(New ListChangedType() {ListChangedType.ItemAdded, ListChangedType.ItemAdded, ListChangedType.ItemDeleted, ListChangedType.ItemDeleted}, events.ToArray())
        Assert.Equal({loaded}, regions.DeleteBucket)
        Assert.Equal(IPersistenceState.PersistenceStateEnum.Deleted, loaded.PersistenceState)
        Assert.True(fresh.IsNew)
        Assert.Empty(regions.InsertBucket)
        ' Put back before saving, the loaded region is no longer deleted.
        regions.Add(loaded)
        Assert.False(regions.HasDeletedEntities)
        Assert.NotEqual(IPersistenceState.PersistenceStateEnum.Deleted, loaded.PersistenceState)
    End Sub

    <Fact>
    Public Sub SequencedActivityListMovesActivitiesAndRenumbers()
        Dim list As New SequencedActivityList(Of WorkflowTemplateActivity)
        Dim a As New WorkflowTemplateActivity, b As New WorkflowTemplateActivity, c As New WorkflowTemplateActivity
        list.Add(a) : list.Add(b) : list.Add(c)
        Assert.Equal({1, 2, 3}, {a.Sequence, b.Sequence, c.Sequence})

        list.MoveUp(c)
        Assert.Equal({a, c, b}, list.ToArray())
        Assert.Equal({1, 2, 3}, {a.Sequence, c.Sequence, b.Sequence})

        list.MoveDown(a)
        Assert.Equal({c, a, b}, list.ToArray())
        ' The first cannot move up, the last cannot move down.
        Assert.Null(list.MoveUp(c))
        Assert.Null(list.MoveDown(b))
        Assert.Equal({c, a, b}, list.ToArray())
    End Sub

    <Fact>
    Public Sub RegionsSortByDescriptionInABindingListAndWithASortingSupporter()
        Dim regions As New CsBindingList(Of Region)({LoadedRegion("West"), LoadedRegion("east"), LoadedRegion("North")})
        regions.ApplySort(Region.DescriptionDescriptor.Name, ListSortDirection.Ascending)
        Assert.Equal({"east", "North", "West"}, regions.Select(Function(r) r.Description))
        Assert.True(regions.IsSorted)

        Dim descending = regions.OrderBy(SortingSupporter(Of Region).Create(Region.DescriptionDescriptor.Name, ListSortDirection.Descending))
        Assert.Equal({"West", "North", "east"}, descending.Select(Function(r) r.Description))
    End Sub

End Class
