Namespace COM
Public Module common

	Public Sub start_exe_com_server(ByVal lock_thread As Boolean)

		' True blocks the caller until the server quits; False runs it on a pool thread.
		If lock_thread Then

			exe_server.main.run()

		Else

			Threading.ThreadPool.QueueUserWorkItem(Sub() exe_server.main.run())

		End If

	End Sub

	Public Function is_server_run() As Boolean

		Return exe_server.main.running

	End Function

End Module
End Namespace
