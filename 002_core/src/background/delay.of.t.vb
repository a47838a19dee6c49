' Runs an action that takes an argument after a delay, holding the argument until the timer fires.
Namespace background
Public Class delay(Of t As Class)
    Inherits delay

#Region "declarations"

    Protected _action As System.Action(Of t)
    Private argument As t
#End Region
    Public Sub New(delay_ms As Integer, action As System.Action(Of t))
        MyBase.New(delay_ms, Nothing)
        Me._action = action
    End Sub

    ''' <summary>
    ''' Passing the same object as the pending one leaves the timer alone; a different object
    ''' replaces it and restarts the countdown.
    ''' </summary>
    Public Shadows Sub start(argument As t)
        If (Me.argument Is argument) Then Exit Sub
        Me.argument = argument
        MyBase.start()

    End Sub
    Public Overrides Sub [stop]()
        MyBase.stop()
        argument = Nothing
    End Sub
    Protected Overrides Sub invoke_action()
        _action.Invoke(argument)
    End Sub

End Class
End Namespace
