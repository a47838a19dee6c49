' Tracks which files each view object keeps buffered and the largest image size each view asks
' for, and trims file images to what the remaining views still need. Each view gets a holder_data
' from a weak table keyed by the view. Each file gets a holders set of weak references back to
' those holder_data, and push, append and remove keep both sides in step. Files a view drops, or
' keeps while its size changes, go into files_out and are cleared on a background runner.
' clear_file sizes the trim from the combined limits of a file's live holders.
Imports core.extensions
Imports core.background
Imports System.Runtime.CompilerServices
Imports System.Drawing

Namespace buffer
Public NotInheritable Class manager

	''' <summary>
	''' One view's state: the files it holds (Nothing until its first push or append) and the width
	''' and height limits it asked for.
	''' </summary>
	Private Class holder_data

		Public files As IEnumerable(Of [file])
		Public max_width As Integer, max_height As Integer

		''' <summary>
		''' False on a duplicate. A view that never pushed, or was removed, starts from no files.
		''' </summary>
		Public Function add(file As [file]) As Boolean
			If files Is Nothing Then files = New List(Of [file])
			If files.Contains(file) Then Return False
			Dim l As List(Of [file])
			' A sequence that is not a list is copied into a new list before adding, so the
			' caller's sequence is left untouched.
			If TypeOf files IsNot List(Of [file]) Then l = New List(Of [file])(files) Else l = DirectCast(files, List(Of [file]))
			l.Add(file)
			files = l
			Return True
		End Function

	End Class

	Private Class holders

		''' <summary>
		''' Weak references, so a view that is garbage collected stops counting toward this file's
		''' size without an explicit remove.
		''' </summary>
		Private ReadOnly h As New HashSet(Of WeakReference)()

		''' <summary>
		''' Width and height are maximised separately over live holders, e.g. (800,600) and
		''' (1024,400) give (1024,600); no live holders give (0,0).
		''' </summary>
		Public ReadOnly Property allow_size() As Size
			Get
				Dim max_width As Integer = 0, max_height As Integer = 0
				SyncLock h
					For Each wr As WeakReference In h
						Dim d As holder_data = TryCast(wr.Target, holder_data)
						If d Is Nothing Then Continue For
						With d
							If max_width < .max_width Then max_width = .max_width
							If max_height < .max_height Then max_height = .max_height
						End With
					Next
				End SyncLock
				Return New Size(max_width, max_height)
			End Get
		End Property

		Public Function remove(holder_data As holder_data) As Boolean
			SyncLock h
				Dim wr As WeakReference = Nothing
				If find_weak_reference(holder_data, wr) Then Return h.Remove(wr)
				Return False
			End SyncLock
		End Function

		Private Function find_weak_reference(d As Object, ByRef wr As WeakReference) As Boolean
			For Each w As WeakReference In h
				Dim t = w.Target
				If ReferenceEquals(t, d) Then
					If Not w.IsAlive Then h.Remove(w) : Return False
					wr = w
					Return True
				End If
			Next
			Return False
		End Function

		Public Sub append(holder_data As holder_data)
			SyncLock h
				Dim wr As WeakReference = Nothing
				' Adding only when no entry is found keeps one entry per view, even when append is
				' called for the same file repeatedly.
				If Not find_weak_reference(holder_data, wr) Then h.Add(New WeakReference(holder_data))
			End SyncLock
		End Sub

	End Class

	''' <summary>
	''' The view key keeps its holder_data alive, and the holder_data is dropped from this table
	''' with the view.
	''' </summary>
	Private Shared ReadOnly _holder_data As New ConditionalWeakTable(Of Object, holder_data)
	Private Shared ReadOnly _holders As New ConditionalWeakTable(Of [file], holders)
	''' <summary>
	''' Files waiting for clear_file, filled by push and remove and drained by
	''' clear_files_out_action.
	''' </summary>
	Private Shared ReadOnly files_out As New concurrent_hashset(Of [file])
	Private Shared clear_files_out As New mono_function(AddressOf clear_files_out_action, System.Threading.ThreadPriority.BelowNormal)

	Public Shared Sub push(over As Object, files As IEnumerable(Of [file]), max_width As Integer, max_height As Integer)
		' A pass that sees cancel_request puts its unprocessed files back into files_out, and run
		' at the end starts a new pass over them.
		clear_files_out.stop()
		Dim hd As holder_data = get_holder_data(over)
		Dim is_change_size As Boolean = False
		Dim file_out As New List(Of [file])
		SyncLock hd
			' обновляем размеры
			If hd.max_width <> max_width OrElse hd.max_height <> max_height Then
				hd.max_width = max_width : hd.max_height = max_height : is_change_size = True
			End If
			' удаляем устаревшие перед добавлением
			Dim to_add As IEnumerable(Of [file]) = {}, to_remove As IEnumerable(Of [file]) = {}
			' E.g. held {A,B}, new {B,C}, same size: to_add {C}, to_remove {A}, queued {A}; if the
			' size changed, B is queued too so clear_file re-evaluates it.
			If files IsNot Nothing AndAlso hd.files IsNot Nothing Then
				to_add = files.Except(hd.files)
				to_remove = hd.files.Except(files)
				If is_change_size Then file_out.AddRange(hd.files.Intersect(files))
			ElseIf hd.files Is Nothing Then
				If files IsNot Nothing Then to_add = files
			Else
				to_remove = hd.files
			End If
			file_out.AddRange(to_remove)
			' Except already captured the old list object, so replacing hd.files here does not
			' change what the two loops below enumerate.
			hd.files = If(files Is Nothing, Nothing, New List(Of [file])(files))
			For Each f As [file] In to_add
				get_holders(f).append(hd)
			Next
			For Each f As [file] In to_remove
				get_holders(f).remove(hd)
			Next
		End SyncLock
		files_out.add(file_out)
		clear_files_out.run()
	End Sub

	Public Shared Sub append(over As Object, [file] As [file], max_width As Integer, max_height As Integer)
		Dim hd As holder_data = get_holder_data(over)
		SyncLock hd
			' Only raises the limits, whereas push replaces them.
			If hd.max_width < max_width Then hd.max_width = max_width
			If hd.max_height < max_height Then hd.max_height = max_height
			hd.add([file])
			get_holders([file]).append(hd)
		End SyncLock
	End Sub

	Public Shared Sub remove(over As Object)
		Dim h As holder_data = get_holder_data(over)
		Dim file_out As New List(Of [file])
		SyncLock h
			If h.files IsNot Nothing Then
				file_out.AddRange(h.files)
				h.files = Nothing
				For Each f As [file] In file_out
					get_holders(f).remove(h)
				Next
			End If
		End SyncLock
		If file_out.Count > 0 Then
			files_out.add(file_out)
			clear_files_out.run()
		End If
		' A later push or append for this view starts from a fresh holder_data.
		_holder_data.Remove(over)
	End Sub

	Private Shared Function get_holder_data(holder As Object) As holder_data
		Return _holder_data.GetValue(holder, Function() New holder_data())
	End Function

	Private Shared Function get_holders(holder As [file]) As holders
		Return _holders.GetValue(holder, Function(key As [file]) New holders())
	End Function

	Public Sub New()

	End Sub

	''' <summary>
	''' On cancellation the unprocessed tail is requeued, e.g. 5 exported files cancelled at i=2 put
	''' the last 3 back.
	''' </summary>
	Private Shared Sub clear_files_out_action(cancel As cancel_token)
		Dim arr As List(Of [file]) = files_out.export()
		For i As Integer = 0 To arr.Count - 1
			If cancel.cancel_request Then
				If i > 0 Then arr.RemoveRange(0, i)
				files_out.add(arr)
				Exit Sub
			End If
			clear_file(arr(i))
		Next
	End Sub

	Friend Shared Sub clear_file(file As [file])
		If file Is Nothing Then Exit Sub
		Dim hs As holders = Nothing
		' A file with an entry is trimmed to its holders' combined size, and an entry with no live
		' holders gives (0,0); both sides at Integer.MaxValue leave it untouched. With no entry,
		' loading is cancelled and all images cleared.
		If _holders.TryGetValue(file, hs) Then
			Dim s As Size = hs.allow_size
			If s.Width < Integer.MaxValue OrElse s.Height < Integer.MaxValue Then file.images.clear(s) Else Return
		Else
			viewer_core.file._load.cancel(file)
			file.images.clear()
		End If
	End Sub

	Public Shared Function get_max_cached_dimensions(file As [file]) As Size
		Dim hs As holders = Nothing
		' Size.Empty when no view ever registered the file.
		If _holders.TryGetValue(file, hs) Then Return hs.allow_size Else Return Size.Empty
	End Function

End Class

End Namespace
