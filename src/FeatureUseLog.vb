' Records each use of a named feature by a user as one database row, and loads those rows back. A
' use is logged by building an entity through the public constructor and saving it, either in a
' transaction the shared method opens and commits or in one the caller supplies. Saving a new
' entity also registers an offline sync insert that runs on the same connection and transaction.
' Loading writes fields directly, so it skips the setters' trimming and change events.
Imports FenvoRix.Foundation

Public Class FeatureUseLog
  Inherits OnSiteBusinessEntityBaseWithSavePattern
  Implements OfflineSyncLog.IOfflineSynchronisable

#Region "Constructor"

  Private Sub New()
    ' Every instance starts stamped with the current local time, including ones the loader builds;
    ' the loader then replaces it with the stored value.
    m_UsageTime = DateTime.Now
  End Sub

  Public Sub New(ByVal featureName As String, ByVal usingUser As String)
    Me.New()
    m_Feature = featureName
    ' Blank or whitespace user names become "Unknown", so "  " is stored as "Unknown"; the feature
    ' name is stored as given, without the setter's trimming.
    m_UsingUser = If(usingUser.IsNullOrWhitespace, "Unknown", usingUser)
  End Sub

#End Region

#Region "Factory Methods"


#End Region

#Region "DataKey"


  ''' <summary>
  ''' The key is built from PrimaryKey, so a new entity's key holds the Guid generated there.
  ''' </summary>
  Protected Overrides Function GetNewDataKey() As DataKey

    Dim result As New DataKey(Of Guid)

    result.Element1 = result.GetNewElement(FeatureUseLogIDDescriptor, PrimaryKey)

    Return result
  End Function



#End Region

#Region "Properties"

  Public Shared ReadOnly FeatureUseLogIDDescriptor As BusinessEntityPropertyDescriptor
  Private m_FeatureUseLogID As Guid?
  <BusinessEntityPropertyDescriptor(Data.SqlDbType.UniqueIdentifier)>
  Public ReadOnly Property PrimaryKey As Guid Implements OfflineSyncLog.IOfflineSynchronisable.PrimaryKey
    <System.Diagnostics.DebuggerStepThrough()>
    Get
      ' The ID is resolved once and cached: an initialised data key supplies its Guid, otherwise a
      ' fresh Guid is made, and every later read returns that same value.
      If Not m_FeatureUseLogID.HasValue Then m_FeatureUseLogID = If(IsDataKeyInitialised(), GetDataKey(Of Guid).Element1.Value, Guid.NewGuid())
      Return m_FeatureUseLogID.Value
    End Get
  End Property
  Public Const FEATURE_USE_LOG_DATABASE_TABLE_NAME As String = "FeatureUseLogs"
  ''' <summary>
  ''' The same table name doubles as the offline sync table name through the interface.
  ''' </summary>
  Protected Overrides ReadOnly Property DatabaseTableName As String Implements OfflineSyncLog.IOfflineSynchronisable.OfflineSyncTableName
    Get
      Return FEATURE_USE_LOG_DATABASE_TABLE_NAME
    End Get
  End Property

  Public Shared ReadOnly FeatureDescriptor As BusinessEntityPropertyDescriptor
  Private m_Feature As String
  <BusinessEntityPropertyDescriptor(Data.SqlDbType.NVarChar)>
  Public Property Feature As String
    Get
      Return m_Feature
    End Get
    Set(value As String)
      ' Non-empty values are trimmed before comparing, so " Export " is stored as "Export" and
      ' setting "Export " afterwards raises no change event; Nothing and "" are kept as given.
      If Not value.IsNullOrEmpty Then value = value.Trim

      If Not Object.Equals(m_Feature, value) Then
        m_Feature = value
        OnPropertyChanged(FeatureDescriptor)
      End If
    End Set
  End Property

  Public Shared ReadOnly UsingUserDescriptor As BusinessEntityPropertyDescriptor
  Private m_UsingUser As String
  <BusinessEntityPropertyDescriptor(Data.SqlDbType.NVarChar)>
  Public Property UsingUser As String
    Get
      Return m_UsingUser
    End Get
    Set(value As String)
      If Not value.IsNullOrEmpty Then value = value.Trim

      If Not Object.Equals(m_UsingUser, value) Then
        m_UsingUser = value
        OnPropertyChanged(UsingUserDescriptor)
      End If
    End Set
  End Property

  Public Shared ReadOnly UsageTimeDescriptor As BusinessEntityPropertyDescriptor
  Private m_UsageTime As DateTime
  ''' <summary>
  ''' Stored in the UsageTimeUTC column through UTC date helpers on both save and load.
  ''' </summary>
  <BusinessEntityPropertyDescriptor(Data.SqlDbType.DateTime, DatabaseColumnName:="UsageTimeUTC")>
  Public Property UsageTime As DateTime
    Get
      Return m_UsageTime
    End Get
    Set(value As DateTime)
      If Not Date.Equals(m_UsageTime, value) Then
        m_UsageTime = value
        OnPropertyChanged(UsageTimeDescriptor)
      End If
    End Set
  End Property

#End Region

#Region "Business Logic"

  Public Shared Sub LogFeatureUsed(featureName As String, featureUser As String)

    ' If saving throws, Commit is never reached and disposing the uncommitted transaction rolls it
    ' back.
    Using sqlConn As Data.SqlClient.SqlConnection = Connectivity.GetSqlConnection
      sqlConn.Open()

      Using sqlTrans As Data.SqlClient.SqlTransaction = sqlConn.BeginTransaction

        LogFeatureUsed(featureName, featureUser, sqlConn, sqlTrans)

        sqlTrans.Commit()
      End Using
    End Using

  End Sub

  ''' <summary>
  ''' The caller owns the connection and transaction and must commit them.
  ''' </summary>
  Public Shared Sub LogFeatureUsed(featureName As String, featureUser As String, sqlConn As Data.SqlClient.SqlConnection, sqlTrans As Data.SqlClient.SqlTransaction)

    Dim featureUseLog As New FeatureUseLog(featureName, featureUser)
    featureUseLog.SaveEntity(sqlConn, sqlTrans)

  End Sub


#End Region

#Region "Load/Save"

  Protected Shared Function GetLoadBuilder() As SqlLoadBuilderWithContext(Of FeatureUseLog)

    Dim loadBuilder As SqlLoadBuilderWithContext(Of FeatureUseLog) = GetLoadBuilder3G(Of FeatureUseLog)()
    loadBuilder.DatabaseTable = FEATURE_USE_LOG_DATABASE_TABLE_NAME

    loadBuilder.GetAndSetEntityFactory(Of Guid)(Function() New FeatureUseLog, False).AddDataKeyElement(FeatureUseLogIDDescriptor, Sub(dataKey As DataKey(Of Guid), valueFromDatabase As DataKeyElement(Of Guid)) dataKey.Element1 = valueFromDatabase)

    ' These loaders assign fields directly, so stored values are neither trimmed nor reported as
    ' changes.
    loadBuilder.AddUtcDateColumn(UsageTimeDescriptor, Sub(entity As FeatureUseLog, x As Date?) entity.m_UsageTime = x)
    loadBuilder.AddColumn(Of String, FeatureUseLog)(FeatureDescriptor, Sub(entity As FeatureUseLog, x As String) entity.m_Feature = x)
    loadBuilder.AddColumn(Of String, FeatureUseLog)(UsingUserDescriptor, Sub(entity As FeatureUseLog, x As String) entity.m_UsingUser = x)

    Return loadBuilder.GetSelf()
  End Function

  Protected Overrides Function GetSaveBuilder() As SqlBuilder

    Dim result As SqlBuilder = MyBase.GetSaveBuilder

    result.AddColumn(FeatureUseLogIDDescriptor, PrimaryKey).IsPrimaryKeyColumn = True
    result.AddColumn(FeatureDescriptor, Feature)
    result.AddUtcDateColumn(UsageTimeDescriptor, UsageTime)
    result.AddColumn(UsingUserDescriptor, UsingUser)

    ' Only new entities add the sync step, so saving an already stored entity writes no further
    ' sync record.
    If PersistenceState = IPersistenceState.PersistenceStateEnum.New Then
      result.AddPreSaveFunction(Function(sqlConn As Data.SqlClient.SqlConnection, sqlTrans As Data.SqlClient.SqlTransaction) OfflineSyncLog.Insert(Me, OfflineSyncLog.ActionEnum.Insert, sqlConn, sqlTrans))
    End If

    Return result.GetSelf

  End Function

  Public Shared Function Load(sqlConn As Data.SqlClient.SqlConnection, Optional sqlTrans As Data.SqlClient.SqlTransaction = Nothing) As List(Of FeatureUseLog)

    ' Returns, as a list, the rows the builder selects, with no filter added here.
    Return GetLoadBuilder.Load(sqlConn, sqlTrans)

  End Function

#End Region



End Class
