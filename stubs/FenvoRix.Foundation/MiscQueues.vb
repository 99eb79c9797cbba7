' Stand-in for FenvoRix.Foundation (the maker's framework, which can't be had): background processing queues, a bag of value pairs and a cancellation proxy.
Imports System.Collections.Concurrent
Imports System.Threading

Namespace FenvoRix.Foundation

    Public Class QueuedItemEventArgs(Of T)
        Inherits EventArgs
        Public Sub New(item As T)
            Me.Item = item
        End Sub
        Public ReadOnly Property Item As T
    End Class

    Public Class QueuedItemFailedEventArgs(Of T)
        Inherits QueuedItemEventArgs(Of T)
        Public Sub New(item As T)
            MyBase.New(item)
        End Sub
    End Class

    Public Class ProcessingCompleteEventArgs
        Inherits EventArgs
    End Class

    ''' <summary>
    ''' Processes queued items one at a time, in order, on one background STA thread (so the action
    ''' may use COM). Events are raised on the synchronisation context the queue was made on (the UI
    ''' thread), or on the worker when there is none.
    ''' </summary>
    Public Class CsSingleProcessingQueue(Of T)

        Private ReadOnly m_Items As New ConcurrentQueue(Of T)
        Private ReadOnly m_Context As SynchronizationContext = SynchronizationContext.Current
        Private ReadOnly m_Lock As New Object
        Private m_Worker As Thread
        Private m_Aborted As Boolean

        Public Property ProcessAction As Action(Of T)
        ''' <summary>Pause in milliseconds after each item.</summary>
        Public Property IterationDelay As Integer

        Public Event ItemQueued As EventHandler(Of QueuedItemEventArgs(Of T))
        Public Event QueuedItemProcessed As EventHandler(Of QueuedItemEventArgs(Of T))
        Public Event QueuedItemFailed As EventHandler(Of QueuedItemFailedEventArgs(Of T))
        Public Event ProcessingComplete As EventHandler(Of ProcessingCompleteEventArgs)

        ''' <summary>Adds an item and starts the worker when it is idle.</summary>
        Public Sub Enqueue(item As T)
            m_Items.Enqueue(item)
            Raise(Sub() RaiseEvent ItemQueued(Me, New QueuedItemEventArgs(Of T)(item)))
            SyncLock m_Lock
                m_Aborted = False
                If m_Worker Is Nothing Then
                    m_Worker = New Thread(AddressOf ProcessItems) With {.IsBackground = True, .Name = "CsSingleProcessingQueue"}
                    If Environment.OSVersion.Platform = PlatformID.Win32NT Then m_Worker.SetApartmentState(ApartmentState.STA)
                    m_Worker.Start()
                End If
            End SyncLock
        End Sub

        ''' <summary>Drops the items not yet started; the item in hand finishes.</summary>
        Public Sub AbortProcessing()
            SyncLock m_Lock
                m_Aborted = True
                Dim dropped As T = Nothing
                While m_Items.TryDequeue(dropped)
                End While
            End SyncLock
        End Sub

        Private Sub ProcessItems()
            Do
                Dim item As T = Nothing
                SyncLock m_Lock
                    If m_Aborted OrElse Not m_Items.TryDequeue(item) Then
                        m_Worker = Nothing
                        Exit Do
                    End If
                End SyncLock
                Try
                    ProcessAction.Invoke(item)
                    Raise(Sub() RaiseEvent QueuedItemProcessed(Me, New QueuedItemEventArgs(Of T)(item)))
                Catch ex As Exception
                    LogFile.EnterException("CsSingleProcessingQueue.ProcessItems", ex, "Processing a queued item failed.")
                    Raise(Sub() RaiseEvent QueuedItemFailed(Me, New QueuedItemFailedEventArgs(Of T)(item)))
                End Try
                If IterationDelay > 0 Then Thread.Sleep(IterationDelay)
            Loop
            Raise(Sub() RaiseEvent ProcessingComplete(Me, New ProcessingCompleteEventArgs))
        End Sub

        Private Sub Raise(raiser As Action)
            If m_Context Is Nothing Then raiser() Else m_Context.Send(Sub(state) raiser(), Nothing)
        End Sub

    End Class

    Public Class QueueItemFailedRemoved(Of T)
        Inherits EventArgs
        Public Sub New(item As T)
            Me.Item = item
        End Sub
        Public ReadOnly Property Item As T
    End Class

    ''' <summary>
    ''' Holds items until their action succeeds. A background pass every <see cref="RetryDelay"/>
    ''' milliseconds runs the action on each item; True removes it, False (or an exception) keeps it
    ''' for the next pass. After <see cref="MaximumAttempts"/> failed tries an item is removed and
    ''' QueuedItemFailedRemoved is raised.
    ''' </summary>
    Public Class CsThreadBatchProcessor(Of T)

        Private ReadOnly m_ProcessAction As Func(Of T, Boolean)
        Private ReadOnly m_Items As New List(Of KeyValuePair(Of T, Integer))
        Private ReadOnly m_Timer As Timer
        Private m_Aborted As Boolean

        Public Sub New(processAction As Func(Of T, Boolean))
            m_ProcessAction = processAction
            m_Timer = New Timer(Sub(state) ProcessPass(False), Nothing, Timeout.Infinite, Timeout.Infinite)
        End Sub

        Private Const RetryDelay As Integer = 1000
        Private Const MaximumAttempts As Integer = 600

        Public Event QueuedItemFailedRemoved As EventHandler(Of QueueItemFailedRemoved(Of T))

        Public Sub AddItemToProcess(item As T)
            SyncLock m_Items
                m_Aborted = False
                m_Items.Add(New KeyValuePair(Of T, Integer)(item, 0))
                m_Timer.Change(RetryDelay, Timeout.Infinite)
            End SyncLock
        End Sub

        ''' <summary>Stops processing. With <paramref name="tryProcessingRemainingItems"/> each remaining item is tried once more first; whatever is left is removed as failed.</summary>
        Public Sub AbortProcessing(tryProcessingRemainingItems As Boolean)
            SyncLock m_Items
                m_Aborted = True
                m_Timer.Change(Timeout.Infinite, Timeout.Infinite)
            End SyncLock
            If tryProcessingRemainingItems Then ProcessPass(True)
            Dim failed As List(Of T)
            SyncLock m_Items
                failed = m_Items.Select(Function(i) i.Key).ToList()
                m_Items.Clear()
            End SyncLock
            failed.ForEach(Sub(i) RaiseEvent QueuedItemFailedRemoved(Me, New QueueItemFailedRemoved(Of T)(i)))
        End Sub

        Private Sub ProcessPass(finalPass As Boolean)
            Dim pass As List(Of KeyValuePair(Of T, Integer))
            SyncLock m_Items
                If m_Aborted AndAlso Not finalPass Then Return
                pass = m_Items.ToList()
            End SyncLock
            For Each entry In pass
                Dim done As Boolean
                Try
                    done = m_ProcessAction(entry.Key)
                Catch ex As Exception
                    LogFile.EnterException("CsThreadBatchProcessor.ProcessPass", ex, "Processing a batch item failed.")
                End Try
                Dim removedAsFailed As Boolean
                SyncLock m_Items
                    Dim index = m_Items.IndexOf(entry)
                    If index < 0 Then Continue For
                    If done Then
                        m_Items.RemoveAt(index)
                    ElseIf entry.Value + 1 >= MaximumAttempts AndAlso Not finalPass Then
                        m_Items.RemoveAt(index)
                        removedAsFailed = True
                    Else
                        m_Items(index) = New KeyValuePair(Of T, Integer)(entry.Key, entry.Value + 1)
                    End If
                End SyncLock
                If removedAsFailed Then RaiseEvent QueuedItemFailedRemoved(Me, New QueueItemFailedRemoved(Of T)(entry.Key))
            Next
            SyncLock m_Items
                If Not m_Aborted AndAlso m_Items.Any Then m_Timer.Change(RetryDelay, Timeout.Infinite)
            End SyncLock
        End Sub

    End Class

    ''' <summary>A pair of values held in a <see cref="ConcurrentBagOfValues(Of T1, T2)"/>.</summary>
    Public Class BagOfValuesItem2(Of T1, T2)
        Public Sub New(value1 As T1, value2 As T2)
            Me.Value1 = value1
            Me.Value2 = value2
        End Sub
        Public ReadOnly Property Value1 As T1
        Public ReadOnly Property Value2 As T2
    End Class

    ''' <summary>A thread-safe bag of value pairs, filled from load callbacks and read once the load is done.</summary>
    Public Class ConcurrentBagOfValues(Of T1, T2)
        Inherits ConcurrentBag(Of BagOfValuesItem2(Of T1, T2))

        Public Overloads Sub Add(value1 As T1, value2 As T2)
            Add(New BagOfValuesItem2(Of T1, T2)(value1, value2))
        End Sub

        Public Sub Clear()
            Dim taken As BagOfValuesItem2(Of T1, T2) = Nothing
            While TryTake(taken)
            End While
        End Sub

    End Class

    ''' <summary>Stands between a long job and whoever may cancel it, or discard it (the job's result is no longer wanted).</summary>
    Public Class CancellationTokenSourceProxy

        Public ReadOnly Property IsCancelled As Boolean

        Public ReadOnly Property IsDiscarded As Boolean

    End Class

End Namespace
