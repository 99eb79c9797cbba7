' Decides whether a date is a non-work day by combining this calendar's own events with a chain of
' parent calendars, and uses that to count or shift dates by work days. IsNonWorkDay answers are
' memoised per date in a concurrent cache that Invalidate clears whenever events, the parent or a
' persisted event field changes. Each clear records a timestamp, and a child compares its copy of
' that value to notice that an ancestor's cache was cleared. Invalidations requested during load
' or reload are held back and run once in EndLoadEntityInternal. Saving writes the calendar's
' columns and then its events, and the shared global calendar list is reloaded from the database
' only when more than a second has passed since its previous read.
Imports FenvoRix.Foundation

Public MustInherit Class NonWorkDayCalendar
  Inherits OnSiteBusinessEntityBaseWithSavePattern
  Implements Foundation.IPrimaryKey(Of Guid)

#Region "Events"
  Public Event Invalidated As EventHandler

  'this is raised when the parent calendar is changed.
  Public Event ParentCalendarChanged As EventHandler

  'this is raised when the active value changes.
  Public Event ActiveChanged As EventHandler

  'this is raised when the default workflow template calendar value changes
  Public Event DefaultWorkflowTemplateCalendarChanged As EventHandler
#End Region

#Region "Member Variables"
  ''' <summary>
  ''' Nullable backing field for PrimaryKey; it stays Nothing until first read, so the getter can
  ''' take the key from a loaded data key or create a new Guid.
  ''' </summary>
  Protected m_CalendarID As Guid?

  Private m_Name As String = String.Empty
  Private m_ParentCalendar As NonWorkDayCalendar
  Private m_DefaultWorkflowTemplateCalendar As Boolean
  Private m_Active As Boolean = True

  ''' <summary>
  ''' Declared WithEvents so the handlers at the end react to inserts, removals, resets and item
  ''' changes by clearing the cache.
  ''' </summary>
  Private WithEvents m_Events As New BusinessEntityCollection(Of NonWorkDayEvent)

  ''' <summary>
  ''' Shared by all calendars; filled by NonWorkDayGlobalCalendar.Load when GlobalCalendars decides
  ''' a reload is due.
  ''' </summary>
  Protected Shared s_GlobalCalendars As New BusinessEntityCollection(Of NonWorkDayGlobalCalendar)

  ''' <summary>
  ''' Memo of IsNonWorkDay answers keyed by the full Date passed in, so the same day at two
  ''' different times is cached twice; it is filled only while this calendar has events.
  ''' </summary>
  Private m_NonWorkingDaysCache As New Concurrent.ConcurrentDictionary(Of Date, Boolean)

  ''' <summary>
  ''' Time of the last GlobalCalendars read; Nothing forces the next read to reload, because
  ''' Nullable.Compare ranks Nothing below any date.
  ''' </summary>
  Private Shared s_LastAccessTime? As Date
  ''' <summary>
  ''' Built lazily by the ListChanged handler to map a changed event property name to its
  ''' descriptor.
  ''' </summary>
  Private Shared s_NonWorkDayEventPropertyDescriptors As IDictionary(Of String, Foundation.BusinessEntityPropertyDescriptor)

  ''' <summary>
  ''' Set when Invalidate is called during load or reload, so EndLoadEntityInternal can run it once
  ''' afterwards.
  ''' </summary>
  Private m_InvalidateNeeded As Boolean = False
  ''' <summary>
  ''' Time of the last real cache clear; child calendars copy it into their own
  ''' m_ParentLastInvalidatedTimestamp to detect later clears.
  ''' </summary>
  Private m_LastInvalidatedTimestamp As Date
  ''' <summary>
  ''' This calendar's copy of the parent's m_LastInvalidatedTimestamp; a mismatch means the parent
  ''' cache was cleared since it was last checked.
  ''' </summary>
  Private m_ParentLastInvalidatedTimestamp As Date
#End Region

#Region "Properties"

  Public Shared ReadOnly CalendarIDDescriptor As Foundation.BusinessEntityPropertyDescriptor
  Public Shared ReadOnly NameDescriptor As Foundation.BusinessEntityPropertyDescriptor
  Public Shared ReadOnly ParentCalendarDescriptor As Foundation.BusinessEntityPropertyDescriptor
  Public Shared ReadOnly ParentCalendarNameDescriptor As Foundation.BusinessEntityPropertyDescriptor
  Public Shared ReadOnly ActiveDescriptor As Foundation.BusinessEntityPropertyDescriptor
  Public Shared ReadOnly DefaultWorkflowTemplateCalendarDescriptor As Foundation.BusinessEntityPropertyDescriptor
  Public Shared ReadOnly EventCountDescriptor As Foundation.BusinessEntityPropertyDescriptor

#End Region

  Public MustOverride Function GetNewEvent() As NonWorkDayEvent

  ''' <summary>
  ''' Reading PrimaryKey here also fixes a new Guid if none exists yet, so the data key and later
  ''' saves use the same value.
  ''' </summary>
  Protected Overrides Function GetNewDataKey() As Foundation.DataKey
    Dim idDataKey As New Foundation.DataKey(Of Guid)()
    idDataKey.Element1 = idDataKey.GetNewElement(Of Guid)(CalendarIDDescriptor, Me.PrimaryKey)
    Return idDataKey
  End Function

  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
  Public Overridable ReadOnly Property PrimaryKey As Guid Implements Foundation.IPrimaryKey(Of Guid).PrimaryKey
    <DebuggerStepThrough()>
    Get
      If Me.m_CalendarID Is Nothing Then
        ' A loaded entity reuses its stored key; otherwise one Guid is generated and kept, so
        ' repeated reads return the same value.
        m_CalendarID = If(Me.IsDataKeyInitialised(), Me.GetDataKey(Of Guid)().Element1.Value, Guid.NewGuid())
      End If

      Return Me.m_CalendarID.Value
    End Get
  End Property

  <BusinessEntityPropertyDescriptor(SqlDbType.VarChar, MaxLength:=100)>
  <PropertyPermissionToken(PermissionCodeEnum.EditCalendarName)>
  Public Property Name() As String
    <DebuggerStepThrough()>
    Get
      Return m_Name
    End Get
    Set(value As String)
      ' Only non-empty names are trimmed; Nothing passes through unchanged.
      If Not String.IsNullOrEmpty(value) Then value = value.Trim()

      ' VB string comparison treats Nothing and "" as equal, so assigning Nothing to an empty name
      ' raises no change.
      If value <> m_Name Then
        Me.OnPropertyChanging()
        m_Name = value
        ' Validation runs after the field is stored so ValidateName reads the new value.
        Me.ValidateName()
        Me.OnPropertyChanged(NameDescriptor, BusinessEntityBase.PropertyChangeBehaviourEnum.Default)
      End If
    End Set
  End Property

  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="ParentCalendarID", IsNullable:=True)>
  <PropertyPermissionToken(PermissionCodeEnum.EditCalendarParentCalendar)>
  Public Property ParentCalendar() As NonWorkDayCalendar
    <DebuggerStepThrough()>
    Get
      Return m_ParentCalendar
    End Get
    Set(value As NonWorkDayCalendar)
      ' Compares references, so assigning the same instance does nothing; OnParentCalendarChanged
      ' clears the cache before the property notifications go out.
      If value IsNot m_ParentCalendar Then
        Me.OnPropertyChanging()
        m_ParentCalendar = value
        Me.OnParentCalendarChanged(EventArgs.Empty)
        OnPropertyChanged(ParentCalendarDescriptor, BusinessEntityBase.PropertyChangeBehaviourEnum.Default)
        ' ParentCalendarName is derived from the parent, so its change is announced as well.
        OnPropertyChanged(ParentCalendarNameDescriptor, BusinessEntityBase.PropertyChangeBehaviourEnum.Default)
      End If
    End Set
  End Property

  <BusinessEntityPropertyDescriptor()>
  Public ReadOnly Property ParentCalendarName As String
    Get
      Return If(ParentCalendar IsNot Nothing, ParentCalendar.Name(), String.Empty)
    End Get
  End Property

  <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
  <PropertyPermissionToken(PermissionCodeEnum.EditCalendarActive)>
  Public Property Active() As Boolean
    <DebuggerStepThrough()>
    Get
      Return m_Active
    End Get
    Set(value As Boolean)
      If value <> m_Active Then
        Me.OnPropertyChanging()
        m_Active = value
        Me.OnActiveChanged(EventArgs.Empty)
        Me.OnPropertyChanged(NonWorkDayCalendar.ActiveDescriptor, BusinessEntityBase.PropertyChangeBehaviourEnum.Default)
      End If
    End Set
  End Property

  <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
  <PropertyPermissionToken(PermissionCodeEnum.EditCalendarDefaultWorkflowTemplateCalendar)>
  Public Property DefaultWorkflowTemplateCalendar() As Boolean
    <DebuggerStepThrough()>
    Get
      Return m_DefaultWorkflowTemplateCalendar
    End Get
    Set(value As Boolean)
      If value <> m_DefaultWorkflowTemplateCalendar Then
        Me.OnPropertyChanging()
        m_DefaultWorkflowTemplateCalendar = value
        OnDefaultWorkflowTemplateCalendarChanged(EventArgs.Empty)
        Me.OnPropertyChanged(NonWorkDayCalendar.DefaultWorkflowTemplateCalendarDescriptor, BusinessEntityBase.PropertyChangeBehaviourEnum.Default)
      End If
    End Set
  End Property

  Public ReadOnly Property Events() As BusinessEntityCollection(Of NonWorkDayEvent)
    <DebuggerStepThrough()>
    Get
      Return m_Events
    End Get
  End Property

  Public Shared ReadOnly Property GlobalCalendars(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As BusinessEntityCollection(Of NonWorkDayGlobalCalendar)
    <DebuggerStepThrough()>
    Get
      ' Returns the shared collection and reloads it only when ReloadFromDatabase reports that
      ' more than a second has passed or that Reload was called; since every read refreshes the
      ' timestamp, reads less than a second apart keep serving the list already held.
      If ReloadFromDatabase() Then
        NonWorkDayGlobalCalendar.Load(sqlConn, sqlTrans)
      End If
      Return s_GlobalCalendars
    End Get
  End Property

  Public Shared ReadOnly Property GlobalCalendars() As BusinessEntityCollection(Of NonWorkDayGlobalCalendar)
    <DebuggerStepThrough()>
    Get
      ' The connection is opened and disposed here, but the returned collection is the shared one
      ' and stays usable afterwards.
      Using sqlConn = OnSiteBusinessEntityBase.Connectivity.GetSqlConnection()
        sqlConn.Open()
        Return GlobalCalendars(sqlConn)
      End Using
    End Get
  End Property

  <BusinessEntityPropertyDescriptor()>
  Public ReadOnly Property EventCount As Integer
    Get
      Return Me.Events.Count
    End Get
  End Property

#Region "Methods"
  ''' <summary>
  ''' Steps one day at a time from the start date with its time dropped, counting only work days;
  ''' the start date itself is never counted. Example: start Friday, days = 1, weekend off: Saturday
  ''' and Sunday are skipped and Monday is returned. days = 0 returns the start date even when it is
  ''' a non-work day, and negative values walk backwards.
  ''' </summary>
  Public Function AddWorkDaysToDate(ByVal startDate As Date, ByVal days As Integer) As Date
    Dim currentDate As Date = startDate.Date

    If days >= 0 Then
      ' The Date.MaxValue bound stops the loop before AddDays would throw, so the result can fall
      ' short of the requested count at the calendar's end.
      While days > 0 And currentDate < Date.MaxValue.Date
        currentDate = currentDate.AddDays(1)
        If IsWorkDay(currentDate) Then
          days -= 1
        End If
      End While
    Else
      While days < 0 And currentDate > Date.MinValue.Date
        currentDate = currentDate.AddDays(-1)
        If IsWorkDay(currentDate) Then
          days += 1
        End If
      End While
    End If

    Return currentDate
  End Function

  ''' <summary>
  ''' Recurses to the root first, so a clear anywhere up the chain travels down: each level that
  ''' sees a new parent timestamp calls Invalidate, which sets its own timestamp for its children in
  ''' turn.
  ''' </summary>
  Public Sub CheckParentInvalidated()
    If Me.ParentCalendar IsNot Nothing Then
      ParentCalendar.CheckParentInvalidated()
      If m_ParentLastInvalidatedTimestamp <> ParentCalendar.m_LastInvalidatedTimestamp Then
        m_ParentLastInvalidatedTimestamp = ParentCalendar.m_LastInvalidatedTimestamp
        Invalidate()
      End If
    End If
  End Sub

  ''' <summary>
  ''' Counts work days in the range from firstDate (excluded) to secondDate (included), returning a
  ''' negative count when secondDate is earlier. Example: Friday to Monday with the weekend off
  ''' gives 1; Monday to Friday of the previous week gives -4. Equal dates give 0. The result
  ''' accumulates in the function-name variable.
  ''' </summary>
  Public Function DifferenceInWorkDays(firstDate As Date, secondDate As Date) As Integer
    DifferenceInWorkDays = 0

    Dim currentDate As Date = firstDate.Date

    If secondDate.Date > firstDate.Date Then
      While currentDate < secondDate.Date
        currentDate = currentDate.AddDays(1)
        If IsWorkDay(currentDate) Then
          DifferenceInWorkDays += 1
        End If
      End While
    Else
      While currentDate > secondDate.Date
        currentDate = currentDate.AddDays(-1)
        If IsWorkDay(currentDate) Then
          DifferenceInWorkDays -= 1
        End If
      End While
    End If
  End Function

  ''' <summary>
  ''' Ancestors' events come first, root calendar first, followed by this calendar's occurring
  ''' events; working and non-working events are both included, and parent events are not removed
  ''' when a child has one with the same name.
  ''' </summary>
  Public Function GetEventsOn(eventDate As Date) As List(Of NonWorkDayEvent)
    Dim events As List(Of NonWorkDayEvent)
    If ParentCalendar Is Nothing Then
      events = New List(Of NonWorkDayEvent)
    Else
      events = ParentCalendar.GetEventsOn(eventDate)
    End If
    events.AddRange(Me.Events.Where(Function(e) e.IsOccurring(eventDate)))
    Return events
  End Function

  Public Function GetReason(eventDate As Date) As String
    If IsNonWorkDay(eventDate) Then
      ' Reasons come from the whole parent chain through GetEventsOn, so ancestor events are
      ' listed even when this calendar's own events decided the result.
      Dim reasons = GetEventsOn(eventDate).Where(Function(e) e.NonWorkDay)
      Dim s As New Text.StringBuilder
      s.AppendLine(eventDate.ToShortDateString() & " is a Non Work Day for the following reasons:")
      For Each reason In reasons
        s.AppendLine(vbTab & reason.Name)
      Next
      Return s.ToString()
    End If
    Return String.Empty
  End Function

  ''' <summary>
  ''' During load or reload only the flag is set; otherwise the memo is cleared, the timestamp that
  ''' children check in CheckParentInvalidated is updated, and Invalidated is raised.
  ''' </summary>
  Public Sub Invalidate()
    If Me.IsLoading Or Me.IsReloading Then
      If Not m_InvalidateNeeded Then m_InvalidateNeeded = True
    Else
      m_NonWorkingDaysCache.Clear()
      m_LastInvalidatedTimestamp = Date.Now
      OnInvalidated(EventArgs.Empty)
    End If
  End Sub

  Public Function IsNonWorkDay(eventDate As Date) As Boolean
    ' Without own events, the parent's answer is returned and nothing is cached here; a calendar
    ' with no parent gives False.
    If Me.Events.Any() Then
      'parent may have been invalidated
      CheckParentInvalidated()
      Return m_NonWorkingDaysCache.GetOrAdd(eventDate, Function(_EventDate As Date)
                                                         Dim collectedEvents = Me.Events.Where(Function(e) e.IsOccurring(eventDate)).ToList()

                                                         'given that the parent and child calendars can have the same event (with the same name) 
                                                         'we first collect the events on the current calendar occurring on the input date.

                                                         'if we do NOT have any collected events on this calendar, check the parent and use that.

                                                         'ex.  "Active Work Planning Period" calendar has an event called "Christmas Day" for Dec 25.  
                                                         '      "New York Work Day Calendar" does not have any events overriding it with the same name and 
                                                         '      has Christmas set as a non-working day so IsNonWorkDay returns TRUE and the Christams turns rose.

                                                         'ex2. "Active Work Planning Period" calendar has an event called "Christmas Day" for Dec 25.  
                                                         '      "New York Work Day Calendar" has an event called "Christmas day" at sort order 1 for the same date 
                                                         '      and has it set as a Working Day so IsNonWorkDay returns FALSE and the Christams does not turn rose.

                                                         If collectedEvents.Any() Then
                                                           ' A single working event on the date makes it a work
                                                           ' day. Example: "Christmas Day" (non-work) and
                                                           ' "Overtime" (work) both on Dec 25 gives False.
                                                           Return collectedEvents.All(Function(e) e.NonWorkDay)
                                                         Else
                                                           ' The parent's answer is cached here too; a later
                                                           ' parent change is caught by CheckParentInvalidated
                                                           ' on the next call.
                                                           Return Me.ParentCalendar IsNot Nothing AndAlso Me.ParentCalendar.IsNonWorkDay(eventDate)
                                                         End If
                                                       End Function)
    End If
    Return Me.ParentCalendar IsNot Nothing AndAlso Me.ParentCalendar.IsNonWorkDay(eventDate)
  End Function

  Public Shared Sub Reload()
    ' Makes the next GlobalCalendars read reload from the database.
    s_LastAccessTime = Nothing
  End Sub

  Private Function IsWorkDay(eventDate As Date) As Boolean
    Return Not IsNonWorkDay(eventDate)
  End Function

  Private Shared Function ReloadFromDatabase() As Boolean
    ' True when no read is recorded or the last one is more than a second old; the timestamp is
    ' updated on every call whatever the result.
    ReloadFromDatabase = (Nullable.Compare(Of Date)(s_LastAccessTime, Date.Now.AddSeconds(-1)) < 0)
    s_LastAccessTime = Date.Now
  End Function

  Protected Overridable Sub OnInvalidated(e As EventArgs)
    ' InvalidatedEvent is the event's backing delegate and is Nothing when no handler is attached.
    If Me.InvalidatedEvent IsNot Nothing Then Me.SafeInvoke(Sub() RaiseEvent Invalidated(Me, e), False)
  End Sub

  Protected Overridable Sub OnParentCalendarChanged(e As EventArgs)
    ' The cache is cleared before listeners run, so handlers that query dates get answers based on
    ' the new parent.
    Invalidate()
    If ParentCalendarChangedEvent IsNot Nothing Then Me.SafeInvoke(Sub() RaiseEvent ParentCalendarChanged(Me, e), False)
  End Sub

  Protected Overridable Sub OnActiveChanged(e As EventArgs)
    If Me.ActiveChangedEvent IsNot Nothing Then Me.SafeInvoke(Sub() RaiseEvent ActiveChanged(Me, e), False)
  End Sub

  Protected Overridable Sub OnDefaultWorkflowTemplateCalendarChanged(e As EventArgs)
    If DefaultWorkflowTemplateCalendarChangedEvent IsNot Nothing Then RaiseEvent DefaultWorkflowTemplateCalendarChanged(Me, e)
  End Sub

  Protected Overrides Function GetSaveBuilder() As Foundation.SqlBuilder
    Dim s = MyBase.GetSaveBuilder()

    s.AddColumn(NonWorkDayCalendar.CalendarIDDescriptor, Me.PrimaryKey).IsPrimaryKeyColumn = True
    ' A missing parent is passed as Guid.Empty, and SaveGuidEmptyAsNull stores it as NULL.
    s.AddColumn(NonWorkDayCalendar.ParentCalendarDescriptor, If(Me.ParentCalendar Is Nothing, Guid.Empty, Me.ParentCalendar.PrimaryKey)).SaveGuidEmptyAsNull = True
    s.AddColumn(NonWorkDayCalendar.NameDescriptor, Me.Name)
    s.AddColumn(NonWorkDayCalendar.ActiveDescriptor, Active)
    s.AddColumn(NonWorkDayCalendar.DefaultWorkflowTemplateCalendarDescriptor, DefaultWorkflowTemplateCalendar)
    Return s.GetSelf()
  End Function

  Protected Overrides Function SaveDependencies(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
    ' The result is the sum of the base count and the count from saving the events.
    Return MyBase.SaveDependencies(sqlConn, sqlTrans) + Save(Me.Events, sqlConn, sqlTrans)
  End Function 'SaveDependencies()

  Protected Overrides Function SaveDeleted(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
    SaveDeleted = 0

    ' Marks every event as removed so the collection's SaveDeleted deletes them; the sum is
    ' evaluated left to right, so event rows go before the calendar row deleted by the base.
    Me.Events.RemoveAll()

    Return SaveDeleted + SaveDeleted(Me.Events, sqlConn, sqlTrans) + MyBase.SaveDeleted(sqlConn, sqlTrans)
  End Function 'SaveDeleted()

  Public Overrides Function GetAlias() As String
    Return Me.Name()
  End Function

  Public Overrides Function GetVerboseError(Optional indentation As Integer = 0) As Text.StringBuilder
    GetVerboseError = MyBase.GetVerboseError(indentation)

    Dim indents As String = vbTab.Repeat(indentation + 1)

    If Me.Events.HasErrors Then
      GetVerboseError.Append(indents)
      GetVerboseError.AppendLine("- The Calendar's Events have errors:")
      ' Event errors are indented one level deeper than their heading line.
      GetVerboseError.Append(Me.Events.GetVerboseErrors(indentation + 2).ToString)
    End If
  End Function

  Public Overrides ReadOnly Property HasErrors As Boolean
    Get
      Return MyBase.HasErrors OrElse Me.Events.HasErrors
    End Get
  End Property

  Protected Overrides Sub BeginLoadEntityInternal()
    MyBase.BeginLoadEntityInternal()

    'reset the caches invalidation state
    m_InvalidateNeeded = False
  End Sub

  Protected Overrides Sub BeginReloadEntityInternal()
    MyBase.BeginReloadEntityInternal()

    'reset the caches invalidation state
    m_InvalidateNeeded = False
  End Sub

  Protected Overrides Sub EndLoadEntityInternal()
    ' Events finish loading before the base; changes deferred during the load then cause at most
    ' one Invalidate.
    Events.EndLoadEntities()
    MyBase.EndLoadEntityInternal()

    If m_InvalidateNeeded Then
      Invalidate()
    End If
  End Sub

  Public Overrides ReadOnly Property ShouldSaveEntity As Boolean
    Get
      ' The calendar is saved when it or any of its events needs saving.
      Return MyBase.ShouldSaveEntity OrElse Me.Events.ShouldSaveEntities
    End Get
  End Property

  Protected Overrides Sub CancelSaveEntityInternal()
    Me.Events.CancelSaveEntities()
    MyBase.CancelSaveEntityInternal()
  End Sub

  Protected Overrides Sub EndSaveEntityInternal()
    Events.EndSaveEntities()
    MyBase.EndSaveEntityInternal()
  End Sub 'EndSaveEntityInternal()

  Public Overrides Sub Validate()
    MyBase.Validate()
    ValidateName()

    Me.Events.Validate()
  End Sub

#End Region

#Region "Private Event Handlers"

  Private Sub ValidateName()
    ' Name is validated only when a user is logged in and may set the property.
    If User.CurrentlyLoggedInUser IsNot Nothing AndAlso BusinessEntityBase.CanSetProperty(Of String)(Function() Me.Name()) Then 'usertype allows it
      MyBase.ValidateStringProperty(NonWorkDayCalendar.NameDescriptor, Me.Name)
    End If
  End Sub 'ValidateName

  Private Sub m_Events_ItemInsertedOrDeleted(item As NonWorkDayEvent) Handles m_Events.ItemInserted, m_Events.ItemRemoved
    ' Insert and remove both change EventCount and can change any cached answer.
    OnPropertyChanged(EventCountDescriptor, BusinessEntityBase.PropertyChangeBehaviourEnum.Default)
    Invalidate()
  End Sub

  Private Sub m_Events_ListChanged(sender As Object, e As System.ComponentModel.ListChangedEventArgs) Handles m_Events.ListChanged
    ' A reset means the whole list was replaced, so every cached date may be wrong.
    If e.ListChangedType = ComponentModel.ListChangedType.Reset Then
      Invalidate()
      Return
    End If

    If e.ListChangedType = ComponentModel.ListChangedType.ItemChanged Then
      If s_NonWorkDayEventPropertyDescriptors Is Nothing Then
        s_NonWorkDayEventPropertyDescriptors = BusinessEntityPropertyDescriptor.GetPropertyDescriptors(Of NonWorkDayEvent)()
      End If

      Dim propertyDescriptor As BusinessEntityPropertyDescriptor = Nothing
      If s_NonWorkDayEventPropertyDescriptors.TryGetValue(e.PropertyDescriptor.Name, propertyDescriptor) Then
        ' Only persisted event properties other than Name clear the cache; IsNonWorkDay never
        ' reads event names, so a rename changes no answer. Property names not found in the lookup
        ' are ignored.
        If propertyDescriptor.DatabaseType.HasValue AndAlso propertyDescriptor IsNot NonWorkDayEvent.NameDescriptor Then Invalidate()
      End If
    End If
  End Sub
#End Region

End Class
