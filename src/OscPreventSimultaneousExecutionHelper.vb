Imports System.Threading

''' <summary>
''' Lets a caller wait until it owns a shared integer that holds the owning thread ID;
''' SEMAPHORE_NO_THREAD_ID means no owner.
''' </summary>
Public Module OscPreventSimultaneousExecutionHelper

    Public Const SEMAPHORE_NO_THREAD_ID As Integer = -1
    Public Const ITERATION_SLEEP_TIME As Integer = 100

    ''' <summary>
    ''' semaphoreThreadID must be the shared field itself, passed ByRef, so CompareExchange works on
    ''' one storage location. The caller releases it by setting it back to SEMAPHORE_NO_THREAD_ID. A
    ''' thread that already owns it is not recognised and waits until the timeout.
    ''' </summary>
    Public Sub WaitUntilNoOtherThreadExecuting(ByRef semaphoreThreadID As Integer, ByVal currentThreadID As Integer)
        Dim timeOutTime As DateTime = GetTimeoutTime()
        'Wait until no other thread is executing
        While True
            'Try to set the current thread id in the semaphore
            '!!! This is a thread safe operation !!!
            If Interlocked.CompareExchange(semaphoreThreadID, currentThreadID, SEMAPHORE_NO_THREAD_ID) = SEMAPHORE_NO_THREAD_ID Then
                'If semaphore thread id equaled SEMAPHORE_NO_THREAD_ID
                '  -> semaphore thread id is set to currentThreadID
                '  -> No other thread is executing the critical code
                'Leave wait loop
                Exit While
            End If

            ' The deadline is QueryTimeout seconds from the start, checked between 100 ms sleeps.
            ' For example, a QueryTimeout of 30 allows about 300 tries.
            If DateTime.Now > timeOutTime Then Throw New OscThreadWaitTimeoutExeption

            'Sleep before next try
            Thread.Sleep(ITERATION_SLEEP_TIME)
        End While
    End Sub

    Private Function GetTimeoutTime() As DateTime
        Return DateTime.Now.AddSeconds(OnSiteBusinessEntityBase.Connectivity.QueryTimeout)
    End Function

    Public Class OscThreadWaitTimeoutExeption
        Inherits Exception
    End Class

End Module
