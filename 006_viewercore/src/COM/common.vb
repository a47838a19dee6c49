Namespace COM
Public Module common

	Public Sub start_exe_com_server(ByVal lock_thread As Boolean)

		' The server hosts the thumbnail provider, so its class factory is registered first.
		exe_server.main.register_localserver_factory(GetType(explorer.viewer_thumbnail_provider).GUID.ToString, New TypeClassFactory(Of explorer.viewer_thumbnail_provider)())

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
