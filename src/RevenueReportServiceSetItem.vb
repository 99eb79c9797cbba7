' Two persisted entities live here: a named set of revenue services, and the items in that set,
' each holding a sequence, a referenced service and a revenue percentage copied from an existing
' revenue service. The set loads its items late, on first access, and sorts them by sequence.
' Saving a set writes its items after the base save logic asks for dependencies. Deleting a set
' first loads and removes all of its items. Items are loaded with the full service list and the
' candidate parent sets, so each row can be resolved to live objects.
Imports System.Data.SqlClient
Imports FenvoRix.Foundation

Public Class RevenueReportServiceSetItem
  Inherits ExecutiveWorkflowRevenueServiceBase

  Public Const REVENUE_REPORT_SERVICE_SET_ITEM_DATABASE_TABLE As String = "RevenueReportServiceSetItem"

#Region " Properties "

#Region " Data Keys "

  ''' <summary>
  ''' Descriptor for the primary key. It is used both as the save column and as the load data-key
  ''' element, so the two paths map the same column.
  ''' </summary>
  Public Shared ReadOnly RevenueReportServiceSetItemIDDescriptor As BusinessEntityPropertyDescriptor = GetPropertyDescriptor(Of RevenueReportServiceSetItem, Guid)(Function(x) x.RevenueReportServiceSetItemID)

  ''' <summary>
  ''' Descriptor for the foreign key to the owning set. Its column name is overridden in the
  ''' attribute on the ParentRevenueReportServiceSet property.
  ''' </summary>
  Public Shared ReadOnly ParentRevenueReportServiceSetDescriptor As BusinessEntityPropertyDescriptor = GetPropertyDescriptor(Of RevenueReportServiceSetItem, RevenueReportServiceSet)(Function(x) x.ParentRevenueReportServiceSet)

#End Region

#End Region

#Region " New/Cons "

#Region " Cons "

  ''' <summary>
  ''' Used only by the load builder's entity factory. The parent stays Nothing until the load column
  ''' setter fills it from the dictionary.
  ''' </summary>
  Private Sub New()
    MyBase.New()
  End Sub

#End Region

#Region " New "

  ''' <summary>
  ''' The parent is fixed here and has no public setter, so an item cannot be moved to another set
  ''' later.
  ''' </summary>
  Public Sub New(ByVal parentRevenueReportServiceSet As RevenueReportServiceSet)
    MyBase.New()
    m_ParentRevenueReportServiceSet = parentRevenueReportServiceSet
  End Sub

#End Region

  ''' <summary>
  ''' Copies only sequence, referenced service and percentage. Identity is not copied, so the item
  ''' gets a fresh Guid. For example, a service with Sequence 3 and RevenuePercentage 40 gives an
  ''' item with the same 3 and 40 under the new parent.
  ''' </summary>
  Public Sub New(ByVal parentRevenueReportServiceSet As RevenueReportServiceSet, ByVal revenueServiceToCopyFrom As ExecutiveWorkflowRevenueService)
    Me.New(parentRevenueReportServiceSet)
    Me.Sequence = revenueServiceToCopyFrom.Sequence
    Me.ReferencedService = revenueServiceToCopyFrom.ReferencedService
    Me.RevenuePercentage = revenueServiceToCopyFrom.RevenuePercentage
  End Sub

#End Region

#Region " Data "

  ''' <summary>
  ''' Nullable so the key can be resolved lazily on first read and then cached.
  ''' </summary>
  Private m_RevenueReportServiceSetItemID As Guid?

  Protected Overrides Function GetNewDataKey() As DataKey
    Dim key As New DataKey(Of Guid)
    key.Element1 = key.GetNewElement(RevenueReportServiceSetItemIDDescriptor, Me.RevenueReportServiceSetItemID)
    Return key
  End Function

  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
  Public ReadOnly Property RevenueReportServiceSetItemID As Guid
    Get
      ' A loaded entity takes its ID from the data key set by the load builder. A new entity
      ' generates a Guid once. Later reads return the cached value, so GetNewDataKey and
      ' GetSaveBuilder see the same ID.
      If Me.m_RevenueReportServiceSetItemID Is Nothing Then
        Me.m_RevenueReportServiceSetItemID = If(Me.IsDataKeyInitialised(), Me.GetDataKey(Of Guid)().Element1.Value, Guid.NewGuid)
      End If
      Return Me.m_RevenueReportServiceSetItemID.Value
    End Get
  End Property

  Private m_ParentRevenueReportServiceSet As RevenueReportServiceSet
  ''' <summary>
  ''' The database column is RevenueServiceSetID, not the property name. Its value is the parent's
  ''' RevenueReportServiceSetID.
  ''' </summary>
  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, IsForeignKey:=True, DatabaseColumnName:="RevenueServiceSetID")>
  Public ReadOnly Property ParentRevenueReportServiceSet As RevenueReportServiceSet
    Get
      Return Me.m_ParentRevenueReportServiceSet
    End Get
  End Property

#End Region

#Region " Database "

  Protected Overrides ReadOnly Property DatabaseTableName As String
    Get
      Return REVENUE_REPORT_SERVICE_SET_ITEM_DATABASE_TABLE
    End Get
  End Property

  Protected Overrides Function GetSaveBuilder() As SqlBuilder
    Dim sb As SqlBuilder = MyBase.GetSaveBuilder()

    sb.AddColumn(RevenueReportServiceSetItemIDDescriptor, Me.RevenueReportServiceSetItemID).IsPrimaryKeyColumn = True
    ' Requires a parent. An item built with the private constructor and never given a parent would
    ' fail here with a null reference.
    sb.AddColumn(ParentRevenueReportServiceSetDescriptor, Me.ParentRevenueReportServiceSet.RevenueReportServiceSetID)

    Return sb.GetSelf
  End Function

  ''' <summary>
  ''' Builds on the base revenue-service loader, which takes the services so that referenced
  ''' services can be resolved. This method adds this table, this key and the parent link.
  ''' </summary>
  Protected Shared Function GetLoadBuilder(ByVal services As IEnumerable(Of Service), ByVal parentRevenueServiceSets As IEnumerable(Of RevenueReportServiceSet)) As SqlLoadBuilderWithContext(Of RevenueReportServiceSetItem)

    Dim lb As SqlLoadBuilderWithContext(Of RevenueReportServiceSetItem) = ExecutiveWorkflowRevenueServiceBase.GetLoadBuilder(Of RevenueReportServiceSetItem)(services)
    lb.DatabaseTable = REVENUE_REPORT_SERVICE_SET_ITEM_DATABASE_TABLE
    lb.GetAndSetEntityFactory(Of Guid)(Function() New RevenueReportServiceSetItem, False).AddDataKeyElement(Of Guid)(RevenueReportServiceSetItemIDDescriptor, Sub(x, valueFromDatabase) x.Element1 = valueFromDatabase)

    ' ToDictionary throws if two candidate sets share an ID. In the lookup below, a row whose
    ' parent ID is not among the supplied sets throws KeyNotFoundException.
    Dim parentRevenueServiceSetDict As Dictionary(Of Guid, RevenueReportServiceSet) = parentRevenueServiceSets.ToDictionary(Function(x) x.RevenueReportServiceSetID)

    lb.AddColumn(Of Guid, RevenueReportServiceSetItem)(ParentRevenueReportServiceSetDescriptor, Sub(x, valueFromDatabase) x.m_ParentRevenueReportServiceSet = parentRevenueServiceSetDict(valueFromDatabase))

    Return lb.GetSelf

  End Function

  Public Shared Function Load(ByVal parentRevenueReportServiceSet As RevenueReportServiceSet, ByVal sqlConn As SqlConnection, Optional ByVal sqlTrans As SqlTransaction = Nothing) As List(Of RevenueReportServiceSetItem)
    ' Reads the full service list on every call. It is not cached between loads.
    Dim services As IEnumerable(Of Service) = Service.Load(sqlConn, sqlTrans)
    ' Passes only the one parent as the candidate set, which is consistent with the filter below
    ' that restricts rows to that parent.
    Dim lb As SqlLoadBuilderWithContext(Of RevenueReportServiceSetItem) = GetLoadBuilder(services, {parentRevenueReportServiceSet})
    lb.WhereBuilder.Where(ParentRevenueReportServiceSetDescriptor, Op.Equals, parentRevenueReportServiceSet.RevenueReportServiceSetID)
    Return lb.Load(sqlConn, sqlTrans)
  End Function

#End Region

End Class

Public Class RevenueReportServiceSet
  Inherits OnSiteBusinessEntityBaseWithSavePattern

  Public Const REVENUE_REPORT_SERVICE_SET_DATABASE_TABLE As String = "RevenueReportServiceSet"

#Region " Properties "

#Region " Data Keys "

  Public Shared ReadOnly RevenueServiceSetIDDescriptor As BusinessEntityPropertyDescriptor = GetPropertyDescriptor(Of RevenueReportServiceSet, Guid)(Function(x) x.RevenueReportServiceSetID)

  Public Shared ReadOnly DescriptionDescriptor As BusinessEntityPropertyDescriptor = GetPropertyDescriptor(Of RevenueReportServiceSet, String)(Function(x) x.Description)

  Public Shared ReadOnly RevenueServicesDescriptor As BusinessEntityPropertyDescriptor = GetPropertyDescriptor(Of RevenueReportServiceSet, BusinessEntityCollection(Of RevenueReportServiceSetItem))(Function(x) x.RevenueServices)

#End Region

#End Region

#Region " Data "

  ''' <summary>
  ''' Same lazy Guid pattern as the item key. It is resolved from the loaded key or generated once,
  ''' then cached.
  ''' </summary>
  Private m_RevenueReportServiceSetID As Guid?

  Protected Overrides Function GetNewDataKey() As DataKey
    Dim key As New DataKey(Of Guid)
    key.Element1 = key.GetNewElement(Of Guid)(RevenueServiceSetIDDescriptor, Me.RevenueReportServiceSetID)
    Return key
  End Function

  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
  Public ReadOnly Property RevenueReportServiceSetID As Guid
    Get
      If Me.m_RevenueReportServiceSetID Is Nothing Then
        Me.m_RevenueReportServiceSetID = If(Me.IsDataKeyInitialised(), Me.GetDataKey(Of Guid)().Element1.Value, Guid.NewGuid)
      End If
      Return Me.m_RevenueReportServiceSetID.Value
    End Get
  End Property

  ''' <summary>
  ''' The alias is the description, so it can be Nothing or repeated across sets.
  ''' </summary>
  Public Overrides Function GetAlias() As String
    Return Me.Description
  End Function

  Private m_Description As String
  <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=270)>
  Public Property Description As String
    Get
      Return Me.m_Description
    End Get
    Set(value As String)
      ' String.Equals is ordinal and case-sensitive here. Changing only the case still raises a
      ' change notification, while assigning the same value, or Nothing over Nothing, raises none.
      If Not String.Equals(value, Me.m_Description) Then
        Me.m_Description = value
        Me.OnPropertyChanged(DescriptionDescriptor)
      End If
    End Set
  End Property

  Private m_RevenueServices As BusinessEntityCollection(Of RevenueReportServiceSetItem)
  <BusinessEntityPropertyDescriptor>
  Public ReadOnly Property RevenueServices As BusinessEntityCollection(Of RevenueReportServiceSetItem)
    Get
      ' Reading this property can hit the database the first time. It uses the shared connectivity
      ' because no connection is passed.
      EnsureRevenueServicesAreLateLoaded()
      Return Me.m_RevenueServices
    End Get
  End Property

  Public Function CopyToRevenueServiceList(parentRevenueReport As ExecutiveWorkflowRevenueReport) As List(Of ExecutiveWorkflowRevenueService)
    ' Sorts by Sequence, so items with sequences 2, 1, 3 become services in the order 1, 2, 3,
    ' each built from its item under the given report. An empty set gives an empty list.
    Return Me.RevenueServices.OrderBy(Function(x) x.Sequence).Select(Function(x) New ExecutiveWorkflowRevenueService(parentRevenueReport, x)).ToList
  End Function

#End Region

#Region " Late Loading "

  Public Overloads Sub EnsureRevenueServicesAreLateLoaded(Optional ByVal sqlConn As SqlClient.SqlConnection = Nothing, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing)
    ' The loader lambda ignores the helper's token and loads only this set's items. A caller's
    ' connection and transaction are passed through, so the load can join an open transaction.
    If LateLoadHelper.EnsureCollectionIsLateLoaded(Me, Function(sqlCon, sqlTran, token) RevenueReportServiceSetItem.Load(Me, sqlCon, sqlTran), Me.m_RevenueServices, RevenueServicesDescriptor, OnSiteBusinessEntityBase.Connectivity.GetConnection, sqlConn, sqlTrans) Then
      ' Re-sorts by the shared sequence sort order only when the helper returns True, so items
      ' come out ordered by Sequence.
      Me.m_RevenueServices.ReSort(ExecutiveWorkflowRevenueServiceBase.GetSequenceSortingSupporter.SortOrderItems.Select(Function(so) so.ToIMultiSortOrderItem), True)
    End If
  End Sub

#End Region

#Region " Database "

  Protected Overrides ReadOnly Property DatabaseTableName As String
    Get
      Return REVENUE_REPORT_SERVICE_SET_DATABASE_TABLE
    End Get
  End Property

  Protected Overrides Function GetSaveBuilder() As SqlBuilder
    Dim sb As SqlBuilder = MyBase.GetSaveBuilder()
    sb.AddColumn(RevenueServiceSetIDDescriptor, Me.RevenueReportServiceSetID).IsPrimaryKeyColumn = True
    sb.AddColumn(DescriptionDescriptor, Me.Description)
    Return sb.GetSelf
  End Function

  Protected Shared Function GetLoadBuilder() As SqlLoadBuilderWithContext(Of RevenueReportServiceSet)
    Dim lb As SqlLoadBuilderWithContext(Of RevenueReportServiceSet) = GetLoadBuilder3G(Of RevenueReportServiceSet)()
    lb.DatabaseTable = REVENUE_REPORT_SERVICE_SET_DATABASE_TABLE
    lb.GetAndSetEntityFactory(Of Guid)(Function() New RevenueReportServiceSet, False).AddDataKeyElement(Of Guid)(RevenueServiceSetIDDescriptor, Sub(x, valueFromDatabase) x.Element1 = valueFromDatabase)
    lb.AddColumn(Of String, RevenueReportServiceSet)(DescriptionDescriptor, Sub(x, valueFromDatabase) x.Description = valueFromDatabase)
    Return lb.GetSelf
  End Function

  Public Overloads Shared Function Load(ByVal sqlConn As SqlConnection, Optional ByVal sqlTrans As SqlTransaction = Nothing) As List(Of RevenueReportServiceSet)
    Return GetLoadBuilder.Load(sqlConn, sqlTrans)
  End Function

  Protected Overrides Function SaveDependencies(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
    Dim count As Integer = 0
    ' Checks the field rather than the property, so saving a set whose items were never accessed
    ' does not trigger a load. Changed items are saved before removed ones.
    If Me.m_RevenueServices IsNot Nothing Then
      count = count + SaveEntities(Me.RevenueServices, sqlConn, sqlTrans)
      count = count + SaveDeleted(Me.RevenueServices, sqlConn, sqlTrans)
    End If
    count = count + MyBase.SaveDependencies(sqlConn, sqlTrans)
    Return count
  End Function

  Protected Overrides Function SaveDeleted(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
    Dim count As Integer = 0
    ' Forces the load so that every stored item is known. Otherwise items never read into memory
    ' would be missed by RemoveAll.
    Me.EnsureRevenueServicesAreLateLoaded(sqlConn, sqlTrans)
    Me.RevenueServices.RemoveAll()
    ' Item deletions are written before the base delete step for the set, so child rows that
    ' reference the set are handled first.
    count = count + SaveDeleted(Me.RevenueServices, sqlConn, sqlTrans)
    count = count + MyBase.SaveDeleted(sqlConn, sqlTrans)
    Return count
  End Function

#End Region

End Class
