Option Explicit On
Option Infer Off
Option Strict On
Imports System.Threading

''' <summary>
''' Utility to prevent certain code blocks from running simultaneous, and allow skipping/waiting.
''' </summary>
Public Class SimultanousExecutionPreventer

#Region "Definitions"

    ''' <summary>
    ''' This value marks the lock as free. A real thread ID passed in must never equal -1, or "free"
    ''' and "owned" could not be told apart.
    ''' </summary>
    Public Const SEMAPHORE_NO_THREAD_ID As Integer = -1
    ''' <summary>
    ''' Polling interval in milliseconds between checks while waiting.
    ''' </summary>
    Public Const ITERATION_SLEEP_TIME As Integer = 100

#End Region
#Region "Sub-classes"


    Public Class SimultaneousExecutionSuppressor
        Inherits Foundation.Suppressor

        Public Sub New(disposeAction As Action)
            MyBase.New(disposeAction)
        End Sub
    End Class
#End Region

    ''' <summary>
    ''' This is in seconds, because GetTimeoutTime uses AddSeconds.
    ''' </summary>
    Private ReadOnly m_DeadlockWaitTime As Integer
    ''' <summary>
    ''' Holds the ID of the owning thread. Taking and releasing the lock change it only through
    ''' CompareExchange.
    ''' </summary>
    Private m_SemaphoreCurrentThreadId As Integer = SEMAPHORE_NO_THREAD_ID

    Public Sub New(Optional deadlockWaitTime As Integer? = Nothing)
        m_DeadlockWaitTime = If(deadlockWaitTime.HasValue, deadlockWaitTime.Value, OnSiteBusinessEntityBase.Connectivity.QueryTimeout)
    End Sub

    ''' <summary>
    ''' Immediately try to take a lock, if the lock is already taken, then return immediately. If automatic lock-take was not possible, then return nothing.
    ''' </summary>
    ''' <param name="currentThreadID"></param>
    ''' <returns></returns>
    Public Function TryTakeLock(currentThreadID As Integer) As SimultaneousExecutionSuppressor

        ' The same thread already owns the lock. It gets Nothing, takes no second lock and so
        ' releases nothing.
        If Object.Equals(m_SemaphoreCurrentThreadId, currentThreadID) Then
            Return Nothing
        ElseIf Interlocked.CompareExchange(m_SemaphoreCurrentThreadId, currentThreadID, SEMAPHORE_NO_THREAD_ID) = SEMAPHORE_NO_THREAD_ID Then
            'We took the lock
            Return New SimultaneousExecutionSuppressor(
                    Sub()
                        ' This releases only while this thread ID is still the owner, so a second
                        ' Dispose leaves another owner untouched.
                        Interlocked.CompareExchange(m_SemaphoreCurrentThreadId, SEMAPHORE_NO_THREAD_ID, currentThreadID)
                    End Sub)
        Else
            ' Another thread owns the lock. This waits for its release, then returns Nothing
            ' without taking the lock, and throws once the time is up.
            Dim timeoutTime As DateTime = Me.GetTimeoutTime()

            While True
                If Object.Equals(m_SemaphoreCurrentThreadId, SEMAPHORE_NO_THREAD_ID) Then
                    'The current lock is released.
                    Return Nothing
                ElseIf DateTime.Now > timeoutTime Then
                    Throw New OscThreadWaitTimeoutExeption
                Else
                    ' With a 30 second wait time, this checks about 300 times before it throws.
                    Thread.Sleep(ITERATION_SLEEP_TIME)
                End If
            End While
        End If
    End Function

    ''' <summary>
    ''' Wait until other threads does not work on any takes, then take a lock, and continue to work. The lock will be released on Dispose only.
    ''' </summary>
    Public Function ContinueWorkWhenOtherThreadsCompleted(currentThreadID As Integer) As SimultaneousExecutionSuppressor
        ' Not reentrant. A thread that already holds the lock waits on its own ID until the
        ' timeout, then throws.
        Dim timeoutTime As DateTime = Me.GetTimeoutTime()

        While True
            If Interlocked.CompareExchange(m_SemaphoreCurrentThreadId, currentThreadID, SEMAPHORE_NO_THREAD_ID) = SEMAPHORE_NO_THREAD_ID Then
                'We took the lock
                Return New SimultaneousExecutionSuppressor(
                        Sub()
                            Interlocked.CompareExchange(m_SemaphoreCurrentThreadId, SEMAPHORE_NO_THREAD_ID, currentThreadID)
                        End Sub)
            ElseIf DateTime.Now > timeoutTime Then
                Throw New OscThreadWaitTimeoutExeption
            Else
                Thread.Sleep(ITERATION_SLEEP_TIME)
            End If
        End While
    End Function

    ''' <summary>
    ''' The deadline is fixed once per call, from the wall clock.
    ''' </summary>
    Private Function GetTimeoutTime() As DateTime
        Return DateTime.Now.AddSeconds(m_DeadlockWaitTime)
    End Function

    Public Class OscThreadWaitTimeoutExeption
        Inherits Exception
    End Class

End Class
