' Records one step of an offline synchronisation run as a persisted entity keyed by its parent
' sync event and its step kind. A caller creates it with the parent and step, may set an initial
' Skipped or Waiting status, calls Started, may flag warnings or user cancellation, and finishes
' with one of the Ended overloads. Both overloads stop the stopwatch, store the elapsed
' milliseconds and write a log line. Every status change made through the Status setter is
' reported to the parent event. GetLoadBuilder rebuilds steps from the SyncEventStep table using a
' dictionary of already loaded parent events, and GetSaveBuilder writes the same columns back.
Imports System.Text
Imports FenvoRix.Foundation

' History:     102698   24/11/2017   Init
'              102698   14/12/2017   Handle potential exception message being null
Public Class OfflineSyncEventStep : Inherits OnSiteBusinessEntityBaseWithSavePattern

    '' Constants
    Public Const SYNC_EVENT_STEP_DATABASE_TABLE As String = "SyncEventStep"

    '' Private members
    Private m_Stopwatch As Stopwatch
    ''' <summary>
    ''' Stays Nothing until Started runs or a loaded row supplies it, and the Status setter uses its
    ''' absence to refuse finished states.
    ''' </summary>
    Private m_StepStart As Date?
    Private m_Status As OfflineSyncStatusEnum
    Private m_Cancelled As Boolean
    Private m_Message As String
    ''' <summary>
    ''' Elapsed milliseconds, set by either Ended overload or from the database, and Nothing while
    ''' the step has not ended.
    ''' </summary>
    Private m_Duration As Long?

    '' Constructors
    ' For new Syncs
    Public Sub New(ByVal parentSyncEvent As OfflineSyncEvent, ByVal syncStep As OfflineSyncStepEnum)

        ' The parent is part of the composite key and receives status notifications, so it cannot
        ' be missing.
        If parentSyncEvent Is Nothing Then Throw New ArgumentNullException(NameOf(parentSyncEvent), "OfflineSyncEventStep objects must have a parent OfflineSyncEvent")

        Dim key As New DataKey(Of OfflineSyncEvent, OfflineSyncStepEnum)
        ' Element1 holds the parent event and Element2 the step kind, and ParentSyncEvent and
        ' SyncStep read back these same positions.
        key.Element1 = key.GetNewElement(ParentSyncEventDescriptor, parentSyncEvent)
        key.Element2 = key.GetNewElement(SyncStepDescriptor, syncStep)
        Me.DataKey = key

    End Sub

    ''' <summary>
    ''' Leaves the data key unset because the load builder's entity factory fills it from the row's
    ''' key columns.
    ''' </summary>
    Private Sub New()
        '' Used by Load builder
    End Sub

    '' Keys
    Protected Overrides Function GetNewDataKey() As DataKey
        ' Rebuilds the key from the current property values in the same element order the
        ' constructor uses.
        Dim key As New DataKey(Of OfflineSyncEvent, OfflineSyncStepEnum)
        key.Element1 = key.GetNewElement(ParentSyncEventDescriptor, ParentSyncEvent)
        key.Element2 = key.GetNewElement(SyncStepDescriptor, SyncStep)
        Return key
    End Function

    '' Properties
    ''
    '' Key elements
    ''
    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="SyncEventID")>
    Public ReadOnly Property ParentSyncEvent As OfflineSyncEvent
        Get
            ' Copies the parent from the key on first read, and returns Nothing while the key is
            ' not initialised.
            If _ParentSyncEvent Is Nothing And IsDataKeyInitialised() Then
                _ParentSyncEvent = GetDataKey(Of OfflineSyncEvent, OfflineSyncStepEnum)().Element1.Value
            End If
            Return _ParentSyncEvent
        End Get
    End Property
    Private _ParentSyncEvent As OfflineSyncEvent
    Public Shared ReadOnly ParentSyncEventDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(x As OfflineSyncEventStep) x.ParentSyncEvent)

    <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
    Public ReadOnly Property SyncStep As OfflineSyncStepEnum
        Get
            ' Same lazy read as ParentSyncEvent, but while the key is not initialised the nullable
            ' stays empty and .Value throws InvalidOperationException.
            If Not _SyncStep.HasValue And IsDataKeyInitialised() Then
                _SyncStep = GetDataKey(Of OfflineSyncEvent, OfflineSyncStepEnum)().Element2.Value
            End If
            Return _SyncStep.Value
        End Get
    End Property
    Private _SyncStep As OfflineSyncStepEnum?
    Public Shared ReadOnly SyncStepDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(x As OfflineSyncEventStep) x.SyncStep)

    ''
    '' Other properties
    ''
    <BusinessEntityPropertyDescriptor(SqlDbType.DateTime, IsNullable:=True)>
    Public ReadOnly Property StepStart As Date?
        <DebuggerStepThrough()> Get
            Return m_StepStart
        End Get
    End Property
    Public Shared ReadOnly StepStartDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(x As OfflineSyncEventStep) x.StepStart)

    <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
    Public Property Status As OfflineSyncStatusEnum
        Get
            Return m_Status
        End Get
        Private Set(value As OfflineSyncStatusEnum)
            ' Success, Warning and Exception count as finished and need StepStart, which Started
            ' sets, while Running, Skipped and Waiting may be set at any time. The load builder
            ' registers the StepStart column ahead of Status.
            If Not StepStart.HasValue And (value = OfflineSyncStatusEnum.Success Or value = OfflineSyncStatusEnum.Warning Or value = OfflineSyncStatusEnum.Exception) Then
                Throw New InvalidOperationException("Cannot set Status to Success, Warning or Exception on a OfflineSyncEventStep that hasn't Started.")
            End If
            ' Only a real change notifies the parent, so assigning the current status again raises
            ' nothing.
            If value <> m_Status Then
                m_Status = value
                ParentSyncEvent.OnSyncStepStatusChanged(New OfflineSyncEvent.SyncStepStatusChangedEventArgs(SyncStep, m_Status))
            End If
        End Set
    End Property
    Public Shared ReadOnly StatusDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(x As OfflineSyncEventStep) x.Status)

    <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
    Public ReadOnly Property Cancelled As Boolean
        <DebuggerStepThrough()> Get
            Return m_Cancelled
        End Get
    End Property
    Public Shared ReadOnly CancelledDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(x As OfflineSyncEventStep) x.Cancelled)

    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=500, IsNullable:=True)>
    Public Property Message As String
        <DebuggerStepThrough()> Get
            Return m_Message
        End Get
        Set(ByVal value As String)
            ' Text longer than the column's MaxLength is cut to fit, so a 620-character message
            ' keeps its first 500 characters.
            If value <> m_Message Then
                m_Message = Left(value, MessageDescriptor.MaxLength)
            End If
        End Set
    End Property
    Public Shared ReadOnly MessageDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(x As OfflineSyncEventStep) x.Message)

    <BusinessEntityPropertyDescriptor(SqlDbType.BigInt, IsNullable:=True)>
    Public ReadOnly Property Duration As Long?
        <DebuggerStepThrough()> Get
            Return m_Duration
        End Get
    End Property
    Public Shared ReadOnly DurationDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(x As OfflineSyncEventStep) x.Duration)

    <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
    Public Property RolledBack As Boolean
    Public Shared ReadOnly RolledBackDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(x As OfflineSyncEventStep) x.RolledBack)

    Public ReadOnly Property DurationInSeconds As Double
        Get
            If m_Duration.HasValue Then
                ' Converts milliseconds to seconds through Decimal, so 1234 ms gives 1.234, and a
                ' step that never ended reports 0.
                Return CDbl(CDec(m_Duration.Value) / 1000)
            Else
                Return 0R
            End If
        End Get
    End Property

    Public ReadOnly Property NotCancelled As Boolean
        Get
            Return Not m_Cancelled
        End Get
    End Property

    '' Methods
    Public Sub InitaliseStatus(ByVal status As OfflineSyncStatusEnum)
        ' Only the two pre-start states are accepted here, and going through Status also notifies
        ' the parent when the value changes.
        If status = OfflineSyncStatusEnum.Skipped Or status = OfflineSyncStatusEnum.Waiting Then
            Me.Status = status
        Else
            Throw New ArgumentOutOfRangeException(NameOf(status), "OfflineSyncEventStep can only be initialised to Skipped or Waiting. ")
        End If
    End Sub

    Public Sub Started()
        ' StepStart doubles as the started flag, so a second call throws before anything changes.
        If StepStart.HasValue Then Throw New InvalidOperationException("Cannot call Started on a OfflineSyncEventStep twice.")
        ' Running is not a finished state, so it may be set before StepStart is assigned on the
        ' next line.
        Status = OfflineSyncStatusEnum.Running
        m_StepStart = Date.Now
        ' The stopwatch, not the StepStart timestamp, supplies the duration that is stored and
        ' logged.
        m_Stopwatch = Stopwatch.StartNew
        '' Log
        LogSyncStepStart()
    End Sub

    ''' <summary>
    ''' A Warning or Exception set earlier is kept, and any other status, including Running, becomes
    ''' Success. This relies on the stopwatch that Started creates.
    ''' </summary>
    Public Sub Ended()

        '' We are not in an Exception situation or a warning, this can only mean success
        If Status <> OfflineSyncStatusEnum.Exception And Status <> OfflineSyncStatusEnum.Warning Then
            Status = OfflineSyncStatusEnum.Success
        End If

        '' Set the duration
        m_Stopwatch.Stop()
        m_Duration = m_Stopwatch.ElapsedMilliseconds
        '' log it
        LogSyncStepEnd()
    End Sub

    Public Sub Ended(ByVal ex As Exception)

        ' An exception always replaces any earlier Warning or Success.
        Status = OfflineSyncStatusEnum.Exception

        '' Exception handling
        '' AggregateException types, specifically the Offline Sync processes, have the details of their exceptions in the InnerExceptions collection
        ''   so we drill down here so that the Sync Step message is saved with the important information
        If TypeOf ex Is AggregateException Then
            Dim messages As New StringBuilder(64)
            Dim aggEx = DirectCast(ex, AggregateException)

            ' Each inner message goes on its own line, so two inner failures give two lines. The
            ' combined text is then trimmed to 500 characters by the Message setter.
            For Each exception In aggEx.InnerExceptions
                messages.AppendLine(exception.Message)
            Next
            Me.Message = messages.ToString
        Else
            Me.Message = ex.Message
        End If

        '' Set the duration
        m_Stopwatch.Stop()
        m_Duration = m_Stopwatch.ElapsedMilliseconds
        '' log it
        LogSyncStepEnd()
    End Sub

    ''' <summary>
    ''' Marks this step and its parent as cancelled and records a Warning, so a later Ended()
    ''' without an exception keeps Warning rather than Success. Setting Warning requires Started to
    ''' have run.
    ''' </summary>
    Public Sub CancelledByUser()
        Status = OfflineSyncStatusEnum.Warning
        Me.Message = "Cancelled by User"
        m_Cancelled = True
        ParentSyncEvent.Cancelled = True
    End Sub

    ''' <summary>
    ''' Setting Warning before Ended() makes the step finish as a warning, and the new message
    ''' replaces any earlier one.
    ''' </summary>
    Public Sub SetWarningStatus(ByVal warningMessage As String)
        Status = OfflineSyncStatusEnum.Warning
        Me.Message = warningMessage
    End Sub

    Private Sub LogSyncStepStart()
        LogFile.EnterTrace(NameOf(OfflineSyncEventStep) & ".LogSyncStepStart", "Started " & SyncStep.ToString & ".")
    End Sub

    Private Sub LogSyncStepEnd()
        ' A successful step that ran 1234 ms logs "Ended <step> Successfully. It ran for 1.234
        ' seconds." followed by any rollback note and message.
        Dim message As New StringBuilder("Ended ", 128)
        message.Append(SyncStep.ToString)
        ' Running, Skipped and Waiting add no wording after the step name.
        Select Case Status
            Case OfflineSyncStatusEnum.Success
                message.Append(" Successfully")
            Case OfflineSyncStatusEnum.Warning
                message.Append(" with Warnings")
            Case OfflineSyncStatusEnum.Exception
                message.Append(" in Exception")
        End Select
        message.Append("."c)
        If Duration.HasValue Then
            message.AppendFormat(" It ran for {0:N3} seconds.", Duration.Value / 1000R)
        End If
        If RolledBack Then
            message.Append(" The database was Rolled Back.")
        End If
        ' The status name comes before the text, as in "Warning Message: Cancelled by User".
        If Not String.IsNullOrEmpty(Me.Message) Then
            message.Append(" "c)
            message.Append(Status.ToString)
            message.Append(" Message: ")
            message.Append(Me.Message)
        End If
        LogFile.EnterInformation(NameOf(OfflineSyncEventStep) & ".LogSyncStepEnd", message.ToString)
    End Sub

    '' Database
    Protected Overrides ReadOnly Property DatabaseTableName As String
        Get
            Return SYNC_EVENT_STEP_DATABASE_TABLE
        End Get
    End Property

    ''' <summary>
    ''' syncEventDict must hold every parent the rows reference, keyed by SyncEventID, because the
    ''' dictionary indexer throws KeyNotFoundException for a missing key.
    ''' </summary>
    Public Shared Function GetLoadBuilder(ByVal syncEventDict As IDictionary(Of Guid, OfflineSyncEvent)) As SqlLoadBuilderWithContext(Of OfflineSyncEventStep)
        Dim lb = GetLoadBuilder3G(Of OfflineSyncEventStep)()
        lb.DatabaseTable = SYNC_EVENT_STEP_DATABASE_TABLE

        ''
        '' Keys
        ''
        '' Parent Sync Event
        Dim entityFactory = lb.GetAndSetEntityFactory(Of OfflineSyncEvent, OfflineSyncStepEnum)(Function() New OfflineSyncEventStep, True)
        ' Maps the stored SyncEventID Guid back to the parent object the caller already loaded, so
        ' steps share those instances.
        entityFactory.AddDataKeyElement(Of Guid)(ParentSyncEventDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element1 = dataKey.GetNewElement(ParentSyncEventDescriptor, syncEventDict(valueFromDatabase)))

        '' SyncStep
        entityFactory.AddDataKeyElement(Of OfflineSyncStepEnum)(SyncStepDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element2 = valueFromDatabase)


        ''
        '' Columns
        ''
        lb.AddColumn(Of Date?, OfflineSyncEventStep)(StepStartDescriptor, Sub(ses, valueFromDatabase) ses.m_StepStart = valueFromDatabase)
        ' Status goes through its setter, so the started check and the parent notification apply
        ' during load. The other columns write fields or auto-properties directly.
        lb.AddColumn(Of Integer, OfflineSyncEventStep)(StatusDescriptor, Sub(ses, valueFromDatabase) ses.Status = CType(valueFromDatabase, OfflineSyncStatusEnum))
        lb.AddColumn(Of Boolean, OfflineSyncEventStep)(CancelledDescriptor, Sub(ses, valueFromDatabase) ses.m_Cancelled = valueFromDatabase)
        ' Writing the field directly skips the setter's truncation.
        lb.AddColumn(Of String, OfflineSyncEventStep)(MessageDescriptor, Sub(ses, valueFromDatabase) ses.m_Message = valueFromDatabase)
        lb.AddColumn(Of Long?, OfflineSyncEventStep)(DurationDescriptor, Sub(ses, valueFromDatabase) ses.m_Duration = valueFromDatabase)
        lb.AddColumn(Of Boolean, OfflineSyncEventStep)(RolledBackDescriptor, Sub(ses, valueFromDatabase) ses.RolledBack = valueFromDatabase)

        Return lb.GetSelf
    End Function

    ''' <summary>
    ''' Writes the parent's SyncEventID and the step as a two-column primary key, matching the key
    ''' columns that GetLoadBuilder reads.
    ''' </summary>
    Protected Overrides Function GetSaveBuilder() As SqlBuilder

        Dim sb = MyBase.GetSaveBuilder

        '' Keys
        sb.AddColumn(ParentSyncEventDescriptor, ParentSyncEvent.SyncEventID).IsPrimaryKeyColumn = True
        sb.AddColumn(SyncStepDescriptor, SyncStep).IsPrimaryKeyColumn = True

        '' other properties
        sb.AddColumn(StepStartDescriptor, StepStart)
        sb.AddColumn(StatusDescriptor, Status)
        sb.AddColumn(CancelledDescriptor, Cancelled)
        sb.AddColumn(MessageDescriptor, Message)
        sb.AddColumn(DurationDescriptor, Duration)
        sb.AddColumn(RolledBackDescriptor, RolledBack)

        Return sb.GetSelf
    End Function

End Class
