Imports System.Threading

Namespace background
Public Class extended_lock
    Private _current_context As String
    Private _current_thread As Thread

    Private _locks_count As Integer = 0

    Public ReadOnly Property current_context As String
        Get
            Return (Me._current_context)
        End Get
    End Property
    Public ReadOnly Property entered As Boolean
        Get
            Return (Me._locks_count > 0)
        End Get
    End Property
    Public Sub lock(context As String)


        ' Monitor is reentrant, so the owning thread may call lock again. _locks_count records the
        ' nesting depth.
        Monitor.Enter(Me)
        Interlocked.Increment(Me._locks_count)
        _current_context = context
        _current_thread = Thread.CurrentThread
    End Sub
    ''' <summary>
    ''' Blocks until no other thread holds the lock, then returns without holding it.
    ''' </summary>
    Public Sub wait_unlock()
        SyncLock Me
        End SyncLock
    End Sub
    Public Sub unlock()
        ' Only the call that brings the count to zero releases the monitor. Monitor.Exit throws
        ' SynchronizationLockException unless it runs on the thread that entered.
        If Interlocked.Decrement(_locks_count) = 0 Then
            _current_context = Nothing
            Monitor.Exit(Me)
        Else
            _current_context = "multi exit" & _locks_count
        End If
    End Sub

    Public Sub any_unlock()
        If _current_context Is Nothing = False Then
            Dim cc As Integer = _current_thread.ManagedThreadId
            Dim rr As Integer = Thread.CurrentThread.ManagedThreadId
        End If

        _current_context = Nothing
        ' The count is reset in one step, and the monitor is exited at most once whatever the
        ' depth was.
        Dim c = Interlocked.Exchange(_locks_count, 0)
        If c > 0 Then
            Monitor.Exit(Me)
        End If
    End Sub
End Class
End Namespace
