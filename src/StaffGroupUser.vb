' Represents one membership link between a staff group and a user, identified by the pair of their
' Guid IDs. Before a data key exists, the two ID properties read through to the linked StaffGroup
' and User objects. Once the key is set, they read from the key instead. Saving writes both IDs as
' a composite primary key to the StaffGroupUser table. The shared Load builds links for a set of
' groups in one query and resolves each row's IDs against dictionaries of groups and users, so
' those must already be loaded.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Data.SqlClient
Imports System.Linq
Imports System.Collections.Generic
Imports FenvoRix.Foundation

Public Class StaffGroupUser
    Inherits OnSiteBusinessEntityBaseWithSavePattern

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Only stores the two references; GetNewDataKey later reads their IDs through StaffGroupID and
    ''' UserID.
    ''' </summary>
    Public Sub New(ByVal staffGroup As StaffGroup, ByVal user As User)
        Me.StaffGroup = staffGroup
        Me.User = user
    End Sub

#Region "Entity <> DataKey Duplicance"

    ''' <summary>
    ''' Element1 holds the group ID and Element2 the user ID; the ID properties and the key elements
    ''' in Load rely on this order.
    ''' </summary>
    Protected Overrides Function GetNewDataKey() As DataKey
        Dim dataKey As New DataKey(Of Guid, Guid)
        dataKey.Element1 = dataKey.GetNewElement(Of Guid)(StaffGroupIDDescriptor, StaffGroupID)
        dataKey.Element2 = dataKey.GetNewElement(Of Guid)(UserIDDescriptor, UserID)
        Return dataKey
    End Function

    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)> _
    Public ReadOnly Property StaffGroupID() As Guid
        Get
            ' Without a data key the ID comes from the linked StaffGroup, so StaffGroup must be
            ' assigned by then; afterwards the key's first element is used even if StaffGroup is
            ' replaced.
            If IsDataKeyInitialised() = False Then Return Me.StaffGroup.StaffGroupID
            Return GetDataKey(Of Guid, Guid).Element1.Value
        End Get
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)> _
    Public ReadOnly Property UserID() As Guid
        Get
            ' Same rule as StaffGroupID: User must be set until the key exists, after which the
            ' key's second element is used.
            If IsDataKeyInitialised() = False Then Return Me.User.UserID
            Return GetDataKey(Of Guid, Guid).Element2.Value
        End Get
    End Property

#End Region

#Region "Properties"

    Private _StaffGroup As StaffGroup
    Public Property StaffGroup() As StaffGroup
        Get
            Return Me._StaffGroup
        End Get
        Set(ByVal value As StaffGroup)
            Me._StaffGroup = value
        End Set
    End Property

    Private _User As User
    Public Property User() As User
        Get
            Return _User
        End Get
        Set(ByVal value As User)
            _User = value
        End Set
    End Property

    ''' <summary>
    ''' Reads through User, so User must be set; Load leaves it Nothing when a row's user ID is not
    ''' in its dictionary.
    ''' </summary>
    <BusinessEntityPropertyDescriptor()> _
    Public ReadOnly Property UserFullName() As String
        Get
            Return Me.User.FullName
        End Get
    End Property

    <BusinessEntityPropertyDescriptor()> _
    Public ReadOnly Property StaffGroupName() As String
        Get
            Return Me.StaffGroup.Name
        End Get
    End Property

#End Region

#Region "Queries"

#Region "Save"

    Public Const STAFFGROUP_USER_DATABASE_TABLE As String = "StaffGroupUser"

    Protected Overrides ReadOnly Property DatabaseTableName() As String
        Get
            Return STAFFGROUP_USER_DATABASE_TABLE
        End Get
    End Property

    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        Dim myBuilder As SqlBuilder = MyBase.GetSaveBuilder()

        ' Both columns are marked as primary key, so a row is identified by the group and user
        ' pair together.
        myBuilder.AddColumn(StaffGroupIDDescriptor, Me.StaffGroupID).IsPrimaryKeyColumn = True
        myBuilder.AddColumn(UserIDDescriptor, Me.UserID).IsPrimaryKeyColumn = True

        Return myBuilder.GetSelf
    End Function

#End Region

#Region "Load"

    Public Shared Function Load(ByVal staffGroupDictionary As IDictionary(Of Guid, StaffGroup), ByVal userDictionary As IDictionary(Of Guid, User),
                                ByVal sqlConn As SqlConnection, Optional ByVal sqlTrans As SqlTransaction = Nothing) As List(Of StaffGroupUser)

        ' With no groups there is nothing to filter by, so an empty list is returned and no query
        ' runs.
        If staffGroupDictionary.IsNullOrEmpty = True Then Return New List(Of StaffGroupUser)

        Dim myBuilder As SqlLoadBuilderWithContext(Of StaffGroupUser) = _
            GetLoadBuilder3G(Of StaffGroupUser)()
        myBuilder.DatabaseTable = STAFFGROUP_USER_DATABASE_TABLE

        ' Restricts rows to the given groups: with keys g1 and g2 the clause reads alias.Column IN
        ' ('g1','g2'), each Guid written with its default string form.
        myBuilder.WhereBuilder.Where(myBuilder.DatabaseTableAlias & "." & StaffGroupIDDescriptor.DatabaseColumnName & " IN ('" & String.Join("','", staffGroupDictionary.Keys) & "')")

        With myBuilder.GetAndSetEntityFactory(Of Guid, Guid)(Function() New StaffGroupUser(), False)
            ' Key elements follow the same order as GetNewDataKey: group ID first, user ID second.
            .AddDataKeyElement(Of Guid)(StaffGroupIDDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element1 = valueFromDatabase)
            .AddDataKeyElement(Of Guid)(UserIDDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element2 = valueFromDatabase)
        End With

        ' TryGetValue writes back into the StaffGroup property, so an ID missing from the
        ' dictionary sets StaffGroup to Nothing rather than leaving it unchanged.
        myBuilder.AddColumn(Of Guid)( _
            StaffGroupIDDescriptor, _
            Sub(sgu, valueFromDatabase) staffGroupDictionary.TryGetValue(valueFromDatabase, sgu.StaffGroup) _
        )

        ' userDictionary should hold every user referenced by the loaded rows; otherwise User ends
        ' up Nothing and UserFullName cannot be read.
        myBuilder.AddColumn(Of Guid)( _
            UserIDDescriptor, _
            Sub(sgu, valueFromDatabase) userDictionary.TryGetValue(valueFromDatabase, sgu.User) _
        )

        Return myBuilder.Load(sqlConn, sqlTrans)
    End Function

#End Region

#End Region

    ''' <summary>
    ''' These descriptors, built from property lambdas, supply the columns used by the save builder,
    ''' the load builder and the key elements.
    ''' </summary>
    Public Shared StaffGroupIDDescriptor As BusinessEntityPropertyDescriptor = _
        BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of StaffGroupUser, Guid)(Function(a) a.StaffGroupID)
    Public Shared UserIDDescriptor As BusinessEntityPropertyDescriptor = _
        BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of StaffGroupUser, Guid)(Function(a) a.UserID)
    Public Shared ReadOnly FullNameDescriptor As BusinessEntityPropertyDescriptor =
        BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of StaffGroupUser, String)(Function(a) a.UserFullName)
    Public Shared ReadOnly StaffGroupNameDescriptor As BusinessEntityPropertyDescriptor =
        BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of StaffGroupUser, String)(Function(a) a.StaffGroupName)

End Class
