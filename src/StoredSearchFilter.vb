' Models a saved search filter as a persisted business entity: its owner, a name and description,
' default and sequence settings, and the restore expressions that hold the filter's stored values.
' Entities come from the static Load, which builds them through GetLoadBuilder, attaches their
' expressions and then ends loading on each. Saving writes the columns listed in GetSaveBuilder,
' saves child expressions in SaveDependencies and logs each save or delete to OfflineSyncLog. The
' inner expression collection keeps the private ExpressionIdentifierCache in step with its items,
' and GetValue, GetCollection and UpdateStoredValues read and extend expressions through that
' cache. Permission checks treat the two ActivitySearch identifiers specially whenever the
' logged-in user does not own the filter.
Imports System.Text
Imports System.ComponentModel
Imports FenvoRix.Foundation

Public Class StoredSearchFilter
    Inherits OnSiteBusinessEntityBaseWithSavePattern

    ''' <summary>
    ''' Table name shared by the load builder, the save builder through DatabaseTableName, and the
    ''' hand-built SELECT in GetIsMultiStoredSearchFilter.
    ''' </summary>
    Public Const STORED_SEARCH_FILTER_DATABASE_TABLE As String = "StoredSearchFilter"

    ''' <summary>
    ''' Nullable so StoredSearchFilterID can tell "not yet assigned" apart from an assigned value;
    ''' the loader writes it directly from the database column.
    ''' </summary>
    Private m_StoredSearchFilterID As Guid?
    ''' <summary>
    ''' Identifier, owner and multi-store flag sit in WriteOnce wrappers; the factories and Clone
    ''' set them in object initialisers, and the loader sets Identifier and
    ''' IsMultiStoredSearchFilter through their properties.
    ''' </summary>
    Private ReadOnly m_Identifier As New WriteOnce(Of Guid)
    Private ReadOnly m_FilterOwner As New WriteOnce(Of IPrimaryKey(Of Guid))
    Private ReadOnly m_IsMultiStoredSearchFilter As New WriteOnce(Of Boolean)

    Private m_Name As String
    Private m_Description As String
    Private m_IsDefaultSearch As Boolean
    Private m_Sequence As Integer?
    Private m_FilterOwnerType As FilterOwnerTypeEnum
    ''' <summary>
    ''' Created with Me as its parent so the collection can update this entity's
    ''' ExpressionIdentifierCache as items are inserted and removed.
    ''' </summary>
    Private m_StoredFilterRestoreExpressions As New StoredSearchFilterExpressions(Me)
    ''' <summary>
    ''' Link object between this filter and QuickFilterUser; IsQuickSearch tests whether that user's
    ''' QuickStoredSearchFilters holds it. It is Nothing whenever there is no quick filter user.
    ''' </summary>
    Private m_UserQuickStoredSearchFilter As UserQuickStoredSearchFilter

    ''' <summary>
    ''' Builds a filter that is not multi-store, for any owner type; no quick filter user is
    ''' attached.
    ''' </summary>
    Public Shared Function CreateNewSinglestoreSearch(identifier As Guid, owner As IPrimaryKey(Of Guid), ownerType As FilterOwnerTypeEnum) As StoredSearchFilter
        Return CreateNew(identifier, owner, False, ownerType)
    End Function

    ''' <summary>
    ''' Multi-store filters are always created with the User owner type, and the given user is
    ''' attached as QuickFilterUser, which also finds or creates the quick-filter link for this
    ''' filter.
    ''' </summary>
    Public Shared Function CreateNewMultistoreSearch(identifier As Guid, owner As IPrimaryKey(Of Guid), currentQuickFilterUser As User) As StoredSearchFilter
        Dim newStoredSearchFilter As StoredSearchFilter = CreateNew(identifier, owner, True, FilterOwnerTypeEnum.User)
        newStoredSearchFilter.QuickFilterUser = currentQuickFilterUser
        Return newStoredSearchFilter
    End Function

    ''' <summary>
    ''' Public constructor used by the factories and Clone; the owner type is fixed here because
    ''' FilterOwnerType has no setter.
    ''' </summary>
    Public Sub New(filterOwnerType As FilterOwnerTypeEnum)
        Me.New()
        m_FilterOwnerType = filterOwnerType
    End Sub

    ''' <summary>
    ''' Parameterless form is used only by the load factory, which sets the owner type afterwards
    ''' from its column.
    ''' </summary>
    Private Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Shared by both public factories so identifier, owner and the multi-store flag are assigned
    ''' in one place.
    ''' </summary>
    Private Shared Function CreateNew(identifier As Guid, owner As IPrimaryKey(Of Guid), isMultistoreSearch As Boolean, filterOwnerType As FilterOwnerTypeEnum) As StoredSearchFilter
        Return New StoredSearchFilter(filterOwnerType) With {.Identifier = identifier, .FilterOwner = owner, .IsMultiStoredSearchFilter = isMultistoreSearch}
    End Function

    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
    Public ReadOnly Property StoredSearchFilterID() As Guid
        Get
            ' The ID is chosen once and cached: a loaded or keyed entity takes the first data key
            ' element, otherwise a new Guid is generated. Later reads then return the same value,
            ' so the save builder, data key and quick-filter lookup all agree.
            If Not m_StoredSearchFilterID.HasValue Then
                m_StoredSearchFilterID = If(Me.IsDataKeyInitialised, Me.GetDataKey(Of Guid).Element1.Value, Guid.NewGuid)
            End If
            Return m_StoredSearchFilterID.Value
        End Get
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
    Public Property Identifier() As Guid
        Get
            Return m_Identifier.Value
        End Get
        Set(value As Guid)
            m_Identifier.Value = value
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
    Public Property FilterOwner() As IPrimaryKey(Of Guid)
        Get
            Return m_FilterOwner.Value
        End Get
        Set(value As IPrimaryKey(Of Guid))
            m_FilterOwner.Value = value
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
    Public Property IsMultiStoredSearchFilter() As Boolean
        Get
            Return m_IsMultiStoredSearchFilter.Value
        End Get
        Set(value As Boolean)
            m_IsMultiStoredSearchFilter.Value = value
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=100, IsNullable:=True)>
    Public Property Name() As String
        Get
            Return m_Name
        End Get
        Set(value As String)
            ' Non-empty input is trimmed before comparison, so "  Open jobs " is stored as "Open
            ' jobs", and setting "Open jobs" again afterwards raises no change. Nothing and "" are
            ' stored as given.
            If Not String.IsNullOrEmpty(value) Then
                value = value.Trim
            End If
            ' Validation and change notification run only when the trimmed value differs from the
            ' stored one.
            If Not String.Equals(value, m_Name) Then
                m_Name = value
                Me.ValidateStringProperty(NameDescriptor, Name)
                OnPropertyChanged(NameDescriptor, PropertyChangeBehaviourEnum.Default)
            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=250, IsNullable:=True)>
    Public Property Description() As String
        Get
            Return m_Description
        End Get
        Set(value As String)
            ' Same trimming and change rule as Name, checked against the Description descriptor.
            If Not String.IsNullOrEmpty(value) Then
                value = value.Trim
            End If
            If Not String.Equals(value, m_Description) Then
                m_Description = value
                Me.ValidateStringProperty(DescriptionDescriptor, Description)
                OnPropertyChanged(DescriptionDescriptor, PropertyChangeBehaviourEnum.Default)
            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
    Public Property IsDefaultSearch() As Boolean
        Get
            Return m_IsDefaultSearch
        End Get
        Set(value As Boolean)
            ' Selecting a filter as default is reported to its owning collection only when the
            ' value turns True and a collection is attached; turning it False only updates this
            ' entity and raises the change.
            If Not Object.Equals(m_IsDefaultSearch, value) Then
                m_IsDefaultSearch = value
                If CurrentStoredSearchFilterCollection IsNot Nothing And value Then
                    CurrentStoredSearchFilterCollection.SetDefaultStoredSearchFilter(Me)
                End If
                OnPropertyChanged(IsDefaultSearchDescriptor, PropertyChangeBehaviourEnum.Default)
            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.Int, IsNullable:=True)>
    Public Property Sequence() As Integer?
        Get
            Return m_Sequence
        End Get
        Set(value As Integer?)
            ' Object.Equals on the nullable values treats Nothing-to-Nothing as unchanged, so only
            ' a real change raises the notification.
            If Not Object.Equals(m_Sequence, value) Then
                m_Sequence = value
                OnPropertyChanged(SequenceDescriptor, PropertyChangeBehaviourEnum.Default)
            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
    Public ReadOnly Property FilterOwnerType() As FilterOwnerTypeEnum
        Get
            Return m_FilterOwnerType
        End Get
    End Property

    <BusinessEntityPropertyDescriptor>
    Public ReadOnly Property StoredFilterRestoreExpressions() As BusinessEntityCollection(Of StoredSearchFilterExpression)
        Get
            Return m_StoredFilterRestoreExpressions
        End Get
    End Property

    ''' <summary>
    ''' Set by the owning collection; IsDefaultSearch uses it to pass on default selection, and the
    ''' permission checks deny setting IsDefaultSearch or Sequence while it is Nothing.
    ''' </summary>
    Public Property CurrentStoredSearchFilterCollection As StoredSearchFilterCollection

    ''' <summary>
    ''' Fixed identifier that the permission retriever checks to pick special rename, sequence and
    ''' criteria permissions for filters not owned by the logged-in user.
    ''' </summary>
    Public Shared ReadOnly Property ActivitySearchCompanyIdentifier() As Guid
        Get
            Return New Guid("FEBBAF6A-1224-4CB2-885E-54E440C4D1B3")
        End Get
    End Property

    ''' <summary>
    ''' Fixed identifier that the permission checks use to restrict default, quick-search, view,
    ''' sequence and delete changes on filters the logged-in user does not own.
    ''' </summary>
    Public Shared ReadOnly Property ActivitySearchUserIdentifier() As Guid
        Get
            Return New Guid("FEBBAF6A-1224-4CB2-885E-54E440C4D1B4")
        End Get
    End Property

    ''' <summary>
    ''' Maps expression identifiers to their expression, filled and trimmed by the inner
    ''' collection's insert and remove hooks; created lazily on first use.
    ''' </summary>
    Private ReadOnly Property ExpressionIdentifierCache() As Dictionary(Of String, StoredSearchFilterExpression)
        Get
            If m_ExpressionIdentifierCache Is Nothing Then m_ExpressionIdentifierCache = New Dictionary(Of String, StoredSearchFilterExpression)
            Return m_ExpressionIdentifierCache
        End Get
    End Property
    Private m_ExpressionIdentifierCache As Dictionary(Of String, StoredSearchFilterExpression)

#Region "Quick Stored Search Filter related functionality."

    <BusinessEntityPropertyDescriptor, DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property IsQuickSearch() As Boolean
        Get
            ' True only when a quick filter user is attached and that user's quick-filter list
            ' contains this filter's link object.
            Return QuickFilterUser IsNot Nothing AndAlso m_QuickFilterUser.QuickStoredSearchFilters.Contains(m_UserQuickStoredSearchFilter)
        End Get
        Set(ByVal value As Boolean)
            ' The setter needs a user because it edits that user's list; IsBusinessRuleCompliant
            ' also refuses to set this property without one.
            If m_QuickFilterUser Is Nothing Then Throw New NullReferenceException("Quick Filter User cannot be nothing when accessing this property.")

            ' Adds or removes the link object from the user's list, and only raises a change when
            ' the current state differs from the requested one.
            If Not Object.Equals(IsQuickSearch, value) Then
                If value Then
                    m_QuickFilterUser.QuickStoredSearchFilters.Add(m_UserQuickStoredSearchFilter)
                Else
                    m_QuickFilterUser.QuickStoredSearchFilters.Remove(m_UserQuickStoredSearchFilter)
                End If
                OnPropertyChanged(IsQuickSearchDescriptor, PropertyChangeBehaviourEnum.Default)
            End If
        End Set
    End Property

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property QuickFilterUser() As User
        Get
            Return m_QuickFilterUser
        End Get
        Set(value As User)
            ' Changing the user rebinds the link: an existing link for this filter's
            ' StoredSearchFilterID is reused, otherwise a new one is built, and clearing the user
            ' drops the link.
            If Not m_QuickFilterUser.Equivalent(value) Then
                m_QuickFilterUser = value

                If m_QuickFilterUser IsNot Nothing Then
                    ' Reading StoredSearchFilterID here may generate the ID if none has been
                    ' assigned yet.
                    m_UserQuickStoredSearchFilter = value.QuickStoredSearchFilters.FirstOrDefault(Function(qss) Object.Equals(qss.StoredSearchFilterID, Me.StoredSearchFilterID))

                    If m_UserQuickStoredSearchFilter Is Nothing Then
                        m_UserQuickStoredSearchFilter = New UserQuickStoredSearchFilter(QuickFilterUser, Me)
                    End If
                Else
                    m_UserQuickStoredSearchFilter = Nothing
                End If

                ' IsQuickSearch depends on both the user and the link, so its change is raised
                ' whenever the user changes.
                OnPropertyChanged(IsQuickSearchDescriptor, PropertyChangeBehaviourEnum.Default)
            End If
        End Set
    End Property
    Private m_QuickFilterUser As User
#End Region

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property FilterOwnerName() As String
        Get
            Dim byName As String
            ' Only User owners have a display name here; any other owner type throws
            ' NotImplementedException naming the type.
            If TypeOf FilterOwner Is User Then
                byName = CType(FilterOwner, User).FullName
            Else
                Throw New NotImplementedException($"Filter Owner of type ""{FilterOwner.GetType.Name}"" has not implemented that functionality.")
            End If
            Return byName
        End Get
    End Property

#Region "Convenience methods."
    ''' <summary>
    ''' Copies Name, Description, the multi-store flag and the identifier (or the one supplied) onto
    ''' a new filter for the given owner, then clones each expression onto the new parent.
    ''' IsDefaultSearch, Sequence and the owning collection are not copied, and the copy gets its
    ''' own StoredSearchFilterID on first read.
    ''' </summary>
    Public Function Clone(newFilterOwner As IPrimaryKey(Of Guid), Optional newIdentifier As Guid? = Nothing) As StoredSearchFilter
        Dim newStoredSearchFilter As New StoredSearchFilter(Me.FilterOwnerType) With {
            .Name = Me.Name,
            .Identifier = If(newIdentifier.HasValue, newIdentifier.Value, Me.Identifier),
            .FilterOwner = newFilterOwner,
            .IsMultiStoredSearchFilter = Me.IsMultiStoredSearchFilter,
            .Description = Me.Description
            }

        newStoredSearchFilter.StoredFilterRestoreExpressions.AddRange(Me.StoredFilterRestoreExpressions.Select(Function(x) x.Clone(newStoredSearchFilter.GetSelf)))
        ' Assigned after the expressions so the quick-filter link is found or created for the
        ' copy's own ID.
        newStoredSearchFilter.QuickFilterUser = Me.QuickFilterUser

        Return newStoredSearchFilter.GetSelf
    End Function

    ''' <summary>
    ''' Returns the expression cached under identifier, or creates a single-value expression, adds
    ''' it to this filter and returns it.
    ''' </summary>
    Public Function GetValue(identifier As String) As StoredSearchFilterExpressionSingle
        Return Me.GetRestoreExpression(identifier, Function(x) New StoredSearchFilterExpressionSingle(x, Me))
    End Function

    ''' <summary>
    ''' Same lookup as GetValue, but a missing identifier produces a collection-valued expression.
    ''' </summary>
    Public Function GetCollection(identifier As String) As StoredSearchFilterExpressionCollection
        Return Me.GetRestoreExpression(identifier, Function(x) New StoredSearchFilterExpressionCollection(x, Me))
    End Function

    ''' <summary>
    ''' Compares primary keys rather than object instances; a filter with no owner belongs to
    ''' nobody.
    ''' </summary>
    Public Function IsFilterOwner(iPrimaryKey As IPrimaryKey(Of Guid)) As Boolean
        If Me.FilterOwner Is Nothing Then
            Return False
        End If

        Return Object.Equals(Me.FilterOwner.PrimaryKey, iPrimaryKey.PrimaryKey)
    End Function

    ''' <summary>
    ''' Copies every expression from a saved state into this filter, creating local expressions as
    ''' needed by identifier and kind. For example, a state with identifiers "Status" (Single) and
    ''' "Regions" (Collection) ends with both present here and each given the state's stored value.
    ''' </summary>
    Public Sub UpdateStoredValues(storedSearchFilterRestore As StoredSearchFilterState)
        For Each restoreExpression In storedSearchFilterRestore.StoredFilterRestoreExpressions
            Dim myExpression As StoredSearchFilterExpression
            Select Case restoreExpression.ExpressionType
                Case StoredSearchFilterExpression.ExpressionTypeEnum.Single
                    myExpression = GetValue(restoreExpression.Identifier)
                Case StoredSearchFilterExpression.ExpressionTypeEnum.Collection
                    myExpression = GetCollection(restoreExpression.Identifier)
                Case Else
                    ' Expression kinds other than Single and Collection stop the update with an
                    ' exception.
                    Throw New NotImplementedException($"Expression Type ""{restoreExpression.ExpressionType.ToString}"" not implemented.")
            End Select
            myExpression.UpdateStoredValue(restoreExpression)
        Next
    End Sub

    Public Overrides Function GetAlias() As String
        Return String.Format("Name: {0} Identifier: {1}", Name, Identifier.ToString)
    End Function

    ''' <summary>
    ''' Cache hit returns the existing expression; a miss builds one with constructorFunction and
    ''' adds it to the collection, whose insert hook then records it in the cache.
    ''' </summary>
    Private Function GetRestoreExpression(Of TExpression As StoredSearchFilterExpression)(identifier As String, constructorFunction As Func(Of String, TExpression)) As StoredSearchFilterExpression
        Dim myRestoreExpression As StoredSearchFilterExpression = Nothing
        If Not Me.ExpressionIdentifierCache.TryGetValue(identifier, myRestoreExpression) Then
            myRestoreExpression = constructorFunction.Invoke(identifier)
            m_StoredFilterRestoreExpressions.Add(myRestoreExpression)
        End If
        Return myRestoreExpression
    End Function
#End Region

    ''' <summary>
    ''' Loading ends on the base entity first, then on every child expression.
    ''' </summary>
    Protected Overrides Sub EndLoadEntityInternal()
        MyBase.EndLoadEntityInternal()

        If m_StoredFilterRestoreExpressions IsNot Nothing Then
            m_StoredFilterRestoreExpressions.EndLoadEntities()
        End If
    End Sub

    ''' <summary>
    ''' Save completion cascades to the child expressions after the base entity.
    ''' </summary>
    Protected Overrides Sub EndSaveEntityInternal()
        MyBase.EndSaveEntityInternal()

        If m_StoredFilterRestoreExpressions IsNot Nothing Then
            m_StoredFilterRestoreExpressions.EndSaveEntities()
        End If
    End Sub

    ''' <summary>
    ''' Save cancellation also cascades to the child expressions after the base entity.
    ''' </summary>
    Protected Overrides Sub CancelSaveEntityInternal()
        MyBase.CancelSaveEntityInternal()

        If m_StoredFilterRestoreExpressions IsNot Nothing Then
            m_StoredFilterRestoreExpressions.CancelSaveEntities()
        End If
    End Sub

    Protected Overrides ReadOnly Property DatabaseTableName() As String
        Get
            Return STORED_SEARCH_FILTER_DATABASE_TABLE
        End Get
    End Property

    ''' <summary>
    ''' Public overload that always logs an Insert action to the offline sync log.
    ''' </summary>
    Public Function InsertOfflineSyncLogEntry(sqlConn As SqlClient.SqlConnection, sqlTrans As SqlClient.SqlTransaction) As Integer
        Return InsertOfflineSyncLogEntry(OfflineSyncLog.ActionEnum.Insert, sqlConn, sqlTrans)
    End Function

    Public Shared Function _
        GetIsMultiStoredSearchFilter(storedSearchFilterID As Guid, sqlConnection As SqlClient.SqlConnection,
                                     Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Boolean
        ' Reads only the multi-store column for the given ID using a SQL parameter for the key;
        ' returns False when no row matches.
        Dim storedSearchFilterParm As SqlClient.SqlParameter = CreateNewSqlParameter(StoredSearchFilterIDDescriptor, storedSearchFilterID, Nothing)
        Dim selectQueryString As String = String.Format("SELECT {0} FROM {1} WHERE {2} = {3}",
                                                        IsMultiStoredSearchFilterDescriptor.DatabaseColumnName,
                                                        STORED_SEARCH_FILTER_DATABASE_TABLE,
                                                        StoredSearchFilterIDDescriptor.DatabaseColumnName,
                                                        storedSearchFilterParm.ParameterName)
        Using selectCommand As New SqlClient.SqlCommand(selectQueryString, sqlConnection, sqlTrans)
            selectCommand.Parameters.Add(storedSearchFilterParm)
            Using reader As SqlClient.SqlDataReader = selectCommand.ExecuteReader
                If reader.Read Then
                    Return reader.GetBoolean(0)
                End If
            End Using
        End Using
        Return False
    End Function

    Private Function InsertOfflineSyncLogEntry(action As OfflineSyncLog.ActionEnum, sqlConn As SqlClient.SqlConnection,
                                               sqlTrans As SqlClient.SqlTransaction) As Integer
        Return OfflineSyncLog.InsertStoredSearchFilterEntry(Me, action, sqlConn, sqlTrans)
    End Function

    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        Dim saveBuilder As SqlBuilder = MyBase.GetSaveBuilder()

        ' StoredSearchFilterID is marked as the primary key column; the owner is written as its
        ' primary key value only.
        saveBuilder.AddColumn(StoredSearchFilterIDDescriptor, Me.StoredSearchFilterID).IsPrimaryKeyColumn = True
        saveBuilder.AddColumn(IdentifierDescriptor, Me.Identifier)
        saveBuilder.AddColumn(FilterOwnerDescriptor, Me.FilterOwner.PrimaryKey)
        saveBuilder.AddColumn(DescriptionDescriptor, Me.Description)
        saveBuilder.AddColumn(NameDescriptor, Me.Name)
        saveBuilder.AddColumn(IsDefaultSearchDescriptor, Me.IsDefaultSearch)
        saveBuilder.AddColumn(SequenceDescriptor, Me.Sequence)
        ' ValueOrDefault is used for the multi-store flag, unlike Identifier and FilterOwner,
        ' which are read through their properties.
        saveBuilder.AddColumn(IsMultiStoredSearchFilterDescriptor, Me.m_IsMultiStoredSearchFilter.ValueOrDefault)
        saveBuilder.AddColumn(FilterOwnerTypeDescriptor, Me.m_FilterOwnerType)

        ' After each save the entity writes an Insert entry to the offline sync log, inside the
        ' same connection and transaction.
        saveBuilder.AddPostSaveFunction(Function(sqlConn, sqlTrans) InsertOfflineSyncLogEntry(OfflineSyncLog.ActionEnum.Insert, sqlConn, sqlTrans))
        Return saveBuilder.GetSelf
    End Function

#Region "GetPropertyDescriptor"

    ''' <summary>
    ''' Shared descriptors name each mapped property and its column; save, load, validation, SQL
    ''' parameters and permission checks all refer to these rather than to literal column names.
    ''' </summary>
    Public Shared ReadOnly StoredSearchFilterIDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of StoredSearchFilter, Guid)(Function(sf) sf.StoredSearchFilterID)
    Public Shared ReadOnly IdentifierDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of StoredSearchFilter, Guid)(Function(sf) sf.Identifier)
    Public Shared ReadOnly FilterOwnerDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of StoredSearchFilter, IPrimaryKey(Of Guid))(Function(sf) sf.FilterOwner)
    Public Shared ReadOnly IsMultiStoredSearchFilterDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of StoredSearchFilter, Boolean)(Function(sf) sf.IsMultiStoredSearchFilter)
    Public Shared ReadOnly NameDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of StoredSearchFilter, String)(Function(sf) sf.Name)
    Public Shared ReadOnly DescriptionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of StoredSearchFilter, String)(Function(sf) sf.Description)
    Public Shared ReadOnly IsDefaultSearchDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of StoredSearchFilter, Boolean)(Function(sf) sf.IsDefaultSearch)
    Public Shared ReadOnly SequenceDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of StoredSearchFilter, Integer?)(Function(sf) sf.Sequence)
    Public Shared ReadOnly FilterOwnerTypeDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of StoredSearchFilter, FilterOwnerTypeEnum)(Function(sf) sf.FilterOwnerType)
    Public Shared ReadOnly StoredFilterRestoreExpressionsDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of StoredSearchFilter, BusinessEntityCollection(Of StoredSearchFilterExpression))(Function(sf) sf.StoredFilterRestoreExpressions)
    Public Shared ReadOnly IsQuickSearchDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of StoredSearchFilter, Boolean)(Function(sf) sf.IsQuickSearch)
#End Region

    ''' <summary>
    ''' The data key has one element, StoredSearchFilterID, so reading it here also fixes the ID if
    ''' none was set yet.
    ''' </summary>
    Protected Overrides Function GetNewDataKey() As DataKey
        Dim newDataKey As New DataKey(Of Guid)
        newDataKey.Element1 = newDataKey.GetNewElement(StoredSearchFilterIDDescriptor, Me.StoredSearchFilterID)
        Return newDataKey
    End Function

    ''' <summary>
    ''' Stored as its Int value in the FilterOwnerType column and cast back on load.
    ''' </summary>
    Public Enum FilterOwnerTypeEnum
        None = 0
        User = 1
        ExecutiveReport = 2
    End Enum

#Region "Loading"
    ''' <summary>
    ''' Builds the load mapping; most columns are written straight into fields, bypassing trimming,
    ''' validation and change notification, while Identifier, FilterOwner and
    ''' IsMultiStoredSearchFilter go through their setters.
    ''' </summary>
    Protected Overloads Shared Function GetLoadBuilder(iPrimaryKeys As IEnumerable(Of IPrimaryKey(Of Guid))) As SqlLoadBuilderWithContext(Of StoredSearchFilter)
        Dim newSqlLoadBuilder As SqlLoadBuilderWithContext(Of StoredSearchFilter) = OnSiteBusinessEntityBaseWithSavePattern.GetLoadBuilder3G(Of StoredSearchFilter)()

        newSqlLoadBuilder.DatabaseTable = STORED_SEARCH_FILTER_DATABASE_TABLE

        ' Rows are materialised through the private parameterless constructor, with the ID column
        ' feeding the single data key element.
        newSqlLoadBuilder.GetAndSetEntityFactory(Of Guid)(Function() New StoredSearchFilter, False).AddDataKeyElement(Of Guid)(StoredSearchFilterIDDescriptor, Sub(x, y) x.Element1 = y)

        newSqlLoadBuilder.AddColumn(Of Guid, StoredSearchFilter)(StoredSearchFilterIDDescriptor, Sub(x, valueFromDatabase) x.m_StoredSearchFilterID = valueFromDatabase)
        newSqlLoadBuilder.AddColumn(Of Guid, StoredSearchFilter)(StoredSearchFilter.IdentifierDescriptor, Sub(x, valueFromDatabase) x.Identifier = valueFromDatabase)
        newSqlLoadBuilder.AddColumn(Of String, StoredSearchFilter)(StoredSearchFilter.DescriptionDescriptor, Sub(x, valueFromDatabase) x.m_Description = valueFromDatabase)
        newSqlLoadBuilder.AddColumn(Of String, StoredSearchFilter)(StoredSearchFilter.NameDescriptor, Sub(x, valueFromDatabase) x.m_Name = valueFromDatabase)
        newSqlLoadBuilder.AddColumn(Of Boolean, StoredSearchFilter)(StoredSearchFilter.IsDefaultSearchDescriptor, Sub(x, valueFromDatabase) x.m_IsDefaultSearch = valueFromDatabase)
        newSqlLoadBuilder.AddColumn(Of Integer?, StoredSearchFilter)(StoredSearchFilter.SequenceDescriptor, Sub(x, valueFromDatabase) x.m_Sequence = valueFromDatabase)
        newSqlLoadBuilder.AddColumn(Of Integer, StoredSearchFilter)(StoredSearchFilter.FilterOwnerTypeDescriptor, Sub(x, valueFromDatabase) x.m_FilterOwnerType = CType(valueFromDatabase, FilterOwnerTypeEnum))

        ' Owners are resolved from the supplied list by primary key, so every owner referenced by
        ' a row must be in filterOwners, or the dictionary lookup throws; a duplicate key in
        ' filterOwners makes ToDictionary throw.
        Dim iPrimaryKeysDictionary = iPrimaryKeys.ToDictionary(Function(x) x.PrimaryKey)
        newSqlLoadBuilder.AddColumn(Of Guid, StoredSearchFilter)(FilterOwnerDescriptor, Sub(x, valueFromDatabase) x.FilterOwner = iPrimaryKeysDictionary(valueFromDatabase))

        newSqlLoadBuilder.AddColumn(Of Boolean, StoredSearchFilter)(StoredSearchFilter.IsMultiStoredSearchFilterDescriptor, Sub(x, valueFromDatabase) x.IsMultiStoredSearchFilter = valueFromDatabase)

        Return newSqlLoadBuilder.GetSelf
    End Function

    Public Shared Function Load(filterOwners As IEnumerable(Of IPrimaryKey(Of Guid)), filterOwnerType As FilterOwnerTypeEnum, loadOptions As StoredSearchFilterLoadOptions, sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As List(Of StoredSearchFilter)
        Dim myStoredSearchFilters As List(Of StoredSearchFilter)
        ' The filter table from loadOptions is disposed at the end of this block, after both
        ' filters and their expressions have been loaded through it.
        Using filterTable As BusinessEntityLoadOptions.LoadOptionsFilterTable = loadOptions.CreateAndPopulateFilterTable(sqlConn, sqlTrans)
            Dim myLoadBuilder As SqlLoadBuilderWithContext(Of StoredSearchFilter) = GetLoadBuilder(filterOwners)

            If loadOptions.WasFilterTableCreated Then
                Dim sb As New StringBuilder(54)
                ' When the options produced a filter table, results are limited by an inner join
                ' on the ID column, e.g. "INNER JOIN <table> x ON <alias>.<id column> = x.<id
                ' column>".
                sb.AppendLine("INNER JOIN <CreatedTable> x ON <Alias>.<Column> = x.<Column>")
                sb.Replace("<CreatedTable>", filterTable.FilterTableName)
                sb.Replace("<Alias>", myLoadBuilder.DatabaseTableAlias)
                sb.Replace("<Column>", StoredSearchFilterIDDescriptor.DatabaseColumnName)
                myLoadBuilder.DatabaseTableJoinQuery = sb.ToString
            End If

            myLoadBuilder.WhereBuilder.Where(FilterOwnerTypeDescriptor, Op.Equals, filterOwnerType)
            ' Loading is left unfinished here so expressions can be attached before EndLoadEntity
            ' runs below.
            myLoadBuilder.EndLoadData = False
            myStoredSearchFilters = myLoadBuilder.Load(sqlConn, sqlTrans)
            myLoadBuilder = Nothing

            Dim myStoredSearchFilterExpressions As List(Of StoredSearchFilterExpression) = StoredSearchFilterExpression.Load(myStoredSearchFilters, filterOwnerType, loadOptions, sqlConn, sqlTrans)
            ' Each loaded expression is attached to its own parent filter through AddFromDataBase.
            myStoredSearchFilterExpressions.ForEach(Sub(e) e.ParentStoredSearchFilter.m_StoredFilterRestoreExpressions.AddFromDataBase(e))
        End Using

        ' Loading ends only after the expressions are attached, which also ends loading on each
        ' expression collection.
        myStoredSearchFilters.ForEach(Sub(x) x.EndLoadEntity)

        Return myStoredSearchFilters
    End Function
#End Region

#Region "Deletion"
    ''' <summary>
    ''' Deletes in order: all child expressions, this filter's rows in the quick-filter table, the
    ''' filter row itself, and then a Delete entry in the sync log. The returned count is the sum of
    ''' all four steps.
    ''' </summary>
    Protected Overrides Function SaveDeleted(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Dim deletedCount As Integer = 0

        ' Removing every expression moves it into the collection's pending deletes so the next
        ' call deletes those rows.
        Me.StoredFilterRestoreExpressions.RemoveAll()
        deletedCount += OnSiteBusinessEntityBaseWithSavePattern.SaveDeleted(Of StoredSearchFilterExpression)(Me.StoredFilterRestoreExpressions, sqlConn, sqlTrans)

        Dim unSaveQuickFilterQuery As New StringBuilder(56)
        ' The quick-filter rows are removed with a parameterised DELETE keyed on this filter's ID.
        unSaveQuickFilterQuery.AppendLine("DELETE FROM <QuickFilterTable> WHERE <StoredSearchFilter> = <StoredSearchFilterParameter>")
        unSaveQuickFilterQuery.Replace("<QuickFilterTable>", "UserQuickStoredSearchFilter")
        unSaveQuickFilterQuery.Replace("<StoredSearchFilter>", UserQuickStoredSearchFilter.StoredSearchFilterIDDescriptor.DatabaseColumnName)

        Dim storedSearchFilterParm As SqlClient.SqlParameter = CreateNewSqlParameter(StoredSearchFilterIDDescriptor, Me.StoredSearchFilterID, Nothing)
        unSaveQuickFilterQuery.Replace("<StoredSearchFilterParameter>", storedSearchFilterParm.ParameterName)

        Using deleteCommand As New SqlClient.SqlCommand(unSaveQuickFilterQuery.ToString, sqlConn, sqlTrans)
            deleteCommand.Parameters.Add(storedSearchFilterParm)
            deletedCount += deleteCommand.ExecuteNonQuery
        End Using

        deletedCount += MyBase.SaveDeleted(sqlConn, sqlTrans)
        deletedCount += InsertOfflineSyncLogEntry(OfflineSyncLog.ActionEnum.Delete, sqlConn, sqlTrans)

        Return deletedCount
    End Function
#End Region

#Region "Saving"
    ''' <summary>
    ''' Child expressions are saved first and then the pending expression deletes run, both before
    ''' the base dependencies.
    ''' </summary>
    Protected Overrides Function SaveDependencies(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Dim savedCount As Integer = 0

        If Me.StoredFilterRestoreExpressions IsNot Nothing Then
            savedCount += OnSiteBusinessEntityBaseWithSavePattern.SaveEntities(Of StoredSearchFilterExpression)(Me.StoredFilterRestoreExpressions, sqlConn, sqlTrans)
            savedCount += OnSiteBusinessEntityBaseWithSavePattern.SaveDeleted(Of StoredSearchFilterExpression)(Me.StoredFilterRestoreExpressions, sqlConn, sqlTrans)
        End If

        savedCount += MyBase.SaveDependencies(sqlConn, sqlTrans)

        Return savedCount
    End Function
#End Region

#Region "Validate"
    ''' <summary>
    ''' After base validation, Name and Description are checked against their descriptors again,
    ''' covering values that were loaded straight into fields.
    ''' </summary>
    Public Overrides Sub Validate()
        MyBase.Validate()
        Me.ValidateStringProperty(NameDescriptor, Me.Name)
        Me.ValidateStringProperty(DescriptionDescriptor, Me.Description)
    End Sub
#End Region

#Region "Permissions"
    ''' <summary>
    ''' Applies this entity's own rules after the base rules; any False result denies the request.
    ''' </summary>
    Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean
        If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then Return False

        If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Set) Then
            Dim propertyPermissionAssister As PropertyPermissionAssister = CType(permissionAssister, PropertyPermissionAssister)

            ' Default selection and sequence changes need an owning collection, and quick-search
            ' changes need a quick filter user.
            If String.Equals(permissionAssister.Name, IsDefaultSearchDescriptor.Name) AndAlso Me.CurrentStoredSearchFilterCollection Is Nothing Then
                Return False
            End If

            If String.Equals(permissionAssister.Name, StoredSearchFilter.IsQuickSearchDescriptor.Name) AndAlso Me.QuickFilterUser Is Nothing Then
                Return False
            End If

            ' The sequence check compares the property name with
            ' ExecutiveWorkflowRevenueServiceBase.SequenceDescriptor.Name.
            If String.Equals(permissionAssister.Name, ExecutiveWorkflowRevenueServiceBase.SequenceDescriptor.Name) Then
                If Me.CurrentStoredSearchFilterCollection Is Nothing Then
                    Return False
                Else
                    If propertyPermissionAssister.IsValueSet Then
                        Dim value As Integer = DirectCast(propertyPermissionAssister.Value, Integer)

                        ' A new value must lie within the lowest and highest sequence already in
                        ' the owning collection; with sequences 1 to 5, a value of 3 is accepted
                        ' and 7 is refused.
                        If Me.CurrentStoredSearchFilterCollection.Min(Function(x) x.Sequence) > value OrElse Me.CurrentStoredSearchFilterCollection.Max(Function(x) x.Sequence) < value Then
                            Return False
                        End If
                    End If
                End If
            End If
        End If

        ' Deletes are refused while the application is offline.
        If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Delete) AndAlso OnSiteBusinessEntityBase.Connectivity.IsOffline Then
            Return False
        End If

        ' AndAlso binds looser than And here, so this denies a set or new request only when the
        ' identifier is ActivitySearchUserIdentifier, the logged-in user is not the owner, and the
        ' property is IsDefaultSearch or IsQuickSearch.
        If (permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Set) Or permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.[New])) And
            Object.Equals(Me.Identifier, StoredSearchFilter.ActivitySearchUserIdentifier) And
            Not Me.IsFilterOwner(User.CurrentlyLoggedInUser) AndAlso (String.Equals(permissionAssister.Name, IsDefaultSearchDescriptor.Name) Or String.Equals(permissionAssister.Name, StoredSearchFilter.IsQuickSearchDescriptor.Name)) Then
            Return False
        End If

        Return True
    End Function

    Protected Overrides Function GetNewPermissionRetriever() As PermissionRetriever
        Return New StoredSearchFilterPermissionRetriever
    End Function

    ''' <summary>
    ''' Replaces the default permission codes with dedicated codes for the two ActivitySearch
    ''' identifiers when the logged-in user is not the owner; every other case uses the base codes.
    ''' </summary>
    Private Class StoredSearchFilterPermissionRetriever
        Inherits PermissionRetriever(Of StoredSearchFilter)

        Protected Overrides Function GetViewPermissionId(businessEntity As StoredSearchFilter, permissionAssister As PermissionAssister) As String

            ' Non-owners viewing a filter with the user activity identifier need the
            ' internal-company view permission.
            If Object.Equals(businessEntity.Identifier, StoredSearchFilter.ActivitySearchUserIdentifier) And Not businessEntity.IsFilterOwner(User.CurrentlyLoggedInUser) Then
                Return PermissionCodeEnum.InternalCompanyViewChildStoredSearch.ToString
            End If

            Return MyBase.GetViewPermissionId(businessEntity, permissionAssister)
        End Function

        Protected Overrides Function GetSetPermissionId(businessEntity As StoredSearchFilter, permissionAssister As PropertyPermissionAssister) As String
            ' For the user activity identifier, only Sequence gets its own set permission code.
            If Object.Equals(businessEntity.Identifier, StoredSearchFilter.ActivitySearchUserIdentifier) And Not businessEntity.IsFilterOwner(User.CurrentlyLoggedInUser) Then
                If String.Equals(permissionAssister.Name, StoredSearchFilter.SequenceDescriptor.Name) Then
                    Return PermissionCodeEnum.SetUserChildStoredSearchSequence.ToString
                End If
            End If

            ' For the company activity identifier, Sequence and Name each map to their own set
            ' permission code.
            If Object.Equals(businessEntity.Identifier, StoredSearchFilter.ActivitySearchCompanyIdentifier) And Not businessEntity.IsFilterOwner(User.CurrentlyLoggedInUser) Then
                If String.Equals(permissionAssister.Name, StoredSearchFilter.SequenceDescriptor.Name) Then
                    Return PermissionCodeEnum.SetChildStoredSearchSequence.ToString
                End If

                If String.Equals(permissionAssister.Name, StoredSearchFilter.NameDescriptor.Name) Then
                    Return PermissionCodeEnum.InternalCompanyRenameChildStoredSearch.ToString
                End If
            End If

            Return MyBase.GetSetPermissionId(businessEntity, permissionAssister)
        End Function

        Protected Overrides Function GetDeletePermissionId(businessEntity As StoredSearchFilter, permissionAssister As PermissionAssister) As String
            ' Non-owners deleting a filter with the user activity identifier need the dedicated
            ' delete permission.
            If Object.Equals(businessEntity.Identifier, StoredSearchFilter.ActivitySearchUserIdentifier) And Not businessEntity.IsFilterOwner(User.CurrentlyLoggedInUser) Then
                Return PermissionCodeEnum.DeleteUserChildStoredSearch.ToString
            End If

            Return MyBase.GetDeletePermissionId(businessEntity, permissionAssister)
        End Function

        Protected Overrides Function GetEditPermissionId(businessEntity As StoredSearchFilter, permissionAssister As PermissionAssister) As String
            ' For the company activity identifier, editing the restore expressions needs the
            ' search-criteria edit permission.
            If Object.Equals(businessEntity.Identifier, StoredSearchFilter.ActivitySearchCompanyIdentifier) And Not businessEntity.IsFilterOwner(User.CurrentlyLoggedInUser) Then
                If String.Equals(permissionAssister.Name, StoredFilterRestoreExpressionsDescriptor.Name) Then
                    Return PermissionCodeEnum.EditChildStoredSearchSearchCriteria.ToString
                End If
            End If

            Return MyBase.GetEditPermissionId(businessEntity, permissionAssister)
        End Function

    End Class

#End Region

#Region "Inner types."

    ''' <summary>
    ''' Expression collection that keeps its parent filter's identifier cache in step with its
    ''' items.
    ''' </summary>
    Private Class StoredSearchFilterExpressions
        Inherits BusinessEntityCollection(Of StoredSearchFilterExpression)

        ''' <summary>
        ''' Parent held weakly, so the collection keeps no strong reference back to the filter that
        ''' owns it.
        ''' </summary>
        Private m_ParentStoredSearchFilter As WeakReference

        Public Sub New(parentStoredSearchFilter As StoredSearchFilter)
            m_ParentStoredSearchFilter = New WeakReference(parentStoredSearchFilter)
        End Sub

        Private ReadOnly Property ParentStoredSearchFilter() As StoredSearchFilter
            Get
                Return Me.m_ParentStoredSearchFilter.Target
            End Get
        End Property

        Protected Overrides Sub OnItemInserted(item As StoredSearchFilterExpression)
            ' An item whose identifier is already cached goes to the delete bucket and skips base
            ' handling, so only the first expression per identifier is cached and returned by
            ' lookups.
            If Me.ParentStoredSearchFilter.ExpressionIdentifierCache.ContainsKey(item.Identifier) Then
                Me.DeleteBucket.Add(item)
                Exit Sub
            End If

            MyBase.OnItemInserted(item)

            Me.ParentStoredSearchFilter.ExpressionIdentifierCache.Add(item.Identifier, item)
        End Sub

        Protected Overrides Sub OnItemRemoved(item As StoredSearchFilterExpression)
            MyBase.OnItemRemoved(item)
            ' The cache entry is dropped with the item, so a later GetValue or GetCollection for
            ' that identifier creates a new expression.
            Me.ParentStoredSearchFilter.ExpressionIdentifierCache.Remove(item.Identifier)
        End Sub

    End Class

#End Region

    ''' <summary>
    ''' LastUpdatedOn and LastUpdatedBy are reported as used by this class; every other property is
    ''' decided by the base rules.
    ''' </summary>
    Protected Overloads Shared Function _
        IsPropertyUsedInClass(propertyDescriptor As BusinessEntityPropertyDescriptor,
                              intent As BusinessEntityBase.IsPropertyUsedIntentEnum) As Boolean
        If propertyDescriptor Is OnSiteBusinessEntityBaseWithSavePattern.LastUpdatedOnDescriptor Then
            Return True
        End If

        If propertyDescriptor Is OnSiteBusinessEntityBaseWithSavePattern.LastUpdatedByDescriptor Then
            Return True
        End If

        Return OnSiteBusinessEntityBaseWithSavePattern.IsPropertyUsedInClass(propertyDescriptor, intent)
    End Function

#Region "Sorting"
    ''' <summary>
    ''' Weakly held shared sorter, so it can be collected when unused and rebuilt on the next
    ''' request.
    ''' </summary>
    Private Shared m_SortBySequenceReference As WeakReference

    Public Shared Function GetSortBySequence() As SortingSupporter(Of StoredSearchFilter)
        If m_SortBySequenceReference Is Nothing Then
            ' Creates the shared weak reference only if no other thread has already set it.
            Threading.Interlocked.CompareExchange(Of WeakReference)(m_SortBySequenceReference, New WeakReference(Nothing), Nothing)
        End If
        Dim localInstance As SortingSupporter(Of StoredSearchFilter) = CType(m_SortBySequenceReference.Target, SortingSupporter(Of StoredSearchFilter))
        If localInstance Is Nothing Then
            ' On a miss, builds an ascending sorter on Sequence and stores it in the shared weak
            ' reference.
            localInstance = SortingSupporter(Of StoredSearchFilter).Create(SequenceDescriptor.Name, ListSortDirection.Ascending)
            Dim sortReference As WeakReference = m_SortBySequenceReference
            Dim currentTarget As Object = sortReference.Target
            Dim previousTarget As Object = Threading.Interlocked.CompareExchange(currentTarget, localInstance, Nothing)
            sortReference.Target = currentTarget
            If previousTarget IsNot Nothing Then
                ' When a sorter was already present, the one held in the shared reference is
                ' returned instead of the new one.
                localInstance = CType(m_SortBySequenceReference.Target, SortingSupporter(Of StoredSearchFilter))
            End If
        End If
        Return localInstance
    End Function
#End Region

End Class
