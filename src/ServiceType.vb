' Represents a service type record in the ServiceType table, with a Guid key, a trimmed
' description, an optional work category and a read-only system code. Loading goes through
' GetLoadBuilder, which maps each column onto the private fields and resolves work category IDs
' through a dictionary of WorkCategory entities. Saving goes through GetSaveBuilder, and deleting
' first removes the JobOrder rows that reference the type. Records with a system code are found by
' code, first among the entities already in DataContext and then in the database, and each one is
' cached per process in a Static local. Such records refuse Edit permission requests.
Imports System.ComponentModel
Imports System.Threading
Imports FenvoRix.Foundation
Imports FenvoRix.OnSiteBusinessEntities.Inspections

''' <summary>
''' Persisted entity keyed by a single Guid; a row with a non-empty SystemCode is treated as a
''' built-in type that cannot be edited.
''' </summary>
Public Class ServiceType
    Inherits OnSiteBusinessEntityBaseWithSavePattern
    Implements IPrimaryKey(Of Guid)

#Region " Constructors "
    ' No constructor
#End Region

#Region " Data Key "
    ''' <summary>
    ''' Builds the data key from PrimaryKey, so a new entity's key is the Guid that PrimaryKey
    ''' generates on first access.
    ''' </summary>
    Protected Overrides Function GetNewDataKey() As Foundation.DataKey
        Dim dataKey As New DataKey(Of Guid)
        dataKey.Element1 = dataKey.GetNewElement(ServiceTypeIDDescriptor, PrimaryKey)
        Return dataKey
    End Function
#End Region

#Region "Properties"
    Public Shared ReadOnly ServiceTypeIDDescriptor As BusinessEntityPropertyDescriptor
    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
    Public ReadOnly Property PrimaryKey As Guid Implements IPrimaryKey(Of Guid).PrimaryKey
        <DebuggerStepThrough>
        Get
            ' The key is resolved lazily and then cached: a loaded entity takes Element1 of its
            ' data key, and a new one gets a fresh Guid that stays the same for the life of the
            ' object.
            If m_ServiceTypeID Is Nothing Then
                m_ServiceTypeID = If(IsDataKeyInitialised, GetDataKey(Of Guid).Element1.Value, Guid.NewGuid)
            End If
            Return m_ServiceTypeID.Value
        End Get
    End Property
    Private m_ServiceTypeID As Guid?

    Public Shared ReadOnly DescriptionDescriptor As BusinessEntityPropertyDescriptor
    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=250)>
    Public Property Description As String
        <DebuggerStepThrough>
        Get
            Return m_Description
        End Get
        Set(value As String)
            ' Non-empty input is trimmed before the comparison, so assigning "Plumbing " when
            ' "Plumbing" is already stored raises no change; Nothing and empty strings are kept as
            ' given.
            If Not String.IsNullOrEmpty(value) Then value = value.Trim
            If Not String.Equals(value, m_Description) Then
                ' The changing notification is raised before the field changes, and validation
                ' runs on the stored value before the changed notification.
                OnPropertyChanging()
                m_Description = value
                ValidateStringProperty(DescriptionDescriptor, m_Description)
                OnPropertyChanged(DescriptionDescriptor, BusinessEntityBase.PropertyChangeBehaviourEnum.DoNotNotifyParent)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Starts empty rather than Nothing, so a new entity's Description is never Nothing until
    ''' something assigns it.
    ''' </summary>
    Private m_Description As String = String.Empty

    Public Shared ReadOnly SystemCodeDescriptor As BusinessEntityPropertyDescriptor
    <BusinessEntityPropertyDescriptor(SqlDbType.VarChar, MaxLength:=50, IsNullable:=True)>
    Public ReadOnly Property SystemCode As String
        <DebuggerStepThrough>
        Get
            Return m_SystemCode
        End Get
    End Property
    ''' <summary>
    ''' Assigned only by the load builder's column mapping, and this class adds no SystemCode column
    ''' to its save builder.
    ''' </summary>
    Private m_SystemCode As String

    Public Shared ReadOnly WorkCategoryDescriptor As BusinessEntityPropertyDescriptor
    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, IsNullable:=True, DatabaseColumnName:="WorkCategoryID")>
    Public Property WorkCategory As WorkCategory
        Get
            Return m_WorkCategory
        End Get
        Set(value As WorkCategory)
            If Not Object.Equals(m_WorkCategory, value) Then
                m_WorkCategory = value
                OnPropertyChanged(WorkCategoryDescriptor, PropertyChangeBehaviourEnum.DoNotNotifyParent)
            End If
        End Set
    End Property
    Private m_WorkCategory As WorkCategory

    Public Shared ReadOnly WorkCategoryDescriptionDescriptor As BusinessEntityPropertyDescriptor
    <BusinessEntityPropertyDescriptor>
    Public ReadOnly Property WorkCategoryDescription As String
        Get
            ' We discovered in production scenarios that a customer had deleted a WorkCategory while it was still in use.
            ' Therefore we used the null conditional operator to prevent this function failing with an exception.
            Return Me.WorkCategory?.Description  ' Ignore Visual Studio indication that this seems unnecessary.
        End Get
    End Property
#End Region

#Region "System Types"
    Public Shared Function GetAnyServiceType() As ServiceType
        ' Placeholder used for selection lists, never loaded from the database; it has no system
        ' code, so IsSystemType is False, and its key is a fresh Guid generated on first access
        ' and shared by every caller in the process.
        Static result As New ServiceType() With {.Description = " - - - Any Service Type - - - "}
        Return result
    End Function

    Public Shared Function GetNoServiceType() As ServiceType
        Static result As New ServiceType() With {.Description = " - - - No Service Type - - - "}
        Return result
    End Function

    Public Shared Function GetDefaultNewServiceType() As ServiceType
        ' Each system type is looked up once per process through its Static local and the same
        ' instance is returned afterwards.
        Static result As ServiceType = GetSystemServiceType("DefaultNew")
        Return result
    End Function

    Public Shared Function GetDefectServiceType() As ServiceType
        Static result As ServiceType = GetSystemServiceType("Defect")
        Return result
    End Function

    Public Shared Function GetStoppageServiceType() As ServiceType
        Static result As ServiceType = GetSystemServiceType("Stoppage (Not Set)")
        Return result
    End Function

    Public Shared Function GetStoppageNonReportableServiceType() As ServiceType
        Static result As ServiceType = GetSystemServiceType("Stoppage (Non-Reportable)")
        Return result
    End Function

    Public Shared Function GetStoppageClaimableIncludeEoTServiceType() As ServiceType
        Static result As ServiceType = GetSystemServiceType("Stoppage [Claimable (Include EoT)]")
        Return result
    End Function

    Public Shared Function GetStoppageClaimableNotIncludeEoTServiceType() As ServiceType
        Static result As ServiceType = GetSystemServiceType("Stoppage [Claimable (Not Include EoT)]")
        Return result
    End Function

    Private Shared Function GetSystemServiceType(systemCode As String) As ServiceType
        ' Entities already held in DataContext are searched first, so the database is queried only
        ' when none has this system code.
        Dim result As ServiceType = DataContext.GetEntities(Of ServiceType).
          FirstOrDefault(Function(st) st.SystemCode = systemCode)
        If result Is Nothing Then
            Using sqlConn As SqlClient.SqlConnection = Connectivity.GetSqlConnection()
                sqlConn.Open()
                Dim loadBldr = GetLoadBuilder(Of ServiceType)(sqlConn, Nothing, Nothing)
                ' The load is filtered to the system code, and Single throws
                ' InvalidOperationException if zero or several rows match.
                loadBldr.WhereBuilder.Where(SystemCodeDescriptor, Op.Equals, systemCode)
                result = loadBldr.Load(sqlConn, Nothing).Single
            End Using
        End If

        Return result
    End Function

    ''' <summary>
    ''' A type counts as a system type when its stored code is neither Nothing nor empty.
    ''' </summary>
    Public Function IsSystemType() As Boolean
        Return Not String.IsNullOrEmpty(m_SystemCode)
    End Function
#End Region

#Region "Data Access"
    Public Const SERVICE_TYPE_DATABASE_TABLE As String = "ServiceType"

    Protected Overrides ReadOnly Property DatabaseTableName As String
        Get
            Return SERVICE_TYPE_DATABASE_TABLE
        End Get
    End Property

    ''' <summary>
    ''' The work category dictionary is keyed by WorkCategory.PrimaryKey; when none is supplied and
    ''' the entity type loads WorkCategory, every work category is read on the same connection and
    ''' transaction.
    ''' </summary>
    Protected Shared Function GetLoadBuilder(Of TServiceType As {New, ServiceType})(sqlConn As SqlClient.SqlConnection,
                                                                                    Optional sqlTrans As SqlClient.SqlTransaction = Nothing,
                                                                                    Optional workCategoryDict As Dictionary(Of Guid, WorkCategory) = Nothing) _
        As SqlLoadBuilderWithContext(Of TServiceType)
        ' If work categories have not yet been loaded...load them now
        If workCategoryDict Is Nothing And BusinessEntityBase.IsPropertyUsedInClass(GetType(TServiceType), WorkCategoryDescriptor, BusinessEntityBase.IsPropertyUsedIntentEnum.Load) Then
            workCategoryDict = WorkCategory.Load(sqlConn, sqlTrans).ToDictionary(Function(wc) wc.PrimaryKey)
        End If

        ' Specify ServiceType columns to the SQL load builder
        Dim result = GetLoadBuilder3G(Of TServiceType)()
        result.DatabaseTable = SERVICE_TYPE_DATABASE_TABLE
        ' New entities come from the TServiceType factory, and the ID column fills Element1 of the
        ' data key, which PrimaryKey later reads.
        result.GetAndSetEntityFactory(Of Guid)(Function() New TServiceType, True).AddDataKeyElement(Of Guid)(ServiceTypeIDDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element1 = valueFromDatabase)
        ' The loader writes the private fields directly, so loading skips trimming, validation and
        ' change notifications.
        result.AddColumn(DescriptionDescriptor, Sub(st As TServiceType, valueFromDatabase As String) st.m_Description = valueFromDatabase)
        result.AddColumn(SystemCodeDescriptor, Sub(st As TServiceType, valueFromDatabase As String) st.m_SystemCode = valueFromDatabase)
        result.AddColumn(Of Guid?, TServiceType)(WorkCategoryDescriptor,
                                              Sub(st As TServiceType, valueFromDatabase As Guid?)
                                                  If valueFromDatabase IsNot Nothing Then
                                                      ' A null column leaves WorkCategory as Nothing; a
                                                      ' non-null ID must be present in the dictionary,
                                                      ' because the Dictionary indexer throws
                                                      ' KeyNotFoundException for a missing key.
                                                      st.m_WorkCategory = workCategoryDict(valueFromDatabase.Value)
                                                  End If
                                              End Sub)

        Return result.GetSelf
    End Function

    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        ' Get the base SQL SaveBuilder
        Dim result As SqlBuilder = MyBase.GetSaveBuilder()

        ' Specify our columns to the SQL save builder
        With result
            ' The ID column is marked as the primary key so the base builder can identify the row;
            ' WorkCategory is written as Nothing when no category is set.
            .AddColumn(ServiceTypeIDDescriptor, PrimaryKey).IsPrimaryKeyColumn = True
            .AddColumn(DescriptionDescriptor, Description)
            .AddColumn(WorkCategoryDescriptor, Me.WorkCategory?.PrimaryKey)
        End With

        Return result.GetSelf
    End Function

    Public Shared Function Load(sqlConn As SqlClient.SqlConnection,
                                 Optional sqlTrans As SqlClient.SqlTransaction = Nothing,
                                 Optional workCategories As IEnumerable(Of WorkCategory) = Nothing) As List(Of ServiceType)
        ' The lock holder is one Static instance shared by every call, and the current managed
        ' thread ID is passed to it when the lock is requested.
        Static lockHolder As New SimultanousExecutionPreventer(Nothing)
        Using suppressor = lockHolder.TryTakeLock(Thread.CurrentThread.ManagedThreadId)
            If suppressor Is Nothing Then
                ' If we are in this code, then the LoadLocation.ClientSideCache is specified and we need all entities for the screen
                ' to find required entities. It is possible that during this period, we will receive a callback when a new entity
                ' is loaded asynchronously. the result may be a StackOverflowException which we want to prevent.
                ' This code uses an InitializationLock to prevent this happening. Refer to the code that check for this situation
                ' in ScreenBase.LoadDataFromMultipleSources to find out when the lock is taken (during the load) and then uset (when
                ' the load completes
                Return DataContext.GetEntities(Of ServiceType).ToList
            Else
                ' Grab the latest ServiceType data from the database
                Return GetLoadBuilder(Of ServiceType)(sqlConn, sqlTrans, workCategories?.ToDictionary(Function(x) x.PrimaryKey)).Load(sqlConn, sqlTrans)
            End If
        End Using
    End Function

    Protected Overrides Function SaveDeleted(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Dim result As Integer = 0

        ' Delete JobOrders for the service type
        Using sqlCmd As New SqlClient.SqlCommand With {.Connection = sqlConn,
                                                       .Transaction = sqlTrans}
            ' The parameter takes its name and type from the ID descriptor and must match
            ' @ServiceTypeID in the command text.
            sqlCmd.Parameters.AddDescriptor(ServiceTypeIDDescriptor).Value = PrimaryKey
            sqlCmd.CommandText = "DELETE FROM JobOrder WHERE " & JobOrder.ServiceTypeIDDescriptor.DatabaseColumnName & " = @ServiceTypeID"
            ' Referencing JobOrder rows are removed before the base deletes the service type row,
            ' on the same connection and transaction, and the row counts are added together; for
            ' example, three job orders plus the service type row returns 4.
            result += sqlCmd.ExecuteNonQuery
        End Using

        ' Delete ServiceType
        result += MyBase.SaveDeleted(sqlConn, sqlTrans)

        Return result
    End Function

    Public Function IsUsed(sqlConn As SqlClient.SqlConnection,
                           Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Boolean
        ' The checks run in order and stop at the first table that references this key, so at most
        ' one database query is made after a match.
        If DependencyInTable(sqlConn, sqlTrans, "Service", Service.TypeDescriptor.DatabaseColumnName) Then
            Return True
        ElseIf DependencyInTable(sqlConn, sqlTrans, "ServiceProviderServiceType", ServiceProvider.ServiceTypeIDDescriptor.DatabaseColumnName) Then
            Return True
        ElseIf DependencyInTable(sqlConn, sqlTrans, "JobDatabuildOrder", JobDatabuildOrder.ServiceTypeDescriptor.DatabaseColumnName) Then
            Return True
        ElseIf DependencyInTable(sqlConn, sqlTrans, "JobActivity", DefectActivity.DefectTypeDescriptor.DatabaseColumnName) Then
            Return True
        ElseIf DependencyInTable(sqlConn, sqlTrans, "InspectionQuestionServiceType", InspectionQuestion.InspectionQuestionServiceTypeServiceTypeIDColumn.DatabaseColumnName) Then
            Return True
        ElseIf DependencyInJobOrder(sqlConn, sqlTrans) Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Function DependencyInTable(sqlConn As SqlClient.SqlConnection, sqlTrans As SqlClient.SqlTransaction, tableName As String, fieldName As String) As Boolean
        Return OnSiteBusinessEntityBase.DoesValueOccurInTable(tableName, fieldName, PrimaryKey, sqlConn, sqlTrans, "dbo")
    End Function

    Private Function DependencyInJobOrder(sqlConn As SqlClient.SqlConnection, sqlTrans As SqlClient.SqlTransaction) As Boolean
        Using sqlCmd = New SqlClient.SqlCommand With {.Connection = sqlConn, .Transaction = sqlTrans}
            ' SELECT COUNT(*) WHERE EXISTS returns 1 when at least one matching row exists and 0
            ' when none does; the join uses the OrderID column name on both tables.
            sqlCmd.CommandText = String.Format("SELECT COUNT(*) WHERE EXISTS (SELECT NULL FROM [{0}] INNER JOIN [{1}] On {2} = {3} WHERE {4} = @ServiceTypeID)",
                                               "JobOrder", "JobOrderDocument",
                                               "JobOrder." & JobOrder.OrderIDDescriptor.DatabaseColumnName,
                                               "JobOrderDocument." & JobOrder.OrderIDDescriptor.DatabaseColumnName,
                                               "JobOrder." & JobOrder.ServiceTypeIDDescriptor.DatabaseColumnName)
            sqlCmd.Parameters.Add("@ServiceTypeID", SqlDbType.UniqueIdentifier).Value = PrimaryKey
            Return CInt(sqlCmd.ExecuteScalar) <> 0
        End Using
    End Function
#End Region

#Region "Business Rules"
    Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean
        If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then
            Return False
        ElseIf permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Edit) AndAlso IsSystemType() Then
            Return False
        End If

        Return True
    End Function
#End Region

#Region "Validation Rules"
    Public Overrides Sub Validate()
        MyBase.Validate()
        ' Description is validated again here so that the rule also applies to loaded values,
        ' which bypass the property setter.
        ValidateStringProperty(DescriptionDescriptor, m_Description)
    End Sub
#End Region

#Region "Helpers"
    Public Shared Function GetComparerByServiceTypeID() As Foundation.CustomisableEqualityComparer(Of ServiceType)
        ' Two instances are equal when their primary keys match, whatever their other fields hold;
        ' one comparer instance is shared by every caller.
        Static result As New Foundation.CustomisableEqualityComparer(Of ServiceType)() With {
            .ValueEqualsFunction = Function(x, y) x.PrimaryKey = y.PrimaryKey,
            .GetHashCodeFunction = Function(obj) obj.PrimaryKey.GetHashCode()
        }
        Return result
    End Function
#End Region

#Region "Sorting"
    Public Shared Function GetSortByDescription() As SortingSupporter(Of ServiceType)
        ' Only a weak reference is kept, so the sorter can be garbage collected when no caller
        ' holds it, and it is then rebuilt on the next call.
        Static weakRefSortBy As New WeakReference(Nothing)

        Dim sortBy = CType(weakRefSortBy.Target, SortingSupporter(Of ServiceType))
        If sortBy Is Nothing Then
            sortBy = SortingSupporter(Of ServiceType).Create(DescriptionDescriptor.Name, ListSortDirection.Ascending)
            ' The instance returned by StoreUnlessCached is used instead of the one just built.
            sortBy = StoreUnlessCached(weakRefSortBy, sortBy)
        End If
        Return sortBy
    End Function
#End Region

End Class
