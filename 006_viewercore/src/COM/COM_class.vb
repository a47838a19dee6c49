' Writes and deletes the HKEY_CLASSES_ROOT entries that let COM locate a .NET type, with every key
' path built from the type's GUID in braced "B" form. The two register regions are alternatives:
' in-process registration deletes any LocalServer32 subkey, and local-server registration deletes
' InprocServer32, so the CLSID key ends up naming one server kind. Each WOW64 variant writes the
' same values under Wow6432Node\CLSID, the 32-bit registry view. The ProgID pair maps the type's
' full name to its CLSID and is handled separately from the CLSID key.
Imports Microsoft.Win32

Namespace COM
<System.Runtime.InteropServices.ComVisible(False)> Public NotInheritable Class COM_class

    Private Const LocalServer32 As String = "LocalServer32"
    Private Const InprocServer32 As String = "InprocServer32"

#Region " register InprocServer32 "

    Public Shared Sub register_InprocServer32(ByVal t As Type)

        ' OpenSubKey returns Nothing when the CLSID key is missing, and the next line then creates
        ' it, so repeated calls update one key in place.
        Dim clsid_key_mtask As RegistryKey = Registry.ClassesRoot.OpenSubKey("CLSID\" & t.GUID.ToString("B"), RegistryKeyPermissionCheck.ReadWriteSubTree, Security.AccessControl.RegistryRights.FullControl)

        If clsid_key_mtask Is Nothing Then clsid_key_mtask = Registry.ClassesRoot.CreateSubKey("CLSID\" & t.GUID.ToString("B"), RegistryKeyPermissionCheck.ReadWriteSubTree)

        ' With False, the delete does nothing when there is no LocalServer32 subkey, instead of
        ' throwing.
        clsid_key_mtask.DeleteSubKeyTree(LocalServer32, False)

        ' The server path is the file the type's assembly was loaded from, so the registration
        ' points wherever that assembly currently sits.
        Dim dll_path As String = t.Assembly.Location

        Using inprocserver_key As RegistryKey = clsid_key_mtask.CreateSubKey(InprocServer32)

            inprocserver_key.SetValue(Nothing, dll_path, RegistryValueKind.String)
            inprocserver_key.SetValue("ThreadingModel", "Both", RegistryValueKind.String)

        End Using

        clsid_key_mtask.Close()

        ' IntPtr.Size is 8 in a 64-bit process, so there the 32-bit view is registered as well; a
        ' 32-bit process writes only the key it sees.
        If IntPtr.Size > 4 Then register_InprocServer32WOW64(t)

    End Sub

    Public Shared Sub register_InprocServer32WOW64(ByVal t As Type)

        Dim dll_path As String = t.Assembly.Location

        Dim k_x64 As RegistryKey = Registry.ClassesRoot.OpenSubKey("Wow6432Node\CLSID\" & t.GUID.ToString("B"), RegistryKeyPermissionCheck.ReadWriteSubTree, Security.AccessControl.RegistryRights.FullControl)

        If k_x64 Is Nothing Then k_x64 = Registry.ClassesRoot.CreateSubKey("Wow6432Node\CLSID\" & t.GUID.ToString("B"), RegistryKeyPermissionCheck.ReadWriteSubTree)

        Using inprocserver_key As RegistryKey = k_x64.CreateSubKey(InprocServer32)

            inprocserver_key.SetValue(Nothing, dll_path, RegistryValueKind.String)
            inprocserver_key.SetValue("ThreadingModel", "Both", RegistryValueKind.String)

        End Using

        k_x64.Close()

    End Sub

#End Region

#Region " register LocalServer32 "

    Public Shared Sub register_LocalServer32(ByVal t As Type, ByVal exe_file_path As String)

        Dim clsid_key_mtask As RegistryKey = Registry.ClassesRoot.OpenSubKey("CLSID\" & t.GUID.ToString("B"), RegistryKeyPermissionCheck.ReadWriteSubTree, Security.AccessControl.RegistryRights.FullControl)

        If clsid_key_mtask Is Nothing Then clsid_key_mtask = Registry.ClassesRoot.CreateSubKey("CLSID\" & t.GUID.ToString("B"), RegistryKeyPermissionCheck.ReadWriteSubTree)

        clsid_key_mtask.DeleteSubKeyTree(InprocServer32, False)

        Using localserver_key As RegistryKey = clsid_key_mtask.CreateSubKey(LocalServer32)

            ' Quoting keeps a path with spaces as one token of the launch command;
            ' ServerExecutable on the next line holds the bare path.
            localserver_key.SetValue(Nothing, """" & exe_file_path & """", RegistryValueKind.String)
            localserver_key.SetValue("ServerExecutable", exe_file_path, RegistryValueKind.String)

        End Using

        clsid_key_mtask.Close()

    End Sub

    ''' <summary>
    ''' register_LocalServer32 does not call this, so the 32-bit view gets a local-server entry only
    ''' when a caller asks for it.
    ''' </summary>
    Public Shared Sub register_LocalServer32WOW64(ByVal t As Type, ByVal exe_file_path As String)

        Dim k64 As RegistryKey = Registry.ClassesRoot.OpenSubKey("Wow6432Node\CLSID\" & t.GUID.ToString("B"), RegistryKeyPermissionCheck.ReadWriteSubTree, Security.AccessControl.RegistryRights.FullControl)

        If k64 Is Nothing Then k64 = Registry.ClassesRoot.CreateSubKey("Wow6432Node\CLSID\" & t.GUID.ToString("B"), RegistryKeyPermissionCheck.ReadWriteSubTree)

        Using localserver_key As RegistryKey = k64.CreateSubKey(LocalServer32)

            ' The launch command adds an x86 argument after the quoted path, which the executable
            ' receives when started through this 32-bit registration.
            localserver_key.SetValue(Nothing, """" & exe_file_path & """ x86", RegistryValueKind.String)
            localserver_key.SetValue("ServerExecutable", exe_file_path, RegistryValueKind.String)

        End Using

        k64.Close()

    End Sub

#End Region

#Region " unregister "

    ''' <summary>
    ''' Deletes the whole CLSID tree, whichever server kind it holds; False means an unregistered
    ''' type raises no error. The Wow6432Node tree is also removed only when
    ''' core.globals.memory_mode_x64 is True.
    ''' </summary>
    Public Shared Sub unregister(ByVal t As Type)

        Dim clsid_key As String = "CLSID\" & t.GUID.ToString("B")

        Registry.ClassesRoot.DeleteSubKeyTree(clsid_key, False)

        If core.globals.memory_mode_x64 Then unregisterWOW64(t)

    End Sub

    Public Shared Sub unregisterWOW64(ByVal t As Type)

        Dim k64 As String = "Wow6432Node\CLSID\" & t.GUID.ToString("B")

        Registry.ClassesRoot.DeleteSubKeyTree(k64, False)

    End Sub

#End Region

#Region " register in ProgID "

    ''' <summary>
    ''' The ProgID key gets the short type name as its default value, and its CLSID subkey gets the
    ''' braced GUID, so the full name resolves to the class.
    ''' </summary>
    Public Shared Sub register_class_name(ByVal t As Type)

        Dim class_key As String = t.FullName

        Dim class_root_key As RegistryKey = Registry.ClassesRoot.OpenSubKey(class_key, RegistryKeyPermissionCheck.ReadWriteSubTree, Security.AccessControl.RegistryRights.FullControl)

        If class_root_key Is Nothing Then class_root_key = Registry.ClassesRoot.CreateSubKey(class_key, RegistryKeyPermissionCheck.ReadWriteSubTree)

        class_root_key.SetValue(Nothing, t.Name)

        Using clsid_sub_key As RegistryKey = class_root_key.CreateSubKey("CLSID\", RegistryKeyPermissionCheck.ReadWriteSubTree)

            clsid_sub_key.SetValue(Nothing, t.GUID.ToString("B"))

        End Using

        class_root_key.Close()

    End Sub

    Public Shared Sub unregister_class_name(ByVal t As Type)

        Dim class_key As String = t.FullName

        Registry.ClassesRoot.DeleteSubKeyTree(class_key, False)

    End Sub

#End Region

End Class
End Namespace
