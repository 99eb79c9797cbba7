' Represents one node of a report category tree that is stored in the ReportCategory table, and
' keeps a process-wide collection of all categories loaded from the database. AllReportCategories
' calls Load, which reads every row into s_AllReportCategories, links each child to its parent
' only after the whole read, and then does not read again for one second after a load that
' completed. The tree-walk methods follow ParentReportCategory upward and ChildReportCategories
' downward to build flat lists. Saves go through GetSaveBuilder, and SaveSharedCollection writes
' the whole shared collection in one transaction. MasterReportCategory is a single in-memory root
' that the nested permission retriever treats as the unscoped view permission.
Imports FenvoRix.Foundation

Public Class ReportCategory
  Inherits OnSiteBusinessEntityBaseWithSavePattern
  Implements IPrimaryKey(Of Guid)

  ''' <summary>
  ''' Time of the last Load that ran to the end; both Load overloads skip the database until one
  ''' second after it. It starts at DateTime.MinValue, so the first call always reads.
  ''' </summary>
  Private Shared s_LastLoadTime As DateTime

  Public ReadOnly Shared ReportCategoryIDDescriptor As BusinessEntityPropertyDescriptor
  ''' <summary>
  ''' Nullable so that PrimaryKey can tell "not yet resolved" apart from a real key; Load writes it
  ''' directly from the database.
  ''' </summary>
  Private m_ReportCategoryID As Guid?
  Public ReadOnly Shared NameDescriptor As BusinessEntityPropertyDescriptor
  Private m_Name As String
  Public ReadOnly Shared ParentReportCategoryDescriptor As BusinessEntityPropertyDescriptor
  Private m_ParentReportCategory As ReportCategory
  Public ReadOnly Shared ChildReportCategoriesDescriptor As BusinessEntityPropertyDescriptor
  ''' <summary>
  ''' Only the parent-linking step in Load fills this; setting ParentReportCategory does not add the
  ''' entity to its parent's children.
  ''' </summary>
  Private m_ChildReportCategories As New BusinessEntityCollection(Of ReportCategory)

  Private Shared ReadOnly s_AllReportCategories As BusinessEntityCollection(Of ReportCategory)

  Public Const REPORT_CATEGORY_DATABASE_TABLE As String = "ReportCategory"

  ''' <summary>
  ''' The key element is taken from PrimaryKey, so a new entity's data key matches the Guid it
  ''' reports and saves.
  ''' </summary>
  Protected Overrides Function GetNewDataKey() As DataKey
    Dim newDataKey As New DataKey(Of Guid)
    newDataKey.Element1 = _
     DirectCast(newDataKey, DataKey).GetNewElement(Of Guid)(ReportCategoryIDDescriptor, _
      PrimaryKey)
    Return newDataKey
  End Function

  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
  Public ReadOnly Property PrimaryKey As Guid Implements IPrimaryKey(Of Guid).PrimaryKey
    <DebuggerStepThrough()> Get
      ' Resolved once and then cached: an existing data key wins, otherwise a new Guid is made and
      ' kept, so repeated reads on an unsaved category return the same value.
      If m_ReportCategoryID Is Nothing Then
        If IsDataKeyInitialised() = True Then
          m_ReportCategoryID = GetDataKey(Of Guid).Element1.Value
        Else
          m_ReportCategoryID = System.Guid.NewGuid()
        End If
      End If
      Return m_ReportCategoryID.Value
    End Get
  End Property

  <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar)>
  Public Property Name As String
    Get
      Return m_Name
    End Get
    Set(value As String)
      ' Shared String.Equals treats Nothing safely, and an unchanged value raises no change
      ' notification.
      If Not String.Equals(value, m_Name) Then
        m_Name = value
        OnPropertyChanged(NameDescriptor)
      End If
    End Set
  End Property

  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="ParentReportCategoryID", FriendlyName:="Parent Report Category", IsNullable:=True)>
  Public Property ParentReportCategory As ReportCategory
    <DebuggerStepThrough()> Get
      Return m_ParentReportCategory
    End Get
    Set(value As ReportCategory)
      ' IDataKeySupport.Equivalent decides sameness, and only a different category updates the
      ' field and raises the notification.
      If IDataKeySupport.Equivalent(value, m_ParentReportCategory) = False Then
        m_ParentReportCategory = value
        OnPropertyChanged(ParentReportCategoryDescriptor)
      End If
    End Set
  End Property

  <BusinessEntityPropertyDescriptor(FriendlyName:="Child Report Categories")>
  Public ReadOnly Property ChildReportCategories As BusinessEntityCollection(Of ReportCategory)
    <DebuggerStepThrough()> Get
      Return m_ChildReportCategories
    End Get
  End Property

  ''' <summary>
  ''' Order is self, then ancestors nearest first: for C under B under A the result is [C, B, A].
  ''' </summary>
  Public Function GetSelfAndAllParentReportCategories() As List(Of ReportCategory)
    GetSelfAndAllParentReportCategories = New List(Of ReportCategory)
    GetSelfAndAllParentReportCategories.Add(Me)
    GetSelfAndAllParentReportCategories.AddRange(Me.GetAllParentReportCategories)
  End Function

  ''' <summary>
  ''' Recurses once per ancestor and returns an empty list for a root; this assumes the parent links
  ''' contain no cycle, or the recursion would not end.
  ''' </summary>
  Public Function GetAllParentReportCategories() As List(Of ReportCategory)
    GetAllParentReportCategories = New List(Of ReportCategory)
    If Me.ParentReportCategory IsNot Nothing Then
      GetAllParentReportCategories.Add(Me.ParentReportCategory)
      GetAllParentReportCategories.AddRange(Me.ParentReportCategory.GetAllParentReportCategories())
    End If
  End Function

  ''' <summary>
  ''' Depth-first pre-order: for A with children B (child D) and C the result is [A, B, D, C].
  ''' </summary>
  Public Function GetSelfAndAllChildReportCategories() As List(Of ReportCategory)
    GetSelfAndAllChildReportCategories = New List(Of ReportCategory)
    GetSelfAndAllChildReportCategories.Add(Me)
    For Each child As ReportCategory In Me.ChildReportCategories
      GetSelfAndAllChildReportCategories.AddRange(child.GetSelfAndAllChildReportCategories())
    Next
  End Function

  ''' <summary>
  ''' Each read triggers Load, subject to the one-second throttle. A passed connection and
  ''' transaction are used for that load; otherwise Load opens its own connection.
  ''' </summary>
  Public Shared ReadOnly Property AllReportCategories(Optional sqlConn As SqlClient.SqlConnection = Nothing, Optional ByVal sqltrans As SqlClient.SqlTransaction = Nothing) As BusinessEntityCollection(Of ReportCategory)
    Get
      If sqlConn Is Nothing Then
        Load()
      Else
        Load(sqlConn, sqltrans)
      End If
      Return s_AllReportCategories
    End Get
  End Property

  ''' <summary>
  ''' A Static local creates one instance on first access and returns it every time after, so the
  ''' permission retriever can compare it by reference.
  ''' </summary>
  Public Shared ReadOnly Property MasterReportCategory As ReportCategory
    Get
      Static masterCategory As New ReportCategory With {.Name = "All Report Categories"}
      Return masterCategory
    End Get
  End Property

  Protected Overrides ReadOnly Property DatabaseTableName As String
    Get
      Return ReportCategory.REPORT_CATEGORY_DATABASE_TABLE
    End Get
  End Property

  Protected Overrides Function GetSaveBuilder() As SqlBuilder
    GetSaveBuilder = MyBase.GetSaveBuilder()
    ' This is the primary key column; for a new entity, reading PrimaryKey here fixes its Guid.
    GetSaveBuilder.AddColumn(ReportCategoryIDDescriptor, Me.PrimaryKey).IsPrimaryKeyColumn = True
    ' With no parent, the null-conditional gives Nothing, so the parent column is written without
    ' a value.
    GetSaveBuilder.AddColumn(ParentReportCategoryDescriptor, Me.ParentReportCategory?.PrimaryKey)
    GetSaveBuilder.AddColumn(NameDescriptor, Me.Name)
    Return GetSaveBuilder.GetSelf
  End Function

  ''' <summary>
  ''' A category counts as used when another category names it as parent or a ReportWorkflow or
  ''' ReportSummary row refers to it. The checks stop at the first match. With no connection, it
  ''' opens one and calls itself with it.
  ''' </summary>
  Public Function IsUsed(Optional ByVal sqlConn As SqlClient.SqlConnection = Nothing,
                          Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As Boolean
    If sqlConn Is Nothing Then
      Using cn = OnSiteBusinessEntityBase.Connectivity.GetSqlConnection()
        cn.Open()
        IsUsed = Me.IsUsed(cn, Nothing)
      End Using
    Else
      If OnSiteBusinessEntityBase.DoesValueOccurInTable(ReportCategory.REPORT_CATEGORY_DATABASE_TABLE,
                                                        ReportCategory.ParentReportCategoryDescriptor.DatabaseColumnName,
                                                        Me.PrimaryKey, sqlConn, sqlTrans) Then
        Return True
      ElseIf OnSiteBusinessEntityBase.DoesValueOccurInTable("ReportWorkflow",
                                                            ExecutiveReport.ReportCategoryDescriptor.DatabaseColumnName,
                                                            Me.PrimaryKey, sqlConn, sqlTrans) Then
        Return True
      ElseIf OnSiteBusinessEntityBase.DoesValueOccurInTable("ReportSummary",
                                                            ExecutiveReport.ReportCategoryDescriptor.DatabaseColumnName,
                                                            Me.PrimaryKey, sqlConn, sqlTrans) Then
        Return True
      Else
        Return False
      End If
    End If
  End Function

  Private Shared Sub Load()
    ' Checking the throttle here avoids opening a connection when the overload would skip anyway.
    If s_LastLoadTime.AddSeconds(1) <= DateTime.Now Then
      Using cn = OnSiteBusinessEntityBase.Connectivity.GetSqlConnection()
        cn.Open()
        ReportCategory.Load(cn)
      End Using
    End If
  End Sub

  Public Shared Sub Load(ByVal sqlConn As SqlClient.SqlConnection, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing)
    If s_LastLoadTime.AddSeconds(1) <= DateTime.Now Then
      ' Static, so one preventer is shared by all calls. When TryTakeLock returns Nothing the call
      ' leaves without reading and without updating s_LastLoadTime.
      Static simultaneousExecutionPreventer As New SimultanousExecutionPreventer
      Dim SetLastLoadTime As Boolean = False
      Try
        Using timeout = simultaneousExecutionPreventer.TryTakeLock(System.Threading.Thread.CurrentThread.ManagedThreadId)
          If timeout Is Nothing Then Exit Sub

          ' Pairs each child with its parent's Guid during the row read; the pairs are resolved
          ' against the index after the read.
          Dim parentReportCategoriesToCheck As New ConcurrentBagOfValues(Of ReportCategory, Guid)

          Dim builder As New NewOnSiteSqlLoadBuilder(Of ReportCategory)
          With builder
            .BusinessEntityConstructorFunction = Function() New ReportCategory
            .SqlTable = ReportCategory.REPORT_CATEGORY_DATABASE_TABLE
            .ReloadPersistenceCollection = s_AllReportCategories
            .BusinessEntityLookupDictionary = s_AllReportCategories.GuidIndex

            .BusinessEntityPrimaryKeyColumn =
                 .AddColumn(ReportCategory.ReportCategoryIDDescriptor,
                            Sub(dt As ReportCategory, ValueFromDatabase As Guid)
                              dt.m_ReportCategoryID = ValueFromDatabase
                            End Sub)
            .BusinessEntityPrimaryKeyColumn.OnlyLoadOnce = True

            .AddColumn(ReportCategory.ParentReportCategoryDescriptor,
                        Sub(dt As ReportCategory, ValueFromDatabase As Guid?)
                          ' A parent column with no value records nothing, so no parent link is
                          ' made for that row.
                          If ValueFromDatabase.HasValue = True Then
                            parentReportCategoriesToCheck.Add(dt, ValueFromDatabase.Value)
                          End If
                        End Sub)

            .AddColumn(ReportCategory.ReportCategoryIDDescriptor,
                      Sub(e As ReportCategory, valueFromDatabase As Guid)
                        e.m_ReportCategoryID = valueFromDatabase
                      End Sub)

            .AddColumn(ReportCategory.NameDescriptor,
                      Sub(e As ReportCategory, valueFromDatabase As String)
                        e.m_Name = valueFromDatabase
                      End Sub)
            .Load(sqlConn, sqlTrans)
          End With

          ' Parents are linked only after every row is read, because a child row can arrive before
          ' its parent's row and the index would not yet hold the parent.
          ' A reload finds the same instances, so a child already linked to its parent is not added again.
          For Each parentLink In parentReportCategoriesToCheck
            ' TryGetValue writes straight into the field and bypasses the property setter, so
            ' linking loaded rows raises no change notification.
            If s_AllReportCategories.GuidIndex.TryGetValue(parentLink.Value2, parentLink.Value1.m_ParentReportCategory) AndAlso
               Not parentLink.Value1.m_ParentReportCategory.ChildReportCategories.Contains(parentLink.Value1) Then
              parentLink.Value1.m_ParentReportCategory.ChildReportCategories.Add(parentLink.Value1)
            End If
          Next
          ' Emptied so the local bag holds no entity references after the pass.
          parentReportCategoriesToCheck.Clear()

          'Setting this to the bottom is probably a bit risky, but I want to make sure the 
          'connectivity isn't passed along.
          SetLastLoadTime = True
        End Using
      Finally
        ' The load time is recorded only when the pass reached its end; an exception or the early
        ' exit leaves it unchanged, so the next call reads again.
        If SetLastLoadTime = True Then s_LastLoadTime = DateTime.Now()
      End Try
    End If
  End Sub

  ''' <summary>
  ''' Returns the number that Save reports for the shared collection. EndSaveEntities runs only
  ''' after the commit succeeds. Any failure, including one in the commit, calls CancelSaveEntities
  ''' and rethrows the exception. A transaction disposed without a commit is rolled back by ADO.NET.
  ''' </summary>
  Public Shared Function SaveSharedCollection() As Integer
    SaveSharedCollection = 0
    Try
      Using cn = OnSiteBusinessEntityBase.Connectivity.GetSqlConnection
        cn.Open()
        Using trans = cn.BeginTransaction()
          SaveSharedCollection += OnSiteBusinessEntityBaseWithSavePattern.Save(s_AllReportCategories, cn, trans)
          trans.Commit()
        End Using
      End Using
      s_AllReportCategories.EndSaveEntities()

    Catch ex As Exception
      s_AllReportCategories.CancelSaveEntities()
      Throw ex
    End Try
  End Function


  Protected Overrides Function GetNewPermissionRetriever() As PermissionRetriever
    Return New ReportCategoryPermissionRetriever
  End Function

  Private Class ReportCategoryPermissionRetriever
    Inherits PermissionRetriever(Of ReportCategory)

    ''' <summary>
    ''' The master root maps to the bare code "View_ReportCategory"; every other category gets that
    ''' code plus "_" and its Guid, so permissions can be granted per category.
    ''' </summary>
    Protected Overrides Function GetViewPermissionId(ByVal businessEntity As ReportCategory, ByVal permissionAssister As PermissionAssister) As String
      If businessEntity IsNot ReportCategory.MasterReportCategory Then
        Return PermissionCodeEnum.View_ReportCategory.ToString & "_" & businessEntity.PrimaryKey.ToString
      Else
        Return PermissionCodeEnum.View_ReportCategory.ToString
      End If
    End Function

  End Class

End Class
