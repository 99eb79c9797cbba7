' Maps a template ID to a reference string, stored in the HiaContractsOnlineMapping table as a
' document template reference. Loading first reads all services into a dictionary keyed by primary
' key, which the inherited load builder receives. The builder then fills the two fields directly
' from each row. TemplateId can be set only while the entity is in the Created state, and both
' columns are written only when a created entity is saved.
Imports System.Data.SqlClient
Imports FenvoRix.Foundation

Public Class HiaContractsOnlineMapping
  Inherits DocumentTemplateReference

  Public Const HIA_CONTRACTS_ONLINE_MAPPING_DATABASE_TABLE As String = "HiaContractsOnlineMapping"

  ''' <summary>
  ''' Template ID
  ''' </summary>
  Private m_TemplateId As Integer

  ''' <summary>
  ''' The unique reference for this Hia Contracts Online Mapping item
  ''' </summary>
  Private m_Reference As String = String.Empty


  Public Shared ReadOnly TemplateIdDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of HiaContractsOnlineMapping, Integer)(Function(hcom) hcom.TemplateId)
  Public Shared ReadOnly ReferenceDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of HiaContractsOnlineMapping, String)(Function(hcom) hcom.Reference)


  <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
  Public Property TemplateId As Integer
    <DebuggerStepThrough()>
    Get
      Return m_TemplateId
    End Get
    Set(ByVal value As Integer)
      ' Any state other than Created throws, so a loaded mapping's template ID cannot be changed
      ' through this setter.
      If PersistenceState <> IPersistenceState.PersistenceStateEnum.Created Then
        Throw New Exception("Cannot set String when PersistenceState <> Created")
      End If
      m_TemplateId = value
    End Set
  End Property


  <BusinessEntityPropertyDescriptor(SqlDbType.VarChar, MaxLength:=512)>
  Public Property Reference As String
    <DebuggerStepThrough()>
    Get
      Return m_Reference
    End Get
    Set(ByVal value As String)
      ' Changes raise events and are validated against the 512-character limit in any persistence
      ' state. GetSaveBuilder, however, adds this column only for created entities.
      If Not String.Equals(value, m_Reference) Then

        OnPropertyChanging()
        m_Reference = value

        ValidateStringProperty(ReferenceDescriptor, m_Reference)
        OnPropertyChanged(ReferenceDescriptor)
      End If
    End Set
  End Property


  Protected Overrides ReadOnly Property DatabaseTableName As String
    Get
      Return HIA_CONTRACTS_ONLINE_MAPPING_DATABASE_TABLE
    End Get
  End Property


  Protected Overrides Function GetSaveBuilder() As SqlBuilder
    Dim sqlBuilder As SqlBuilder = MyBase.GetSaveBuilder
    ' Columns are added only for a new row. For any other state, the builder holds only what the
    ' base class adds.
    If PersistenceState = IPersistenceState.PersistenceStateEnum.Created Then
      sqlBuilder.AddColumn(TemplateIdDescriptor, TemplateId)

      sqlBuilder.AddColumn(ReferenceDescriptor, Reference)
    End If

    Return sqlBuilder.GetSelf()
  End Function


  Public Shared Function Load(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As List(Of HiaContractsOnlineMapping)
    ' Services are loaded on the same connection and transaction. ToDictionary throws if two
    ' services share a primary key.
    Dim servicesList As List(Of Service) = Service.Load(sqlConn, sqlTrans)
    Dim servicesDictionary As Dictionary(Of Guid, Service) = servicesList.ToDictionary(Function(s) s.PrimaryKey)

    Dim loadBuilder As SqlLoadBuilderWithContext(Of HiaContractsOnlineMapping) = GetLoadBuilder(Of HiaContractsOnlineMapping)(servicesDictionary, Function() New HiaContractsOnlineMapping)
    loadBuilder.DatabaseTable = HIA_CONTRACTS_ONLINE_MAPPING_DATABASE_TABLE

    ' Fields are assigned directly, so loading bypasses the TemplateId state check and raises no
    ' change events.
    loadBuilder.AddColumn(TemplateIdDescriptor, Sub(r As HiaContractsOnlineMapping, valueFromDatabase As Integer) r.m_TemplateId = valueFromDatabase)

    loadBuilder.AddColumn(ReferenceDescriptor, Sub(r As HiaContractsOnlineMapping, valueFromDatabase As String) r.m_Reference = valueFromDatabase)

    Return loadBuilder.Load(sqlConn, sqlTrans)
  End Function

  ''' <summary>
  ''' Reports the inherited DocumentTemplateReference.ReferenceDescriptor as unused, since this
  ''' class declares its own ReferenceDescriptor with the same name. Every other descriptor is
  ''' passed to OnSiteBusinessEntityBaseWithSavePattern's check.
  ''' </summary>
  Protected Shared Shadows Function IsPropertyUsedInClass(propertyDescriptor As BusinessEntityPropertyDescriptor, intent As BusinessEntityBase.IsPropertyUsedIntentEnum) As Boolean
    If propertyDescriptor Is DocumentTemplateReference.ReferenceDescriptor Then
      Return False
    Else
      Return OnSiteBusinessEntityBaseWithSavePattern.IsPropertyUsedInClass(propertyDescriptor, intent)
    End If
  End Function

End Class
