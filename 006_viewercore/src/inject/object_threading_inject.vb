' Provides named, reentrant locks keyed by string: each name maps to a thread_port in a shared
' concurrent dictionary, created on first use by get_piece. The public thread_* functions resolve
' the name and forward to a private helper that calls the port's lock, wait or unlock members. A
' port records its owning thread and nesting depth, and an AutoResetEvent wakes one blocked thread
' per release. Entries leave the dictionary when fully released or through thread_delete_deads, so
' a later call with the same name gets a new port.
Imports System.Collections.Concurrent
Imports System.Threading

Namespace inject
Public Module object_threading_inject

#Region "thread_port"

    ''' <summary>
    ''' A lock whose state (0 free, 1 held) changes only through Interlocked.CompareExchange, so
    ''' exactly one thread wins each claim; the owning thread may re-enter, counted in
    ''' _thread_locks.
    ''' </summary>
    Private Class thread_port
        Public description As String
        Public key As String
        Private _thread_locks As Integer = 0
        Private _thread As Thread = Nothing
        ''' <summary>
        ''' Starts signalled so the first waiter passes straight through; each release calls Set,
        ''' letting one blocked thread retry the claim.
        ''' </summary>
        Private _lock As New AutoResetEvent(True)
        Private _lock_state As Integer = 0

        Public ReadOnly Property thread As Thread
            Get
                Return _thread
            End Get
        End Property

        Public ReadOnly Property in_thread_locks As Integer
            Get
                Return _thread_locks
            End Get
        End Property

        Public Function locked() As Boolean
            Return _lock_state > 0
        End Function

        Public Sub [lock]()
            If _thread Is Thread.CurrentThread Then
                _thread_locks += 1
            Else
                ' Claims the lock atomically, only when the state is 0; otherwise waits for a Set.
                Do While Interlocked.CompareExchange(_lock_state, 1, 0) <> 0
                    _lock.WaitOne()
                Loop
                _thread = Thread.CurrentThread
                _thread_locks = 1
            End If
        End Sub

        ''' <summary>
        ''' Blocks until the port is free without claiming it; after each wake it sets the event
        ''' again so the signal is passed on to a thread that is waiting to lock.
        ''' </summary>
        Public Sub wait_unlock()
            Do While locked()
                _lock.WaitOne()
                _lock.Set()
            Loop
        End Sub
        ''' <summary>
        ''' Tries the claim before the re-entry check. Each wait may use the full timeout, so the
        ''' total can exceed it; a wait that times out ends the attempt with False.
        ''' </summary>
        Public Function [lock](ByVal timeout As Integer) As Boolean
            Dim wait As Stopwatch = Stopwatch.StartNew()
            Do While wait.ElapsedMilliseconds < timeout
                If Interlocked.CompareExchange(_lock_state, 1, 0) = 0 Then
                    _thread = Thread.CurrentThread
                    _thread_locks = 1
                    Return True
                End If
                If _thread Is Thread.CurrentThread Then
                    _thread_locks += 1
                    Return True
                End If
                If Not _lock.WaitOne(timeout) Then Exit Do
            Loop
            Return False
        End Function

        ''' <summary>
        ''' For the owner, decrements the nest count and releases only at zero: a thread that locked
        ''' twice gets True from both calls, and only the second frees the port. Any other thread
        ''' releases the port outright, whatever its depth.
        ''' </summary>
        Public Function thread_unlock() As Boolean
            If _lock_state = 1 Then
                If _thread Is Thread.CurrentThread Then
                    _thread_locks -= 1
                    If _thread_locks = 0 Then
                        Return [unlock]()
                    Else
                        Return True
                    End If
                Else
                    Return [unlock]()
                End If
            Else
                Return False
            End If

        End Function

        Public Function [unlock]() As Boolean
            ' Only a 1 to 0 transition succeeds, so a repeated release returns False and does not
            ' set the event a second time.
            If Interlocked.CompareExchange(_lock_state, 0, 1) = 1 Then
                _thread_locks = 0
                _thread = Nothing
                _lock.Set()
                Return True
            Else
                Return False
            End If
        End Function

    End Class

#End Region

    Private threading_monitor_collection_string As New ConcurrentDictionary(Of String, thread_port)

    Public Function thread_locks_count() As Long

        Return threading_monitor_collection_string.Count

    End Function

    Public Function thread_delete_deads() As Long
        Dim result As Long = 0
        ' Iterates over a snapshot so entries can be removed during the loop; ports that are
        ' unlocked, or whose owning thread has ended, are removed and released.
        For Each tp As thread_port In threading_monitor_collection_string.Values.ToArray
            Dim thread As Thread = tp.thread
            If (Not tp.locked) OrElse (thread IsNot Nothing AndAlso Not thread.IsAlive) Then
                [delete](tp)
                result += 1
            End If
        Next
        Return result
    End Function

    Private Sub [delete](ByVal tp As thread_port)
        ' TryEnter skips a port whose monitor is held, for example by try_get_lock_thread, instead
        ' of blocking; such a port stays in the dictionary.
        If Monitor.TryEnter(tp) Then
            If tp.key IsNot Nothing Then
                Dim removed As thread_port = Nothing
                threading_monitor_collection_string.TryRemove(tp.key, removed)
            Else
                Monitor.Exit(tp)
                Exit Sub
            End If
            tp.description += " [deleted]"
            ' Releasing after removal wakes a thread still waiting on this port object.
            tp.unlock()
            Monitor.Exit(tp)
        End If
    End Sub

    Private Function get_piece(ByVal s As String) As thread_port
        ' Key and description both start as the name. A name with no entry gets one here,
        ' including from thread_is_lock and thread_wait_unlock.
        Return threading_monitor_collection_string.GetOrAdd(s, Function()
                                                                   Return New thread_port() With {.description = s, .key = s}
                                                               End Function
        )

    End Function

    Public Function thread_try_lock(ByVal Name As String, _
   Optional ByVal description As String = "") As Boolean
        Return try_lock(get_piece(Name), description)
    End Function

    Private Function try_lock(ByVal tpiece As thread_port, _
                              ByVal description As String) As Boolean

        ' Waits at most 10 ms; a blank description leaves the previous one in place.
        If tpiece.[lock](10) Then
            If Not String.IsNullOrWhiteSpace(description) Then tpiece.description = description
            Return True
        End If
        Return False

    End Function

    Public Function thread_wait_unlock(ByVal name As String) As Boolean
        Return wait_unlock(get_piece(name))
    End Function

    Private Function wait_unlock(ByVal tpiece As thread_port) As Boolean
        ' Skipped for the owning thread, which would otherwise wait forever on its own lock.
        If tpiece.thread IsNot Thread.CurrentThread Then
            tpiece.wait_unlock()
        End If
        Return True
    End Function

    Public Function thread_lock(ByVal name As String, ByVal description As String) As Boolean
        Return lock(get_piece(name), description)
    End Function

    Private Function lock(ByVal tpiece As thread_port, _
                           ByVal description As String) As Boolean
        ' Blocks with no timeout until the port is claimed or re-entered.
        tpiece.lock()
        If Not String.IsNullOrWhiteSpace(description) Then tpiece.description = description
        Return True

    End Function

    Public Function thread_unlock(ByVal Name As String) As Boolean
        Return unlock(get_piece(Name))
    End Function

    Private Function unlock(ByVal tpiece As thread_port) As Boolean
        If tpiece.thread_unlock() Then
            ' Once fully released the entry is removed, so a later call with the same name creates
            ' a fresh one.
            If Not tpiece.locked() Then [delete](tpiece)
            Return True
        End If
        Return False
    End Function

    Public Function thread_any_unlock(ByVal Name As String) As Boolean
        ' Releases regardless of owner or nesting depth, and leaves the entry in the dictionary.
        Return get_piece(Name).unlock()
    End Function

    Public Function thread_is_lock(ByVal name As String) As Boolean
        Return is_lock(get_piece(name))
    End Function

    Private Function is_lock(ByVal tpiece As thread_port) As Boolean
        Return tpiece.locked()
    End Function

    Public Function thread_try_get_lock_thread(ByVal Name As String, _
                                              ByRef Thread As Thread) _
                                                    As Boolean
        Return try_get_lock_thread(get_piece(Name), Thread)
    End Function

    Private Function try_get_lock_thread(ByVal tpiece As thread_port, _
                                          ByRef Thread As Thread) _
                                          As Boolean
        ' Uses the same monitor that delete tries to enter, so the port is not deleted while its
        ' owner is read.
        SyncLock tpiece
            If tpiece.locked Then
                Thread = tpiece.thread
                Return True
            End If
        End SyncLock
        Return False
    End Function

End Module
End Namespace
