' Holds one defect category record (name, active flag, two default flags, a pre/post handover type
' and a client-portal sync flag) and maps it to the DefectCategory table. GetLoadBuilder3g fills
' instances through their backing fields, and GetSaveBuilder writes the same columns back using
' PrimaryKey as the key. Load keeps a single shared cached collection, guarded against re-entry
' per thread and restored if a reload fails. The default-category lookups read that cache. IsUsed
' checks JobActivity so that categories still referenced by activities cannot be deleted.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports FenvoRix.Foundation


Public Class DefectCategory
    Inherits OnSiteBusinessEntityBaseWithSavePattern
    Implements IPrimaryKey(Of Guid)

    Public Enum DefectCategoryTypeEnum
        ''' <summary>
        ''' The Description texts are what TypeGuiDisplay shows through GetDescriptionOrDefault.
        ''' </summary>
        <Description("Pre-Handover")>
        PreHandover
        <Description("Post-Handover")>
        PostHandover
    End Enum

    Public Const DEFECT_CATEGORY_DATABASE_TABLE As String = "DefectCategory"

#Region " Public Properties "

    Public Shared ReadOnly DefectCategoryIDDescriptor As BusinessEntityPropertyDescriptor
    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
    Public ReadOnly Property PrimaryKey As Guid Implements IPrimaryKey(Of Guid).PrimaryKey
        Get
            ' The key is fixed on first read: it comes from the loaded data key when there is one,
            ' otherwise a new Guid is generated. Because it is kept, GetNewDataKey and
            ' GetSaveBuilder both see the same value for a new entity.
            If Not m_DefectCategoryID.HasValue Then
                m_DefectCategoryID = If(IsDataKeyInitialised, GetDataKey(Of Guid)().Element1.Value, Guid.NewGuid)
            End If
            Return m_DefectCategoryID.Value
        End Get
    End Property
    Private m_DefectCategoryID As Guid?

    Public Shared ReadOnly NameDescriptor As BusinessEntityPropertyDescriptor
    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=50)>
    Public Property Name As String
        Get
            Return m_Name
        End Get
        Set
            ' Only non-empty values are trimmed, and the change check runs after trimming. Setting
            ' " Roof " when the name is already "Roof" raises no change and no validation.
            If Not String.IsNullOrEmpty(Value) Then Value = Value.Trim
            If Not String.Equals(Value, m_Name) Then
                m_Name = Value
                ValidateStringProperty(NameDescriptor, m_Name)
                OnPropertyChanged(DefectCategory.NameDescriptor)
            End If
        End Set
    End Property
    ' Backing member is needed for the loading procedure
    Private m_Name As String

    Public Shared ReadOnly IsActiveDescriptor As BusinessEntityPropertyDescriptor
    <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
    Public Property IsActive As Boolean
        Get
            Return m_IsActive
        End Get
        Set
            If Not Object.Equals(Value, m_IsActive) Then
                m_IsActive = Value
                OnPropertyChanged(DefectCategory.IsActiveDescriptor)
            End If
        End Set
    End Property
    ' Backing member is needed for the loading procedure
    Private m_IsActive As Boolean = True

    Public Shared ReadOnly IsDefaultNewDescriptor As BusinessEntityPropertyDescriptor
    <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
    Public Property IsDefaultNew As Boolean
        Get
            Return m_IsDefaultNew
        End Get
        Set
            If Not Object.Equals(Value, m_IsDefaultNew) Then
                m_IsDefaultNew = Value
                OnPropertyChanged(DefectCategory.IsDefaultNewDescriptor)
            End If
        End Set
    End Property
    ' Backing member is needed for the loading procedure
    Private m_IsDefaultNew As Boolean


    Public Shared ReadOnly IsDefaultFromActivityDescriptor As BusinessEntityPropertyDescriptor
    <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
    Public Property IsDefaultFromActivity As Boolean
        Get
            Return m_IsDefaultFromActivity
        End Get
        Set
            If Not Object.Equals(Value, m_IsDefaultFromActivity) Then
                m_IsDefaultFromActivity = Value
                OnPropertyChanged(DefectCategory.IsDefaultFromActivityDescriptor)
            End If
        End Set
    End Property
    ' Backing member is needed for the loading procedure
    Private m_IsDefaultFromActivity As Boolean

    Public Shared ReadOnly TypeDescriptor As BusinessEntityPropertyDescriptor
    <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
    Public Property Type As DefectCategoryTypeEnum
        Get
            Return m_Type
        End Get
        Set
            If Not Object.Equals(Value, m_Type) Then
                m_Type = Value
                OnPropertyChanged(DefectCategory.TypeDescriptor)
            End If
        End Set
    End Property
    Private m_Type As DefectCategoryTypeEnum

    Public Shared ReadOnly IsSynchronisedWithClientPortalDescriptor As BusinessEntityPropertyDescriptor
    <BusinessEntityPropertyDescriptor()>
    Public Property IsSynchronisedWithClientPortal As Boolean
        Get
            ' This flag has no backing field. It is true exactly when the client-portal gateway
            ' value is in SynchronisedByGateway.
            Return SynchronisedByGateway.Contains(GatewayApplicationEnum.DefectCategoryClientPortal)
        End Get
        Set
            If Not Object.Equals(Value, IsSynchronisedWithClientPortal) Then
                If Value Then
                    SynchronisedByGateway.Add(GatewayApplicationEnum.DefectCategoryClientPortal)
                Else
                    SynchronisedByGateway.Remove(GatewayApplicationEnum.DefectCategoryClientPortal)
                End If
                ' OnEntityChanged is raised instead of a property-specific change. GetSaveBuilder
                ' writes no column for this flag.
                OnEntityChanged()
            End If
        End Set
    End Property

    Public ReadOnly Property TypeGuiDisplay As String
        Get
            Return Me.Type.GetDescriptionOrDefault()
        End Get
    End Property


#End Region


#Region " Overrides "

    Protected Overrides Function GetNewDataKey() As DataKey
        Dim returnKey As New DataKey(Of Guid)
        returnKey.Element1 = returnKey.GetNewElement(Of Guid)(DefectCategoryIDDescriptor, Me.PrimaryKey)
        Return returnKey
    End Function


    Public Shared Function GetDefaultNewDefectCategory() As DefectCategory
        Dim allDefectCategories As BusinessEntityCollection(Of DefectCategory) = DefectCategory.Load()
        ' Both default lookups read the cached collection from Load, not the database directly. If
        ' several categories carry the flag, the first in load order wins, and Nothing is returned
        ' when none does.
        Return allDefectCategories.FirstOrDefault(Function(dc) dc.IsDefaultNew)
    End Function

    Public Shared Function GetDefaultFromActivityCategory() As DefectCategory
        Dim allDefectCategories As BusinessEntityCollection(Of DefectCategory) = DefectCategory.Load()
        Return allDefectCategories.FirstOrDefault(Function(dc) dc.IsDefaultFromActivity)
    End Function


#Region " Loading "

    Protected Overrides ReadOnly Property DatabaseTableName As String
        Get
            Return DEFECT_CATEGORY_DATABASE_TABLE
        End Get
    End Property

    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        Dim returnSql As SqlBuilder = MyBase.GetSaveBuilder
        ' The same PrimaryKey value that GetNewDataKey uses is written and marked as the key
        ' column for the save.
        returnSql.AddColumn(DefectCategory.DefectCategoryIDDescriptor, PrimaryKey).IsPrimaryKeyColumn = True
        returnSql.AddColumn(DefectCategory.NameDescriptor, Me.Name)
        returnSql.AddColumn(DefectCategory.IsActiveDescriptor, Me.IsActive)
        returnSql.AddColumn(DefectCategory.IsDefaultNewDescriptor, Me.IsDefaultNew)
        returnSql.AddColumn(DefectCategory.IsDefaultFromActivityDescriptor, Me.IsDefaultFromActivity)
        returnSql.AddColumn(DefectCategory.TypeDescriptor, Me.Type)
        Return returnSql.GetSelf
    End Function

    Public Shared Function GetLoadBuilder3g() As SqlLoadBuilderWithContext(Of DefectCategory)
        Dim loadBuilder As SqlLoadBuilderWithContext(Of DefectCategory) = OnSiteBusinessEntityBaseWithSavePattern.GetLoadBuilder3G(Of DefectCategory)()
        loadBuilder.DatabaseTable = DEFECT_CATEGORY_DATABASE_TABLE
        ' The key column is read into Element1 of the data key. PrimaryKey later reads it from
        ' there once IsDataKeyInitialised is true.
        loadBuilder.GetAndSetEntityFactory(Of Guid)(Function() New DefectCategory, True) _
                  .AddDataKeyElement(Of Guid)(DefectCategoryIDDescriptor, Sub(x As DataKey(Of Guid), valueFromDatabase As DataKeyElement(Of Guid)) x.Element1 = valueFromDatabase)
        ' The loader writes backing fields directly, so loading skips trimming, validation and
        ' change notifications.
        loadBuilder.AddColumn(NameDescriptor, Sub(x As DefectCategory, valueFromDatabase As String) x.m_Name = valueFromDatabase)
        loadBuilder.AddColumn(IsActiveDescriptor, Sub(x As DefectCategory, valueFromDatabase As Boolean) x.m_IsActive = valueFromDatabase)
        loadBuilder.AddColumn(IsDefaultNewDescriptor, Sub(x As DefectCategory, valueFromDatabase As Boolean) x.m_IsDefaultNew = valueFromDatabase)
        loadBuilder.AddColumn(IsDefaultFromActivityDescriptor, Sub(x As DefectCategory, valueFromDatabase As Boolean) x.m_IsDefaultFromActivity = valueFromDatabase)
        ' Type is read as an Integer and cast to the enum. Any integer is accepted unchecked.
        loadBuilder.AddColumn(TypeDescriptor, Sub(x As DefectCategory, valueFromDatabase As Integer) x.m_Type = CType(valueFromDatabase, DefectCategoryTypeEnum))
        Return loadBuilder.GetSelf
    End Function

    Private Shared s_AllDefectCategories As BusinessEntityCollection(Of DefectCategory)
    ''' <summary>
    ''' Returns the shared cache, which is loaded on the first call or when reload is True. A reload
    ''' refills the same collection instance, so anyone holding the earlier reference sees the new
    ''' contents. When sqlConn is Nothing, a connection is opened just for this load and sqlTrans is
    ''' ignored.
    ''' </summary>
    Public Shared Function Load(Optional sqlConn As SqlConnection = Nothing,
                                Optional sqlTrans As SqlTransaction = Nothing,
                                Optional reload As Boolean = False) _
                               As BusinessEntityCollection(Of DefectCategory)

        ' The Static preventer is shared by every call. It is keyed by the calling thread's
        ' managed ID.
        Static executionPreventer As New SimultanousExecutionPreventer

        ' Or evaluates both sides, but reload is a plain Boolean, so this only decides between
        ' returning the cache and loading.
        If Not (Object.Equals(s_AllDefectCategories, Nothing) Or reload) Then
            Return s_AllDefectCategories
        Else
            Using lock As SimultanousExecutionPreventer.SimultaneousExecutionSuppressor = _
                  executionPreventer.TryTakeLock(System.Threading.Thread.CurrentThread.ManagedThreadId())
                ' When the lock is not granted, the cache is returned in whatever state it is in.
                ' That is an empty list if it has never been created, or an incomplete list while
                ' another load is filling it.
                If lock Is Nothing Then
                    Return If(s_AllDefectCategories, New BusinessEntityCollection(Of DefectCategory))
                Else
                    Dim previousCategories As DefectCategory() = Nothing
                    If Object.Equals(s_AllDefectCategories, Nothing) Then
                        s_AllDefectCategories = New BusinessEntityCollection(Of DefectCategory)
                    Else
                        ' The old contents are copied before clearing so a failed reload can put
                        ' them back.
                        previousCategories = s_AllDefectCategories.ToArray()
                        s_AllDefectCategories.Clear()
                    End If

                    Dim sqlLoad As SqlLoadBuilderWithContext(Of DefectCategory) = GetLoadBuilder3g()
                    Try
                        If sqlConn Is Nothing Then
                            Using oneTimeSqlConn As SqlConnection = Connectivity.GetSqlConnection
                                oneTimeSqlConn.Open()
                                s_AllDefectCategories.AddRange(sqlLoad.Load(oneTimeSqlConn, Nothing))
                            End Using
                        Else
                            s_AllDefectCategories.AddRange(sqlLoad.Load(sqlConn, sqlTrans))
                        End If
                    Catch
                        ' On failure, a first load resets the cache to Nothing so the next call
                        ' tries again. A reload restores the earlier items into the same instance.
                        ' In both cases the exception is rethrown.
                        If previousCategories Is Nothing Then
                            s_AllDefectCategories = Nothing
                        Else
                            s_AllDefectCategories.Clear()
                            s_AllDefectCategories.AddRange(previousCategories)
                        End If
                        Throw
                    End Try
                    sqlLoad = Nothing
                End If

                Return s_AllDefectCategories
            End Using
        End If
    End Function

#End Region

    ''' <summary>
    ''' If the base check refuses, the function falls through and returns the Boolean default,
    ''' False. Otherwise deletion is allowed only while no activity references this category.
    ''' </summary>
    Public Overrides Function CanDeleteFromDatabase(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Boolean
        If MyBase.CanDeleteFromDatabase(sqlConn, sqlTrans) Then
            Return Not IsUsed(sqlConn, sqlTrans)
        End If
    End Function

    ''' <summary>
    ''' Looks for this category's PrimaryKey in the defect category column of dbo.JobActivity. It
    ''' uses a one-time connection when sqlConn is Nothing.
    ''' </summary>
    Public Function IsUsed(Optional sqlConn As SqlConnection = Nothing, Optional sqlTrans As SqlTransaction = Nothing) As Boolean
        ' Check if entity is used by checking if FK exists in tables
        If sqlConn Is Nothing Then
            Using oneTimeSqlConn As SqlConnection = Connectivity.GetSqlConnection
                oneTimeSqlConn.Open()
                Return DoesValueOccurInTable("JobActivity",
                                             DefectActivity.DefectCategoryDescriptor.DatabaseColumnName,
                                             Me.PrimaryKey,
                                             oneTimeSqlConn,
                                             Nothing,
                                             "dbo")
            End Using
        Else
            Return DoesValueOccurInTable("JobActivity",
                                         DefectActivity.DefectCategoryDescriptor.DatabaseColumnName,
                                         Me.PrimaryKey,
                                         sqlConn,
                                         sqlTrans,
                                         "dbo")
        End If
    End Function

    Protected Overloads Shared Function IsPropertyUsedInClass(propertyDescriptor As BusinessEntityPropertyDescriptor,
                                                              intent As IsPropertyUsedIntentEnum) As Boolean
        ' Reports the gateway-sync property as used by this class for every intent. All other
        ' descriptors are answered by the base class.
        If propertyDescriptor Is BusinessEntityBase.SynchronisedByGatewayDescriptor Then
            Return True
        Else
            Return OnSiteBusinessEntityBaseWithSavePattern.IsPropertyUsedInClass(propertyDescriptor, intent)
        End If
    End Function

    ''' <summary>
    ''' When the SynchronisedWithSapEcmZaldatecGateway option is on, every request is refused.
    ''' Otherwise, IsActive cannot be saved while the category is a default (new or from activity),
    ''' and neither default flag can be saved while it is inactive.
    ''' </summary>
    Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean
        If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then
            Return False
        ElseIf OnSiteBusinessEntityBase.Options.SynchronisedWithSapEcmZaldatecGateway Then
            Return False
        Else
            ' Only CanBeSaved requests are checked against the property name; other requests pass
            ' once the earlier checks succeed. For example, with IsDefaultNew True, a request to
            ' save IsActive is refused, so a default category cannot be deactivated.
            If permissionAssister.PermissionRequest = PermissionRequestEnum.CanBeSaved Then
                If String.Equals(permissionAssister.Name, IsActiveDescriptor.Name) AndAlso
                   (Me.IsDefaultNew Or Me.IsDefaultFromActivity) Then Return False
                If String.Equals(permissionAssister.Name, IsDefaultFromActivityDescriptor.Name) AndAlso
                   Not Me.IsActive Then Return False
                If String.Equals(permissionAssister.Name, IsDefaultNewDescriptor.Name) AndAlso
                   Not Me.IsActive Then Return False
            End If
        End If

        Return True
    End Function

    Public Overrides Sub Validate()
        MyBase.Validate()
        ' Name is validated again here because loading sets m_Name without going through the
        ' setter's validation.
        ValidateStringProperty(NameDescriptor, Me.Name)
    End Sub

#End Region


    Public Overloads Shared Function GetSortByNameAscending() As SortingSupporter(Of DefectCategory)
        Static s_SortByNameAscending As WeakReference
        Dim returnSorter As SortingSupporter(Of DefectCategory) = Nothing
        ' CompareExchange creates the WeakReference holder once, even if several threads arrive
        ' together.
        If s_SortByNameAscending Is Nothing Then System.Threading.Interlocked.CompareExchange(s_SortByNameAscending, New WeakReference(Nothing), Nothing)
        ' The weak reference lets the garbage collector reclaim the sorter, in which case a new
        ' one is created below.
        returnSorter = s_SortByNameAscending.Target
        If returnSorter Is Nothing Then
            returnSorter = SortingSupporter(Of DefectCategory).Create(NameDescriptor.Name, System.ComponentModel.ListSortDirection.Ascending)
            ' The sorter returned by StoreUnlessCached is the one handed back to the caller.
            returnSorter = StoreUnlessCached(s_SortByNameAscending, returnSorter)
        End If
        Return returnSorter
    End Function

End Class
