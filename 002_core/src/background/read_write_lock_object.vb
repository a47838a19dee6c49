Imports System.Threading

Namespace background
Public MustInherit Class read_write_lock_object
    Private readers As Integer
    Private writers As Integer
    ''' <summary>
    ''' The event starts signalled, so the first lock succeeds. Readers as a group and the writing
    ''' thread share this one token.
    ''' </summary>
    Private wait_write As New AutoResetEvent(True)
    Private read_gate As New Object()
    Private write_gate As New Object()

    Protected Overridable Function lock_for_read() As Boolean
        SyncLock read_gate
            Dim i = Interlocked.Increment(readers)
            ' Only the first reader waits for the token. Later readers wait on the gate until it is
            ' held, then join, and the last one out sets it again.
            If i = 1 Then
                wait_write.WaitOne()
            End If
        End SyncLock
        Return (True)
    End Function
    Protected Overridable Function unlock_for_read() As Boolean
        Dim i = Interlocked.Decrement(readers)
        If (i = 0) Then
            wait_write.Set
        ElseIf (i < 0) Then
            readers = 0
            Return (False)
        End If
        Return (True)
    End Function

    Protected Overridable Function lock_for_write() As Boolean
        ' Writers of other threads wait on the gate. The thread that holds it may lock again, and
        ' only its first lock takes the token and its last unlock releases it.
        Monitor.Enter(write_gate)
        Dim i = Interlocked.Increment(writers)
        If i = 1 Then
            wait_write.WaitOne()
        End If
        Return (True)
    End Function
    Protected Overridable Function unlock_for_write() As Boolean
        Dim i = Interlocked.Decrement(writers)
        If (i = 0) Then
            wait_write.Set()
        ElseIf (i < 0) Then
            writers = 0
            Return (False)
        End If
        Monitor.Exit(write_gate)
        Return (True)
    End Function
End Class
End Namespace
