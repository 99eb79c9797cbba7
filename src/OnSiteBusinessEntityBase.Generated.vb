' Provides the shared base for the on-site business entities. It checks whether rows exist in a
' table, exposes one process-wide options object, and answers create, delete, edit and view
' permission questions for the currently logged-in user. It also attaches Address sub-objects to
' their parent entity. InitialiseAddress and EnsureAddressIsLateLoaded both supply a candidate
' address to AssignAddress. AssignAddress publishes that address into the caller's field at most
' once, even across threads, and then relays the address's later changes to the parent as changes
' of the parent's address property.
Option Explicit On
Option Strict On

Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Linq.Expressions
Imports System.Text
Imports System.Threading
Imports FenvoRix.Foundation

''' <summary>
''' All the OSC Business Entities will derive from this Business Entity.
''' </summary>
''' <remarks>
''' This Business Entity does not have a Table.
''' </remarks>
Partial Public MustInherit Class OnSiteBusinessEntityBase
    Inherits BusinessEntityBase

#Region "Database Helpers"

    Public Shared Shadows Function DoesValueOccurInTable(ByVal databaseTableName As String, ByVal columnNamesAndValues As IEnumerable(Of (columnName As String, columnValue As Object)), ByVal sqlConn As SqlConnection, ByVal Optional sqlTrans As SqlTransaction = Nothing, ByVal Optional sqlSchema As String = "dbo") As Boolean
        Dim sql As New StringBuilder(128)
        sql.Append("SELECT COUNT(*) WHERE EXISTS(SELECT TOP 1 NULL FROM <Schema>.<DatabaseTable> WHERE <Conditions>)")
        sql.Replace("<DatabaseTable>", databaseTableName)
        sql.Replace("<Schema>", sqlSchema)
        ' The conditions are materialised once so that the names written into the SQL text and the
        ' parameter values added below come from the same enumeration, in the same order.
        Dim conditions As List(Of (columnName As String, columnValue As Object)) = columnNamesAndValues.ToList()
        ' For example, the pairs ("Code", "A") and ("Active", True) become "Code=@p0 AND
        ' Active=@p1".
        sql.Replace("<Conditions>", String.Join(" AND ", conditions.Select(Function(i, index) $"{i.columnName}=@p{index}")))
        Using sqlCmd As New SqlCommand(sql.ToString, sqlConn, sqlTrans)
            For index As Integer = 0 To conditions.Count - 1
                ' A Nothing value is sent as DBNull.Value because SqlClient treats a parameter
                ' whose Value is Nothing as not supplied.
                sqlCmd.Parameters.AddWithValue("@p" & index, If(conditions(index).columnValue, DBNull.Value))
            Next
            ' The scalar result is 0 or 1, so any non-zero value means a match was found.
            Return CInt(sqlCmd.ExecuteScalar) <> 0
        End Using
    End Function

    ''' <summary>
    ''' Wraps a single column and value into a one-element condition list and uses the
    ''' multi-condition overload.
    ''' </summary>
    Public Shared Shadows Function DoesValueOccurInTable(ByVal databaseTableName As String, ByVal columnName As String, ByVal fieldValue As Object, ByVal sqlConn As SqlConnection, ByVal Optional sqlTrans As SqlTransaction = Nothing, ByVal Optional sqlSchema As String = "dbo") As Boolean
        Return DoesValueOccurInTable(databaseTableName, New (columnName As String, columnValue As Object)() {(columnName, fieldValue)}, sqlConn, sqlTrans, sqlSchema)
    End Function

#End Region

#Region "BusinessEntityOptions"

    Partial Public Class OnSiteBusinessEntityBaseOptions
        Inherits BusinessEntityBaseOptions
    End Class

    Partial Protected Class OnSiteSqlLoadBuilder(Of TBusinessEntity As BusinessEntityBase)
        Inherits BusinessEntityBase.SqlLoadBuilder(Of TBusinessEntity)
    End Class

    ''' <summary>
    ''' The Static local is created on the first call and then reused, so every caller shares a
    ''' single options instance and its cached settings.
    ''' </summary>
    Public Shared Shadows Function Options() As OnSiteBusinessEntityBaseOptions
        Static s_BusinessEntityOptions As New OnSiteBusinessEntityBaseOptions
        Return s_BusinessEntityOptions
    End Function

#End Region

#Region "CsPermissionGroup"

    Protected Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' This method is sealed so that no derived entity can change it. Entity permissions are always
    ''' judged against the logged-in user's group, or against Nothing when no user is logged in.
    ''' </summary>
    Protected NotOverridable Overrides Function GetCalculatablePermissionGroup() As Foundation.CsPermissionGroup
        Return User.CurrentlyLoggedInUser?.PermissionGroup
    End Function

    ''' <summary>
    ''' Each of these four overloads uses the current user's permission group, which is Nothing when
    ''' no user is logged in, and forwards to the overload that takes an explicit group.
    ''' </summary>
    Public Shared Function CanCreateInstance(Of TBusinessEntity As OnSiteBusinessEntityBase)(ByVal businessEntity As TBusinessEntity) As Boolean
        Return CanCreateInstance(Of TBusinessEntity)(businessEntity, User.CurrentlyLoggedInUser?.PermissionGroup)
    End Function

    Public Shared Function CanDeleteInstance(Of TBusinessEntity As OnSiteBusinessEntityBase)(ByVal businessEntity As TBusinessEntity) As Boolean
        Return CanDeleteInstance(Of TBusinessEntity)(businessEntity, User.CurrentlyLoggedInUser?.PermissionGroup)
    End Function

    Public Shared Function CanEditInstance(Of TBusinessEntity As OnSiteBusinessEntityBase)(ByVal businessEntity As TBusinessEntity) As Boolean
        Return CanEditInstance(Of TBusinessEntity)(businessEntity, User.CurrentlyLoggedInUser?.PermissionGroup)
    End Function

    Public Shared Function CanViewInstance(Of TBusinessEntity As OnSiteBusinessEntityBase)(ByVal businessEntity As TBusinessEntity) As Boolean
        Return CanViewInstance(Of TBusinessEntity)(businessEntity, User.CurrentlyLoggedInUser?.PermissionGroup)
    End Function

    ''' <summary>
    ''' A Nothing entity is refused outright. Otherwise the decision belongs to the entity's own
    ''' CanCreateMe for the given group, and the delete, edit and view overloads below follow the
    ''' same pattern.
    ''' </summary>
    Public Shared Function CanCreateInstance(Of TBusinessEntity As OnSiteBusinessEntityBase)(ByVal businessEntity As TBusinessEntity, ByVal permissionGroup As Foundation.CsPermissionGroup) As Boolean
        If businessEntity Is Nothing Then
            Return False
        End If
        Return businessEntity.CanCreateMe(permissionGroup)
    End Function

    Public Shared Function CanDeleteInstance(Of TBusinessEntity As OnSiteBusinessEntityBase)(ByVal businessEntity As TBusinessEntity, ByVal permissionGroup As Foundation.CsPermissionGroup) As Boolean
        If businessEntity Is Nothing Then
            Return False
        End If
        Return businessEntity.CanDeleteMe(permissionGroup)
    End Function

    Public Shared Function CanEditInstance(Of TBusinessEntity As OnSiteBusinessEntityBase)(ByVal businessEntity As TBusinessEntity, ByVal permissionGroup As Foundation.CsPermissionGroup) As Boolean
        If businessEntity Is Nothing Then
            Return False
        End If
        Return businessEntity.CanEditMe(permissionGroup)
    End Function

    Public Shared Function CanViewInstance(Of TBusinessEntity As OnSiteBusinessEntityBase)(ByVal businessEntity As TBusinessEntity, ByVal permissionGroup As Foundation.CsPermissionGroup) As Boolean
        If businessEntity Is Nothing Then
            Return False
        End If
        Return businessEntity.CanViewMe(permissionGroup)
    End Function

    ''' <summary>
    ''' Passes the method expression straight through to the base class's CanAccessMethod check for
    ''' the given entity.
    ''' </summary>
    Public Shared Function CanAccessSharedMethod(ByVal businessEntity As BusinessEntityBase, ByVal methodLambda As Expression(Of Action)) As Boolean
        Return BusinessEntityBase.CanAccessMethod(businessEntity, methodLambda)
    End Function

#End Region

#Region "Email Settings"

    ''' <summary>
    ''' The validation rule comes from the Options domain code held in the shared options object, so
    ''' every entity uses the same rule.
    ''' </summary>
    Protected Overrides Function GetEmailValidationRule() As BusinessEntityBase.EmailValidationRuleEnum
        Return OnSiteBusinessEntityBase.Options.EmailValidationRule
    End Function

#End Region

#Region "Helper Methods"

    ''' <summary>
    ''' Validates the address as the entity's nullable property, treating an empty address as
    ''' missing. The address itself must not be Nothing.
    ''' </summary>
    Protected Sub ValidateAddressProperty(ByVal propertyDescriptor As BusinessEntityPropertyDescriptor, ByVal address As Address)
        ValidateNullableProperty(propertyDescriptor, address.IsEmpty)
    End Sub

    ''' <summary>
    ''' Only the base class's persisted data is cleared here. The connectivity object's
    ''' InvalidatePersistedData also clears users and sync groups.
    ''' </summary>
    Public Shared Shadows Sub InvalidatePersistedData()
        BusinessEntityBase.InvalidatePersistedData()
    End Sub

    ''' <summary>
    ''' Ensures that specified addressField is initialised only once after loading from the database
    ''' </summary>
    ''' <param name="addressParent">The parent of the address</param>
    ''' <param name="address">The address to be initialised</param>
    ''' <param name="getNewAddressFunction">The function which returns a new address ready to be loaded</param>
    ''' <param name="addressPropertyDescriptor">The property descriptor for the address</param>
    ''' <returns>True if and only if the address was loaded and initialised by this call</returns>
    Protected Shared Function InitialiseAddress(ByVal addressParent As OnSiteBusinessEntityBase, ByRef address As Address, ByVal getNewAddressFunction As Func(Of Address), ByVal addressPropertyDescriptor As BusinessEntityPropertyDescriptor) As Boolean
        ' The factory is called only when the field is still empty. The result then goes through
        ' AssignAddress, which performs the thread-safe publish.
        If address IsNot Nothing Then Return False
        Return AssignAddress(addressParent, address, getNewAddressFunction.Invoke(), addressPropertyDescriptor)
    End Function

    ''' <summary>
    ''' Ensure that a specified address field is late loaded and initialised only once
    ''' </summary>
    ''' <param name="addressParent">The parent of the address</param>
    ''' <param name="address">The address to be late loaded</param>
    ''' <param name="addressID">The address identifier</param>
    ''' <param name="getNewAddressFunction">The function which returns a new address ready to be loaded</param>
    ''' <param name="addressPropertyDescriptor">The property descriptor for the address</param>
    ''' <returns>True if and only if the address was loaded and initialised by this call</returns>
    Protected Shared Function EnsureAddressIsLateLoaded(ByVal addressParent As OnSiteBusinessEntityBase, ByRef address As Address, ByVal addressID As Guid?, ByVal getNewAddressFunction As Func(Of Address), ByVal addressPropertyDescriptor As BusinessEntityPropertyDescriptor, ByVal Optional sqlConn As SqlConnection = Nothing, ByVal Optional sqlTrans As SqlTransaction = Nothing) As Boolean
        ' When the field is already set, nothing is loaded. Otherwise, with an ID the address is
        ' read from the database, and without an ID a new blank address is created by the factory.
        If address IsNot Nothing Then Return False

        Dim loadedAddress As Address = Nothing
        If addressID IsNot Nothing Then
            ' When the caller supplies no connection, a temporary one is taken from Connectivity,
            ' which follows the current online or offline mode. It is opened for this single load
            ' and disposed afterwards.
            If sqlConn Is Nothing Then
                Using newSqlConn As SqlConnection = Connectivity.GetSqlConnection()
                    newSqlConn.Open()
                    loadedAddress = Address.LoadAddress(addressID.Value, getNewAddressFunction, newSqlConn, sqlTrans)
                End Using
            Else
                loadedAddress = Address.LoadAddress(addressID.Value, getNewAddressFunction, sqlConn, sqlTrans)
            End If
        Else
            loadedAddress = getNewAddressFunction.Invoke()
        End If

        Return AssignAddress(addressParent, address, loadedAddress, addressPropertyDescriptor)
    End Function

    ''' <summary>
    ''' Ensures that specified addressField is assigned only once
    ''' </summary>
    ''' <returns>True if and only if the address was assigned by this call</returns>
    Protected Shared Function AssignAddress(ByVal addressParent As OnSiteBusinessEntityBase, ByRef address As Address, ByVal newAddress As Address, ByVal addressPropertyDescriptor As BusinessEntityPropertyDescriptor) As Boolean
        ' The plain check is a cheap early exit. The CompareExchange below is what guarantees that
        ' only one caller fills the field when several threads race.
        If address IsNot Nothing Then Return False
        ' CompareExchange stores newAddress only if the field is still Nothing and returns the
        ' previous value. A non-Nothing return means another caller has already won, so this call
        ' attaches no handler and the handler can never be added twice.
        If Interlocked.CompareExchange(address, newAddress, Nothing) IsNot Nothing Then Return False
        ' While the parent is loading from the database, validation and change notification are
        ' skipped, so the load does not mark the parent as changed.
        If Not addressParent.IsLoading Then
            addressParent.ValidateAddressProperty(addressPropertyDescriptor, address)
            addressParent.OnPropertyChanged(addressPropertyDescriptor, PropertyChangeBehaviourEnum.DefaultBehaviour)
        End If
        ' The lambda captures the parent and the descriptor. Every later change on the address,
        ' unless the address itself is loading, revalidates the parent's address property and
        ' raises a change for it.
        AddHandler address.PropertyChanged, Sub(sender, eventArgs)
                                                Dim sendingAddress As Address = DirectCast(sender, Address)
                                                If Not sendingAddress.IsLoading Then
                                                    addressParent.ValidateAddressProperty(addressPropertyDescriptor, sendingAddress)
                                                    addressParent.OnPropertyChanged(addressPropertyDescriptor, PropertyChangeBehaviourEnum.DefaultBehaviour)
                                                End If
                                            End Sub
        Return True
    End Function


#End Region

#Region "Activity Enumerations"

    <Flags()> Public Enum ActiveStateEnum
        InActive = 0
        Active = 1
        All = 2
    End Enum

#End Region

End Class
