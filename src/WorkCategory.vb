' Maps a work category to the "WorkCategory" table as a Guid key plus a description of up to 250
' characters. Loading goes through GetLoadBuilder, which creates each instance and fills its data
' key and Description from the row. Saving writes the same two columns, with the key column
' flagged as primary. IsUsed reports whether any ServiceType row refers to this key. Permission
' checks add an offline veto on top of the base rules.
Imports FenvoRix.Foundation

Public Class WorkCategory
  Inherits OnSiteBusinessEntityBaseWithSavePattern
  Implements Foundation.IPrimaryKey(Of Guid)

  Public Const WORK_TYPE_DATABASE_TABLE As String = "WorkCategory"

  ' Required by the graph for the interface implementation
  Public Shared ReadOnly WorkCategoryIDDescriptor As Foundation.BusinessEntityPropertyDescriptor = New Foundation.BusinessEntityPropertyDescriptor(GetType(WorkCategory), "WorkCategoryID", GetType(Object))

#Region " Land ~~Refinable properties~~ "

  Private m_WorkTypeID As Nullable(Of Guid)
  <Foundation.BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)> _
  Public ReadOnly Property PrimaryKey As Guid Implements Foundation.IPrimaryKey(Of Guid).PrimaryKey
    Get
      ' The key is cached on first read and then stays fixed. A loaded entity takes it from its
      ' data key. A new entity gets a fresh Guid, so the key built by GetNewDataKey and the one
      ' written by GetSaveBuilder match.
      If Not m_WorkTypeID.HasValue Then
        m_WorkTypeID = If(IsDataKeyInitialised, GetDataKey(Of Guid).Element1.Value, Guid.NewGuid)
      End If
      Return m_WorkTypeID.Value
    End Get
  End Property

  Public Shared ReadOnly DescriptionDescriptor As Foundation.BusinessEntityPropertyDescriptor = New Foundation.BusinessEntityPropertyDescriptor(GetType(WorkCategory), "Description", GetType(String))
  Private m_Description As String
  <Foundation.BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=250)> _
  Public Property Description As String
    Get
      Return Me.m_Description
    End Get
    Set(ByVal value As String)
      ' String.Equals handles Nothing on either side, so notification fires only on a real change.
      ' Nothing and an empty string count as different values.
      If Not String.Equals(value, Me.m_Description) Then
        Me.m_Description = value
        Me.OnPropertyChanged(DescriptionDescriptor)
      End If
    End Set
  End Property

  Public Overrides Function GetAlias() As String
    ' The alias is the raw Description, so it is Nothing when no description has been set.
    Return Me.Description
  End Function

#End Region ' Land ~~Refinable properties~~

#Region " Refinable Core "

  Protected ReadOnly Overrides Property DatabaseTableName As String
    Get
      Return WORK_TYPE_DATABASE_TABLE
    End Get
  End Property

  ' Required by the graph
  Protected Overrides Function GetNewDataKey() As Foundation.DataKey
    Dim returnValue As New Foundation.DataKey(Of Guid)
    ' Reading PrimaryKey here triggers the lazy Guid generation for an unsaved entity.
    returnValue.Element1 = returnValue.GetNewElement(WorkCategoryIDDescriptor, Me.PrimaryKey)
    Return returnValue
  End Function

#End Region ' Refinable Core

#Region " Loading "

  ' Required by the graph
  Protected Shared Function GetLoadBuilder() As Foundation.SqlLoadBuilderWithContext(Of WorkCategory)
    Dim returnValue As Foundation.SqlLoadBuilderWithContext(Of WorkCategory) = GetLoadBuilder3G(Of WorkCategory)()
    returnValue.DatabaseTable = WORK_TYPE_DATABASE_TABLE
    ' The key lambda stores the database value in Element1. PrimaryKey later reads it back through
    ' GetDataKey once IsDataKeyInitialised is true.
    returnValue.GetAndSetEntityFactory(Of Guid)(Function() New WorkCategory, True) _
           .AddDataKeyElement(Of Guid)(WorkCategoryIDDescriptor, Sub(key, ByVal valueFromDatabase) key.Element1 = valueFromDatabase)
    returnValue.AddColumn(Of String, WorkCategory)(DescriptionDescriptor, Sub(w, valueFromDatabase) w.Description = valueFromDatabase)
    Return returnValue.GetSelf()
  End Function

#End Region ' Loading

#Region " Select Statement "

  Protected Overrides Function GetSaveBuilder() As Foundation.SqlBuilder
    Dim returnValue As SqlBuilder = MyBase.GetSaveBuilder()
    ' Flagging the key column as primary lets the base builder tell the key column apart from the
    ' updatable Description.
    returnValue.AddColumn(WorkCategoryIDDescriptor, Me.PrimaryKey).IsPrimaryKeyColumn = True
    returnValue.AddColumn(DescriptionDescriptor, Me.Description)
    Return returnValue.GetSelf
  End Function

#End Region ' Select Statement

  Public Shared Function Load(ByVal sqlConn As SqlClient.SqlConnection, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As List(Of WorkCategory)
    Return GetLoadBuilder.Load(sqlConn, sqlTrans)
  End Function

#Region " IsUsed "

  ''' <summary>
  ''' Returns a value indicating whether there are any Service Type items that are linked to this Work Category.
  ''' </summary>
  ''' <returns>Returns <c>True</c> if there are any Service Type items that are linked to this item.</returns>
  Public Function IsUsed(ByVal sqlConn As SqlClient.SqlConnection, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As Boolean
    ' The column name comes from ServiceType's descriptor, so a renamed column is still matched.
    ' The result is True when any ServiceType row holds this key, which makes IsUsed a dependency
    ' check.
    Return DependencyInTable(sqlConn, sqlTrans, "ServiceType", ServiceType.WorkCategoryDescriptor.DatabaseColumnName)
  End Function

  Private Function DependencyInTable(ByVal sqlConn As SqlClient.SqlConnection, ByVal sqlTrans As SqlClient.SqlTransaction, ByVal tableName As String, ByVal fieldName As String) As Boolean
    Return OnSiteBusinessEntityBase.DoesValueOccurInTable(tableName, fieldName, Me.PrimaryKey, sqlConn, sqlTrans, "dbo")
  End Function

#End Region ' IsUsed

#Region " Rules "

  Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As Foundation.PermissionAssister) As Boolean
    ' Base rules are checked first. Being offline then denies every request type, whether create,
    ' read, set or delete.
    If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then Return False
    If OnSiteBusinessEntityBase.Connectivity.IsOffline Then Return False
    Return True
  End Function

#End Region ' Rules

End Class
