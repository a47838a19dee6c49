' Runs the delayed action on the control's UI thread by posting it with BeginInvoke; if the
' control is missing or has no handle yet, that firing is dropped.
Imports System.Windows.Forms

Namespace background
Public Class delay_control
    Inherits core.background.delay

#Region "declarations"


    Private ctl As Control

#End Region

    Public Sub New(control As Control, delay_ms As Integer, action As System.Action)
        MyBase.New(delay_ms, action)
        Me.ctl = control
    End Sub


    Protected Overrides Sub invoke_action()
        If ctl Is Nothing OrElse ctl.IsHandleCreated = False Then Exit Sub

        ctl.BeginInvoke(action_to_run, New Object() {})
    End Sub


End Class
End Namespace
