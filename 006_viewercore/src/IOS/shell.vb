' Performs file copy, move and recycle-bin deletion through the Windows shell file operation API,
' and keeps a stack of undoable operations. The public copy, move and delete_to_recycle_bin calls
' build a double-null-terminated path list and call SHFileOperation, saving keyboard focus before
' the call and restoring it afterwards. On success they push an ab subclass that records the
' source and target paths. Deletion goes either to a configured custom folder, which also gets a
' sidecar text file per item holding its original path, or to the system bin, whose metadata is
' then parsed to learn where each file landed. Each ab.undo reverses its files and then calls
' complete_undo_last_operation, which pops the record and exposes the next entry as the last
' operation; Option Compare Text makes this file's = and Like string tests case-insensitive.
Option Compare Text

Imports System.IO
Imports core.globals
Imports core.extensions
Imports System.Runtime.InteropServices

Namespace IOS
	Public NotInheritable Class shell
		''' <summary>
		''' Suffix appended to a file's path in the custom bin to name the sidecar file that stores
		''' its original path.
		''' </summary>
		Private Const custom_recycle_bin_info_file_extension = ".txt"

		''' <summary>
		''' Loads globals before any member reads globals.settings.
		''' </summary>
		Shared Sub New()
			globals.ensure_loaded()
		End Sub

		''' <summary>
		''' Only checks that a bin path is configured, not that the folder exists, so this can be
		''' True while try_get_custom_recycle_bin returns False.
		''' </summary>
		Public Shared ReadOnly Property is_custom_recycle_bin As Boolean
			Get
				Return Not String.IsNullOrWhiteSpace(globals.settings.recycle_bin)
			End Get
		End Property
		''' <summary>
		''' Succeeds only when the configured folder exists; on failure recycle_bin_path is left
		''' unchanged.
		''' </summary>
		Public Shared Function try_get_custom_recycle_bin(ByRef recycle_bin_path As String) As Boolean
			Dim custom_bin As String = globals.settings.recycle_bin

			If core.IOF.common.directory.exists(custom_bin) Then
				recycle_bin_path = custom_bin

				Return True
			End If

			Return False
		End Function
		''' <summary>
		''' Stores the path even when the folder does not exist; the return value only reports
		''' whether it exists now.
		''' </summary>
		Public Shared Function try_set_custom_recycle_bin(recycle_bin_path As String) As Boolean
			globals.settings.recycle_bin = recycle_bin_path

			Return core.IOF.common.directory.exists(recycle_bin_path)
		End Function

		''' <summary>
		''' Looks for the desktop's shell view window and posts a command message to it, returning
		''' False if none is found. Top-level windows of the parent class are walked in turn, each
		''' passed back to find_window as the starting point for the next search, until one has a
		''' SHELLDLL_DefView child. Windows 10 and later are searched under WorkerW, older versions
		''' under Progman.
		''' </summary>
		Public Shared Function call_explorer_undo() As Boolean
			Static cancel_handle As IntPtr

			Dim class_name = "SHELLDLL_DefView"

			Dim parent_class_name As String = If(os_type >= windows_version.W10, "WorkerW", "Progman")

			Dim desktop As IntPtr = desktop_window

			Dim hd_temp As IntPtr = IntPtr.Zero

			Dim desktop_view As IntPtr = IntPtr.Zero

			While cancel_handle = IntPtr.Zero
				hd_temp = find_window(desktop, hd_temp, parent_class_name, Nothing)

				If hd_temp = IntPtr.Zero Then
					Exit While
				End If

				desktop_view = find_window(hd_temp, IntPtr.Zero, class_name, Nothing)
				If desktop_view <> IntPtr.Zero Then
					Exit While
				End If
			End While


			If desktop_view <> IntPtr.Zero Then
				' Posting does not wait for Explorer to handle the message, so True means only
				' that the window was found.
				post_message(desktop_view, &H111, 94235, 0)

				Return True
			End If

			Return False
		End Function

		''' <summary>
		''' Maps each original path of a recycled file on the drive of path_root to the file now
		''' holding its content in the current user's bin folder. Items whose bin copy no longer
		''' exists are skipped, and when several entries share an original path the one with the
		''' later last-write time wins. Only XP, Vista and Windows 7 or later are handled; any other
		''' os_type returns an empty dictionary.
		''' </summary>
		Public Shared Function get_recycle_bin_files(path_root As String, Optional extension_filter As String = "*") As Dictionary(Of String, String)
			Dim _path_root As String = core.IOF.common.path.get_root(path_root)

			Dim result As New Dictionary(Of String, String)

			Select Case os_type
				Case windows_version.XP
					' The XP bin keeps one folder per user SID under RECYCLER, with an INFO2 index
					' file.
					Dim recycle_path As String = _path_root.with_slash() + "RECYCLER\" + Security.Principal.WindowsIdentity.GetCurrent.User.Value.with_slash()
					Dim info_file_full_path = recycle_path + "INFO2"

					If core.IOF.common.file.exists(info_file_full_path) Then
						Dim data As Byte() = IO.File.ReadAllBytes(info_file_full_path)

						' Records start at byte 20 and each one advances bin_index by 800 in
						' total: 260, then 20 after the index, then 520 for the path. A record
						' whose first byte is zero is skipped whole; xp_remove_from_bin_files
						' writes that zero to hide a restored item.
						Dim bin_index As Integer = 20
						Do While bin_index < data.Length
							If data(bin_index) = 0 Then
								bin_index += 800
								Continue Do
							End If

							bin_index += 260 '#1 file index
							Dim index As UShort = BitConverter.ToUInt16(data, bin_index) '#2 file index
							bin_index += 20

							' The path is 520 bytes of UTF-16, up to 260 characters, cut at the
							' first null.
							Dim orig_path As String = Text.Encoding.Unicode.GetString(data, bin_index, 520).crop_first_null
							bin_index += 520

							Dim extension As String = core.IOF.common.path.get_extension(orig_path)

							' Option Compare Text makes this Like test case-insensitive, so a
							' filter of jpg matches .JPG.
							If extension_filter <> "*" AndAlso Not extension Like "." & extension_filter Then
								Continue Do
							End If

							' The bin file name is D, the first character of the original path,
							' the index and the original extension; index 5 of C:\a.txt gives
							' DC5.txt.
							Dim bin_file_full_path As String = recycle_path & "D" & orig_path(0) & index & extension

							If Not core.IOF.common.file.exists(bin_file_full_path) Then
								Continue Do
							End If

							Dim contains_match_orig As String = Nothing

							' A repeated original path keeps whichever bin file was written later;
							' if either attribute read fails, the first one stays.
							If result.TryGetValue(orig_path, contains_match_orig) Then
								Dim attr1 As core.IOF.common.WIN32_FILE_ATTRIBUTE_DATA, attr2_time As core.IOF.common.WIN32_FILE_ATTRIBUTE_DATA
								If core.IOF.common.file.try_get_attributes(contains_match_orig, attr1) AndAlso
									core.IOF.common.file.try_get_attributes(bin_file_full_path, attr2_time) Then

									If attr1.LastWriteTime.get_long < attr2_time.LastWriteTime.get_long Then
										result(orig_path) = bin_file_full_path
									End If
								End If
							Else
								result(orig_path) = bin_file_full_path
							End If
						Loop
					End If
				Case windows_version.Vista, Is >= windows_version.W7
					Dim recycle_path As String = _path_root.with_slash() + "$RECYCLE.BIN\" + Security.Principal.WindowsIdentity.GetCurrent.User.Value
					If Directory.Exists(recycle_path) Then
						Dim i_files = core.IOF.common.file.get_list(recycle_path, "$I*." & extension_filter, True)

						For Each i In i_files
							' Mid from position 3 drops the leading $I, so $IAB12.txt pairs with
							' $RAB12.txt.
							Dim match_filename_r = recycle_path & "\$R" & Mid(i.file_name, 3)

							If Not core.IOF.common.file.exists(match_filename_r) Then
								Continue For
							End If

							Dim i_data As Byte() = core.IOF.common.file.read_all(i.file_name_with_path)

							If i_data Is Nothing Then
								Continue For
							End If

							Dim orig_path As String = Nothing

							' The first byte selects the layout: version 1 stores the path from
							' byte 24, version 2 from byte 28.
							Select Case i_data(0)
								Case 1
									orig_path = Text.Encoding.Unicode.GetString(i_data, 24, i_data.Length - 24).crop_first_null
								Case 2
									orig_path = Text.Encoding.Unicode.GetString(i_data, 28, i_data.Length - 28).crop_first_null
							End Select

							Dim contains_match_orig As String = Nothing

							' Same later-write-wins rule as the XP branch.
							If result.TryGetValue(orig_path, contains_match_orig) Then
								Dim attr1 As core.IOF.common.WIN32_FILE_ATTRIBUTE_DATA, attr2_time As core.IOF.common.WIN32_FILE_ATTRIBUTE_DATA
								If core.IOF.common.file.try_get_attributes(contains_match_orig, attr1) AndAlso
									core.IOF.common.file.try_get_attributes(match_filename_r, attr2_time) Then

									If attr1.LastWriteTime.get_long < attr2_time.LastWriteTime.get_long Then
										result(orig_path) = match_filename_r
									End If
								End If
							Else
								result(orig_path) = match_filename_r
							End If
						Next
					End If
			End Select

			Return result
		End Function

		''' <summary>
		''' Builds parallel source and destination lists for the files that exist, each destination
		''' being a free name inside dst_path found by detect_free_name; missing files are skipped
		''' silently. Returns True only if at least one file remains, so an all-missing input makes
		''' copy and move return False without calling the shell.
		''' </summary>
		Private Shared Function combine_dest_files(files As String(), dst_path As String, ByRef out_src_files As String(), ByRef out_dst_files As String()) As Boolean
			For Each file In files
				If core.IOF.common.file.exists(file) Then
					out_src_files.push(file)
					out_dst_files.push(core.IOF.common.file.detect_free_name(dst_path, core.IOF.common.path.get_file_name_without_extension(file), core.IOF.common.path.get_extension(file)))
				End If
			Next

			Return out_src_files IsNot Nothing AndAlso out_src_files.Length > 0
		End Function
		''' <summary>
		''' Copies files into the folder dst_path; the String() overload below makes the shell call.
		''' </summary>
		Public Shared Function copy(files As String(), dst_path As String, Optional save_operation As Boolean = True) As Boolean
			Dim src As String() = {}, dst As String() = {}

			Return combine_dest_files(files, dst_path, src, dst) AndAlso copy(src, dst, save_operation)
		End Function
		''' <summary>
		''' Moves files into the folder dst_path by the same route as copy.
		''' </summary>
		Public Shared Function move(files As String(), dst_path As String, Optional save_operation As Boolean = True) As Boolean
			Dim src As String() = {}, dst As String() = {}

			Return combine_dest_files(files, dst_path, src, dst) AndAlso move(src, dst, save_operation)
		End Function
		''' <summary>
		''' Action codes written into custom_SHFILEOPSTRUCT.action.
		''' </summary>
		Private Enum FO_Func As UInteger
			FO_MOVE = &H1
			FO_COPY = &H2
			FO_DELETE = &H3
			FO_RENAME = &H4
		End Enum
		Private Enum FILEOP_FLAGS As UShort
			FOF_MULTIDESTFILES = &H1      ' the destination holds one file per source file
			FOF_CONFIRMMOUSE = &H2      ' not implemented 
			FOF_SILENT = &H4      ' no progress UI 
			FOF_RENAMEONCOLLISION = &H8      ' see MSDN doc 
			FOF_NOCONFIRMATION = &H10     ' auto yes to verify. this does not answer for new folder. 
			FOF_WANTMAPPINGHANDLE = &H20     ' Fill in SHFILEOPSTRUCT.hNameMappings.
			' Must be freed by SHFreeNameMappings 
			FOF_ALLOWUNDO = &H40
			FOF_FILESONLY = &H80
			FOF_SIMPLEPROGRESS = &H100     ' less progress text interface. 
			FOF_NOCONFIRMMKDIR = &H200     ' no need to hit yes for new folder.
			FOF_NOERRORUI = &H400     ' no ui for these error conditions. 
			FOF_NOCOPYSECURITYATTRIBS = &H800
			FOF_NORECURSION = &H1000
			FOF_NO_CONNECTED_ELEMENTS = &H2000
			FOF_WANTNUKEWARNING = &H4000
			FOF_NORECURSEREPARSE = &H8000    ' dealing with folder junction in Vista and 7. 
		End Enum

		''' <summary>
		''' Managed mirror of the shell's SHFILEOPSTRUCT; field order and marshalling types must
		''' match the native layout, since SHFileOperation reads it by position.
		''' </summary>
		<StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
		Private Structure custom_SHFILEOPSTRUCT
			Public hwnd As IntPtr
			<MarshalAs(UnmanagedType.U4)>
			Public action As FO_Func
			<MarshalAs(UnmanagedType.LPWStr)>
			Public source_files As String
			<MarshalAs(UnmanagedType.LPWStr)>
			Public dest_files As String
			<MarshalAs(UnmanagedType.U2)>
			Public options As FILEOP_FLAGS
			<MarshalAs(UnmanagedType.Bool)>
			Public aborted As Boolean
			Public name_mappings As IntPtr
			<MarshalAs(UnmanagedType.LPWStr)>
			Public progress_title As String
		End Structure

		<StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
		Private Structure custom_HANDLETOMAPPINGS
			Public count As UInt32
			<MarshalAs(UnmanagedType.LPStruct)>
			Public maps As custom_SHNAMEMAPPING()
		End Structure

		<StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
		Private Structure custom_SHNAMEMAPPING
			<MarshalAs(UnmanagedType.LPWStr)>
			Public old_path As String
			<MarshalAs(UnmanagedType.LPWStr)>
			Public new_path As String
			Public old_path_len As Integer
			Public new_path_len As Integer
		End Structure
		''' <summary>
		''' GetFocus and SetFocus save and restore keyboard focus around each shell operation.
		''' </summary>
		<DllImport("user32", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)>
		Private Shared Function GetFocus() As IntPtr

		End Function
		<DllImport("user32", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True, EntryPoint:="SetFocus")>
		Private Shared Function Putfocus(hwnd As IntPtr) As Int32

		End Function

		''' <summary>
		''' Returns 0 on success; the struct is passed ByRef so that aborted reflects a user cancel
		''' after the call.
		''' </summary>
		<DllImport("shell32.dll", CharSet:=CharSet.Unicode, SetLastError:=True, EntryPoint:="SHFileOperation")>
		Private Shared Function file_operation(ByRef lpFileOp As custom_SHFILEOPSTRUCT) As Integer

		End Function

		''' <summary>
		''' Base of the undo records: source and target are parallel arrays, where target(i) is
		''' where source(i) went. Undo walks only the common length of both arrays.
		''' </summary>
		Public MustInherit Class ab
			Public Enum operation_type
				move = 1
				copy = 2
				delete_to_recycle_bin = 3
			End Enum
			Public MustOverride ReadOnly Property operation As operation_type

			Public source As String()
			Public target As String()

			Public MustOverride Function undo() As Boolean

			Public Class copy
				Inherits ab

				Public Overrides ReadOnly Property operation As operation_type
					Get
						Return operation_type.copy
					End Get
				End Property

				Friend Sub New(source_files As String(), dest_files As String())
					source = source_files
					target = dest_files
				End Sub

				Public Overrides Function undo() As Boolean

					' The bound is the shorter array length minus one, so an empty array makes the
					' loop run zero times.
					Dim _cnt = Math.Min(source.Length, target.Length) - 1

					Dim result As Boolean = False

					For i = 0 To _cnt
						Dim src = source(i), dst = target(i)

						' A copy is removed only while its original still exists, so undo never
						' deletes the last copy of a file. Failures are ignored per file; result
						' is True if any copy was deleted.
						If core.IOF.common.file.exists(src) AndAlso core.IOF.common.file.exists(dst) Then
							Try
								IO.File.Delete(dst)
								result = True
							Catch ex As Exception

							End Try
						End If
					Next


					' Pops this record only when at least one file was handled; otherwise the
					' history is left as is.
					If result Then
						complete_undo_last_operation(Me)
					End If

					Return result
				End Function
			End Class
			Public Class move
				Inherits ab

				Friend Sub New(source_files As String(), dest_files As String())
					source = source_files
					target = dest_files
				End Sub

				Public Overrides ReadOnly Property operation As operation_type
					Get
						Return operation_type.move
					End Get
				End Property

				Public Overrides Function undo() As Boolean
					Dim _cnt = Math.Min(source.Length, target.Length) - 1

					Dim result As Boolean = False

					For i = 0 To _cnt
						Dim src = source(i), dst = target(i)

						' Moves each file back only if its old place is free and it is still at
						' the target, so undo never overwrites a file.
						If Not core.IOF.common.file.exists(src) AndAlso core.IOF.common.file.exists(dst) Then
							Try
								IO.File.Move(dst, src)
								result = True
							Catch ex As Exception

							End Try
						End If
					Next

					If result Then
						complete_undo_last_operation(Me)
					End If

					Return result
				End Function
			End Class
			Public Class delete_to_recycle_bin
				Inherits ab

				Friend Sub New(source_files As String(), dest_files As String())
					source = source_files
					target = dest_files
				End Sub

				Public Overrides ReadOnly Property operation As operation_type
					Get
						Return operation_type.delete_to_recycle_bin
					End Get
				End Property

				''' <summary>
				''' Restores files as ab.move does, then clears the system bin's metadata for each
				''' restored item so the bin no longer lists it.
				''' </summary>
				Public Overrides Function undo() As Boolean
					Dim max_limit = Math.Min(source.Length, target.Length) - 1

					Dim result As Boolean = False

					Dim successful_dest As New List(Of String)

					For i = 0 To max_limit
						Dim src = source(i), dst = target(i)

						If Not core.IOF.common.file.exists(src) AndAlso core.IOF.common.file.exists(dst) Then
							Try
								IO.File.Move(dst, src)
								successful_dest.Add(dst)
								result = True

							Catch ex As Exception

							End Try
						End If
					Next


					If successful_dest.Count > 0 Then
						Select Case os_type
							Case windows_version.XP
								' Groups restored file names by bin folder so that INFO2 in each
								' folder is opened once.
								Dim desto As New Dictionary(Of String, List(Of String))

								For Each dst In successful_dest
									Dim path = core.IOF.common.path.get_parent(dst).with_slash()
									Dim file = core.IOF.common.path.get_file_name(dst)

									Dim arr As List(Of String) = Nothing

									If Not desto.TryGetValue(path, arr) Then
										arr = New List(Of String)
										desto(path) = arr
									End If

									arr.Add(file)
								Next

								For Each kvp In desto

									xp_remove_from_bin_files(kvp.Key, kvp.Value.ToArray)
								Next
							Case windows_version.Vista, Is >= windows_version.W7
								Dim files_to_delete As New List(Of String)

								For Each dst In successful_dest
									Dim parent = core.IOF.common.path.get_parent(dst)
									Dim filename = core.IOF.common.path.get_file_name(dst)
									Dim i_file As String = parent.with_slash() + "$I" & Mid(filename, 3)

									If core.IOF.common.file.exists(i_file) Then
										files_to_delete.Add(i_file)
									End If
								Next

								If files_to_delete.Count > 0 Then
									delete(files_to_delete.ToArray)
								End If
						End Select
					End If

					If result Then
						complete_undo_last_operation(Me)
					End If

					Return result
				End Function
			End Class
			''' <summary>
			''' Inherits ab.move's restore; on success it also deletes the sidecar info file of
			''' every target.
			''' </summary>
			Public Class delete_to_custom_recycle_bin
				Inherits ab.move

				Friend Sub New(source_files As String(), dest_files As String())
					MyBase.New(source_files, dest_files)
				End Sub

				Public Overrides ReadOnly Property operation As operation_type
					Get
						Return operation_type.delete_to_recycle_bin
					End Get
				End Property
				Public Overrides Function undo() As Boolean
					Dim result = MyBase.undo()

					If result Then
						For Each trg In target
							Try
								IO.File.Delete(trg & custom_recycle_bin_info_file_extension)
							Catch ex As Exception

							End Try
						Next
					End If

					Return result
				End Function
			End Class
		End Class

		''' <summary>
		''' Copies each src_files(i) to dst_files(i). Throws ArgumentException on null, empty or
		''' unequal-length arrays.
		''' </summary>
		Public Shared Function copy(src_files As String(), dst_files As String(), Optional save_operation As Boolean = True) As Boolean
			If src_files Is Nothing OrElse dst_files Is Nothing OrElse src_files.Length = 0 OrElse src_files.Length <> dst_files.Length Then
				Throw New ArgumentException
			End If

			Dim focused As IntPtr = GetFocus()

			Dim result As Boolean = False

			Dim file_op As New custom_SHFILEOPSTRUCT

			With file_op
				' SHFileOperation takes a list of paths separated by nulls and ended by two nulls.
				.source_files = Join(src_files, ChrW(0)) & ChrW(0) & ChrW(0)
				.dest_files = Join(dst_files, ChrW(0)) & ChrW(0) & ChrW(0)
				.hwnd = IntPtr.Zero
				' The flags are distinct bits, so + gives the same value as Or. MULTIDESTFILES
				' pairs each source with its own destination, SILENT hides progress, and ALLOWUNDO
				' keeps the operation in the shell's own undo.
				.options = FILEOP_FLAGS.FOF_MULTIDESTFILES + FILEOP_FLAGS.FOF_SILENT + FILEOP_FLAGS.FOF_ALLOWUNDO
				.action = FO_Func.FO_COPY
				.aborted = False
				.name_mappings = IntPtr.Zero
				.progress_title = Nothing
			End With

			' A cancelled operation can return 0 with aborted set, so both are checked before
			' recording it.
			If file_operation(file_op) = 0 AndAlso Not file_op.aborted Then
				If save_operation Then
					' The newest record goes into last_operation and also on top of the stack that
					' complete_undo_last_operation pops.
					last_operation = New ab.copy(src_files, dst_files)

					instance_operations.Push(last_operation)

					_can_undo_last_operation = True
				End If

				result = True
			End If

			' Focus is restored whether or not the operation succeeded.
			Putfocus(focused)

			Return result
		End Function
		''' <summary>
		''' Same flow as copy, using FO_MOVE and recording an ab.move.
		''' </summary>
		Public Shared Function move(src_files As String(), dst_files As String(), Optional save_operation As Boolean = True) As Boolean
			If src_files Is Nothing OrElse dst_files Is Nothing OrElse src_files.Length = 0 OrElse src_files.Length <> dst_files.Length Then
				Throw New ArgumentException
			End If

			Dim focused As IntPtr = GetFocus()

			Dim result As Boolean = False

			Dim file_op As New custom_SHFILEOPSTRUCT

			With file_op
				.source_files = Join(src_files, ChrW(0)) & ChrW(0) & ChrW(0)
				.dest_files = Join(dst_files, ChrW(0)) & ChrW(0) & ChrW(0)
				.hwnd = IntPtr.Zero
				.options = FILEOP_FLAGS.FOF_MULTIDESTFILES + FILEOP_FLAGS.FOF_SILENT + FILEOP_FLAGS.FOF_ALLOWUNDO
				.action = FO_Func.FO_MOVE
				.aborted = False
				.name_mappings = IntPtr.Zero
				.progress_title = Nothing
			End With

			If file_operation(file_op) = 0 AndAlso Not file_op.aborted Then
				If save_operation Then
					last_operation = New ab.move(src_files, dst_files)

					instance_operations.Push(last_operation)

					_can_undo_last_operation = True
				End If

				result = True
			End If

			Putfocus(focused)

			Return result
		End Function
		''' <summary>
		''' Uses the custom bin when its configured folder exists, otherwise the system recycle bin.
		''' </summary>
		Public Shared Function delete_to_recycle_bin(file As String(), Optional save_operation As Boolean = True) As Boolean
			Dim custom_bin As String = Nothing

			If try_get_custom_recycle_bin(custom_bin) Then
				Return internal_delete_to_custom_recycle_bin(custom_bin, file, save_operation)
			Else
				Return internal_delete_to_system_recycle_bin(file, save_operation)
			End If
		End Function
		''' <summary>
		''' Deletes through the shell with no confirmation or error dialogs and records nothing in
		''' the undo history. With ALLOWUNDO the shell sends the items to the system recycle bin.
		''' </summary>
		Public Shared Function delete(file As String()) As Boolean
			Dim focused As IntPtr = GetFocus()

			Dim result As Boolean = False

			Dim file_op As New custom_SHFILEOPSTRUCT

			With file_op
				.source_files = Join(file, ChrW(0)) & ChrW(0) & ChrW(0)
				.dest_files = Nothing
				.hwnd = IntPtr.Zero
				.options = FILEOP_FLAGS.FOF_NOCONFIRMATION + FILEOP_FLAGS.FOF_ALLOWUNDO + FILEOP_FLAGS.FOF_NOERRORUI + FILEOP_FLAGS.FOF_SILENT
				.action = FO_Func.FO_DELETE
				.aborted = False
				.name_mappings = IntPtr.Zero
				.progress_title = Nothing
			End With

			If file_operation(file_op) = 0 AndAlso Not file_op.aborted Then
				result = True
			Else
				result = False
			End If

			Putfocus(focused)

			Return result
		End Function
		''' <summary>
		''' Moves files into custom_path under unique names, writes a sidecar .txt next to each one
		''' holding its original path, and records one delete_to_custom_recycle_bin entry. The inner
		''' move is called with save_operation False so that no separate move record is pushed.
		''' </summary>
		Private Shared Function internal_delete_to_custom_recycle_bin(custom_path As String, files As String(), Optional save_operation As Boolean = True) As Boolean
			Dim result As Boolean = False

			' dst has one slot per file; GetUpperBound(0) is the last index.
			Dim dst As String() = New String(files.GetUpperBound(0)) {}

			For i = 0 To files.GetUpperBound(0)
				dst(i) = core.IOF.common.file.detect_free_name(custom_path, core.IOF.common.path.get_file_name(files(i)))
				Dim n As Integer = 1
				' Names already given to earlier files in this batch are checked here; on a clash
				' the base name gets a counter, so a.txt is retried as a (1) with .txt, then a
				' (2).
				Do While name_taken(dst, i, dst(i))
					dst(i) = core.IOF.common.file.detect_free_name(custom_path, core.IOF.common.path.get_file_name_without_extension(files(i)) & " (" & n & ")", core.IOF.common.path.get_extension(files(i)))
					n += 1
				Loop
			Next

			If move(files, dst, False) Then
				For i = 0 To files.GetUpperBound(0)
					' Appending "" turns a Nothing path into an empty string before writing.
					core.IOF.common.file.try_write(dst(i) & custom_recycle_bin_info_file_extension, files(i) & "")
				Next

				If save_operation Then
					last_operation = New ab.delete_to_custom_recycle_bin(files, dst)

					instance_operations.Push(last_operation)

					_can_undo_last_operation = True
				End If

				result = True
			End If

			Return result
		End Function
		''' <summary>
		''' Checks only the first count entries; Option Compare Text makes the match
		''' case-insensitive.
		''' </summary>
		Private Shared Function name_taken(names As String(), count As Integer, name As String) As Boolean
			For j = 0 To count - 1
				If names(j) = name Then
					Return True
				End If
			Next

			Return False
		End Function
		''' <summary>
		''' Sends files to the system bin, then works out where each one landed by scanning the bin
		''' of each file's drive root. mixs caches the scan so each root's bin is read only once.
		''' </summary>
		Private Shared Function internal_delete_to_system_recycle_bin(file As String(), Optional save_operation As Boolean = True) As Boolean
			Dim focused As IntPtr = GetFocus()

			Dim result As Boolean = False

			Dim file_op As New custom_SHFILEOPSTRUCT

			With file_op
				.source_files = Join(file, ChrW(0)) & ChrW(0) & ChrW(0)
				.dest_files = Nothing
				.hwnd = IntPtr.Zero
				.options = FILEOP_FLAGS.FOF_SILENT + FILEOP_FLAGS.FOF_ALLOWUNDO
				.action = FO_Func.FO_DELETE
				.aborted = False
				.name_mappings = IntPtr.Zero
				.progress_title = Nothing
			End With

			If file_operation(file_op) = 0 AndAlso Not file_op.aborted Then
				If save_operation Then
					Dim mixs As New Dictionary(Of String, Dictionary(Of String, String))

					Dim src As New List(Of String), dst As New List(Of String)

					For Each f In file
						Dim root As String = core.IOF.common.path.get_root(f)

						Dim out As Dictionary(Of String, String) = Nothing
						If Not mixs.TryGetValue(root, out) Then
							out = get_recycle_bin_files(root)
							mixs(root) = out
						End If

						Dim result_dst As String = Nothing
						' The dictionary lookup is case-sensitive, so only files whose path
						' matches the bin's stored original exactly are recorded; files not found
						' cannot be undone.
						If out.TryGetValue(f, result_dst) Then
							src.Add(f)
							dst.Add(result_dst)
						End If
					Next

					If src IsNot Nothing AndAlso src.Count > 0 Then
						last_operation = New ab.delete_to_recycle_bin(src.ToArray, dst.ToArray)

						instance_operations.Push(last_operation)

						_can_undo_last_operation = True
					Else
						' With nothing found, undo is turned off, but earlier stack entries stay.
						last_operation = Nothing
						_can_undo_last_operation = False
					End If
				End If

				result = True
			Else
				result = False
			End If

			Putfocus(focused)

			Return result
		End Function

		''' <summary>
		''' Hides XP bin entries by writing a zero at the start of each record in INFO2, which
		''' get_recycle_bin_files then skips. The index is read from the name after its first two
		''' characters, so DC5.txt gives 5 and the byte at 20 + 800 × 4 = 3220.
		''' </summary>
		Private Shared Sub xp_remove_from_bin_files(recycle_bin_path As String, file_names As String())
			Dim fs As FileStream = Nothing

			If core.IOF.common.file.try_open_write(recycle_bin_path.with_slash() & "INFO2", fs) Then
				For Each name In file_names
					Dim index As Int32 = Val(Mid(name, 3))

					fs.Seek(20 + (800 * (index - 1)), SeekOrigin.Begin)
					fs.WriteByte(0)
				Next

				fs.Close()
			End If
		End Sub

		''' <summary>
		''' Record returned by get_last_operation; it is set on each recorded operation and by
		''' complete_undo_last_operation.
		''' </summary>
		Private Shared last_operation As ab

		Private Shared _can_undo_last_operation As Boolean
		''' <summary>
		''' Undo history, newest on top.
		''' </summary>
		Private Shared instance_operations As New Concurrent.ConcurrentStack(Of ab)

		''' <summary>
		''' Pops operation only if it is on top of the stack, then makes the new top the last
		''' operation. If operation is not on top, or the stack is empty after popping, the last
		''' operation is cleared and undo is disabled; in the first case the record stays on the
		''' stack.
		''' </summary>
		Private Shared Function complete_undo_last_operation(operation As ab) As Boolean
			Dim i As ab = Nothing
			If instance_operations.TryPeek(i) AndAlso
				i Is operation AndAlso
				instance_operations.TryPop(i) AndAlso
				i Is operation AndAlso
				instance_operations.TryPeek(i) AndAlso
				i IsNot Nothing Then

				last_operation = i
				_can_undo_last_operation = True
				Return True
			End If

			last_operation = Nothing
			_can_undo_last_operation = False
			Return False
		End Function

		Public Shared ReadOnly Property can_undo_last_operation As Boolean
			Get
				Return _can_undo_last_operation
			End Get
		End Property
		Public Shared Function get_last_operation() As ab

			Return last_operation
		End Function
	End Class
End Namespace
