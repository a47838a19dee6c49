' Wraps a read-only FileStream opened with ReadWrite sharing on a file, or on its temp substitute
' from cache_mnemo, so other writers are not blocked. Each read or length query sets status_open,
' which reopens the stream if needed and starts the 3000 delay whose callback closes it again. A
' FileSystemWatcher on the real file raises need_re_read on change or creation and need_close on
' deletion or rename. Option Compare Text makes the path comparisons in those handlers
' case-insensitive.
Option Compare Text
Imports core.background
Imports core.extensions._string
Imports core.IOF

Namespace cache
Friend Class shared_closed_read_stream
	Public Event need_re_read As EventHandler
	Public Event need_close As EventHandler
	''' <summary>
	''' Kept so new_inner_stream can reapply the Hidden attribute to each file it opens.
	''' </summary>
	Dim hidden_mode As Boolean = False
	Public Property hidden As Boolean
		Get
			Return hidden_mode
		End Get
		Set(ByVal value As Boolean)
			apply_hidden(inner_real_file_name, value)
			hidden_mode = value
		End Set
	End Property
	Private Shared Sub apply_hidden(file_name As String, hidden As Boolean)
		If core.IOF.common.file.exists(file_name) Then
			Dim attribs = IO.File.GetAttributes(file_name)
			' The attributes are written only when the Hidden bit differs from the request. For
			' example, Archive|Hidden with hidden False becomes Archive alone.
			If hidden And Not ((CInt(attribs) And CInt(IO.FileAttributes.Hidden)) <> 0) Then
				attribs = CType(CInt(attribs) Or CInt(IO.FileAttributes.Hidden), IO.FileAttributes)
			ElseIf Not (hidden) And (CInt(attribs) And CInt(IO.FileAttributes.Hidden)) <> 0 Then
				attribs = CType(CInt(attribs) And Not CInt(IO.FileAttributes.Hidden), IO.FileAttributes)
			Else
				Return
			End If
			IO.File.SetAttributes(file_name, attribs)
		End If
	End Sub
	Dim WithEvents watcher As IO.FileSystemWatcher
	Dim read_cancels As Integer = 0
	Public Function try_read_bytes(adress As Long, ByRef bytes As Byte(), length As Integer) As Boolean

		' The caller's buffer is reused when it already holds length bytes. A 1024-byte array with
		' length 4096 is replaced by a new 4096-byte one.
		If bytes Is Nothing OrElse bytes.GetUpperBound(0) < length - 1 Then bytes = New Byte(length - 1) {}
		Dim error_count As Integer = 10
		status_open = True
Repeat_Label:
		' On Error is used instead of Try because the handler must Resume at Repeat_Label after
		' reopening the stream.
		On Error GoTo error_handler
		error_count -= 1
		' Returns False without reading when the range ends past the current length. For example,
		' adress 1000 and length 100 on a 1050-byte file.
		If inner_stream Is Nothing OrElse inner_stream.Length < adress + length Then Return False
		SyncLock inner_stream
			inner_stream.Seek(adress, IO.SeekOrigin.Begin)
			' True means at least one byte was read, not necessarily all length bytes.
			Return inner_stream.Read(bytes, 0, length) > 0
		End SyncLock
error_handler:
		' Only code 57 triggers a reopen and retry. The counter starts at 10 and drops before each
		' attempt, so at most nine reopens happen before False is returned.
		Select Case Err.Number
			Case 5
				Return False
			Case 57
				If error_count > 0 Then
					inner_stream.Close()
					inner_stream.Dispose()
					System.Threading.Thread.Sleep(10)
					' The reset path may switch to a temp name and always creates a new watcher.
					open(True)
					Resume Repeat_Label
				End If
				Return False
			Case 91
				Return False
			Case Else
				Throw Err.GetException()
		End Select
	End Function
	Dim inner_real_file_name As String
	ReadOnly inner_mode As System.IO.FileMode = IO.FileMode.OpenOrCreate
	ReadOnly inner_access As System.IO.FileAccess = IO.FileAccess.Read
	ReadOnly inner_share As System.IO.FileShare = IO.FileShare.ReadWrite
	ReadOnly inner_file_name As String
	Public ReadOnly Property real_file_name As String
		Get
			Return inner_real_file_name
		End Get
	End Property
	Public Function can_use() As Boolean
		Return inner_stream IsNot Nothing AndAlso inner_stream.CanRead AndAlso inner_stream.CanSeek
	End Function
	Public Sub New(file_name As String)
		inner_file_name = file_name
		' Starts from the mapped substitute if it exists on disk, otherwise from the original
		' path.
		inner_real_file_name = cache_mnemo.get_mnemoned(file_name)
	End Sub
	''' <summary>
	''' The callback clears status_open, which calls close.
	''' </summary>
	Dim auto_close_delay As New delay(3000, Sub() status_open = False)
	Public Function open(Optional reset As Boolean = False) As Boolean
		' Static in an instance method keeps one flag per instance. Only the first open or a reset
		' may switch to a temp name. A reopen after the auto-close creates the watcher again.
		Static first_open As Boolean = True
		If first_open OrElse reset Then
			If Not try_open() Then
				' If the original cannot be opened even after waiting on the write lock, a fresh
				' temp name is mapped and tried. OpenOrCreate lets that attempt create an empty
				' file.
				inner_real_file_name = cache_mnemo.make_mnemo(inner_file_name)
				If Not (try_open()) Then Return False
			End If
			' Watches the parent folder, filtered to this file's name only.
			watcher = New IO.FileSystemWatcher(core.IOF.common.path.get_parent(inner_real_file_name), core.IOF.common.path.get_file_name(inner_real_file_name))
			watcher.EnableRaisingEvents = True
			read_cancels = 0
			first_open = False
			Return True
		Else
			If Not try_open() Then Return False
			If watcher Is Nothing Then
				watcher = New IO.FileSystemWatcher(core.IOF.common.path.get_parent(inner_real_file_name), core.IOF.common.path.get_file_name(inner_real_file_name))
				watcher.EnableRaisingEvents = True
			End If
			Return True
		End If
	End Function
	Private Sub new_inner_stream()
		inner_stream = New IO.FileStream(inner_real_file_name, inner_mode, inner_access, inner_share)
		apply_hidden(inner_real_file_name, hidden_mode)
	End Sub
	Private Function try_open() As Boolean
		Try
			new_inner_stream()
			Return True
		Catch ex As Exception
			Try
				Dim error_tryes As Integer = 10
locked_try:
				' The empty SyncLock just waits until any holder of the write lock releases it.
				' After ten waited attempts, one last attempt runs, and its exception yields
				' False.
				SyncLock cache_file.write_lock_object
				End SyncLock
				error_tryes -= 1
				Try
					new_inner_stream()
					Return True
				Catch
				End Try
				If error_tryes > 0 Then GoTo locked_try
				new_inner_stream()
				Return True
			Catch ex2 As Exception
				Return False
			End Try
		End Try
	End Function
	Dim inner_stream As IO.FileStream
	Public Sub close()
		If inner_stream IsNot Nothing Then
			Try
				' Locking the stream orders close against reads and length, which lock the same
				' object.
				SyncLock inner_stream
					inner_stream.Close()
					inner_stream.Dispose()
					inner_stream = Nothing
					' Clearing the watcher lets the next non-reset open create a new one.
					watcher = Nothing
				End SyncLock
			Catch ex As Exception
				' The fields are cleared even when closing throws, so status_open reports closed.
				inner_stream = Nothing
				watcher = Nothing
			End Try
		End If
	End Sub
	Public Property status_open As Boolean
		Get
			Return inner_stream IsNot Nothing
		End Get
		Set(ByVal value As Boolean)
			' True opens the stream if it is closed and starts the auto-close delay again; False
			' closes at once.
			If value Then
				If inner_stream Is Nothing Then open(False)
				auto_close_delay.start()
			Else
				close()
			End If
		End Set
	End Property
	Public ReadOnly Property can_read As Boolean
		Get
			Return inner_stream IsNot Nothing AndAlso inner_stream.CanRead
		End Get
	End Property
	Public ReadOnly Property can_seek As Boolean
		Get
			Return inner_stream IsNot Nothing AndAlso inner_stream.CanSeek
		End Get
	End Property
	Public ReadOnly Property length As Long
		Get
			' Stays -1 when no stream could be opened.
			Dim L As Long = -1
			status_open = True
			If inner_stream IsNot Nothing Then
				Try
					SyncLock inner_stream
						L = inner_stream.Length
					End SyncLock
				Catch ex As Exception
					' A re-read is requested on the thread pool, then the exception is rethrown
					' through this_error.
					read_cancel()
					this_error(ex)
				End Try
			End If
			Return L
		End Get
	End Property
	Private Shadows Sub read_cancel()
		Threading.Interlocked.Add(read_cancels, 1)
		System.Threading.ThreadPool.QueueUserWorkItem(Sub() on_want_reread())
	End Sub
	Public Sub on_want_reread()
		RaiseEvent need_re_read(Me, Nothing)
	End Sub
	Public Sub on_want_close()
		RaiseEvent need_close(Me, Nothing)
	End Sub
	Private Sub this_error(ex As Exception)
		Throw ex
	End Sub
	Private Sub watcher_changed(sender As Object, e As IO.FileSystemEventArgs) Handles watcher.Changed, watcher.Created
		If e.FullPath = inner_real_file_name Then
			on_want_reread()
		End If
	End Sub
	Private Sub watcher_deleted(sender As Object, e As IO.FileSystemEventArgs) Handles watcher.Deleted, watcher.Renamed
		' A rename carries the new name in FullPath, so the old one is compared too.
		If e.FullPath = inner_real_file_name OrElse (TypeOf e Is IO.RenamedEventArgs AndAlso DirectCast(e, IO.RenamedEventArgs).OldFullPath = inner_real_file_name) Then
			on_want_close()
		End If
	End Sub
End Class
End Namespace
