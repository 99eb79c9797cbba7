' SystemControl is a customisable control entity stored in the SystemControl table and keyed by a
' pair of strings, a class name and a field name. The two key parts come from the generic data key
' and have shared property descriptors: the save builder marks them as primary key columns, and
' the load factory uses them to fill each new entity's key. The pair also names a property of
' another entity, and DataValidationDescriptor turns it into that property's descriptor. The
' business rules add one check to the base class: a write to the Label is refused.
Imports FenvoRix.Foundation
Imports System.Data.SqlClient
Imports FenvoRix.OnSiteBusinessEntities.OnSiteBusinessEntityBase
Imports System.Linq.Expressions
Imports FenvoRix.Foundation.BusinessEntityBase
Imports FenvoRix.Foundation.PermissionAssister

Public Class SystemControl
    Inherits CustomisableControl

    Public Const SYSTEM_CONTROL_DATABASE_TABLE As String = "SystemControl"

    ' ====================================================================================================
    '   Members that Implement Data Key
    ' ====================================================================================================

#Region "Data Key Properties"

    <BusinessEntityPropertyDescriptor(SqlDbType.VarChar)>
    Public ReadOnly Property ClassName As String
        <DebuggerStepThrough>
        Get
            ' ClassName is Element1 and FieldName is Element2 of the two-string data key. This
            ' order must match the setters in Load.
            Return GetDataKey(Of String, String)().Element1.Value
        End Get
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.VarChar)>
    Public ReadOnly Property FieldName As String
        <DebuggerStepThrough>
        Get
            Return GetDataKey(Of String, String)().Element2.Value
        End Get
    End Property

#End Region

#Region "Data Key Property Descriptors"

    Public Shared ReadOnly ClassNameDescriptor As BusinessEntityPropertyDescriptor = _
        GetPropertyDescriptor(Of SystemControl, String)(Function(sc) sc.ClassName)

    Public Shared ReadOnly FieldNameDescriptor As BusinessEntityPropertyDescriptor = _
        GetPropertyDescriptor(Of SystemControl, String)(Function(sc) sc.FieldName)

#End Region

    Public Overrides ReadOnly Property DataValidationDescriptor As BusinessEntityPropertyDescriptor
        Get
            ' In VB a Static local in an instance member is kept per instance. The descriptor is
            ' resolved from this entity's ClassName and FieldName on first read and reused after
            ' that.
            Static propertyDescriptor As BusinessEntityPropertyDescriptor =
                BusinessEntityPropertyDescriptor.GetPropertyDescriptorFromTypeAndPropertyName(GetBusinessEntityTypeFromString(ClassName), FieldName)
            Return propertyDescriptor
        End Get
    End Property

    Private Shared Function GetBusinessEntityTypeFromString(typeName As String) As Type
        ' This Static local is in a Shared function, so one map serves the whole class and is
        ' built on the first call. It holds every type in the base class's assembly that derives
        ' from OnSiteBusinessEntityBase, keyed by simple name. IsSubclassOf leaves out the base
        ' type itself. Two subclasses with the same simple name would make ToDictionary throw.
        Static typeNameMap As Dictionary(Of String, Type) = _
            (From t As Type In GetType(OnSiteBusinessEntityBase).Assembly.GetTypes() Where t.IsSubclassOf(GetType(OnSiteBusinessEntityBase))).ToDictionary(Function(type) _
                                                                                             type.Name)
        ' A class name with no matching subclass throws KeyNotFoundException here, and that
        ' exception surfaces through DataValidationDescriptor.
        Return typeNameMap(typeName)
    End Function

    ' ====================================================================================================
    '   Entity Save, Load or Delete What Business Rules Need
    ' ====================================================================================================

#Region "Entity Save, Load or Delete What Business Rules Need"

    Protected Overrides ReadOnly Property DatabaseTableName As String
        Get
            Return SYSTEM_CONTROL_DATABASE_TABLE
        End Get
    End Property

    Protected Overrides Function ShouldPersistEntityToDatabase() As Boolean
        ' Saved in every state except Clean, where nothing needs writing.
        Return Me.PersistenceState <> IPersistenceState.PersistenceStateEnum.Clean
    End Function

    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        Dim sqlBuilder As SqlBuilder = MyBase.GetSaveBuilder()

        ' Both key columns are added after the base columns and flagged as primary key. A saved
        ' row is therefore matched on the composite (ClassName, FieldName).
        sqlBuilder.AddColumn(ClassNameDescriptor, ClassName).IsPrimaryKeyColumn = True
        sqlBuilder.AddColumn(FieldNameDescriptor, FieldName).IsPrimaryKeyColumn = True

        Return sqlBuilder.GetSelf()
    End Function

    Public Shared Function Load(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) _
        As List(Of SystemControl)

        Dim sqlBuilder As SqlLoadBuilderWithContext(Of SystemControl) = GetLoadBuilder(Of SystemControl)()

        sqlBuilder.DatabaseTable = SYSTEM_CONTROL_DATABASE_TABLE

        ' The factory builds a fresh SystemControl for each loaded row, and the two setters below
        ' fill its key from the matching columns.
        With sqlBuilder.GetAndSetEntityFactory(Of String, String)(Function() New SystemControl(), True)
            .AddDataKeyElement(ClassNameDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element1 = _
                                                       valueFromDatabase)
            .AddDataKeyElement(FieldNameDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element2 = _
                                                       valueFromDatabase)
        End With

        Return sqlBuilder.Load(sqlConn, sqlTrans)
    End Function

    ''' <summary>
    ''' Shadows hides the base Shared method instead of overriding it. A call made through the
    ''' CustomisableControl name still reaches the base version.
    ''' </summary>
    Protected Shared Shadows Function IsPropertyUsedInClass(propertyDescriptor As BusinessEntityPropertyDescriptor,
        intent As IsPropertyUsedIntentEnum) As Boolean

        Dim result As Boolean

        If propertyDescriptor Is BusinessRequirementDescriptor Then
            ' Special case for database populations. Business requirement not applicable for System Controls.
            result = True
        Else
            result = CustomisableControl.IsPropertyUsedInClass(propertyDescriptor, intent)
        End If

        Return result
    End Function

#End Region

    ' ====================================================================================================
    '   Business Rules
    ' ====================================================================================================

#Region "Business Rules"

    Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean
        ' The base rules must pass first. If they fail, the Label check below never runs.
        If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then Return False

        ' Check that the Label is not edited in a System Control which is used for business logic, not user dialogue presentation.
        If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Write) Then
            ' The DirectCast assumes every write request comes with a PropertyPermissionAssister,
            ' and it throws if another kind arrives. For example, a write whose Name equals
            ' LabelDescriptor.Name is refused, while a write to any other property name passes.
            If DirectCast(permissionAssister, PropertyPermissionAssister).Name = LabelDescriptor.Name Then Return False
        End If

        Return True
    End Function

#End Region

End Class
