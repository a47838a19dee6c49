' Disposes objects on thread-pool threads: each enqueue stores a non-Nothing object and schedules
' a drain of the shared queue.
Imports System.Collections.Concurrent
Imports System.Threading
Public Module object_disposing_queue
    Dim stack As New ConcurrentQueue(Of IDisposable)

    Public Sub enqueue_dispose(ByVal obj As IDisposable)
        If obj IsNot Nothing Then stack.Enqueue(obj)
        ThreadPool.QueueUserWorkItem(Sub() dispose_all())
    End Sub

    Private Sub dispose_all()
        Dim obj As IDisposable = Nothing
        While stack.TryDequeue(obj)
            obj.Dispose()
        End While
    End Sub
End Module
