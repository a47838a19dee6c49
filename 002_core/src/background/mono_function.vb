Namespace background
''' <summary>
''' Runs an action on its own background thread, one pass at a time. A run asked for while a pass is
''' going starts one more pass after it, so the last request is always served; stop asks the
''' running pass to end through its cancel_token, and disable refuses every later run.
''' </summary>
Public Class mono_function
    Private ReadOnly action As Action(Of cancel_token)
    Private ReadOnly priority As Threading.ThreadPriority
    Private ReadOnly state_lock As New Object
    ''' <summary>
    ''' The token of the running pass; Nothing while idle.
    ''' </summary>
    Private current As cancel_token
    Private again As Boolean
    Private disabled As Boolean

    Public Sub New(ByVal action As Action(Of cancel_token), ByVal priority As Threading.ThreadPriority)
        Me.New(priority)
        Me.action = action
    End Sub
    Protected Sub New(ByVal priority As Threading.ThreadPriority)
        Me.priority = priority
    End Sub

    Public Sub run()
        SyncLock state_lock
            If disabled Then Exit Sub
            If current IsNot Nothing Then
                again = True
            Else
                start_pass()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Called under state_lock.
    ''' </summary>
    Private Sub start_pass()
        Dim token As New cancel_token
        current = token
        ' STA, because a pass may show a window.
        Dim t As New Threading.Thread(Sub() pass(token)) With {.IsBackground = True, .Priority = priority}
        t.SetApartmentState(Threading.ApartmentState.STA)
        t.Start()
    End Sub

    Private Sub pass(ByVal token As cancel_token)
        Try
            invoke(token)
        Finally
            SyncLock state_lock
                current = Nothing
                If again AndAlso Not disabled Then
                    again = False
                    start_pass()
                End If
            End SyncLock
        End Try
    End Sub

    Protected Overridable Sub invoke(ByVal token As cancel_token)
        action(token)
    End Sub

    ''' <summary>
    ''' Drops a pending pass and asks the running one to end; it does not wait for it.
    ''' </summary>
    Public Sub [stop]()
        SyncLock state_lock
            again = False
            If current IsNot Nothing Then current.cancel()
        End SyncLock
    End Sub

    Public Sub disable()
        SyncLock state_lock
            disabled = True
        End SyncLock
        [stop]()
    End Sub
End Class

''' <summary>
''' A mono_function whose action takes an argument; a pass gets the argument of the last run.
''' </summary>
Public Class mono_function(Of T)
    Inherits mono_function
    Private ReadOnly action As Action(Of T, cancel_token)
    Private argument As T

    Public Sub New(ByVal action As Action(Of T, cancel_token), ByVal priority As Threading.ThreadPriority)
        MyBase.New(priority)
        Me.action = action
    End Sub

    Public Overloads Sub run(ByVal argument As T)
        Me.argument = argument
        MyBase.run()
    End Sub

    Protected Overrides Sub invoke(ByVal token As cancel_token)
        action(argument, token)
    End Sub
End Class
End Namespace
