' Represents one recipient of a message: a message and user pair, used as the composite key, with
' acknowledged and opened dates, stored as rows of the MessageAlertRecipient table. GetLoadBuilder
' builds entities from rows through the private constructor. It resolves the message from a
' dictionary the caller supplies and the user from the shared user index, and registers each
' recipient with its message. Inserts and updates go through GetSaveBuilder and deletes through
' SaveDeleted. Each of these also writes an OfflineSyncLog entry for the same pair on the same
' connection and transaction.
Imports FenvoRix.Foundation

Public Class MessageRecipient
  Inherits OnSiteBusinessEntityBaseWithSavePattern


  ' *************************************************************************************************************
  ' Member variables
  ' *************************************************************************************************************
  Private m_Message As Message
  Private m_User As User
  Private m_AcknowledgedDate As Date
  Private m_OpenedDate As Date


  ' *************************************************************************************************************
  ' Constants
  ' *************************************************************************************************************
  Public Const MESSAGE_ALERT_RECIPIENT_DATABASE_TABLE As String = "MessageAlertRecipient"

  ' *************************************************************************************************************
  ' Property Descriptors
  ' *************************************************************************************************************
  Public Shared ReadOnly MessageIDDescriptor As BusinessEntityPropertyDescriptor = Message.MessageIDDescriptor
  ''' <summary>
  ''' Descriptor of the Recipient property, whose RecipientID column is used for the key, the load
  ''' mapping and the delete statement.
  ''' </summary>
  Public Shared ReadOnly MessageRecipientDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of MessageRecipient, User)(Function(mr) mr.Recipient)
  Public Shared ReadOnly AcknowledgedDateDescriptor As BusinessEntityPropertyDescriptor
  Public Shared ReadOnly OpenedDateDescriptor As BusinessEntityPropertyDescriptor


  ' ***************************************************************************************************
  ' Constructors
  ' ***************************************************************************************************
  Private Sub New()
    ' Used by GetLoadBuilder, whose column setters fill the fields after construction.
    MyBase.New()
  End Sub

  Public Sub New(passedUser As User, passedMessage As Message)
    MyBase.New()
    m_User = passedUser
    m_Message = passedMessage
  End Sub


  ' ******************************************************************************************************
  ' Properties
  ' ******************************************************************************************************

  Protected Overrides Function GetNewDataKey() As Foundation.DataKey
    ' The key pairs the message with the recipient, in that order, matching the two primary key
    ' columns written on save.
    Dim pk As New Foundation.DataKey(Of Message, User)
    pk.Element1 = pk.GetNewElement(MessageIDDescriptor, Message)
    pk.Element2 = pk.GetNewElement(MessageRecipientDescriptor, Recipient)
    Return pk
  End Function

  ' The MessageID is a part of the composite primary key.
  ' The database contains a column named MessageID.  
  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
  Public ReadOnly Property Message As Message
    <DebuggerStepThrough()> Get
      Return m_Message
    End Get
  End Property

  ' The RecipientID is a part of the composite primary key.  
  ' The database contains a column named RecipientID
  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="RecipientID")>
  Public ReadOnly Property Recipient As User
    <DebuggerStepThrough()> Get
      Return m_User
    End Get
  End Property


  ' This is the date/time that this alert was acknowledged.
  <BusinessEntityPropertyDescriptor(SqlDbType.DateTime, DatabaseColumnName:="AcknowledgeDate", IsNullable:=True)>
  Public Property AcknowledgedDate As Date
    <DebuggerStepThrough()> Get
      Return m_AcknowledgedDate
    End Get
    Set(value As Date)
      ' Date cannot be null, so Date.MinValue marks a missing acknowledgement: it is saved as
      ' NULL, and a NULL read back becomes MinValue again.
      If value <> m_AcknowledgedDate Then
        OnPropertyChanging()
        m_AcknowledgedDate = value
        OnPropertyChanged(AcknowledgedDateDescriptor, BusinessEntityBase.PropertyChangeBehaviourEnum.Normal)
      End If
    End Set
  End Property


  <BusinessEntityPropertyDescriptor(SqlDbType.DateTime, IsNullable:=True)>
  Public Property OpenedDate As Date
    <DebuggerStepThrough()> Get
      Return m_OpenedDate
    End Get
    Set(value As Date)
      ' The opened date only changes on a recipient that has been saved or is being loaded; on a
      ' new, unsaved recipient the assignment is dropped without notice.
      If value <> m_OpenedDate And (PersistenceState <> IPersistenceState.PersistenceStateEnum.New Or IsLoading) Then
        OnPropertyChanging()
        m_OpenedDate = value
        OnPropertyChanged(OpenedDateDescriptor, BusinessEntityBase.PropertyChangeBehaviourEnum.Normal)
      End If
    End Set
  End Property

  Public ReadOnly Property [MessageRecipientFullName] As String
    Get
      Return Me.Recipient.FullName
    End Get
  End Property

  Protected Overrides ReadOnly Property DatabaseTableName As String
    Get
      Return MESSAGE_ALERT_RECIPIENT_DATABASE_TABLE
    End Get
  End Property


  ' Determines if the message recipient should actually be inserted.
  Private Function CanRecipientBeInserted(sqlConn As SqlClient.SqlConnection, sqlTrans As SqlClient.SqlTransaction) As Boolean
    Dim sqlString As System.Text.StringBuilder

    ' While the parent message is still New, no row for this pair can exist yet, so no query is
    ' needed.
    If m_Message.PersistenceState = IPersistenceState.PersistenceStateEnum.New Then
      Return True
    End If

    sqlString = New System.Text.StringBuilder(128)
    sqlString.Append("SELECT COUNT(*) FROM Message m INNER JOIN ")
    sqlString.Append("                     MessageAlertRecipient mar ON m.MessageID = mar.MessageID AND ")
    sqlString.Append("                                                  m.MessageID = @MessageId AND ")
    sqlString.Append("                                                  mar.RecipientID = @RecipientID")
    Using sqlComm As New SqlClient.SqlCommand(sqlString.ToString, sqlConn, sqlTrans)
      sqlComm.Parameters.AddDescriptor(Message.MessageIDDescriptor).Value = m_Message.MessageID
      sqlComm.Parameters.AddDescriptor(MessageRecipientDescriptor).Value = m_User.UserID
      ' Returns True only when no MessageAlertRecipient row joined to its Message row exists for
      ' this message and recipient; for example, a count of 1 returns False.
      Return CType(sqlComm.ExecuteScalar, Integer) = 0
    End Using
  End Function


  Public Overloads Shared Function GetLoadBuilder(Of TMessageControlMessage As Message)(messageDict As IDictionary(Of Guid, TMessageControlMessage)) As NewSqlLoadBuilder(Of MessageRecipient)
    Dim builder As NewOnSiteSqlLoadBuilder(Of MessageRecipient) = GetLoadBuilder(Of MessageRecipient)()
    ' The user index is fetched once per builder call and read by every row's recipient setter.
    Dim usersDict As IDictionary(Of Guid, User) = User.AllUsers.GuidIndex
    With builder
      ' Rows are materialised through the private constructor, leaving the fields to the column
      ' setters below.
      .BusinessEntityConstructorFunction = Function() New MessageRecipient()
      .SqlTable = MESSAGE_ALERT_RECIPIENT_DATABASE_TABLE
      .AddColumn(Of MessageRecipient, Guid)( _
        Message.MessageIDDescriptor, _
        Sub(mr, ValueFromDatabase)
          ' Every loaded MessageID must be a key of messageDict, because a missing key makes the
          ' indexer throw; the recipient is then added to that message's MessageRecipients.
          mr.m_Message = messageDict(ValueFromDatabase)
          mr.m_Message.MessageRecipients.AddFromDataBase(mr)
        End Sub)
      ' A NULL date column becomes Date.MinValue through GetValueOrDefault, and the same holds for
      ' the opened date below.
      .AddColumn(Of MessageRecipient, DateTime?)( _
        AcknowledgedDateDescriptor, _
        Sub(mr, ValueFromDatabase) mr.m_AcknowledgedDate = ValueFromDatabase.GetValueOrDefault())
      .AddColumn(Of MessageRecipient, DateTime?)( _
        OpenedDateDescriptor, _
        Sub(mr, ValueFromDatabase) mr.m_OpenedDate = ValueFromDatabase.GetValueOrDefault())
      .AddColumn(Of MessageRecipient, Guid)( _
        MessageRecipientDescriptor, _
        Sub(mr, ValueFromDatabase) usersDict.TryGetValue(ValueFromDatabase, mr.m_User))
    End With
    Return builder
  End Function


  ' ****************************************************************************************************************************
  ' Saving 
  ' ****************************************************************************************************************************
  Protected Overrides Function GetSaveBuilder() As SqlBuilder
    Dim saveBuilder As SqlBuilder
    saveBuilder = MyBase.GetSaveBuilder()
    ' Both key columns are read from the referenced user and message, so m_User and m_Message must
    ' be set before saving.
    saveBuilder.AddColumn(MessageRecipientDescriptor, m_User.UserID).IsPrimaryKeyColumn = True
    saveBuilder.AddColumn(MessageIDDescriptor, m_Message.MessageID).IsPrimaryKeyColumn = True
    ' MinValue dates are written as NULL, matching the NULL-to-MinValue mapping used on load.
    saveBuilder.AddColumn(AcknowledgedDateDescriptor, AcknowledgedDate).SaveDateTimeMinValueAsNull = True
    saveBuilder.AddColumn(OpenedDateDescriptor, OpenedDate).SaveDateTimeMinValueAsNull = True

    ' The post-save step reads PersistenceState when it runs, logging an Insert for a New
    ' recipient and an Update otherwise, inside the same connection and transaction.
    saveBuilder.AddPostSaveFunction(Function(sqlConn, sqlTrans)
                                      Return OfflineSyncLog.InsertMessageRecipient(m_Message, Me, If(PersistenceState = IPersistenceState.PersistenceStateEnum.New, OfflineSyncLog.ActionEnum.Insert, OfflineSyncLog.ActionEnum.Update), sqlConn, sqlTrans)
                                    End Function)
    Return saveBuilder.GetSelf()
  End Function


  Protected Overrides Function SaveDeleted(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
    Dim qty As Integer = 0
    ' The column names come from the descriptors; with RecipientID and MessageID this gives DELETE
    ' FROM [MessageAlertRecipient] WHERE RecipientID = @RecipientID AND MessageID = @MessageID.
    Dim sqlString As String = String.Format("DELETE FROM [{0}] WHERE {1} = @{1} AND {2} = @{2}", _
                                             MESSAGE_ALERT_RECIPIENT_DATABASE_TABLE, _
                                             MessageRecipientDescriptor.DatabaseColumnName, _
                                             Message.MessageIDDescriptor.DatabaseColumnName)
    Using sqlComm As New SqlClient.SqlCommand(sqlString, sqlConn, sqlTrans)
      sqlComm.CommandTimeout = Connectivity.QueryTimeout
      sqlComm.Parameters.AddDescriptor(MessageRecipientDescriptor).Value = m_User.UserID
      sqlComm.Parameters.AddDescriptor(Message.MessageIDDescriptor).Value = m_Message.MessageID
      ' The returned count adds the sync log result to the deleted rows, so one deleted row plus a
      ' log result of 1 gives 2.
      qty += sqlComm.ExecuteNonQuery
    End Using
    ' Add to OfflineSyncLog
    qty += OfflineSyncLog.InsertMessageRecipient(m_Message, Me, OfflineSyncLog.ActionEnum.Delete, sqlConn, sqlTrans)
    Return qty
  End Function

  Private Function SaveModified(sqlConn As SqlClient.SqlConnection, sqlTrans As SqlClient.SqlTransaction) As Integer
    Dim qty As Integer = 0
    ' Only a Modified recipient is written; any other state returns 0 without touching the
    ' database.
    If PersistenceState = IPersistenceState.PersistenceStateEnum.Modified Then
      Dim osSqlUpdate As OnSiteSaveModifiedSqlBuilder
      osSqlUpdate = New OnSiteSaveModifiedSqlBuilder(Me)
      osSqlUpdate.AddPrimaryKey(MessageRecipientDescriptor, m_User.UserID)
      osSqlUpdate.AddPrimaryKey(Message.MessageIDDescriptor, m_Message.MessageID)
      osSqlUpdate.AddColumn(AcknowledgedDateDescriptor, AcknowledgedDate).SaveDateTimeMinValueAsNull = True
      osSqlUpdate.AddColumn(OpenedDateDescriptor, OpenedDate).SaveDateTimeMinValueAsNull = True
      ' The update is keyed on both primary key columns and writes only the two dates, and a sync
      ' log Update entry follows it.
      qty += osSqlUpdate.UpdateDatabase(MESSAGE_ALERT_RECIPIENT_DATABASE_TABLE, sqlConn, sqlTrans)
      osSqlUpdate = Nothing
      qty += OfflineSyncLog.InsertMessageRecipient(m_Message, Me, OfflineSyncLog.ActionEnum.Update, sqlConn, sqlTrans)
    End If
    Return qty
  End Function

End Class
