' Holds one condition of a report filter: a Service, an activity state and an optional date range,
' stored as a row of the ReportFilterItem table. Rows are read through GetLoadBuilder, which
' writes straight into the backing fields using dictionaries of report filters and services that
' are already loaded. Rows are written through the shared Save, which runs deletes before the
' per-entity inserts or updates inside the caller's transaction. The same condition is applied to
' workflows in two forms: GetWorkflowSqlFilterStatement builds an EXISTS clause for database
' queries, while DoesWorkflowMeetFilterItem and DoesWorkflowMeetDateRange test a loaded Workflow
' in memory. Setters and the WithEvents date range field raise change notifications for the
' derived description properties as well.
Imports System.ComponentModel
Imports System.Text
Imports FenvoRix.Foundation

Public Class ExecutiveReportFilterItem
    Inherits OnSiteBusinessEntityBase

    ''' <summary>
    ''' Members have no explicit values, so they number 0 to 10 in declaration order, and that
    ''' integer is what is stored in the table. Inserting or reordering members would change the
    ''' meaning of rows that are already saved.
    ''' </summary>
    Public Enum ActivityStates
        HasStarted
        HasNotStarted
        IsBooked
        IsNotBooked
        IsComplete
        IsNotComplete
        DoesExist
        DoesNotExist
        DoesExistExNotApplicable
        IsNotApplicable
        IsCompleteExNotApplicable
    End Enum

    ''' <summary>
    ''' The table name is shared by the load builder, the insert and update builders and the
    ''' hand-written DELETE, so all four stay on the same table.
    ''' </summary>
    Public Const REPORT_FILTER_ITEM_DATABASE_TABLE As String = "ReportFilterItem"

    ''' <summary>
    ''' Each shared descriptor is built from a property lambda and does two jobs: it maps a column
    ''' in load and save, and it names the property in change notifications and validation errors.
    ''' </summary>
    Public Shared ReadOnly ReportFilterItemIDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExecutiveReportFilterItem, Guid)(Function(x) x.ReportFilterItemID)
    Private m_ReportFilterItemID As Guid?

    Public Shared ReadOnly ReportFilterDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExecutiveReportFilterItem, ExecutiveReportFilter)(Function(x) x.ReportFilter)
    Private m_ReportFilter As ExecutiveReportFilter
    Public Shared ReadOnly SequenceDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExecutiveReportFilterItem, Int32)(Function(x) x.Sequence)
    Private m_Sequence As Int32

    Public Shared ReadOnly ServiceDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExecutiveReportFilterItem, Service)(Function(x) x.Service)
    Private m_Service As Service

    Public Shared ReadOnly ActivityStateDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExecutiveReportFilterItem, ActivityStates)(Function(x) x.ActivityState)
    Private m_ActivityState As ActivityStates

    Public Shared DateRangePickerStateDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExecutiveReportFilterItem, DateRangePickerState)(Function(ai) ai.DateRangePickerState)

    Public Shared ReadOnly ServiceDescriptionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExecutiveReportFilterItem, String)(Function(x) x.ServiceDescription)
    Public Shared ReadOnly ActivityStateDescriptionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExecutiveReportFilterItem, String)(Function(x) x.ActivityStateDescription)
    Public Shared ReadOnly CombinedDescriptionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExecutiveReportFilterItem, String)(Function(x) x.CombinedDescription)
    Public Shared ReadOnly DescriptionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExecutiveReportFilterItem, String)(Function(x) x.Description)
#Region " Properties "
    ''' <summary>
    ''' The key is created lazily. A new item in the Created state gets a fresh Guid on first read
    ''' and keeps it. A loaded item gets its value from the load builder's setter, so reading it in
    ''' any other state before that value is set throws.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
    Public ReadOnly Property ReportFilterItemID As Guid
        <DebuggerStepThrough()>
        Get
            If Not m_ReportFilterItemID.HasValue Then
                If PersistenceState = IPersistenceState.PersistenceStateEnum.Created Then
                    m_ReportFilterItemID = Guid.NewGuid
                Else
                    Throw New Exception("Cannot initialise ExecutiveReportFilterItem.ReportFilterItemID when PersistenceState <> Created.")
                End If
            End If
            Return m_ReportFilterItemID.Value
        End Get
    End Property

    ''' <summary>
    ''' The setter is allowed only while the entity is Created, so an item cannot be moved to
    ''' another report filter once it is persisted. It raises no change notification.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="ReportFilterID")>
    Public Property ReportFilter As ExecutiveReportFilter
        <DebuggerStepThrough()>
        Get
            Return m_ReportFilter
        End Get
        Set
            If PersistenceState <> IPersistenceState.PersistenceStateEnum.Created Then
                Throw New Exception("Can only set ReportFilter when PersistenceState = Created.")
            End If
            m_ReportFilter = Value
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
    Public Property Sequence As Int32
        Get
            Return m_Sequence
        End Get
        Set(ByVal value As Int32)
            ' Change events fire only on a real change, so assigning the same sequence does not
            ' mark the entity as changed.
            If Not Object.Equals(value, m_Sequence) Then
                OnPropertyChanging()
                m_Sequence = value
                OnPropertyChanged(SequenceDescriptor)
            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="ServiceID")>
    Public Property Service As Service
        <DebuggerStepThrough()>
        Get
            Return m_Service
        End Get
        Set
            ' Services are compared by reference. After the change the Service error is
            ' recomputed, and ServiceDescription is also announced because it is derived from
            ' Service.
            If Value IsNot m_Service Then
                OnPropertyChanging()
                m_Service = Value
                ValidateServiceProperty()
                OnPropertyChanged(ServiceDescriptor)
                OnPropertyChanged(ServiceDescriptionDescriptor)
            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
    Public Property ActivityState As ActivityStates
        <DebuggerStepThrough()>
        Get
            Return m_ActivityState
        End Get
        Set
            ' ActivityStateDescription is derived from the state, so both notifications are raised
            ' together.
            If Value <> m_ActivityState Then
                OnPropertyChanging()
                m_ActivityState = Value
                OnPropertyChanged(ActivityStateDescriptor)
                OnPropertyChanged(ActivityStateDescriptionDescriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' The state is persisted as a serialised string of at most 1024 characters (see SaveCreated
    ''' and the load builder).
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=1024)>
    Public Property DateRangePickerState As DateRangePickerState
        Get
            Return m_DateRangePickerState
        End Get
        Set(value As DateRangePickerState)
            If Not Object.Equals(m_DateRangePickerState, value) Then
                OnPropertyChanging()
                m_DateRangePickerState = value
                OnPropertyChanged(DateRangePickerStateDescriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Because the field is WithEvents, assigning a new instance, including the direct assignments
    ''' in the load builder, moves the PropertyChanged handler onto that instance. The initialiser
    ''' means the property is never Nothing for a newly constructed item.
    ''' </summary>
    Private WithEvents m_DateRangePickerState As DateRangePickerState = New DateRangePickerState

    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property ServiceDescription As String
        Get
            ' When there is no Service, a placeholder text is shown instead, so the combined
            ' descriptions never have to handle a missing Service.
            If Me.Service IsNot Nothing Then
                Return Me.Service.Description
            End If
            Return " - - - No Service Selected - - - "
        End Get
    End Property

    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property ActivityStateDescription As String
        <DebuggerStepThrough()>
        Get
            ' The enum member name is passed through ToSpaceSeperatedPascalCaseString to give the
            ' display text.
            Return m_ActivityState.ToString.ToSpaceSeperatedPascalCaseString
        End Get
    End Property

    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property CombinedDescription As String
        Get
            Return String.Join(" ", ServiceDescription, ActivityStateDescription)
        End Get
    End Property

    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property Description As String
        Get
            ' The date range text is added only for the four states that use date filtering. For
            ' any other state the If yields Nothing, and concatenating Nothing leaves
            ' CombinedDescription unchanged.
            Return CombinedDescription & If(ShouldUseDateFiltering(), " " & DateRangePickerState.FriendlyDescription, Nothing)
        End Get
    End Property

#End Region

    ''' <summary>
    ''' The loader sets backing fields directly, so it bypasses the Created-state checks and change
    ''' notifications in the setters. reportFilterDict and serviceDict must contain every
    ''' ReportFilterID and ServiceID found in the rows; a missing key makes the dictionary indexer
    ''' throw.
    ''' </summary>
    Public Shared Function [GetLoadBuilder](reportFilterDict As IDictionary(Of Guid, ExecutiveReportFilter),
                                            serviceDict As Dictionary(Of Guid, Service)) As NewSqlLoadBuilder(Of ExecutiveReportFilterItem)
        Dim builder As New NewOnSiteSqlLoadBuilder(Of ExecutiveReportFilterItem)
        With builder
            .BusinessEntityConstructorFunction = Function() New ExecutiveReportFilterItem
            .SqlTable = REPORT_FILTER_ITEM_DATABASE_TABLE
            .AddColumn(ReportFilterItemIDDescriptor, _
                       Sub(fi As ExecutiveReportFilterItem, ValueFromDatabase As Guid) fi.m_ReportFilterItemID = ValueFromDatabase)
            .AddColumn(ReportFilterDescriptor, _
                       Sub(fi As ExecutiveReportFilterItem, ValueFromDatabase As Guid)
                           fi.m_ReportFilter = reportFilterDict(ValueFromDatabase)
                       End Sub)
            .AddColumn(ServiceDescriptor, _
                       Sub(fi As ExecutiveReportFilterItem, ValueFromDatabase As Guid)
                           fi.m_Service = serviceDict(ValueFromDatabase)
                       End Sub)
            .AddColumn(ActivityStateDescriptor, _
                       Sub(fi As ExecutiveReportFilterItem, ValueFromDatabase As Int32) fi.m_ActivityState = CType(ValueFromDatabase, ActivityStates))
            .AddColumn(SequenceDescriptor, _
                       Sub(fi As ExecutiveReportFilterItem, valueFromDatabase As Int32) fi.m_Sequence = valueFromDatabase)
            .AddColumn(DateRangePickerStateDescriptor, _
                       Sub(fi As ExecutiveReportFilterItem, valueFromDatabase As String)
                           ' A blank or null stored value gives a default DateRangePickerState
                           ' instead of being deserialised. Assigning to the WithEvents field also
                           ' re-attaches the change handler.
                           If String.IsNullOrWhiteSpace(valueFromDatabase) Then
                               fi.m_DateRangePickerState = New DateRangePickerState()
                           Else
                               fi.m_DateRangePickerState = DateRangePickerState.Deserialise(valueFromDatabase)
                           End If
                       End Sub)
        End With
        Return builder.GetSelf
    End Function

    ''' <summary>
    ''' Deleted items are written first, then each item still in the collection is saved. The return
    ''' value is the sum of the counts reported by each step, all within the caller's transaction.
    ''' </summary>
    Public Shared Function Save(entitiesToSave As BusinessEntityCollection(Of ExecutiveReportFilterItem),
                                transaction As SqlClient.SqlTransaction) As Integer

        If entitiesToSave Is Nothing Then Throw New ArgumentNullException("entitiesToSave", "Cannot save Business Entities while the Business Entity collection is nothing.")
        If transaction Is Nothing Then Throw New ArgumentNullException("transaction", "Cannot save Business Entities while the transaction is nothing.")

        Dim returnValue As Integer = 0

        returnValue += SaveDeleted(entitiesToSave, transaction)

        For Each mp As ExecutiveReportFilterItem In entitiesToSave
            returnValue += mp.Save(transaction)
        Next
        Return returnValue

    End Function

    Public Shared Function SaveDeleted(entitiesToSave As BusinessEntityCollection(Of ExecutiveReportFilterItem),
                                       transaction As SqlClient.SqlTransaction) As Integer
        If entitiesToSave Is Nothing Then Throw New ArgumentNullException("entitiesToSave", "Cannot save Business Entities while the Business Entity collection is nothing.")
        If transaction Is Nothing Then Throw New ArgumentNullException("transaction", "Cannot save Business Entities while the transaction is nothing.")
        Dim iTotalSaved As Integer = 0

        ' Only the collection's DeletedObjects are handled here. Each one issues its own DELETE by
        ' primary key.
        For Each t As ExecutiveReportFilterItem In entitiesToSave.DeletedObjects
            iTotalSaved += t.SaveDeleted(transaction)
        Next

        Return iTotalSaved

    End Function

    ''' <summary>
    ''' The IsSaving check skips an item that is already being saved. Only Created and Modified
    ''' items are written; any other state writes nothing here and still calls SaveDependencies,
    ''' which returns 0.
    ''' </summary>
    Public Function Save(transaction As SqlClient.SqlTransaction) As Integer
        Dim returnValue As Integer = 0
        If Me.IsSaving = False Then
            Select Case Me.PersistenceState
                Case IPersistenceState.PersistenceStateEnum.Created
                    Me.BeginSaveEntity()
                    returnValue += Me.SaveCreated(transaction)
                Case IPersistenceState.PersistenceStateEnum.Modified
                    Me.BeginSaveEntity()
                    returnValue += Me.SaveModified(transaction)
            End Select
            returnValue += Me.SaveDependencies(transaction)
        End If
        Return returnValue
    End Function

    ''' <summary>
    ''' Both ReportFilter and Service are dereferenced here, so an item must have both set before it
    ''' is inserted. The date range state is stored through DateRangePickerState.Serialise.
    ''' </summary>
    Private Function SaveCreated(transaction As SqlClient.SqlTransaction) As Integer
        Dim insertSqlBuilder As SqlBuilder = New OnSiteSaveCreatedSqlBuilder(Me)
        insertSqlBuilder.AddColumn(ReportFilterItemIDDescriptor, ReportFilterItemID)
        insertSqlBuilder.AddColumn(ReportFilterDescriptor, ReportFilter.ReportFilterID)
        insertSqlBuilder.AddColumn(ServiceDescriptor, Service.PrimaryKey)
        insertSqlBuilder.AddColumn(ActivityStateDescriptor, ActivityState)
        insertSqlBuilder.AddColumn(SequenceDescriptor, Sequence)
        insertSqlBuilder.AddColumn(DateRangePickerStateDescriptor, DateRangePickerState.Serialise(DateRangePickerState))
        Return insertSqlBuilder.UpdateDatabase(transaction, REPORT_FILTER_ITEM_DATABASE_TABLE)
    End Function

    ''' <summary>
    ''' A parameterised DELETE keyed on the ID column, for example DELETE FROM ReportFilterItem
    ''' WHERE &lt;idcol&gt; = @&lt;idcol&gt;. It runs on the transaction's own connection and
    ''' returns the affected row count.
    ''' </summary>
    Private Function SaveDeleted(transaction As SqlClient.SqlTransaction) As Integer
        Using deleteCommand As New SqlClient.SqlCommand
            deleteCommand.Connection = transaction.Connection
            deleteCommand.Transaction = transaction

            deleteCommand.CommandText = String.Format("DELETE FROM {0} WHERE {1} = @{1}", REPORT_FILTER_ITEM_DATABASE_TABLE, ReportFilterItemIDDescriptor.DatabaseColumnName)
            deleteCommand.Parameters.AddDescriptor(ReportFilterItemIDDescriptor).Value = ReportFilterItemID

            Return deleteCommand.ExecuteNonQuery
        End Using
    End Function

    ''' <summary>
    ''' AddPrimaryKey picks the row to update. The other columns match SaveCreated, so insert and
    ''' update write the same set of fields.
    ''' </summary>
    Private Function SaveModified(transaction As SqlClient.SqlTransaction) As Integer
        Dim updateSqlBuilder As New OnSiteSaveModifiedSqlBuilder(Me)
        updateSqlBuilder.AddPrimaryKey(ReportFilterItemIDDescriptor, ReportFilterItemID)
        updateSqlBuilder.AddColumn(ReportFilterDescriptor, ReportFilter.ReportFilterID)
        updateSqlBuilder.AddColumn(ServiceDescriptor, Service.PrimaryKey)
        updateSqlBuilder.AddColumn(ActivityStateDescriptor, ActivityState)
        updateSqlBuilder.AddColumn(SequenceDescriptor, Sequence)
        updateSqlBuilder.AddColumn(DateRangePickerStateDescriptor, DateRangePickerState.Serialise(DateRangePickerState))
        Return updateSqlBuilder.UpdateDatabase(transaction, REPORT_FILTER_ITEM_DATABASE_TABLE)
    End Function

    Private Function SaveDependencies(transaction As SqlClient.SqlTransaction) As Integer
        Return 0
    End Function


    ''' <summary>
    ''' Builds an EXISTS (or NOT EXISTS) subquery that is true when the workflow aliased by
    ''' workflowTableAlias has an activity for this item's Service that meets the state. The text is
    ''' written with &lt;...&gt; placeholders that Replace fills in. For example, DoesNotExist with
    ''' table A, columns W and O and alias w gives NOT EXISTS(SELECT TOP 1 NULL FROM A atj WHERE
    ''' atj.W = w.O AND atj.&lt;service column&gt; = &lt;service key&gt;).
    ''' </summary>
    Public Function GetWorkflowSqlFilterStatement(activityTable As String, activityWorkflowColumn As String, workflowIdColumn As String, workflowTableAlias As String, Optional withNoLock As Boolean = False) As SqlStringWithParameters
        Dim filterStatement As New StringBuilder(128)
        Dim parameters As New List(Of SqlClient.SqlParameter)()
        ' Only DoesNotExist negates the subquery. Every other state, including DoesExist, tests
        ' for a matching activity with extra conditions.
        If Me.ActivityState = ActivityStates.DoesNotExist Then filterStatement.Append("NOT ")
        filterStatement.AppendLine("EXISTS(SELECT TOP 1 NULL")
        filterStatement.AppendLine("       FROM <ActivityTable> atj <WITH NOLOCK>")
        filterStatement.AppendLine("       WHERE atj.<Workflow> = <Alias>.<OwningWorkflow> AND")
        filterStatement.AppendLine("             atj.<ServiceColumn> = <Service>")
        ' The service key is written into the text as a literal value through GetSqlValueAsString,
        ' so Service must not be Nothing at this point.
        filterStatement.Replace("<Service>", GetSqlValueAsString(Me.Service.PrimaryKey))
        Select Case ActivityState
            Case ActivityStates.DoesExistExNotApplicable
                filterStatement.AppendLine("             AND <NaColumn> = 0")
                filterStatement.Replace("<NaColumn>", Activity.NotApplicableDescriptor.DatabaseColumnName)
            Case ActivityStates.HasNotStarted
                filterStatement.AppendLine("             AND <StartDate> IS NULL")
                filterStatement.Replace("<StartDate>", Activity.StartDateDescriptor.DatabaseColumnName)
            ' For the date-capable states, an active date range replaces the plain IS NOT NULL
            ' test with the range query on the relevant date column, and its parameters are
            ' collected so they can be returned with the SQL.
            Case ActivityStates.HasStarted
                If DateRangePickerState.Active Then
                    Dim sqlStringWithParam As SqlStringWithParameters = Me.DateRangePickerState.GetSqlDateQuery(Activity.StartDateDescriptor.DatabaseColumnName)
                    filterStatement.AppendLine($" AND  {sqlStringWithParam.SqlString}")
                    parameters.AddRange(sqlStringWithParam.SqlParameters)
                Else
                    filterStatement.AppendLine("             AND <StartDate> IS NOT NULL")
                    filterStatement.Replace("<StartDate>", Activity.StartDateDescriptor.DatabaseColumnName)
                End If
            Case ActivityStates.IsBooked
                If DateRangePickerState.Active Then
                    Dim sqlStringWithParam As SqlStringWithParameters = Me.DateRangePickerState.GetSqlDateQuery(Activity.BookedStartDateDescriptor.DatabaseColumnName)
                    filterStatement.AppendLine($" AND  {sqlStringWithParam.SqlString}")
                    parameters.AddRange(sqlStringWithParam.SqlParameters)
                Else
                    filterStatement.AppendLine("             AND <BookedStartDate> IS NOT NULL")
                    filterStatement.Replace("<BookedStartDate>", Activity.BookedStartDateDescriptor.DatabaseColumnName)
                End If
            Case ActivityStates.IsComplete
                If DateRangePickerState.Active Then
                    Dim sqlStringWithParam As SqlStringWithParameters = Me.DateRangePickerState.GetSqlDateQuery(Activity.CompletionDateDescriptor.DatabaseColumnName)
                    filterStatement.AppendLine($" AND  {sqlStringWithParam.SqlString}")
                    parameters.AddRange(sqlStringWithParam.SqlParameters)
                Else
                    filterStatement.AppendLine("             AND <CompletionDate> IS NOT NULL")
                    filterStatement.Replace("<CompletionDate>", Activity.CompletionDateDescriptor.DatabaseColumnName)
                End If
            ' Completion is tested first, by date range or IS NOT NULL, and then not-applicable
            ' activities are excluded, so both conditions apply.
            Case ActivityStates.IsCompleteExNotApplicable
                If DateRangePickerState.Active Then
                    Dim sqlStringWithParam As SqlStringWithParameters = Me.DateRangePickerState.GetSqlDateQuery(Activity.CompletionDateDescriptor.DatabaseColumnName)
                    filterStatement.AppendLine($" AND  {sqlStringWithParam.SqlString}")
                    parameters.AddRange(sqlStringWithParam.SqlParameters)
                Else
                    filterStatement.AppendLine("             AND <CompletionDate> IS NOT NULL")
                    filterStatement.Replace("<CompletionDate>", Activity.CompletionDateDescriptor.DatabaseColumnName)
                End If
                filterStatement.AppendLine("             AND <NaColumn> = 0")
                filterStatement.Replace("<NaColumn>", Activity.NotApplicableDescriptor.DatabaseColumnName)
            Case ActivityStates.IsNotApplicable
                filterStatement.AppendLine("             AND <NaColumn> = 1")
                filterStatement.Replace("<NaColumn>", Activity.NotApplicableDescriptor.DatabaseColumnName)
            Case ActivityStates.IsNotBooked
                filterStatement.AppendLine("             AND <BookedStartDate> IS NULL")
                filterStatement.Replace("<BookedStartDate>", Activity.BookedStartDateDescriptor.DatabaseColumnName)
            Case ActivityStates.IsNotComplete
                filterStatement.AppendLine("             AND <CompletionDate> IS NULL")
                filterStatement.Replace("<CompletionDate>", Activity.CompletionDateDescriptor.DatabaseColumnName)
            ' DoesExist and DoesNotExist need no extra condition beyond the matching service. Any
            ' state without a case throws rather than producing an unfiltered clause.
            Case ActivityStates.DoesExist, ActivityStates.DoesNotExist
            Case Else
                Throw New NotImplementedException("Activity State """ & Me.ActivityState.ToString & """ not implemented.")
        End Select
        filterStatement.AppendLine(")")
        ' The shared placeholders are filled last. StringBuilder.Replace changes every occurrence,
        ' so the optional NOLOCK hint becomes either WITH (NOLOCK) or nothing.
        filterStatement.Replace("<ActivityTable>", activityTable)
        filterStatement.Replace("<Workflow>", activityWorkflowColumn)
        filterStatement.Replace("<OwningWorkflow>", workflowIdColumn)
        filterStatement.Replace("<ServiceColumn>", Activity.ServiceDescriptor.DatabaseColumnName)
        filterStatement.Replace("<Alias>", workflowTableAlias)
        filterStatement.Replace("<WITH NOLOCK>", If(withNoLock, "WITH (NOLOCK)", String.Empty))
        Return New SqlStringWithParameters() With {.SqlString = filterStatement.ToString, .SqlParameters = parameters}
    End Function

    ''' <summary>
    ''' This is the in-memory twin of the SQL filter and does not check the date range; that is done
    ''' by DoesWorkflowMeetDateRange. When no activity matches the Service, only DoesNotExist
    ''' passes.
    ''' </summary>
    Public Function DoesWorkflowMeetFilterItem(workflow As Workflow) As Boolean
        Dim filterItemActivity As Activity = GetFilterItemActivity(workflow)
        If filterItemActivity Is Nothing Then
            Return Me.ActivityState = ActivityStates.DoesNotExist
        Else
            ' Each case returns False as soon as its test fails. States with no case here,
            ' DoesExist and DoesNotExist, go straight to the final return.
            Select Case Me.ActivityState
                Case ActivityStates.HasNotStarted
                    If filterItemActivity.HasStarted Then Return False
                Case ActivityStates.HasStarted
                    If Not filterItemActivity.HasStarted Then Return False
                Case ActivityStates.IsBooked
                    If Not filterItemActivity.IsBooked Then Return False
                Case ActivityStates.IsNotBooked
                    If filterItemActivity.IsBooked Then Return False
                Case ActivityStates.IsComplete
                    If Not filterItemActivity.IsComplete Then Return False
                Case ActivityStates.IsNotComplete
                    If filterItemActivity.IsComplete Then Return False
                Case ActivityStates.DoesExistExNotApplicable
                    If filterItemActivity.NotApplicable Then Return False
                Case ActivityStates.IsNotApplicable
                    If Not filterItemActivity.NotApplicable Then Return False
                Case ActivityStates.IsCompleteExNotApplicable
                    ' Not binds tighter than Or, so this fails when the activity is incomplete or
                    ' is marked not applicable. For example, a complete activity that is marked
                    ' not applicable returns False.
                    If Not filterItemActivity.IsComplete Or filterItemActivity.NotApplicable Then Return False
            End Select
            ' An activity reached this point, so every state passes except DoesNotExist.
            Return Me.ActivityState <> ActivityStates.DoesNotExist
        End If
    End Function

    Public Function GetFilterItemActivity(workflowToSearch As Workflow) As Activity
        ' Returns the first activity whose Service key equals this item's, or Nothing when there
        ' is none. Both this item's Service and each activity's Service are dereferenced.
        Return workflowToSearch.Activities.FirstOrDefault(Function(ja) ja.Service.PrimaryKey = Me.Service.PrimaryKey)
    End Function

    ''' <summary>
    ''' Picks the date column that matches the state (start, booked start or completion) and tests
    ''' it against the range. IsValidDate is called with True as its second argument. The handled
    ''' states match ShouldUseDateFiltering.
    ''' </summary>
    Private Function DoesActivityMeetDateRange(activity As Activity) As Boolean
        If activity Is Nothing Then
            Throw New System.ArgumentNullException("activity", "The activity cannot be nothing.")
        End If
        Dim dateTimeToCheck As DateTime? = Nothing
        Select Case Me.ActivityState
            Case ActivityStates.HasStarted
                dateTimeToCheck = activity.StartDate
            Case ActivityStates.IsBooked
                dateTimeToCheck = activity.BookedStartDate
            Case ActivityStates.IsComplete, ActivityStates.IsCompleteExNotApplicable
                dateTimeToCheck = activity.CompletionDate
            Case Else
                Throw New NotImplementedException("Activity State " & Me.ActivityState & " is not implemented.")
        End Select

        Return DateRangePickerState.IsValidDate(dateTimeToCheck, True)
    End Function

    ''' <summary>
    ''' Items whose state has no date meaning always pass. Otherwise the workflow's matching
    ''' activity is checked against the date range.
    ''' </summary>
    Public Function DoesWorkflowMeetDateRange(workflow As Workflow) As Boolean
        If Not Me.ShouldUseDateFiltering() Then Return True
        Dim fia As Activity = GetFilterItemActivity(workflow)
        Return Me.DoesActivityMeetDateRange(fia)
    End Function

    ''' <summary>
    ''' These four states are exactly the ones for which GetWorkflowSqlFilterStatement and
    ''' DoesActivityMeetDateRange use the date range, and the ones whose Description includes the
    ''' range text.
    ''' </summary>
    Public Function ShouldUseDateFiltering() As Boolean
        Return Me.ActivityState = ActivityStates.IsBooked Or Me.ActivityState = ActivityStates.IsComplete Or
               Me.ActivityState = ActivityStates.HasStarted Or Me.ActivityState = ActivityStates.IsCompleteExNotApplicable
    End Function

    ''' <summary>
    ''' Any change inside the date range state is reported as a change of the DateRangePickerState
    ''' property. A change to its FriendlyDescription also changes Description, so that is announced
    ''' as well.
    ''' </summary>
    Private Sub DateRangePickerStateChanged(sender As Object, e As PropertyChangedEventArgs) Handles m_DateRangePickerState.PropertyChanged
        OnPropertyChanged(DateRangePickerStateDescriptor)
        If String.Equals(e.PropertyName, DateRangePickerState.FriendlyDescriptionDescriptor.Name) Then
            OnPropertyChanged(DescriptionDescriptor)
        End If
    End Sub

    ''' <summary>
    ''' The base validation runs first, then the Service rule is applied on top of it.
    ''' </summary>
    Public Overrides Sub Validate()
        MyBase.Validate()
        Me.ValidateServiceProperty()
    End Sub

    Private Sub ValidateServiceProperty()
        ' A Service that is Nothing or equal to Service.EmptyService counts as not selected.
        ' Passing Nothing clears the error.
        MyBase.SetError(ServiceDescriptor, If(Service Is Nothing Or Service Is Service.EmptyService, "Must select a Service.", Nothing))
        ' The ServiceDescription error copies whatever the entity's default indexer returns for
        ' the Service property name, so a bound description field shows the same state as Service.
        MyBase.SetError(ServiceDescriptionDescriptor, Me(ServiceDescriptor.Name))
    End Sub

    ''' <summary>
    ''' Once the base rules pass, a request that includes create, recover or write permission is
    ''' allowed whatever the connectivity. Any other request is allowed only while
    ''' Connectivity.IsOnline is true.
    ''' </summary>
    Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean
        If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then Return False
        If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.CreateEntity) Then Return True
        If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.RecoverEntity) Then Return True
        If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.WriteEntity) Then Return True
        Return Connectivity.IsOnline
    End Function

End Class
