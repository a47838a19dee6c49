Imports wf = System.Windows.Forms
Imports core.extensions._string
Imports core.extensions._misc
Imports core.globals
Imports iom = core.IOF.common
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

Namespace formats

''' <summary>
''' Registers this executable as the handler of image extensions under HKEY_CLASSES_ROOT. Each
''' ".ext" key points to a class type named app_type_name &amp; "." &amp; ext, which is also listed
''' under OpenWithProgids and under the application's SupportedTypes. all_associated caches which
''' extensions currently lead here. The constructor runs registry_sync, so the cache is filled
''' before any public member is used.
''' </summary>
Public Class file_associations

#Region "Events"
	
	''' <summary>
	''' Extension events carry the open ".ext" key. before_remove fires after this program's values
	''' are cleared but before the key may be deleted, and after_append fires once the key lists the
	''' class type.
	''' </summary>
	Public Event before_remove As EventHandler(Of file_associations_ext_event)
	Public Event after_append As EventHandler(Of file_associations_ext_event)
	Public Event before_remove_class_type As EventHandler(Of file_associations_cls_event)
	Public Event after_append_class_type As EventHandler(Of file_associations_cls_event)

	Public Class file_associations_ext_event : Inherits EventArgs
		Public ReadOnly extension As String
		Public ReadOnly clsid_ext As RegistryKey
		Public Sub New(ext As String, reg_ext As RegistryKey)
			extension = ext : clsid_ext = reg_ext
		End Sub
    End Class

    Public Class file_associations_cls_event : Inherits EventArgs
        Public ReadOnly application_associated_type As String
        Public ReadOnly clsid_app_associated_type As RegistryKey
        Public Sub New(app_assoc_type As String, reg_class As RegistryKey)
            application_associated_type = app_assoc_type
            clsid_app_associated_type = reg_class
        End Sub
    End Class

#End Region

#Region "API"

	''' <summary>
	''' Values must equal the shell constants; only SHCNE_ASSOCCHANGED is sent here.
	''' </summary>
	<Flags>
	Private Enum HChangeNotifyEventID
		SHCNE_ALLEVENTS = &H7FFFFFFF
		SHCNE_ASSOCCHANGED = &H8000000
		SHCNE_ATTRIBUTES = &H800
		SHCNE_CREATE = &H2
		SHCNE_DELETE = &H4
		SHCNE_DRIVEADD = &H100
		SHCNE_DRIVEADDGUI = &H10000
		SHCNE_DRIVEREMOVED = &H80
		SHCNE_EXTENDED_EVENT = &H4000000
		SHCNE_FREESPACE = &H40000
		SHCNE_MEDIAINSERTED = &H20
		SHCNE_MEDIAREMOVED = &H40
		SHCNE_MKDIR = &H8
		SHCNE_NETSHARE = &H200
		SHCNE_NETUNSHARE = &H400
		SHCNE_RENAMEFOLDER = &H20000
		SHCNE_RENAMEITEM = &H1
		SHCNE_RMDIR = &H10
		SHCNE_SERVERDISCONNECT = &H4000
		SHCNE_UPDATEDIR = &H1000
		SHCNE_UPDATEIMAGE = &H8000
	End Enum

	''' <summary>
	''' send_update_to_system uses SHCNF_IDLIST with zero item pointers, the form used for
	''' association changes.
	''' </summary>
	<Flags>
	Private Enum HChangeNotifyFlags
		SHCNF_DWORD = &H3
		SHCNF_IDLIST = &H0
		SHCNF_PATHA = &H1
		SHCNF_PATHW = &H5
		SHCNF_PRINTERA = &H2
		SHCNF_PRINTERW = &H6
		SHCNF_FLUSH = &H1000
		SHCNF_FLUSHNOWAIT = &H2000
	End Enum

	<DllImportAttribute("shell32.dll")>
	Private Shared Sub SHChangeNotify(ByVal wEventID As HChangeNotifyEventID, ByVal uFlags As HChangeNotifyFlags, ByVal dwItem1 As IntPtr, ByVal dwItem2 As IntPtr)
	End Sub

#End Region

	''' <summary>
	''' command_string quotes both the path and %1, so paths with spaces survive; e.g.
	''' "C:\app\viewer.exe" "%1".
	''' </summary>
	Public ReadOnly application_runtime_exe As String
	Public ReadOnly application_path As String
	Public ReadOnly command_string As String
	''' <summary>
	''' The file name without extension, lowercased, with spaces, CR, LF, dots and underscores
	''' removed. For example "My_Viewer.exe" gives "myviewer", so class types read "myviewer.jpg"
	''' and class_mask "myviewer.*" matches them with Like.
	''' </summary>
	Private ReadOnly app_type_name As String
	Private ReadOnly class_mask As String
	''' <summary>
	''' Both fields stay Nothing until registry_sync runs, and each sync replaces them.
	''' all_associated maps an extension to its class type.
	''' </summary>
	Private all_image_exts As HashSet(Of String) = Nothing
	Private all_associated As Dictionary(Of String, String) = Nothing

    ''' <summary>
    ''' The Static local builds the dictionary once, on first read, and reuses it afterwards.
    ''' </summary>
    Private ReadOnly Property ext_to_name As Dictionary(Of String, String)
		Get
			Static ch As Dictionary(Of String, String) = extension_format_name()
			Return ch
		End Get
	End Property

	''' <summary>
	''' Inverse of ext_to_name. The first extension enumerated for each format name wins, so all
	''' extensions of one format map back to a single one.
	''' </summary>
	Private ReadOnly Property name_to_ext As Dictionary(Of String, String)
		Get
			Static ch As Dictionary(Of String, String) = Nothing
			If ch Is Nothing Then
				ch = New Dictionary(Of String, String)
				For Each kvp In ext_to_name
					If Not ch.ContainsKey(kvp.Value) Then
						ch(kvp.Value) = kvp.Key
					End If
				Next
			End If
			Return ch
		End Get
	End Property

	Public Function class_type_name_for_ext(ext As String) As String
		Return app_type_name & "." & ext
	End Function

	''' <summary>
	''' Maps an extension to the representative of its format. For example, if "jpeg" and "jpg"
	''' share a name and "jpg" was kept, "jpeg" gives "jpg". Unknown extensions come back unchanged;
	''' nm is reused for the second lookup's result.
	''' </summary>
	Private Function ext_to_ext(ext As String) As String
		Dim nm As String
		If ext_to_name.TryGetValue(ext, nm) Then
			If name_to_ext.TryGetValue(nm, nm) Then
				Return nm
			End If
		End If
		Return ext
	End Function

	''' <summary>
	''' Calls to this method are dropped from non-DEBUG builds. It throws when the extension starts
	''' with a dot or is not all lower case.
	''' </summary>
	<Conditional("DEBUG")>
	Private Sub check_ext_rules(ext As String)
		If ext.StartsWith(".") Then
			Throw New Exception("Я ж просил без точки")
		End If
		If ext.ToLower() <> ext Then
			Throw New Exception("Я ж просил маленькими")
		End If
	End Sub

	''' <summary>
	''' Handlers are attached before registry_sync, because the sync may call remove and so raise
	''' removal events.
	''' </summary>
	Sub New(after_append_event As EventHandler(Of file_associations_ext_event),
			before_remove_event As EventHandler(Of file_associations_ext_event),
			after_append_class_type_event As EventHandler(Of file_associations_cls_event),
			before_remove_class_type_event As EventHandler(Of file_associations_cls_event))
		AddHandler after_append, after_append_event
		AddHandler before_remove, before_remove_event
		AddHandler after_append_class_type, after_append_class_type_event
		AddHandler before_remove_class_type, before_remove_class_type_event
		application_path = wf.Application.ExecutablePath
		application_runtime_exe = iom.path.get_file_name(application_path)
		command_string = """" & application_path & """ ""%1"""
		app_type_name = LCase(delete_chars(iom.path.get_file_name_without_extension(application_runtime_exe), {" "c, CChar(vbCr), CChar(vbLf), "."c, "_"c}))
		class_mask = app_type_name & ".*"
		registry_sync()
	End Sub

	''' <summary>
	''' Lookup order is icons\&lt;ext&gt;.ico beside the executable, then icons\&lt;representative
	''' ext&gt;.ico, then image.ico, and finally "path,0", the executable's first icon. The Static
	''' paths are computed once.
	''' </summary>
	Private Function get_image_icon_file(ext As String) As String
		Static image_ico As String = with_slash(iom.path.get_directory_name(application_path)) & "image.ico"
		Static icons_dir As String = with_slash(iom.path.get_directory_name(application_path)) & "icons\"
		Dim fn As String = icons_dir & ext & ".ico"
		If iom.file.exists(fn) Then
			Return fn
		Else
			fn = ext_to_ext(ext)
			If fn <> ext Then
				fn = icons_dir & fn & ".ico"
				If iom.file.exists(fn) Then
					Return fn
				End If
			End If
		End If
        If iom.file.exists(image_ico) Then
            Return image_ico
        Else
            Return application_path & ",0"
        End If
    End Function

    ''' <summary>
    ''' Returns True only when the ".ext" key itself was deleted. The SupportedTypes entry and the
    ''' cache entry are dropped whether or not the key survives.
    ''' </summary>
    Public Function remove(ByRef ext As String) As Boolean
		If try_prepare_extension(ext) Then
			Dim is_deleted As Boolean = False
			Dim app_ext_skey = "." & ext
			Using skey As RegistryKey = Registry.ClassesRoot.OpenSubKey(app_ext_skey, True)
				If (skey IsNot Nothing) Then
					Dim class_type As String = skey.GetValue(Nothing)
					' The default is only blanked, not deleted, and only when it names this
					' program's class type, so another program's default stays.
					If Not String.IsNullOrEmpty(class_type) AndAlso class_type Like class_mask Then
						skey.SetValue(Nothing, "", RegistryValueKind.String)
					End If
					'OpenWithProgids contains associations, but that dont work with .ext=undefined
					Using ssSKey As RegistryKey = skey.OpenSubKey("OpenWithProgids", True)
						If ssSKey IsNot Nothing Then
							For Each s In ssSKey.GetValueNames()
								If s Like class_mask Then
									Do While ssSKey.GetValueNames().Contains(s)
										Try
											ssSKey.DeleteValue(s)
										Catch ex As Exception
										End Try
									Loop
								End If
							Next
						End If
					End Using
					' Handlers run while skey is still open, and they may add values that keep the
					' key alive.
					on_remove_ext(New file_associations_ext_event(ext, skey))
					' Under Mono, the handler closing its own handle of this key closes skey too: the key is opened again.
					Dim in_use As Boolean
					Using k As RegistryKey = Registry.ClassesRoot.OpenSubKey(app_ext_skey)
						' in_use is computed on a freshly opened key, which ignores a blank
						' default and empty subkeys.
						in_use = has_registry_values(k) OrElse has_registry_subkeys(k)
					End Using
					If Not in_use Then
						skey.Close()
						Registry.ClassesRoot.DeleteSubKeyTree(app_ext_skey)
						is_deleted = True
					Else
						skey.Close()
					End If
					remove_support_type(ext)
					Dim cls As String
					' The class type is deleted only when no other cached extension still uses it.
					If all_associated.TryGetValue(ext, cls) Then
						all_associated.Remove(ext)
						If Not all_associated.ContainsValue(cls) Then
							remove_class_type(cls)
						End If
					End If
				End If
			End Using
			Return is_deleted
		Else
			Return False
		End If
	End Function

	Private Sub remove_support_type(ext As String)
		' DeleteValue throws when the value is absent; that is swallowed, so removing twice is
		' harmless.
		Using sKey As RegistryKey = Registry.ClassesRoot.OpenSubKey("Applications\" & application_runtime_exe & "\SupportedTypes", True)
			If sKey IsNot Nothing Then
				Try
					sKey.DeleteValue("." & ext)
				Catch ex As Exception
				End Try
			End If
		End Using
	End Sub

	''' <summary>
	''' Creates or refreshes the class type and lists it under OpenWithProgids and SupportedTypes.
	''' It caches the result and raises after_append. Returns False when the extension is rejected
	''' or the key cannot be created.
	''' </summary>
	Public Function append(ext As String) As Boolean
		If try_prepare_extension(ext) Then
			Dim app_ext_skey As String = "." + ext
			Dim app_class_type As String = class_type_name_for_ext(ext)
			Using skey As RegistryKey = Registry.ClassesRoot.CreateSubKey(app_ext_skey, RegistryKeyPermissionCheck.ReadWriteSubTree)
				If (skey IsNot Nothing) Then
					make_or_update_class_type(app_class_type, ext)
					' After XP, the default value is only written when empty, so a default set by
					' another program is kept; the association is added through OpenWithProgids
					' instead.
					If os_type <= windows_version.XP Then
						skey.SetValue(Nothing, app_class_type)
					Else
						If String.IsNullOrWhiteSpace(skey.GetValue(Nothing)) Then
							skey.SetValue(Nothing, app_class_type)
						End If
					End If
					Using ssKey As RegistryKey = skey.CreateSubKey("OpenWithProgids", RegistryKeyPermissionCheck.ReadWriteSubTree)
						If (ssKey IsNot Nothing) Then
							ssKey.SetValue(app_class_type, "", RegistryValueKind.String)
						End If
					End Using
					append_support_type(ext)
					all_associated(ext) = app_class_type
					on_append_ext(New file_associations_ext_event(ext, skey))
					Return True
				End If
			End Using
		End If
		Return False
	End Function

	Private Sub append_support_type(ext As String)
		' Opens rather than creates, so nothing is written if SupportedTypes does not exist yet;
		' registry_sync creates it when run with admin rights.
		Using sKey As RegistryKey = Registry.ClassesRoot.OpenSubKey("Applications\" & application_runtime_exe & "\SupportedTypes", True)
			If sKey IsNot Nothing Then
				sKey.SetValue("." & ext, "", RegistryValueKind.String)
			End If
		End Using
	End Sub

	''' <summary>
	''' Description, icon and command are rewritten on every call. The event fires only when the key
	''' had no subkeys before, that is, on first setup. A missing description becomes e.g. "WEBP
	''' parent" for "webp".
	''' </summary>
	Private Function make_or_update_class_type(cls_type As String, assoc_ext As String) As Boolean
		Using skey As RegistryKey = Registry.ClassesRoot.CreateSubKey(cls_type, RegistryKeyPermissionCheck.ReadWriteSubTree)
			If (skey IsNot Nothing) Then
				Dim not_configured As Boolean = (skey.SubKeyCount = 0)
				Dim class_desc As String
				If Not ext_to_name.TryGetValue(assoc_ext, class_desc) OrElse String.IsNullOrWhiteSpace(class_desc) Then
					class_desc = UCase(assoc_ext) & " parent"
				End If
				skey.SetValue(Nothing, class_desc, RegistryValueKind.String)
				Using iKey As RegistryKey = skey.CreateSubKey("DefaultIcon")
					iKey.SetValue(Nothing, get_image_icon_file(assoc_ext))
				End Using
				Using cKey As RegistryKey = skey.CreateSubKey("shell\open\command")
					If (cKey IsNot Nothing) Then
						cKey.SetValue(Nothing, command_string)
					End If
				End Using
				If not_configured Then
					on_append_class_type(New file_associations_cls_event(cls_type, skey))
					Return True
				End If
			End If
		End Using
		Return False
	End Function

	''' <summary>
	''' The key passed to the event may be Nothing when the class type is missing. Any exception,
	''' including one from a handler, makes this return False.
	''' </summary>
	Private Function remove_class_type(class_type As String) As Boolean
		Try
			Using skey As RegistryKey = Registry.ClassesRoot.OpenSubKey(class_type, True)
				on_remove_class_type(New file_associations_cls_event(class_type, skey))
			End Using
			Registry.ClassesRoot.DeleteSubKeyTree(class_type, True)
			Return True
		Catch ex As Exception
		End Try
		Return False
	End Function

	''' <summary>
	''' Reads the registry directly and only checks the class-type name, not the command; the _cache
	''' variant reflects only the last sync, append or remove.
	''' </summary>
	Public Function is_extension_assoced(ext As String) As Boolean
		Return try_prepare_extension(ext) AndAlso Not String.IsNullOrEmpty(associated_class_type(ext))
	End Function

	Public Function is_extension_assoced_cache(ext As String) As Boolean
		Return try_prepare_extension(ext) AndAlso Me.all_associated.ContainsKey(ext)
	End Function

	Public Overridable Sub refresh()
		registry_sync()
	End Sub

	''' <summary>
	''' On XP or earlier, the ".ext" default must match class_mask. Later versions return the first
	''' OpenWithProgids value name that matches. Otherwise the result is Nothing.
	''' </summary>
	Public Function associated_class_type(ext As String) As String
		If try_prepare_extension(ext) Then
			Dim app_ext_skey As String = "." & ext
			Using skey As RegistryKey = Registry.ClassesRoot.OpenSubKey(app_ext_skey, False)
				If (skey IsNot Nothing) Then
					If os_type <= windows_version.XP Then
						Dim s As String = skey.GetValue(Nothing)
						If s Like class_mask Then
							Return s
						Else
							Return Nothing
						End If
					Else
						Using ssSKey As RegistryKey = skey.OpenSubKey("OpenWithProgids")
							If ssSKey IsNot Nothing Then
								For Each s In ssSKey.GetValueNames()
									If s Like class_mask Then
										Return s
									End If
								Next
							End If
						End Using
					End If
				End If
			End Using
		End If
		Return Nothing
	End Function

	Public ReadOnly Property assoced_exts As String()
		Get
			Return all_associated.Keys.ToArray()
		End Get
	End Property

	''' <summary>
	''' Rebuilds the cache from the registry. An extension counts as associated only if its class
	''' type's open command equals command_string, ignoring case. With admin rights it also tidies
	''' SupportedTypes to agree with the cache.
	''' </summary>
	Private Sub registry_sync()
		all_image_exts = images_extensions
		all_associated = New Dictionary(Of String, String)
		Dim supported_types_arr As String() = all_image_exts.ToArray()
		Dim supported_types_arr_pre As String()
		Dim key_supported_types As String = "Applications\" & application_runtime_exe & "\SupportedTypes"
		Using sKey As RegistryKey = Registry.ClassesRoot.OpenSubKey(key_supported_types, False)
			If sKey IsNot Nothing Then
				Dim vnames As String() = sKey.GetValueNames()
				Dim vch As New List(Of String)
				For Each vn In vnames
					If try_prepare_extension(vn) Then
						vch.Add(vn)
					End If
				Next
				supported_types_arr_pre = vch.ToArray()
			Else
				supported_types_arr_pre = {}
			End If
		End Using
		' For example, "jpg" whose class type opens a copy of the program at another path is not
		' cached.
		For Each ext In supported_types_arr
			Dim cls_type As String
			cls_type = associated_class_type(ext)
			If Not String.IsNullOrEmpty(cls_type) Then
				Using cKey As RegistryKey = Registry.ClassesRoot.OpenSubKey(cls_type & "\shell\open\command", False)
					If cKey IsNot Nothing AndAlso CStr(cKey.GetValue(Nothing, "")).ToLower() = command_string.ToLower Then
						all_associated(ext) = cls_type
					End If
				End Using
			End If
		Next
		If has_admin_rights Then
            For Each ext In supported_types_arr_pre
                If try_prepare_extension(ext) Then
                    ' A known image extension listed but not associated loses only its
                    ' SupportedTypes entry. An extension no longer supported is removed
                    ' completely.
                    If all_image_exts.Contains(ext) Then
                        If Not all_associated.ContainsKey(ext) Then
                            remove_support_type(ext)
                        End If
                    Else
                        remove(ext)
                    End If
                End If
            Next
            ' Associated extensions missing from the old SupportedTypes list are added, so the
            ' list ends up matching all_associated.
            Using sKey As RegistryKey = Registry.ClassesRoot.CreateSubKey(key_supported_types, RegistryKeyPermissionCheck.ReadWriteSubTree)
                If sKey IsNot Nothing Then
                    For Each kvp In all_associated
                        If Not supported_types_arr_pre.Contains(kvp.Key) Then
                            sKey.SetValue("." & kvp.Key, "", RegistryValueKind.String)
                        End If
                    Next
                End If
            End Using
        End If
    End Sub

	''' <summary>
	''' A key whose only value is an empty default counts as empty. For example, after remove blanks
	''' the default, a ".ext" key with nothing else reads as unused.
	''' </summary>
	Private Shared Function has_registry_values(i As RegistryKey) As Boolean
        Dim vnames = i.GetValueNames()
        If vnames.Length = 0 Then
            Return False
        ElseIf vnames.Length = 1 AndAlso String.IsNullOrEmpty(vnames(0)) AndAlso String.IsNullOrEmpty(i.GetValue(vnames(0))) Then
            Return False
        Else
			Return True
		End If
	End Function

	''' <summary>
	''' Looks one level down and only at values, so an OpenWithProgids subkey emptied by remove does
	''' not keep the parent key.
	''' </summary>
	Private Shared Function has_registry_subkeys(i As RegistryKey) As Boolean
		For Each sk In i.GetSubKeyNames()
			Using ssk As RegistryKey = i.OpenSubKey(sk)
				If has_registry_values(ssk) Then
					Return True
				End If
			End Using
		Next
		Return False
	End Function

    Protected Overridable Sub on_remove_ext(e As file_associations_ext_event)
        RaiseEvent before_remove(Me, e)
    End Sub

    Protected Overridable Sub on_append_ext(e As file_associations_ext_event)
		RaiseEvent after_append(Me, e)
	End Sub

    Protected Overridable Sub on_remove_class_type(e As file_associations_cls_event)
        RaiseEvent before_remove_class_type(Me, e)
    End Sub

    Protected Overridable Sub on_append_class_type(e As file_associations_cls_event)
		RaiseEvent after_append_class_type(Me, e)
	End Sub

	''' <summary>
	''' Uses the extension set from the last registry_sync.
	''' </summary>
	Public Overridable Sub append_all_data()
		append_all_data(all_image_exts)
	End Sub

	''' <summary>
	''' Extensions are appended in sorted order; Nothing is ignored.
	''' </summary>
	Public Overridable Sub append_all_data(exts_list As IEnumerable(Of String))
		If exts_list IsNot Nothing Then
			Dim list = exts_list.ToList()
			list.Sort()
			For Each ext In list
				append(ext)
			Next
		End If
	End Sub

	''' <summary>
	''' After removing each known extension, it deletes the Applications entry and every root key
	''' matching class_mask, including class types for extensions no longer listed.
	''' </summary>
	Public Overridable Sub remove_all_data()
		For Each ext In all_image_exts.ToArray()
			remove(ext)
		Next
		Dim skey = "Applications\" & application_runtime_exe
		Try
			Registry.ClassesRoot.DeleteSubKeyTree(skey, False)
		Catch ex As Exception
		End Try
		Dim skeys As String() = {}
		Using rkey = Registry.ClassesRoot.OpenSubKey("", False)
			If rkey IsNot Nothing Then
				skeys = rkey.GetSubKeyNames()
			End If
		End Using
		For Each sk In skeys
			If sk Like class_mask Then
				Registry.ClassesRoot.DeleteSubKeyTree(sk, False)
			End If
		Next
	End Sub

	''' <summary>
	''' Tells the shell that associations changed, so Explorer rereads them; call it after a batch
	''' of append or remove calls.
	''' </summary>
	Public Shared Sub send_update_to_system()
		SHChangeNotify(HChangeNotifyEventID.SHCNE_ASSOCCHANGED, HChangeNotifyFlags.SHCNF_IDLIST, IntPtr.Zero, IntPtr.Zero)
	End Sub

End Class

End Namespace
