' Defines a whiteboard milestone set: a named record with a default flag that owns an ordered list
' of milestone set items, each linked to a service, and is stored in the WhiteboardMilestoneSet
' table. The shared Load reads every set first, then loads all their items in one call and
' attaches each item to its owning set. Only after that does it end the load on each set, which in
' turn ends the load on its item list. Save, end-save and cancel-save steps pass on to the item
' list, so the items are persisted along with the set.
Imports System.Data.SqlClient
Imports FenvoRix.Foundation
Imports FenvoRix.Foundation.StringExtensions

<ClassPermissionToken(PermissionCodeEnum.SRC_Whiteboard_Milestone_View)>
Public Class WhiteboardMilestoneSet
    Inherits OnSiteBusinessEntityBaseWithSavePattern

    Private m_WhiteboardMilestoneSetID As Guid?
    Private m_Name As String
    Private m_IsDefault As Boolean
    ''' <summary>
    ''' Descriptors are compared by reference in IsPropertyUsedInClass and tie each property to its
    ''' column in both the load and save builders.
    ''' </summary>
    Public Shared ReadOnly WhiteboardMilestoneSetIDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of WhiteboardMilestoneSet, Guid)(
        Function(wms) wms.WhiteboardMilestoneSetID)

    Public Const WHITEBOARD_MILESTONE_SET_DATABASE_TABLE As String = "WhiteboardMilestoneSet"

    Public Shared ReadOnly NameDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of WhiteboardMilestoneSet, String)(
        Function(wms) wms.Name)

    Public Shared ReadOnly IsDefaultDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of WhiteboardMilestoneSet, Boolean)(
        Function(wms) wms.IsDefault)

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Reads WhiteboardMilestoneSetID, so a key built for a new entity carries the Guid that the
    ''' property has cached.
    ''' </summary>
    Protected Overrides Function GetNewDataKey() As DataKey
        Dim dataKey As New DataKey(Of Guid)

        dataKey.Element1 = dataKey.GetNewElement(WhiteboardMilestoneSetIDDescriptor, WhiteboardMilestoneSetID)

        Return dataKey
    End Function

    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
    Public ReadOnly Property WhiteboardMilestoneSetID As Guid
        Get
            ' The ID is fixed on first read and then cached. A loaded entity takes it from its
            ' data key; an unsaved entity gets a fresh Guid that every later read returns.
            If Not m_WhiteboardMilestoneSetID.HasValue Then
                m_WhiteboardMilestoneSetID = If(IsDataKeyInitialised(),
                    GetDataKey(Of Guid)().Element1.Value,
                    Guid.NewGuid)
            End If
            Return m_WhiteboardMilestoneSetID.Value
        End Get
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=100, IsNullable:=True)>
    Public Property Name As String
        Get
            Return m_Name
        End Get
        Set(value As String)
            ' Non-empty values are trimmed, but Nothing and "" are stored unchanged.
            If Not String.IsNullOrEmpty(value) Then
                value = value.Trim
            End If

            ' The comparison runs after trimming and is case-sensitive. Setting " A " when the
            ' name is already "A" raises no change, while setting "a" does.
            If Not String.Equals(m_Name, value) Then
                m_Name = value
                OnPropertyChanged(NameDescriptor, PropertyChangeBehaviourEnum.Default)
            End If
        End Set
    End Property

    ''' <summary>
    ''' The property is stored in a column named "Default", not "IsDefault".
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.Bit,
        DatabaseColumnName:="Default")>
    Public Property IsDefault As Boolean
        Get
            Return m_IsDefault
        End Get
        Set(value As Boolean)

            If m_IsDefault <> value Then
                m_IsDefault = value
                OnPropertyChanged(IsDefaultDescriptor, PropertyChangeBehaviourEnum.Default)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Created with the entity and never replaced, so callers that keep a reference to
    ''' MilestoneSetItems keep seeing the same list.
    ''' </summary>
    Private _MilestoneSetItems As PersistedSequencedList(Of WhiteboardMilestoneSetItem) = New PersistedSequencedList(Of WhiteboardMilestoneSetItem)

    Public ReadOnly Property MilestoneSetItems As PersistedSequencedList(Of WhiteboardMilestoneSetItem)
        Get
            Return _MilestoneSetItems
        End Get
    End Property

    Public Function AddNewMilestoneSetItem(ByVal linkedService As Service) As WhiteboardMilestoneSetItem
        ' Passing Count as the index appends the item. With three items already present, the new
        ' one goes in at index 3.
        Return InsertNewMilestoneSetItem(MilestoneSetItems.Count, linkedService)
    End Function

    Public Function InsertNewMilestoneSetItem(ByVal index As Integer, ByVal linkedService As Service) As WhiteboardMilestoneSetItem
        ' A missing service or the empty service adds nothing and returns Nothing, so callers must
        ' check the result.
        If linkedService Is Nothing Or linkedService Is Service.EmptyService Then
            Return Nothing
        End If

        ' The new item gets this set as its owner and the given service before it is placed at the
        ' requested position.
        Dim newItem = New WhiteboardMilestoneSetItem(Me) With {.Service = linkedService}
        MilestoneSetItems.Insert(index, newItem)

        Return newItem
    End Function

    Protected Overrides Sub EndLoadEntityInternal()
        MyBase.EndLoadEntityInternal()

        ' Runs when Load calls EndLoadEntity, which happens after the items have been attached, so
        ' the item list finishes loading together with its set.
        _MilestoneSetItems.EndLoadEntities()
    End Sub

    Protected Overrides Sub EndSaveEntityInternal()
        MyBase.EndSaveEntityInternal()

        _MilestoneSetItems.EndSaveEntities()
    End Sub

    Protected Overrides Sub CancelSaveEntityInternal()
        MyBase.CancelSaveEntityInternal()

        ' A cancelled save is also handed to the item list, so items that were removed from the
        ' list are dealt with alongside the set.
        _MilestoneSetItems.CancelSaveDeletedEntities()
    End Sub

    Protected Overrides ReadOnly Property DatabaseTableName As String
        Get
            Return WHITEBOARD_MILESTONE_SET_DATABASE_TABLE
        End Get
    End Property

    ''' <summary>
    ''' Column setters go through the public properties, so a loaded Name is trimmed and the change
    ''' hooks run while the entity is still loading.
    ''' </summary>
    Private Shared Function GetLoadBuilder() As SqlLoadBuilderWithContext(Of WhiteboardMilestoneSet)

        Dim lb = GetLoadBuilder3G(Of WhiteboardMilestoneSet)()
        lb.DatabaseTable = WHITEBOARD_MILESTONE_SET_DATABASE_TABLE

        With lb
            .GetAndSetEntityFactory(Of Guid)(Function() New WhiteboardMilestoneSet, False).
                AddDataKeyElement(Of Guid)(WhiteboardMilestoneSetIDDescriptor,
                    Sub(ByVal dataKey As DataKey(Of Guid), ByVal valueFromDatabase As DataKeyElement(Of Guid))
                        ' The database value becomes the key's first element, which
                        ' WhiteboardMilestoneSetID then reads instead of generating a Guid.
                        dataKey.Element1 = valueFromDatabase
                    End Sub)

            .AddColumn(Of String, WhiteboardMilestoneSet)(NameDescriptor, Sub(ByVal wms As WhiteboardMilestoneSet, ByVal valueFromDatabase As String)
                                                                 wms.Name = valueFromDatabase
                                                             End Sub)

            .AddColumn(Of Boolean, WhiteboardMilestoneSet)(IsDefaultDescriptor, Sub(ByVal wms As WhiteboardMilestoneSet, ByVal valueFromDatabase As Boolean)
                                                                                               wms.IsDefault = valueFromDatabase
                                                                                           End Sub)


        End With

        Return lb.GetSelf
    End Function

    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        Dim saveBuilder As SqlBuilder = MyBase.GetSaveBuilder()

        ' The ID column is marked as the primary key; Name and IsDefault are written as plain
        ' columns.
        saveBuilder.AddColumn(WhiteboardMilestoneSetIDDescriptor, WhiteboardMilestoneSetID).IsPrimaryKeyColumn = True

        saveBuilder.AddColumn(NameDescriptor, Name)

        saveBuilder.AddColumn(IsDefaultDescriptor, IsDefault)

        Return saveBuilder.GetSelf
    End Function

    Public Shared Function Load(services As IEnumerable(Of Service), ByVal sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As List(Of WhiteboardMilestoneSet)

        Dim lb As SqlLoadBuilderWithContext(Of WhiteboardMilestoneSet) = GetLoadBuilder()
        ' Entities stay in the loading state here so that items can be added to their lists before
        ' each set's load is ended.
        lb.EndLoadData = False

        Dim result As List(Of WhiteboardMilestoneSet) = lb.Load(sqlConn, sqlTrans)

        ' Items for all loaded sets are fetched in one call, which is given both the services and
        ' the loaded sets.
        Dim lineItems = WhiteboardMilestoneSetItem.Load(services, result, sqlConn, sqlTrans, False)

        ' Items are appended to their owner's list in the order this call returns them.
        lineItems.ForEach(Sub(x) x.OwningMilestoneSet.MilestoneSetItems.Add(x))

        ' Ends the load on each set only after every item is attached; EndLoadEntityInternal then
        ' ends the load on its item list.
        result.ForEach(Sub(x) x.EndLoadEntity())

        Return result
    End Function

    Protected Overrides Function SaveDependencies(ByVal sqlConn As SqlConnection, Optional ByVal sqlTrans As SqlTransaction = Nothing) As Integer
        Dim count = 0

        ' The item list is saved before the base dependencies, and its count is not added to the
        ' returned total.
        Save(MilestoneSetItems, sqlConn, sqlTrans)

        count += MyBase.SaveDependencies(sqlConn, sqlTrans)

        Return count
    End Function

    Protected Overrides Function SaveDeleted(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
        Dim count = 0

        ' Emptying the list before saving it leaves the saved item list empty before the base
        ' deletes the set itself.
        MilestoneSetItems.Clear()

        Save(MilestoneSetItems, sqlConn, sqlTrans)

        count += MyBase.SaveDeleted(sqlConn, sqlTrans)

        Return count
    End Function

    ''' <summary>
    ''' CreatedBy and CreatedOn are always reported as used for this class; every other descriptor
    ''' gets the base answer.
    ''' </summary>
    Protected Shared Shadows Function IsPropertyUsedInClass(propertyDescriptor As BusinessEntityPropertyDescriptor, intent As IsPropertyUsedIntentEnum) As Boolean

        If propertyDescriptor Is CreatedByDescriptor Then
            Return True

        ElseIf propertyDescriptor Is CreatedOnDescriptor Then
            Return True
        Else
            Return OnSiteBusinessEntityBaseWithSavePattern.IsPropertyUsedInClass(propertyDescriptor, intent)
        End If

    End Function

End Class
