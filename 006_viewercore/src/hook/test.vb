' Hooks a control's window handle through hook_base, with proc returning False for every message.
Imports System.Windows.Forms
Imports core.hook

Namespace hook
Public Class test
	Inherits hook_base

	Public Sub New(ByVal ctl As Control)

		MyBase.New(ctl.Handle)

	End Sub

	Protected Overrides Function proc(ByRef msg As Message) As Boolean

		Return False

	End Function

End Class
End Namespace
