' Represents one item in a whiteboard milestone set, which ties a Service to its owning
' WhiteboardMilestoneSet at a sequence position and maps it to the WhiteboardMilestoneSetItem
' table. Loading goes through GetLoadbuilder, which takes services and milestone sets that are
' already in memory and resolves each row's foreign key Guids to those objects by dictionary
' lookup. Load wraps that builder. Saving goes through GetSaveBuilder, which writes the ID, the
' sequence and the two foreign key values. The ID is settled lazily, on first read, either from
' the data key filled during loading or from a new Guid.
Option Strict On

Imports FenvoRix.Foundation
Imports System.Data.SqlClient

<ClassPermissionToken(PermissionCodeEnum.WhiteboardMilestoneSets)>
Public Class WhiteboardMilestoneSetItem
    Inherits OnSiteBusinessEntityBaseWithSavePattern
    Implements ISequencedItem

#Region "Common SQL Database fields"

    ''' <summary>
    ''' Holds Nothing until WhiteboardMilestoneSetItemID is first read, and keeps that value from
    ''' then on.
    ''' </summary>
    Private m_WhiteboardMilestoneSetItemID As Guid?

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Fixes the owner at construction, because OwningMilestoneSet has no setter and only the
    ''' loader writes the field afterwards.
    ''' </summary>
    Public Sub New(owningWhiteboardMilestoneSet As WhiteboardMilestoneSet)
        Me.New()
        m_OwningMilestoneSet = owningWhiteboardMilestoneSet
    End Sub

    ''' <summary>
    ''' Used by the load factory, which fills the owner and the other fields from the database row.
    ''' </summary>
    Private Sub New()
        'Nothing to do yet
    End Sub

#End Region

#Region "Datakey Handling"

    Protected Overrides Function GetNewDataKey() As DataKey
        Dim newDataKey As New DataKey(Of Guid)
        ' Reading WhiteboardMilestoneSetItemID may itself create the Guid, so a new item gets its
        ' key value here on the first call.
        newDataKey.Element1 = newDataKey.GetNewElement(WhiteboardMilestoneSetItemIDDescriptor, WhiteboardMilestoneSetItemID)
        Return newDataKey
    End Function

#End Region

#Region "Properties"

    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
    Public ReadOnly Property WhiteboardMilestoneSetItemID As Guid
        Get
            If Not m_WhiteboardMilestoneSetItemID.HasValue Then
                ' Prefers the key read from the database and only generates an ID when none is
                ' initialised. A loaded row keeps its stored Guid, while an item made with the
                ' public constructor gets Guid.NewGuid on first access.
                m_WhiteboardMilestoneSetItemID = If(IsDataKeyInitialised(), GetDataKey(Of Guid)().Element1.Value, Guid.NewGuid)
            End If
            Return m_WhiteboardMilestoneSetItemID.Value
        End Get
    End Property
    Public Shared ReadOnly WhiteboardMilestoneSetItemIDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of WhiteboardMilestoneSetItem, Guid)(Function(wmsi) wmsi.WhiteboardMilestoneSetItemID)

    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, IsForeignKey:=True, DatabaseColumnName:="ServiceID")>
    Public Property Service As Service
        Get
            Return m_Service
        End Get
        Set(value As Service)
            ' Raises notifications for ServiceDescription as well, because that value is derived
            ' from Service and changes with it.
            If Not Equals(value, m_Service) Then
                m_Service = value
                OnPropertyChanged(ServiceDescriptor)
                OnPropertyChanged(ServiceDescriptionDescriptor)
            End If
        End Set
    End Property
    Private m_Service As Service
    Public Shared ReadOnly ServiceDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of WhiteboardMilestoneSetItem, Service)(Function(wmsi) wmsi.Service)

    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, IsForeignKey:=True, DatabaseColumnName:="WhiteboardMilestoneSetID")>
    Public ReadOnly Property OwningMilestoneSet As WhiteboardMilestoneSet
        Get
            Return m_OwningMilestoneSet
        End Get
    End Property
    Private m_OwningMilestoneSet As WhiteboardMilestoneSet
    Public Shared ReadOnly OwningMilestoneSetDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of WhiteboardMilestoneSetItem, WhiteboardMilestoneSet)(Function(wmsi) wmsi.OwningMilestoneSet)

    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property ServiceDescription As String
        Get
            ' Returns Nothing when no service is assigned, instead of dereferencing a null
            ' Service.
            Return If(Service Is Nothing, Nothing, Service.Description)
        End Get
    End Property
    Public Shared ReadOnly ServiceDescriptionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of WhiteboardMilestoneSetItem, String)(Function(wmsi) wmsi.ServiceDescription)

    <BusinessEntityPropertyDescriptor()>
    Public Property Sequence As Integer Implements ISequencedItem.Sequence
        Get
            Return m_Sequence
        End Get
        Set(value As Integer)
            ' Raises the notification only when the value actually differs, so assigning the same
            ' sequence again raises no event.
            If Not Equals(m_Sequence, value) Then
                m_Sequence = value
                OnPropertyChanged(SequenceDescriptor)
            End If
        End Set
    End Property
    Private m_Sequence As Integer
    Public Shared ReadOnly SequenceDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of WhiteboardMilestoneSetItem, Integer)(Function(wmsi) wmsi.Sequence)

#End Region

#Region "Re-sequencing"

    Public Function ShouldResequenceAfterInsert() As Boolean Implements ISequencedItem.ShouldResequenceAfterInsert
        ' Suppresses re-sequencing while IsLoading is true, so the sequence values read from the
        ' database are kept exactly as stored.
        Return Not IsLoading
    End Function

#End Region

#Region "Loading Methods"

    Public Const WHITEBOARD_MILESTONE_SET_ITEM_DATABASE_TABLE As String = "WhiteboardMilestoneSetItem"
    Protected Overrides ReadOnly Property DatabaseTableName As String
        Get
            Return WHITEBOARD_MILESTONE_SET_ITEM_DATABASE_TABLE
        End Get
    End Property

    Public Shared Function GetLoadbuilder(services As IEnumerable(Of Service), whiteboardMilestoneSets As IEnumerable(Of WhiteboardMilestoneSet)) As SqlLoadBuilderWithContext(Of WhiteboardMilestoneSetItem)
        Dim loadbuilder = GetLoadBuilder3G(Of WhiteboardMilestoneSetItem)()

        ' Both lookups are built once per builder and are captured by the column setters below.
        ' ToDictionary throws if two inputs share a key.
        Dim loadContext As New With {
                      .servicesByID = services.ToDictionary(Function(s) s.PrimaryKey),
                      .milestoneSetsByID = whiteboardMilestoneSets.ToDictionary(Function(x) x.WhiteboardMilestoneSetID)
                                    }

        loadbuilder.DatabaseTable = WHITEBOARD_MILESTONE_SET_ITEM_DATABASE_TABLE

        ' The factory uses the private constructor, and the single key element is filled from the
        ' ID column through AddDataKeyElement.
        loadbuilder _
    .GetAndSetEntityFactory(Function() New WhiteboardMilestoneSetItem, readDataKey:=False) _
    .AddDataKeyElement(WhiteboardMilestoneSetItemIDDescriptor,
                            Sub(dataKey, valueFromDatabase)
                                dataKey.Element1 = valueFromDatabase
                            End Sub
                            )

        loadbuilder.AddColumn(Of Integer, WhiteboardMilestoneSetItem)(SequenceDescriptor,
                                                                     Sub(wmsi, valueFromDatabase)
                                                                         wmsi.Sequence = valueFromDatabase
                                                                     End Sub)

        loadbuilder.AddColumn(Of Guid)(ServiceDescriptor,
                                   Sub(wsmi, valueFromDatabase)
                                       ' The dictionary indexer throws KeyNotFoundException when a
                                       ' row's ServiceID is not among the services passed in, so
                                       ' callers must supply every referenced service.
                                       wsmi.Service = loadContext.servicesByID(valueFromDatabase)
                                   End Sub)


        loadbuilder.AddColumn(Of Guid)(OwningMilestoneSetDescriptor,
                                   Sub(wsmi, valueFromDatabase)
                                       ' Writes the field directly because the property is
                                       ' read-only, so no change notification is raised. A
                                       ' WhiteboardMilestoneSetID that is missing from the
                                       ' supplied sets throws KeyNotFoundException.
                                       wsmi.m_OwningMilestoneSet = loadContext.milestoneSetsByID(valueFromDatabase)
                                   End Sub)

        Return loadbuilder.GetSelf()
    End Function

#End Region

#Region "Saving Methods"

    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        Dim sqlBuilder As SqlBuilder = MyBase.GetSaveBuilder()
        ' Marks the ID as the primary key column for the save. Reading the property here generates
        ' the ID if it has not been read before.
        sqlBuilder.AddColumn(WhiteboardMilestoneSetItemIDDescriptor, WhiteboardMilestoneSetItemID).IsPrimaryKeyColumn = True
        sqlBuilder.AddColumn(SequenceDescriptor, Sequence)
        ' The foreign key values are read from Service and OwningMilestoneSet, so saving with
        ' either one set to Nothing throws a NullReferenceException.
        sqlBuilder.AddColumn(ServiceDescriptor, Service.PrimaryKey)
        sqlBuilder.AddColumn(OwningMilestoneSetDescriptor, OwningMilestoneSet.WhiteboardMilestoneSetID)

        Return sqlBuilder.GetSelf()
    End Function

#End Region

#Region "Non-Instance Loading"

    Public Shared Function Load(services As IEnumerable(Of Service), whiteboardMilestoneSets As IEnumerable(Of WhiteboardMilestoneSet), sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing, Optional callEndLoadData As Boolean = True) As List(Of WhiteboardMilestoneSetItem)
        Dim loadBuilder As SqlLoadBuilderWithContext(Of WhiteboardMilestoneSetItem) = GetLoadbuilder(services, whiteboardMilestoneSets)
        ' Passes the caller's choice through to the builder. It defaults to True, and callers
        ' loading in several steps can defer EndLoadData.
        loadBuilder.EndLoadData = callEndLoadData
        Return loadBuilder.Load(sqlConn, sqlTrans)
    End Function

#End Region
End Class
