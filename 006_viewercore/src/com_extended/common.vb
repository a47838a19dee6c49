' Keeps a process-wide table of open files keyed by path, and ends the process when a named system
' event is signalled. The module's shared constructor runs after the event field is initialised
' and queues a thread-pool wait on that event. Removing a file also prunes cache holders that no
' longer match any file left in the table.
Imports System.Diagnostics
Imports System.Windows.Forms
Imports System.Threading
Imports System.Collections.Concurrent
Imports System.Text
Imports System.IO


Namespace com_extended
Public Module common

	Public Const unload_all_wait_handle_name As String = "viewer_core::close_all_instances"
	Public Const assembly_unload_delay As Integer = 30000

	Private global_file As New ConcurrentDictionary(Of String, [file])

	''' <summary>
	''' Opens the named event if another process already created it, or otherwise creates it
	''' unsignalled. Because it is manual-reset, one Set releases the waiters in every process
	''' holding it.
	''' </summary>
	Private ReadOnly unload_event As EventWaitHandle = get_unload_event()

	Sub New()

		ThreadPool.QueueUserWorkItem(Sub() wait_unload_assembly())

	End Sub

#Region " unload all assembly "

	Public Function unload_register() As Boolean

		Return unload_event IsNot Nothing

	End Function

	Private Function get_unload_event() As EventWaitHandle

		Dim handle_name As String = unload_all_wait_handle_name

		Return New EventWaitHandle(False, EventResetMode.ManualReset, handle_name)

	End Function

#End Region

#Region " global file "

	Public Function append_global_file(ByVal path As String) As [file]

		' The same path always returns the instance already stored.
		Return global_file.GetOrAdd(path, Function() New [file](path))

	End Function

	Public Function remove_global_file(ByVal f As [file]) As Boolean

		If f Is Nothing Then

			Return False

		Else

			' Holders are then pruned. For example, with files A and B open and holders for A, B
			' and C, removing A keeps only B's holder. An empty table clears all holders.
			Dim result = global_file.TryRemove(f.path, Nothing)

			If global_file.Count = 0 Then

				cache.holders.clear()

			Else

				Dim holder_key_exists As New HashSet(Of String)

				For Each f In global_file.Values

					holder_key_exists.Add(cache.holders.cache_file_from_file_name(f.path))

				Next f

				Dim holder_key_not_exists As New List(Of String)

				For Each holder_key As String In cache.holders.keys()

					If Not holder_key_exists.Contains(holder_key) Then
						holder_key_not_exists.Add(holder_key)
					End If

				Next holder_key

				For Each holder_key As String In holder_key_not_exists

					cache.holders.remove(holder_key)

				Next holder_key

			End If

			Return result

		End If

	End Function

#End Region

	Private Sub wait_unload_assembly()

		' Blocks a pool thread until the event is set. A process whose main module is explorer.exe
		' is then killed, and any other process exits with code 201.
		unload_event.WaitOne()

		Dim prcs = System.Diagnostics.Process.GetCurrentProcess
		Dim explorer_exe As String = prcs.MainModule.ModuleName

		If String.Equals(explorer_exe, "explorer.exe", StringComparison.OrdinalIgnoreCase) Then

			kill_current_process()

		Else

			Environment.Exit(201)

		End If

	End Sub

	''' <summary>
	''' Quotes each argument after the executable name and joins them with spaces, so {app, a, b c}
	''' becomes "a" "b c". It then starts the same executable and exits with code 201.
	''' </summary>
	Private Sub restart()

		Dim argvs As String() = Environment.GetCommandLineArgs()

		Dim exe_params As New StringBuilder((argvs.Length - 1) * 16)

		For i As Integer = 1 To argvs.Length - 2

			exe_params.Append("""")
			exe_params.Append(argvs(i))
			exe_params.Append(""" ")

		Next i

		If argvs.Length > 1 Then

			exe_params.Append("""")
			exe_params.Append(argvs(argvs.Length - 1))
			exe_params.Append("""")

		End If

		Dim psi As ProcessStartInfo = Process.GetCurrentProcess.StartInfo

		psi.FileName = Application.ExecutablePath

		If exe_params.Length > 0 Then psi.Arguments = exe_params.ToString()

		Process.Start(psi)

		System.Environment.Exit(201)

	End Sub

	Private Sub kill_current_process()

		Process.GetCurrentProcess.Kill()

	End Sub

End Module
End Namespace
