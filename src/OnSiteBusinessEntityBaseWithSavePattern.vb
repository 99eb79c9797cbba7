' Gives on-site business entities created and last-updated audit stamps, and a save path that
' deletes, inserts or updates their rows. Stamps are filled lazily from the logged-in user and the
' local clock. The load builders write the loaded columns straight into the backing fields.
' GetSaveBuilder writes all four stamps for a new entity but only the last-updated pair for an
' existing one. Saving a collection first deletes each entity in its delete bucket, then saves
' each entity through SaveEntity. SaveEntity runs SaveAntecedences, then the entity's own row,
' then SaveDependencies, and adds up the counts each step returns.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Imports FenvoRix.Foundation

''' <summary>
''' Subclasses customise saving by overriding GetSaveBuilder, ShouldPersistEntityToDatabase,
''' SaveAntecedences, SaveDependencies, CanDeleteFromDatabase and the instance SaveDeleted.
''' </summary>
Public MustInherit Class OnSiteBusinessEntityBaseWithSavePattern
    Inherits OnSiteBusinessEntityBase

#Region " BusinessEntityPropertyDescriptors "

    ''' <summary>
    ''' Each descriptor is built from a lambda over the property, so it picks up the SQL type,
    ''' MaxLength and column name from that property's attribute. IsPropertyUsedInClass matches
    ''' these instances by reference, and the load and save builders use them to choose columns.
    ''' </summary>
    Public Shared ReadOnly CreatedByDescriptor As BusinessEntityPropertyDescriptor = _
        BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of OnSiteBusinessEntityBaseWithSavePattern, String)(Function(e As OnSiteBusinessEntityBaseWithSavePattern) e.CreatedBy)
    Public Shared ReadOnly CreatedOnDescriptor As BusinessEntityPropertyDescriptor = _
        BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of OnSiteBusinessEntityBaseWithSavePattern, Date)(Function(e As OnSiteBusinessEntityBaseWithSavePattern) e.CreatedOn)
    Public Shared ReadOnly LastUpdatedByDescriptor As BusinessEntityPropertyDescriptor = _
        BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of OnSiteBusinessEntityBaseWithSavePattern, String)(Function(e As OnSiteBusinessEntityBaseWithSavePattern) e.LastUpdatedBy)
    Public Shared ReadOnly LastUpdatedOnDescriptor As BusinessEntityPropertyDescriptor = _
        BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of OnSiteBusinessEntityBaseWithSavePattern, Date)(Function(e As OnSiteBusinessEntityBaseWithSavePattern) e.LastUpdatedOn)

#End Region

#Region " Fields "

    ''' <summary>
    ''' Nullable dates and Nothing strings mean "not set yet", which lets each getter tell when to
    ''' apply its lazy default.
    ''' </summary>
    Private m_CreatedBy As String
    Private m_CreatedOn As Nullable(Of Date)
    Protected m_LastUpdatedBy As String
    Protected m_LastUpdatedOn As Nullable(Of Date)

#End Region

#Region " Constructor "

    Protected Sub New()
        MyBase.New()
    End Sub

#End Region

#Region " Properties "

    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=50)> _
    Public ReadOnly Property CreatedBy() As String
        Get
            ' The first read fixes the value; later reads return the stored name even if the
            ' logged-in user changes. With no user the value is "System". Otherwise the name is
            ' trimmed, cut to MaxLength (50), and trimmed again in case the cut ends on a space; a
            ' 60-character name keeps its first 50 characters.
            If m_CreatedBy Is Nothing Then _
                m_CreatedBy = If(User.CurrentlyLoggedInUser Is Nothing, _
                                 "System", _
                                 Left(User.CurrentlyLoggedInUser.FullName.Trim, CreatedByDescriptor.MaxLength).Trim)
            Return m_CreatedBy
        End Get
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.DateTime, DatabaseColumnName:="CreatedOnUTC")> _
    Public Property CreatedOn() As Date
        Get
            ' An unset CreatedOn becomes the local time of its first read; the column is
            ' CreatedOnUTC, so GetSaveBuilder converts it through AddUtcDateColumn.
            If Not m_CreatedOn.HasValue Then _
                m_CreatedOn = Date.Now
            Return m_CreatedOn.Value
        End Get
        Set(ByVal pCreatedOn As Date)
            ' Outside loading this throws even when the value would not change.
            If Not IsLoading Then _
                Throw New InvalidOperationException("CreatedOn cannot be set unless object is loading.")
            If Not Nullable.Equals(m_CreatedOn, New Nullable(Of Date)(pCreatedOn)) Then
                m_CreatedOn = pCreatedOn
            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=50)> _
    Public Property LastUpdatedBy() As String
        Get
            ' The same lazy default as CreatedBy: "System" when no user is logged in, otherwise
            ' the trimmed full name cut to 50 characters.
            If m_LastUpdatedBy Is Nothing Then _
                m_LastUpdatedBy = If(User.CurrentlyLoggedInUser Is Nothing, _
                                 "System", _
                                 Left(User.CurrentlyLoggedInUser.FullName.Trim, CreatedByDescriptor.MaxLength).Trim)
            Return m_LastUpdatedBy
        End Get
        Set(ByVal pLastUpdatedBy As String)
            ' Trimming before the comparison means a value that differs only by surrounding spaces
            ' counts as no change and raises no notification.
            If Not String.IsNullOrEmpty(pLastUpdatedBy) Then pLastUpdatedBy = pLastUpdatedBy.Trim

            If Not String.Equals(m_LastUpdatedBy, pLastUpdatedBy) Then
                ' The value is truncated after the comparison, then validated, and then the change
                ' is announced.
                m_LastUpdatedBy = Left(pLastUpdatedBy, LastUpdatedByDescriptor.MaxLength)
                ValidateStringProperty(LastUpdatedByDescriptor, m_LastUpdatedBy)
                OnPropertyChanged(LastUpdatedByDescriptor)
            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.DateTime, DatabaseColumnName:="LastUpdatedOnUTC")> _
    Public Property LastUpdatedOn() As Date
        Get
            ' An unset LastUpdatedOn becomes the local time of its first read, so a new entity
            ' saved without an explicit value is stamped at save time.
            If Not m_LastUpdatedOn.HasValue Then _
                m_LastUpdatedOn = Date.Now

            Return m_LastUpdatedOn.Value
        End Get
        Set(ByVal pLastUpdatedOn As Date)
            ' Do not throw exception here.  Sync needs to be able to
            ' set this value manually.
            If Not Equals(CObj(pLastUpdatedOn), CObj(m_LastUpdatedOn)) Then
                ' The setter has no loading check and raises a property-changed notification
                ' whenever the value differs.
                m_LastUpdatedOn = pLastUpdatedOn
                OnPropertyChanged(LastUpdatedOnDescriptor)
            End If
        End Set
    End Property

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Unlike the LastUpdatedBy setter, this does no truncation, no validation and no change
    ''' notification. Passing Nothing leaves the field unset, so the next read of CreatedBy applies
    ''' the lazy default again.
    ''' </summary>
    Public Sub SetCreatedByWhileLoading(ByVal createdBy As String)
        If Not IsLoading Then _
          Throw New InvalidOperationException("createdBy cannot be set unless object is loading.")

        If Not String.IsNullOrEmpty(createdBy) Then createdBy = createdBy.Trim

        If Not String.Equals(m_CreatedBy, createdBy) Then
            m_CreatedBy = createdBy
        End If
    End Sub

#End Region

#Region " Protected Methods "

    ''' <summary>
    ''' Each setter lambda writes the backing field directly, which bypasses the loading check on
    ''' CreatedOn and raises no change notifications. The created columns are marked OnlyLoadOnce.
    ''' CreatedOn is read through AddUtcDateColumn, while LastUpdatedOn is converted with
    ''' ToLocalTime in its lambda. SynchronisedByGateway is the only column assigned through its
    ''' property.
    ''' </summary>
    Public Shared Function GetLoadBuilder(Of TEntity As OnSiteBusinessEntityBaseWithSavePattern)() As NewOnSiteSqlLoadBuilder(Of TEntity)
        Dim loadBuilder As New NewOnSiteSqlLoadBuilder(Of TEntity)

        loadBuilder.AddColumn(CreatedByDescriptor, _
                                   Sub(e As TEntity, ValueFromDatabase As String)
                                       e.m_CreatedBy = ValueFromDatabase
                                   End Sub).OnlyLoadOnce = True
        loadBuilder.AddUtcDateColumn(CreatedOnDescriptor, _
                                      Sub(e As TEntity, ValueFromDatabase As Date?)
                                          e.m_CreatedOn = ValueFromDatabase
                                      End Sub).OnlyLoadOnce = True


        loadBuilder.AddColumn(LastUpdatedByDescriptor, _
                                   Sub(e As TEntity, ValueFromDatabase As String)
                                       e.m_LastUpdatedBy = ValueFromDatabase
                                   End Sub)
        loadBuilder.AddColumn(LastUpdatedOnDescriptor, _
                                    Sub(e As TEntity, ValueFromDatabase As Date)
                                        e.m_LastUpdatedOn = ValueFromDatabase.ToLocalTime
                                    End Sub)

        loadBuilder.AddColumn(SynchronisedByGatewayDescriptor, _
                              Sub(e As TEntity, ValueFromDatabase As GatewayApplicationEnum)
                                  e.SynchronisedByGateway = ValueFromDatabase
                              End Sub)
        Return loadBuilder _
                .GetSelf
    End Function

    ''' <summary>
    ''' Maps the same columns, with the same OnlyLoadOnce flags and time conversions, onto
    ''' SqlLoadBuilderWithContext. A column added to one builder must be added to the other as well,
    ''' or the two load paths will differ.
    ''' </summary>
    Protected Shared Function GetLoadBuilder3G(Of TEntity As OnSiteBusinessEntityBaseWithSavePattern)() As SqlLoadBuilderWithContext(Of TEntity)
        Dim loadBuilder As New SqlLoadBuilderWithContext(Of TEntity)

        loadBuilder.AddColumn(CreatedByDescriptor, _
                              Sub(e As TEntity, ValueFromDatabase As String)
                                  e.m_CreatedBy = ValueFromDatabase
                              End Sub).OnlyLoadOnce = True
        loadBuilder.AddUtcDateColumn(CreatedOnDescriptor, _
                                     Sub(e As TEntity, ValueFromDatabase As Date?)
                                         e.m_CreatedOn = ValueFromDatabase
                                     End Sub).OnlyLoadOnce = True


        loadBuilder.AddColumn(LastUpdatedByDescriptor, _
                              Sub(e As TEntity, ValueFromDatabase As String)
                                  e.m_LastUpdatedBy = ValueFromDatabase
                              End Sub)
        loadBuilder.AddColumn(LastUpdatedOnDescriptor, _
                              Sub(e As TEntity, ValueFromDatabase As Date)
                                  e.m_LastUpdatedOn = ValueFromDatabase.ToLocalTime
                              End Sub)

        loadBuilder.AddColumn(SynchronisedByGatewayDescriptor, _
                              Sub(e As TEntity, ValueFromDatabase As GatewayApplicationEnum)
                                  e.SynchronisedByGateway = ValueFromDatabase
                              End Sub)
        Return loadBuilder.GetSelf
    End Function

    ''' <summary>
    ''' Reading the stamp properties here triggers their lazy defaults, so any stamp still unset
    ''' takes the current user and time at this point. A new entity writes all four stamps and is
    ''' converted to UTC on the way out. Any other state writes only LastUpdatedBy and
    ''' LastUpdatedOn, which leaves the created columns untouched. Both branches add
    ''' SynchronisedByGateway.
    ''' </summary>
    Protected Overridable Function GetSaveBuilder() As Foundation.SqlBuilder
        Dim saveBuilder As Foundation.SqlBuilder = Nothing
        If PersistenceState = IPersistenceState.PersistenceStateEnum.[New] Then
            saveBuilder = New OnSiteSaveCreatedSqlBuilder(Me)
            saveBuilder.AddColumn(CreatedByDescriptor, Me.CreatedBy)
            saveBuilder.AddUtcDateColumn(CreatedOnDescriptor, Me.CreatedOn)
            saveBuilder.AddColumn(LastUpdatedByDescriptor, Me.LastUpdatedBy)
            saveBuilder.AddColumn(LastUpdatedOnDescriptor, Me.LastUpdatedOn.ToUniversalTime)
            ' After a new row is saved, the entity is registered with DataContext. The function
            ' returns 0.
            saveBuilder.AddPostSaveFunction(Function(sqlConn As SqlClient.SqlConnection, _
                                                     sqlTrans As SqlClient.SqlTransaction) As Integer
                                                DataContext.RegisterEntity(Of OnSiteBusinessEntityBaseWithSavePattern)(Me)
                                                Return 0
                                            End Function)
        Else
            saveBuilder = New OnSiteSaveModifiedSqlBuilder(Me)
            saveBuilder.AddColumn(LastUpdatedByDescriptor, Me.LastUpdatedBy)
            saveBuilder.AddColumn(LastUpdatedOnDescriptor, Me.LastUpdatedOn.ToUniversalTime)
        End If
        saveBuilder.AddColumn(SynchronisedByGatewayDescriptor, _
                              Me.SynchronisedByGateway)
        Return saveBuilder.GetSelf
    End Function

    ''' <summary>
    ''' Returning False skips this entity's own insert, update and delete. SaveAntecedences and
    ''' SaveDependencies still run in SaveEntity.
    ''' </summary>
    Protected Overridable Function ShouldPersistEntityToDatabase() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Deletions run before the remaining entities are saved, and their counts are added to the
    ''' total.
    ''' </summary>
    Public Shared Function Save(Of TEntity As OnSiteBusinessEntityBaseWithSavePattern)(ByVal entitiesToSave As BusinessEntityCollection(Of TEntity), _
                                                  ByVal sqlConn As System.Data.SqlClient.SqlConnection, _
                                                  Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        If entitiesToSave Is Nothing Then _
            Throw New ArgumentNullException("entitiesToSave", "Cannot save Business Entities while the Business Entity collection is nothing.")

        Dim count As Integer = 0
        'First, attempt to save all of the things that are marked for deletion.
        'Error out if we cannot delete something that we were supoosed to delete.
        count += SaveDeleted(Of TEntity)(entitiesToSave, sqlConn, sqlTrans)

        count += SaveEntities(Of TEntity)(entitiesToSave, sqlConn, sqlTrans)

        Return count
    End Function

    Public Shared Function Save(Of TEntity As OnSiteBusinessEntityBaseWithSavePattern)(ByVal entitiesToSave As PersistedList(Of TEntity), _
                                                 ByVal sqlConn As System.Data.SqlClient.SqlConnection, _
                                                 Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        If entitiesToSave Is Nothing Then _
           Throw New ArgumentNullException("entitiesToSave", "Cannot save Business Entities while the Business Entity collection is nothing.")

        Dim count As Integer = 0
        'First, attempt to save all of the things that are marked for deletion.
        'Error out if we cannot delete something that we were supoosed to delete.
        count += entitiesToSave.DeleteBucket.Sum(Function(x) SaveDeleted(x, sqlConn, sqlTrans))
        count += SaveEntities(Of TEntity)(entitiesToSave, sqlConn, sqlTrans)
        Return count
    End Function

    ''' <summary>
    ''' A call made while IsSaving is already set returns 0 and does no work, which stops re-entrant
    ''' saves when related entities save each other.
    ''' </summary>
    Public Function SaveEntity(ByVal sqlConn As SqlClient.SqlConnection, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        If IsSaving Then
            Return 0
        End If

        BeginSaveEntity()

        Dim count As Integer = 0

        count += SaveAntecedences(sqlConn, sqlTrans)

        ' A Clean entity writes no row but still runs SaveAntecedences and SaveDependencies. For
        ' example, an unchanged parent with one changed child returns only what SaveDependencies
        ' reports.
        If ShouldPersistEntityToDatabase And _
            PersistenceState <> IPersistenceState.PersistenceStateEnum.Clean Then
            ' UpdateDatabase targets DatabaseTableName on the caller's connection and transaction,
            ' so the caller controls commit and rollback.
            count += GetSaveBuilder.UpdateDatabase(Me.DatabaseTableName, _
                                                   sqlConn, _
                                                   sqlTrans)
        End If

        count += SaveDependencies(sqlConn, sqlTrans)

        Return count
    End Function

    Public Shared Function SaveEntities(Of TEntity As OnSiteBusinessEntityBaseWithSavePattern)(ByVal entitiesToSave As IEnumerable(Of TEntity), _
                                                  ByVal sqlConn As System.Data.SqlClient.SqlConnection, _
                                                  Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Dim count As Integer = 0
        ' Entities are saved in enumeration order, and each SaveEntity result is added to the
        ' total.
        For Each entityToSave As TEntity In entitiesToSave
            count += entityToSave.SaveEntity(sqlConn, _
                                            sqlTrans)
        Next
        Return count
    End Function

    ''' <summary>
    ''' This hook runs before the entity's own row is written; by default it saves nothing and
    ''' returns 0.
    ''' </summary>
    Protected Overridable Function SaveAntecedences(ByVal sqlConn As SqlClient.SqlConnection, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Return 0
    End Function

    ''' <summary>
    ''' This hook runs after the entity's own row is written; by default it saves nothing and
    ''' returns 0.
    ''' </summary>
    Protected Overridable Function SaveDependencies(ByVal sqlConn As SqlClient.SqlConnection, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Return 0
    End Function

    Public Shared Function SaveDeleted(Of TEntity As OnSiteBusinessEntityBaseWithSavePattern)(ByVal entitiesToSave As BusinessEntityCollection(Of TEntity), _
                                                   ByVal sqlConn As System.Data.SqlClient.SqlConnection, _
                                                   Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        If entitiesToSave Is Nothing Then _
            Throw New ArgumentNullException("entitiesToSave", "Cannot save Business Entities while the Business Entity collection is nothing.")
        Dim count As Integer = 0

        ' When HasDeletedEntities is False, the loop is skipped and the method returns 0.
        If entitiesToSave.HasDeletedEntities Then
            For Each entityToSave As TEntity In entitiesToSave.DeleteBucket
                count += SaveDeleted(entityToSave, sqlConn, sqlTrans)
            Next
        End If

        Return count
    End Function

    Public Shared Function SaveDeleted(Of TEntity As OnSiteBusinessEntityBaseWithSavePattern)(ByVal entitiesToSave As PersistedList(Of TEntity), _
                                                  ByVal sqlConn As System.Data.SqlClient.SqlConnection, _
                                                  Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        If entitiesToSave Is Nothing Then _
            Throw New ArgumentNullException("entitiesToSave", "Cannot save Business Entities while the Business Entity collection is nothing.")
        Dim count As Integer = 0

        If entitiesToSave.HasDeletedEntities Then
            For Each entityToSave As TEntity In entitiesToSave.DeleteBucket
                count += SaveDeleted(entityToSave, sqlConn, sqlTrans)
            Next
        End If
        Return count
    End Function

    ''' <summary>
    ''' An entity that is already saving, or whose CanDeleteFromDatabase returns False, is skipped
    ''' with 0 rather than raising an error. Otherwise BeginSaveEntity is called before the
    ''' overridable instance SaveDeleted runs.
    ''' </summary>
    Protected Shared Function SaveDeleted(ByVal entityToSave As OnSiteBusinessEntityBaseWithSavePattern, _
                                         ByVal sqlConn As System.Data.SqlClient.SqlConnection, _
                                         Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        If entityToSave.IsSaving OrElse _
           Not entityToSave.CanDeleteFromDatabase(sqlConn, sqlTrans) Then
            Return 0
        End If
        entityToSave.BeginSaveEntity()
        Return entityToSave.SaveDeleted(sqlConn, sqlTrans)
    End Function

    ''' <summary>
    ''' By default every entity may be deleted. An override can query the database through the
    ''' connection and transaction it is given.
    ''' </summary>
    Public Overridable Function CanDeleteFromDatabase(ByVal sqlConn As SqlClient.SqlConnection, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Opens a separate connection, which the Using block disposes, so the check runs outside any
    ''' caller's transaction.
    ''' </summary>
    Public Function CanDeleteFromDatabase() As Boolean
        Using sqlConn As SqlConnection = Connectivity.GetSqlConnection
            sqlConn.Open()
            Return Me.CanDeleteFromDatabase(sqlConn)
        End Using
    End Function

    Protected Overridable Function SaveDeleted(ByVal sqlConn As SqlClient.SqlConnection, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Dim count As Integer = 0
        If ShouldPersistEntityToDatabase Then
            Using sqlComm As New SqlCommand
                sqlComm.Connection = sqlConn
                sqlComm.Transaction = sqlTrans
                sqlComm.CommandTimeout = Connectivity.QueryTimeout
                Dim keyElements As List(Of Foundation.DataKeyElement) = DataKey.GetElements.ToList
                Dim deleteString As New StringBuilder(64)
                deleteString.Append("DELETE FROM ").AppendLine(DatabaseTableName)
                deleteString.Append("WHERE ")
                For Each keyProperty As Foundation.DataKeyElement In keyElements
                    deleteString.AppendFormat("@{0} = {0}", keyProperty.PropertyDescriptor.DatabaseColumnName)
                    sqlComm.Parameters.AddDescriptor(keyProperty.PropertyDescriptor).Value = keyProperty.GetValue
                    ' Checking for the last element by reference stops a trailing " AND " from
                    ' being appended after the final key.
                    If keyProperty IsNot keyElements.Last Then deleteString.Append(" AND ")
                Next
                sqlComm.CommandText = deleteString.ToString
                count += sqlComm.ExecuteNonQuery
            End Using
            ' Offline-synchronisable entities also get a Delete entry logged on the same
            ' connection and transaction, and its result is added to the count.
            If TypeOf Me Is OfflineSyncLog.IOfflineSynchronisable Then
                count += OfflineSyncLog.Insert(CType(Me, OfflineSyncLog.IOfflineSynchronisable), OfflineSyncLog.ActionEnum.Delete, sqlConn, sqlTrans)
            End If
        End If
        Return count
    End Function

    ''' <summary>
    ''' Shadows the base check: the four audit descriptors always report False, and every other
    ''' descriptor defers to BusinessEntityBase with the same intent.
    ''' </summary>
    Protected Shared Shadows Function IsPropertyUsedInClass(ByVal propertyDescriptor As BusinessEntityPropertyDescriptor, ByVal intent As BusinessEntityBase.IsPropertyUsedIntentEnum) As Boolean

        If propertyDescriptor Is CreatedByDescriptor Then
            Return False
        ElseIf propertyDescriptor Is CreatedOnDescriptor Then
            Return False
        ElseIf propertyDescriptor Is LastUpdatedByDescriptor Then
            Return False
        ElseIf propertyDescriptor Is LastUpdatedOnDescriptor Then
            Return False
        End If

        Return BusinessEntityBase.IsPropertyUsedInClass(propertyDescriptor, intent)
    End Function

#End Region

End Class
