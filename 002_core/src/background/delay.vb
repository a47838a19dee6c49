' Runs an action once after a pause and restarts the pause on each start, so only the last start
' of a burst fires. Each start builds a fresh one-shot timer wrapper, swaps it into last_kid and
' stops the wrapper it replaced. The callback runs the action only if its wrapper is still the one
' in last_kid, and it clears that field in the same atomic step.
Imports System.Threading
Imports core.extensions

Namespace background
Public Class delay

#Region "kid"
    Private Class delay_kid

        Public tmr As System.Threading.Timer
        Public cancel As Boolean = False

        Public Sub New(_pause_time As Integer, tmr_call_back As TimerCallback)
            ' Created unarmed; begin fires it once after _pause_time ms. A period of Timeout.Infinite
            ' means it does not repeat, and Me is passed as the callback state.
            Me.tmr = New System.Threading.Timer(tmr_call_back, Me, Timeout.Infinite, Timeout.Infinite)
        End Sub

        Public Sub begin(_pause_time As Integer)
            ' A local copy is used because stop on another thread may set tmr to Nothing or
            ' dispose it; the catch covers a disposal that lands between the check and Change.
            Dim t = tmr
            If t Is Nothing OrElse cancel Then Return
            Try
                t.Change(_pause_time, Timeout.Infinite)
            Catch ex As ObjectDisposedException
            End Try
        End Sub

        Public Sub [stop]()
            cancel = True
            tmr.try_dispose
            tmr = Nothing
        End Sub

    End Class
#End Region
#Region "declarations"
    Protected action_to_run As System.Action

    Protected _pause_time As Integer
    Private last_kid As delay_kid

#End Region

    Public Sub New(delay_ms As Integer, action As System.Action)
        _pause_time = delay_ms
        Me.action_to_run = action
    End Sub

    Public Overridable Sub start()
        Dim new_kid = New delay_kid(_pause_time, New TimerCallback(AddressOf tmr_call_back))
        ' The new wrapper is armed before the old one is stopped, and the exchange makes sure that
        ' two racing starts each stop the wrapper they displaced.
        Dim kid = Interlocked.Exchange(last_kid, new_kid)
        new_kid.begin(_pause_time)
        If kid Is Nothing Then Return
        kid.stop
    End Sub

    Public Overridable Sub [stop]()
        Dim kid = Interlocked.Exchange(last_kid, Nothing)
        If kid Is Nothing Then Return
        kid.stop
    End Sub

    Public Overridable ReadOnly Property running As Boolean
        Get
            Return (last_kid Is Nothing) = False
        End Get
    End Property

    Protected Overridable Sub invoke_action()
        action_to_run.Invoke
    End Sub

    Protected Overridable Sub tmr_call_back(state As Object)
        Dim kid As delay_kid = state
        ' A wrapper that was replaced or stopped fails this comparison, so a callback from it that
        ' arrives late does nothing.
        If (Interlocked.CompareExchange(last_kid, Nothing, kid) Is kid) Then
            If (kid.cancel = False) Then
                invoke_action()
            End If
            kid.stop
        End If
    End Sub


End Class
End Namespace
