Namespace background
''' <summary>
''' Runs a function on the caller's thread with at most `threads` calls at once. Callers wait in
''' order of arrival; run_priority goes to the head of the line. cancel makes the waiting calls for
''' an argument throw cancel_exception, and between suspend_functiuon and resume_functiuon no call
''' starts.
''' </summary>
Public Class locked_function(Of TArg, TOpt, TRes)
    Public Delegate Function body(ByVal argument As TArg, ByRef options As TOpt) As TRes

    Private Class request
        Public argument As TArg
        Public cancelled As Boolean
    End Class

    Private ReadOnly func As body
    Private ReadOnly threads As Integer
    Private ReadOnly waiting As New LinkedList(Of request)
    Private running As Integer
    Private suspended As Integer

    Public Sub New(ByVal threads As Integer, ByVal func As body)
        Me.threads = threads
        Me.func = func
    End Sub

    Public Function run(ByVal argument As TArg, ByRef options As TOpt) As TRes
        Return run(argument, options, False)
    End Function

    Public Function run_priority(ByVal argument As TArg, ByRef options As TOpt) As TRes
        Return run(argument, options, True)
    End Function

    Private Function run(ByVal argument As TArg, ByRef options As TOpt, ByVal priority As Boolean) As TRes
        Dim r As New request With {.argument = argument}
        SyncLock waiting
            If priority Then waiting.AddFirst(r) Else waiting.AddLast(r)
            Do Until r.cancelled OrElse (waiting.First.Value Is r AndAlso running < threads AndAlso suspended = 0)
                Threading.Monitor.Wait(waiting)
            Loop
            waiting.Remove(r)
            Threading.Monitor.PulseAll(waiting)
            If r.cancelled Then Throw New cancel_exception
            running += 1
        End SyncLock
        Try
            Return func(argument, options)
        Finally
            SyncLock waiting
                running -= 1
                Threading.Monitor.PulseAll(waiting)
            End SyncLock
        End Try
    End Function

    ''' <summary>
    ''' Calls already running are not stopped.
    ''' </summary>
    Public Sub cancel(ByVal argument As TArg)
        SyncLock waiting
            For Each r As request In waiting
                If Equals(r.argument, argument) Then r.cancelled = True
            Next
            Threading.Monitor.PulseAll(waiting)
        End SyncLock
    End Sub

    Public Sub suspend_functiuon()
        SyncLock waiting
            suspended += 1
        End SyncLock
    End Sub

    Public Sub resume_functiuon()
        SyncLock waiting
            suspended -= 1
            Threading.Monitor.PulseAll(waiting)
        End SyncLock
    End Sub
End Class
End Namespace
