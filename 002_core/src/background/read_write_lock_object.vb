Imports System.Threading

Namespace background
Public MustInherit Class read_write_lock_object
    Private readers As Integer
    Private writers As Integer
    ''' <summary>
    ''' The event starts signalled, so the first lock succeeds. Readers as a group and writers as a
    ''' group share this one token.
    ''' </summary>
    Private wait_write As New AutoResetEvent(True)

    Protected Overridable Function lock_for_read() As Boolean
        Dim i = Interlocked.Increment(readers)
        ' Only the first reader waits for the token. Later readers join without waiting, and the
        ' last one out sets it again.
        If i = 1 Then
            wait_write.WaitOne()
        End If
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
        Dim i = Interlocked.Increment(writers)
        ' Writers are counted the same way: the first takes the token and the last releases it.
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
        Return (True)
    End Function
End Class
End Namespace
