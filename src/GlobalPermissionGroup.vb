' Loads and caches the permission groups stored in the PermissionGroup table as one shared
' collection. It also supplies the table names, name descriptor and permission lookups that the
' OscPermissionGroup base class uses for saving and permission checks. Load fills the cache under
' a process-wide execution preventer. First a SqlLoadBuilder reads the base rows, then the cache
' is published, then LoadReferences fills in parent groups and permissions over the same
' connection. Callers that find a load already running get the current cache instead of waiting
' for it.
Imports System.Data.SqlClient
Imports FenvoRix.Foundation

<ClassPermissionToken(PermissionCodeEnum.GlobalPermissionGroups)>
Public Class GlobalPermissionGroup
    Inherits OscPermissionGroup

    ''' <summary>
    ''' Process-wide cache that stays Nothing until the first Load publishes it. Later reloads pass
    ''' this same collection to the loader as its base instead of assigning a new one.
    ''' </summary>
    Private Shared s_GlobalPermissionGroups As BusinessEntityCollection(Of GlobalPermissionGroup)

    Public Const GLOBAL_PERMISSION_GROUP_TABLE As String = "PermissionGroup"
    Public Const GLOBAL_PERMISSION_GROUP_REFERENCE_TABLE As String = "PermissionGroupParentGroup"
    Public Const GLOBAL_PERMISSION_REFERENCE_TABLE As String = "PermissionGroupPermission"

    Protected Overrides ReadOnly Property DatabaseTableName As String
        Get
            Return GLOBAL_PERMISSION_GROUP_TABLE
        End Get
    End Property

    Public Overloads Shared Function Load(Optional ByVal reload As Boolean = False, Optional ByVal sqlConn As SqlConnection = Nothing) As BusinessEntityCollection(Of GlobalPermissionGroup)
        ' This is a Static local in a Shared function, so one preventer exists for the whole
        ' process and every Load that reaches the loading branch goes through it.
        Static simplePreventer As New SimultanousExecutionPreventer(Nothing)
        ' Loads only when asked to reload or when nothing is cached yet; otherwise the cached
        ' collection is returned at once.
        If reload Or s_GlobalPermissionGroups Is Nothing Then

            Using oPreventerLock = simplePreventer.TryTakeLock(System.Threading.Thread.CurrentThread.ManagedThreadId)
                ' Another thread is already loading, so the current cache is returned without
                ' waiting; if no load has assigned it yet, this call waits briefly and tries again.
                If oPreventerLock Is Nothing Then
                    If s_GlobalPermissionGroups Is Nothing Then
                        System.Threading.Thread.Sleep(10)
                        Return Load(False, sqlConn)
                    End If
                    Return s_GlobalPermissionGroups
                End If

                ' Reusing the cached collection as the reload base, keyed by PermissionGroupID
                ' through the lookup function below, lets a reload update that same collection
                ' instead of building a second one.
                Dim retColl As BusinessEntityCollection(Of GlobalPermissionGroup) = s_GlobalPermissionGroups
                If retColl Is Nothing Then retColl = New BusinessEntityCollection(Of GlobalPermissionGroup)

                Dim sqlLoader As New BusinessEntityBase.SqlLoadBuilder(Of GlobalPermissionGroup)
                With sqlLoader
                    .BusinessEntityConstructorFunction = Function() New GlobalPermissionGroup
                    .SqlTable = GLOBAL_PERMISSION_GROUP_TABLE
                    .EndLoadData = True
                    .ReloadBaseCollection = retColl
                    .SetReloadLookupDictionaryKeyFunction(Function(x) x.PermissionGroupID, CsPermissionGroup.PermissionGroupIDDescriptor)
                    .AddProperty(Of Guid)(Sub(pg, x) pg.PermissionGroupID = x, 0)
                    .AddProperty(Of String)(Sub(pg, x) pg.SystemCode = x, 0)
                    .AddProperty(Of String)(Sub(pg, x) pg.Name = x)
                    ' With no connection supplied, a connection is created, opened and disposed
                    ' here. A supplied connection is used as given and is never opened here, so
                    ' the caller must open it first.
                    If sqlConn Is Nothing Then
                        Using conn = OnSiteBusinessEntityBase.Connectivity.GetSqlConnection
                            conn.Open()
                            .Load(conn, Nothing)
                            ' The cache is published after the base rows load but before
                            ' references are loaded. A concurrent caller in the busy branch can
                            ' therefore get groups whose parent and permission references are
                            ' still being filled.
                            If s_GlobalPermissionGroups Is Nothing Then
                                s_GlobalPermissionGroups = retColl
                            End If
                            LoadReferences(retColl, Function() New GlobalPermissionGroup, conn, Nothing)
                        End Using
                    Else
                        .Load(sqlConn, Nothing)
                        If s_GlobalPermissionGroups Is Nothing Then
                            s_GlobalPermissionGroups = retColl
                        End If
                        LoadReferences(retColl, Function() New GlobalPermissionGroup, sqlConn, Nothing)
                    End If

                End With
            End Using
        End If

        Return s_GlobalPermissionGroups
    End Function

    Protected Overrides Function SaveDeletedEntity(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
        Dim retVal As Integer

        ' base class handles updating other tables
        retVal = MyBase.SaveDeletedEntity(sqlConn, sqlTrans)
        Return retVal

    End Function

    Protected Overrides Function GetPermissionGroupReferenceTableName() As String
        Return GLOBAL_PERMISSION_GROUP_REFERENCE_TABLE
    End Function

    Protected Overrides Function GetPermissionReferenceTableName() As String
        Return GLOBAL_PERMISSION_REFERENCE_TABLE
    End Function

    Protected Overrides Function GetNameDescriptor() As BusinessEntityPropertyDescriptor
        Return CsPermissionGroup.NameDescriptor
    End Function

    Protected Overrides Function IsPermissionRelevant(permissionAssister As PermissionAssister) As Boolean
        If Not MyBase.IsPermissionRelevant(permissionAssister) Then Return False

        Return permissionAssister.DoesPermissionInheritFrom(PermissionCodeEnum.AddPermissionGroupPermission)
    End Function

    Protected Overrides Function GetAddParentPermissionGroupPermission() As CsPermission
        Return CsPermission.GetPermissionFromCode(PermissionCodeEnum.AddPermissionGroupPermissionToUserPermissionGroup)
    End Function

    Protected Overrides Function GetAddPermissionPermission() As CsPermission
        Return CsPermission.GetPermissionFromCode(PermissionCodeEnum.AddPermissionToPermissionGroup)
    End Function
End Class
