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
        ' Each call exits the monitor once, matching one Enter in lock. Monitor.Exit throws
        ' SynchronizationLockException unless it runs on the thread that entered.
        If Interlocked.Decrement(_locks_count) = 0 Then
            _current_context = Nothing
        Else
            _current_context = "multi exit" & _locks_count
        End If
        Monitor.Exit(Me)
    End Sub

    Public Sub any_unlock()
        If _current_context Is Nothing = False Then
            Dim cc As Integer = _current_thread.ManagedThreadId
            Dim rr As Integer = Thread.CurrentThread.ManagedThreadId
        End If

        If _locks_count > 0 AndAlso Not Monitor.IsEntered(Me) Then
            Throw New SynchronizationLockException()
        End If
        _current_context = Nothing
        ' The count is reset in one step, and the monitor is exited once for each level of
        ' depth.
        Dim c = Interlocked.Exchange(_locks_count, 0)
        For i As Integer = 1 To c
            Monitor.Exit(Me)
        Next
    End Sub
End Class
End Namespace
