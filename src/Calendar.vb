' Models non-work-day calendars of two kinds. One is a global calendar stored in its own table
' with its own event table. The other is a workflow calendar that borrows its workflow's key and
' is never written to the database. The shared Load first saves any pending deletions from
' s_GlobalCalendars. It then reads calendar rows, with their event rows nested under them, into
' that same collection, and links parent calendars only after every row is indexed. Both calendar
' kinds narrow the base save rules by refusing saves of certain properties in certain states.
Imports FenvoRix.Foundation
Imports System.Threading
Imports System.Data.SqlClient

<ClassPermissionToken(PermissionCodeEnum.Workflow_Edit)>
<ClassPermissionToken(PermissionCodeEnum.Workflow_OfficeTemplates_Edit)>
Public Class NonWorkDayGlobalCalendar

    Inherits NonWorkDayCalendar

    Public Const GLOBAL_NON_WORK_DAY_CALANDER_DATABASE_TABLE As String = "GlobalNonWorkDayCalendar"

    ''' <summary>
    ''' New events are created as the private nested subclass, so they are stored in the global
    ''' event table.
    ''' </summary>
    Public Overrides Function GetNewEvent() As NonWorkDayEvent

        Return New NonWorkDayGlobalEvent

    End Function

    Protected Overrides ReadOnly Property DatabaseTableName() As String


        Get

            Return GLOBAL_NON_WORK_DAY_CALANDER_DATABASE_TABLE

        End Get
    End Property


    ''' <summary>
    ''' Returns True when any row in dbo.tableName holds this calendar's primary key in fieldName.
    ''' The column defaults to GlobalCalendarID, and no transaction is passed.
    ''' </summary>
    Private Function DependencyInTable(ByVal sqlConn As SqlConnection, ByVal tableName As String, Optional ByVal fieldName As String = "GlobalCalendarID") As Boolean

        Return DoesValueOccurInTable(tableName, fieldName, Me.PrimaryKey, sqlConn, Nothing, "dbo")

    End Function

    ''' <summary>
    ''' Returns True when another global calendar names this one as its parent, or when a Jobs or
    ''' Region row refers to it. OrElse stops at the first hit, so the later tables are not queried.
    ''' </summary>
    Public Function IsUsed(ByVal sqlConn As System.Data.SqlClient.SqlConnection) As Boolean

        Return (DependencyInTable(sqlConn, GLOBAL_NON_WORK_DAY_CALANDER_DATABASE_TABLE, NonWorkDayCalendar.ParentCalendarDescriptor.DatabaseColumnName) _
                OrElse DependencyInTable(sqlConn, "Jobs", Workflow.GlobalCalendarDescriptor.DatabaseColumnName) _
                OrElse DependencyInTable(sqlConn, "Region", OnSiteBusinessEntities.Region.GlobalCalendarDescriptor.DatabaseColumnName))

    End Function
    ''' <summary>
    ''' Requests other than Save only need the base check and an online connection. A Save is
    ''' refused in two cases: when it targets Active on a calendar that is both active and the
    ''' default, or when it targets DefaultWorkflowTemplateCalendar on a calendar that is already
    ''' the default or is inactive. For example, an inactive calendar cannot have its default flag
    ''' saved.
    ''' </summary>
    Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean

        Return (MyBase.IsBusinessRuleCompliant(permissionAssister) AndAlso _
                    ((permissionAssister.PermissionRequest.HasFlag(FenvoRix.Foundation.PermissionRequestEnum.Save) = False) _
                        OrElse (((permissionAssister.Name = NonWorkDayCalendar.ActiveDescriptor.Name) AndAlso (Me.Active And Me.DefaultWorkflowTemplateCalendar)) = False _
                                AndAlso ((permissionAssister.Name = NonWorkDayCalendar.DefaultWorkflowTemplateCalendarDescriptor.Name) AndAlso (Me.DefaultWorkflowTemplateCalendar Or Me.Active = False)) = False)) _
                AndAlso OnSiteBusinessEntityBase.Connectivity.IsOnline)

    End Function



    Friend Shared Sub Load(ByVal sqlConn As System.Data.SqlClient.SqlConnection, Optional ByVal sqlTrans As System.Data.SqlClient.SqlTransaction = Nothing)

        ' As a Static local, one preventer is shared by every call. The Using scope covers the
        ' whole load, so its disposal marks the end of the guarded section.
        Static onlyOneThreadCanLoadAtATime As SimultanousExecutionPreventer = New SimultanousExecutionPreventer(Nothing)
        Using onlyOneThreadCanLoadAtATime.ContinueWorkWhenOtherThreadsCompleted(Thread.CurrentThread.ManagedThreadId)

            ' Parent IDs are gathered here rather than assigned while rows are read, because a
            ' parent row may arrive after its child. They are resolved once the load finishes.
            Dim globalCalendarParent As New ConcurrentBagOfValues(Of NonWorkDayGlobalCalendar, Guid?)

            ' Pending deletions are written before reading so that deleted rows are not read back
            ' in. Without a caller transaction, a private one is opened and committed for the
            ' deletes alone. A caller's transaction is used but never committed here.
            If sqlTrans Is Nothing Then

                Using sqlTrans2 As SqlTransaction = sqlConn.BeginTransaction

                    SaveDeleted(Of NonWorkDayGlobalCalendar)(s_GlobalCalendars, sqlConn, sqlTrans2)

                    sqlTrans2.Commit()

                End Using

            Else

                SaveDeleted(Of NonWorkDayGlobalCalendar)(s_GlobalCalendars, sqlConn, sqlTrans)

            End If


            Dim macroCalendarLoadBuilder As New NewOnSiteSqlLoadBuilder(Of NonWorkDayGlobalCalendar)

            macroCalendarLoadBuilder.BusinessEntityConstructorFunction = Function() New NonWorkDayGlobalCalendar

            macroCalendarLoadBuilder.SqlTable = GLOBAL_NON_WORK_DAY_CALANDER_DATABASE_TABLE

            ' Each entity is left unfinished so that EndLoadEntities can finish the whole
            ' collection after parent links are set.
            macroCalendarLoadBuilder.EndLoadEntity = False

            ' Rows are loaded into the existing shared collection, and calendars that are already
            ' present are found through its ID index.
            macroCalendarLoadBuilder.ReloadPersistenceCollection = s_GlobalCalendars
            macroCalendarLoadBuilder.BusinessEntityLookupDictionary = s_GlobalCalendars.GuidIndex

            ' The key column writes the private ID field, and OnlyLoadOnce is set on it.
            macroCalendarLoadBuilder.BusinessEntityPrimaryKeyColumn = macroCalendarLoadBuilder.AddColumn(Of NonWorkDayGlobalCalendar, Guid)(NonWorkDayCalendar.CalendarIDDescriptor, Sub(c, ValueFromDatabase) c.m_CalendarID = ValueFromDatabase)
            macroCalendarLoadBuilder.BusinessEntityPrimaryKeyColumn.OnlyLoadOnce = True

            macroCalendarLoadBuilder.AddColumn(Of NonWorkDayGlobalCalendar, Guid?)(NonWorkDayCalendar.ParentCalendarDescriptor, Sub(c, ValueFromDatabase) globalCalendarParent.Add(c, ValueFromDatabase))
            macroCalendarLoadBuilder.AddColumn(Of NonWorkDayGlobalCalendar, String)(NonWorkDayCalendar.NameDescriptor, Sub(c, ValueFromDatabase) c.Name = ValueFromDatabase)
            macroCalendarLoadBuilder.AddColumn(Of NonWorkDayGlobalCalendar, Boolean)(NonWorkDayCalendar.ActiveDescriptor, Sub(c, ValueFromDatabase) c.Active = ValueFromDatabase)
            macroCalendarLoadBuilder.AddColumn(Of NonWorkDayGlobalCalendar, Boolean)(NonWorkDayCalendar.DefaultWorkflowTemplateCalendarDescriptor, Sub(c, ValueFromDatabase) c.DefaultWorkflowTemplateCalendar = ValueFromDatabase)

            ' The event builder hangs off the calendar builder and comes from the nested class,
            ' which points it at the global event table.
            Dim globalEventLoadBuilder As NewSqlLoadBuilder(Of NonWorkDayEvent) = macroCalendarLoadBuilder.AddLoadBuilder(Of NonWorkDayEvent)(NonWorkDayGlobalEvent.GetLoadBuilder)

            ' Events already in memory are indexed by key, so matching rows are looked up there.
            ' ToDictionary throws if two events share a key.
            globalEventLoadBuilder.BusinessEntityLookupDictionary = s_GlobalCalendars.SelectMany(Function(e) e.Events).ToDictionary(Function(e) e.PrimaryKey, Function(e) e)

            ' Nothing is assigned from the key column; the column only serves as the lookup key.
            globalEventLoadBuilder.BusinessEntityPrimaryKeyColumn = globalEventLoadBuilder.AddColumn(Of NonWorkDayEvent, Guid)(NonWorkDayEvent.EventIDDescriptor, Sub(e, ValueFromDatabase)
                                                                                                                                                                   End Sub)

            ' An event is attached only when its calendar ID is in the index and the event,
            ' compared by event ID, is not in that calendar's delete bucket. This keeps a locally
            ' deleted but unsaved event from coming back. Rows for unknown calendars leave the
            ' event unattached.
            globalEventLoadBuilder.AddColumn(Of NonWorkDayEvent, Guid)(NonWorkDayCalendar.CalendarIDDescriptor, Sub(e, ValueFromDatabase)

                                                                                                                 Dim c As NonWorkDayGlobalCalendar = Nothing

                                                                                                                 If s_GlobalCalendars.GuidIndex.TryGetValue(ValueFromDatabase, c) Then

                                                                                                                     If (c.Events.DeleteBucket.Contains(e, NonWorkDayEvent.GetComparerByEventID)) = False Then

                                                                                                                         e.Calendar = c
                                                                                                                         c.Events.AddFromDataBase(e)

                                                                                                                     End If

                                                                                                                 End If

                                                                                                             End Sub).OnlyLoadOnce = True

            ' sqlTrans may be Nothing here even when the delete step used its own committed
            ' transaction.
            macroCalendarLoadBuilder.Load(sqlConn, sqlTrans)

            For Each thisCalendarParent In globalCalendarParent

                ' GetValueOrDefault gives Nothing for a null or unknown parent ID, which clears
                ' ParentCalendar.
                thisCalendarParent.Value1.ParentCalendar = s_GlobalCalendars.GuidIndex.GetValueOrDefault(thisCalendarParent.Value2)

            Next


            ' Runs after parents are linked, closing the deferred per-entity completion.
            s_GlobalCalendars.EndLoadEntities()

        End Using


    End Sub

    ''' <summary>
    ''' Event type used only by global calendars; it stores its calendar in a plain field.
    ''' </summary>
    Private Class NonWorkDayGlobalEvent

        Inherits NonWorkDayEvent

        Public Shared ReadOnly CalendarDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of NonWorkDayGlobalEvent, NonWorkDayCalendar)(Function(x As NonWorkDayGlobalEvent) x.Calendar)

        Private _Calendar As NonWorkDayCalendar

        <BusinessEntityPropertyDescriptor(System.Data.SqlDbType.UniqueIdentifier, DatabaseColumnName:="CalendarID")>
        Public Overrides Property Calendar() As NonWorkDayCalendar
            Get
                Return _Calendar
            End Get
            Set(value As NonWorkDayCalendar)
                _Calendar = value
            End Set
        End Property

        Protected Overrides ReadOnly Property DatabaseTableName() As String
            Get
                Return GLOBAL_NON_WORK_DAY_EVENT_DATABASE_TABLE
            End Get
        End Property

        ''' <summary>
        ''' Shadows the base shared method. It keeps the base builder's columns but swaps the
        ''' constructor and the source table.
        ''' </summary>
        Public Shared Shadows Function GetLoadBuilder() As NewSqlLoadBuilder(Of NonWorkDayEvent)

            Dim returnNewLoadBuilder As NewSqlLoadBuilder(Of NonWorkDayEvent) = NonWorkDayEvent.GetLoadBuilder

            returnNewLoadBuilder.BusinessEntityConstructorFunction = Function() New NonWorkDayGlobalEvent

            returnNewLoadBuilder.SqlTable = GLOBAL_NON_WORK_DAY_EVENT_DATABASE_TABLE

            Return returnNewLoadBuilder.GetSelf

        End Function


    End Class
End Class

''' <summary>
''' Calendar owned by a workflow. It has no key or table of its own, so Workflow must be set before
''' PrimaryKey is read, or m_Workflow is Nothing.
''' </summary>
Public MustInherit Class NonWorkDayWorkflowCalendar

    Inherits NonWorkDayCalendar

    Private m_Workflow As Workflow

    Protected Sub New()
    End Sub

    Public Overrides ReadOnly Property PrimaryKey() As Guid
        Get
            Return m_Workflow.PrimaryKey
        End Get
    End Property

    Public WriteOnly Property Workflow As Workflow
        Set(value As Workflow)
            m_Workflow = value
        End Set
    End Property

    ''' <summary>
    ''' Workflow calendars are never written as entities of their own.
    ''' </summary>
    Protected Overrides Function ShouldPersistEntityToDatabase() As Boolean

        Return False

    End Function


    ''' <summary>
    ''' Permission checks are skipped for this calendar kind, though business rules still apply.
    ''' </summary>
    Protected Overrides Function IsPermissionRelevant(permissionAssister As PermissionAssister) As Boolean

        Return False

    End Function
    ''' <summary>
    ''' Requests other than Save only need the base check. On Save, Name can never be saved.
    ''' ParentCalendar is refused when the workflow is synchronised by any of the three listed
    ''' gateway applications.
    ''' </summary>
    Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean

        Return (MyBase.IsBusinessRuleCompliant(permissionAssister) AndAlso _
                    ((permissionAssister.PermissionRequest.HasFlag(FenvoRix.Foundation.PermissionRequestEnum.Save) = False) _
                        OrElse ((permissionAssister.Name = NonWorkDayCalendar.NameDescriptor.Name) = False _
                                    AndAlso ((m_Workflow.SynchronisedByGateway.Contains(GatewayApplicationEnum.ForgeTMS) AndAlso (permissionAssister.Name = NonWorkDayCalendar.ParentCalendarDescriptor.Name)) = False) _
                                    AndAlso ((m_Workflow.SynchronisedByGateway.Contains(GatewayApplicationEnum.FrontOffice) AndAlso (permissionAssister.Name = NonWorkDayCalendar.ParentCalendarDescriptor.Name)) = False) _
                                    AndAlso ((m_Workflow.SynchronisedByGateway.Contains(GatewayApplicationEnum.QuickBooksOnline) AndAlso (permissionAssister.Name = NonWorkDayCalendar.ParentCalendarDescriptor.Name)) = False))))

    End Function

End Class
