' Writes and removes the HKEY_CLASSES_ROOT entries that let COM find a managed class, either as an
' in-process server pointing at the assembly file or as a local executable server. Parallel
' variants write the same data under Wow6432Node for the 32-bit registry view.
' register_InprocServer32 and register_LocalServer32 each delete the other server kind under the
' same CLSID, so that key is left with one activation mode. A generic class factory creates
' instances of the managed type on each COM request and hands back IDispatch or IUnknown pointers.
' Its LockServer routes to the shared lock counter in main when the server closes on client
' request.
Imports System.Runtime.InteropServices

Namespace exe_server
<System.Runtime.InteropServices.ComVisible(False)>
Public NotInheritable Class COM_class
    ''' <summary>
    ''' Subkey names placed under CLSID\{guid}, one per activation mode.
    ''' </summary>
    Private Const LocalServer32 As String = "LocalServer32"
    Private Const InprocServer32 As String = "InprocServer32"

    Public Shared Sub register_InprocServer32(ByVal t As Type)
        ' ToString("B") yields the GUID in braces, {xxxxxxxx-xxxx-...}, the form used for CLSID
        ' key names. OpenSubKey returns Nothing when the key is absent, and in that case the key
        ' is created.
        Dim key = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("CLSID\" & t.GUID.ToString("B"), Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree, System.Security.AccessControl.RegistryRights.FullControl)
        If key Is Nothing Then key = Microsoft.Win32.Registry.ClassesRoot.CreateSubKey("CLSID\" & t.GUID.ToString("B"), Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)

        ' Passing False makes the delete a no-op when no LocalServer32 entry exists.
        key.DeleteSubKeyTree(LocalServer32, False)

        ' This is the path of the loaded assembly file, written as the default value of
        ' InprocServer32.
        Dim file_location = t.Assembly.Location

        Using server = key.CreateSubKey(InprocServer32)
            server.SetValue(Nothing, file_location, Microsoft.Win32.RegistryValueKind.String)
            ' ThreadingModel "Both" lets COM create the object in either a single-threaded or a
            ' multithreaded apartment.
            server.SetValue("ThreadingModel", "Both", Microsoft.Win32.RegistryValueKind.String)
        End Using
        key.Close()


        ' An IntPtr of 8 bytes means the process is 64-bit. The same in-process entry is then
        ' mirrored into the 32-bit registry view.
        If IntPtr.Size > 4 Then
            register_InprocServer32WOW64(t)
        End If
    End Sub

    Public Shared Sub register_InprocServer32WOW64(ByVal t As Type)
        Dim file_location = t.Assembly.Location
        ' Same layout as the 64-bit entry, but under Wow6432Node. LocalServer32 is not removed
        ' here.
        Dim key = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("Wow6432Node\CLSID\" & t.GUID.ToString("B"), Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree, System.Security.AccessControl.RegistryRights.FullControl)
        If key Is Nothing Then key = Microsoft.Win32.Registry.ClassesRoot.CreateSubKey("Wow6432Node\CLSID\" & t.GUID.ToString("B"), Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)

        Using server = key.CreateSubKey(InprocServer32)
            server.SetValue(Nothing, file_location, Microsoft.Win32.RegistryValueKind.String)
            server.SetValue("ThreadingModel", "Both", Microsoft.Win32.RegistryValueKind.String)
        End Using
        key.Close()
    End Sub

    Public Shared Sub register_LocalServer32(ByVal t As Type, ByVal exe_file_path As String)
        Dim key = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("CLSID\" & t.GUID.ToString("B"), Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree, System.Security.AccessControl.RegistryRights.FullControl)
        If key Is Nothing Then key = Microsoft.Win32.Registry.ClassesRoot.CreateSubKey("CLSID\" & t.GUID.ToString("B"), Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)

        key.DeleteSubKeyTree(InprocServer32, False)

        Using server = key.CreateSubKey(LocalServer32)
            ' The default value wraps the path in quotes, so a path with spaces parses as one
            ' command, e.g. "C:\Program Files\app\v.exe". ServerExecutable keeps the bare path.
            server.SetValue(Nothing, """" & exe_file_path & """", Microsoft.Win32.RegistryValueKind.String)
            server.SetValue("ServerExecutable", exe_file_path, Microsoft.Win32.RegistryValueKind.String)
        End Using
        key.Close()
    End Sub

    Public Shared Sub register_LocalServer32WOW64(ByVal t As Type, ByVal exe_file_path As String)
        Dim key = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("Wow6432Node\CLSID\" & t.GUID.ToString("B"), Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree, System.Security.AccessControl.RegistryRights.FullControl)
        If key Is Nothing Then key = Microsoft.Win32.Registry.ClassesRoot.CreateSubKey("Wow6432Node\CLSID\" & t.GUID.ToString("B"), Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)

        Using server = key.CreateSubKey(LocalServer32)
            ' The 32-bit view launches the same executable with an extra x86 argument after the
            ' quoted path.
            server.SetValue(Nothing, """" & exe_file_path & """ x86", Microsoft.Win32.RegistryValueKind.String)
            server.SetValue("ServerExecutable", exe_file_path, Microsoft.Win32.RegistryValueKind.String)
        End Using
        key.Close()
    End Sub

    Public Shared Sub unregister(ByVal t As Type)
        Dim temp_key As String = "CLSID\" & t.GUID.ToString("B")
        ' Deleting the whole CLSID tree removes both server kinds at once. False ignores a missing
        ' key.
        Microsoft.Win32.Registry.ClassesRoot.DeleteSubKeyTree(temp_key, False)


        ' The 32-bit view is cleaned only when core.core.memory_mode_x64 is set.
        If core.core.memory_mode_x64 Then
            unregisterWOW64(t)
        End If
    End Sub

    Public Shared Sub unregisterWOW64(ByVal t As Type)
        Dim temp_key As String = "Wow6432Node\CLSID\" & t.GUID.ToString("B")
        Microsoft.Win32.Registry.ClassesRoot.DeleteSubKeyTree(temp_key, False)
    End Sub

    ''' <summary>
    ''' Creates HKCR\&lt;full type name&gt; with the short type name as its default value and a
    ''' CLSID subkey holding the braced GUID, mapping the name to the class id.
    ''' </summary>
    Public Shared Sub register_class_name(t As Type)
        Dim temp_key As String = t.FullName
        Dim key = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(temp_key, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree, System.Security.AccessControl.RegistryRights.FullControl)
        If key Is Nothing Then key = Microsoft.Win32.Registry.ClassesRoot.CreateSubKey(temp_key, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        key.SetValue(Nothing, t.Name)
        Using clsid_key = key.CreateSubKey("CLSID\", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            clsid_key.SetValue(Nothing, t.GUID.ToString("B"))
        End Using
        key.Close()
    End Sub

    Public Shared Sub unregister_class_name(t As Type)
        Dim temp_key As String = t.FullName
        Microsoft.Win32.Registry.ClassesRoot.DeleteSubKeyTree(temp_key, False)
    End Sub
End Class


''' <summary>
''' Generic factory for the managed class t. COM calls CreateInstance once per object request.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Public Class TypeClassFactory(Of t)
    Implements IClassFactory

    Public Const IID_IClassFactory As String = "00000001-0000-0000-C000-000000000046"
    Public Const IID_IDispatch As String = "00020400-0000-0000-C000-000000000046"
    Public Const IID_IUnknown As String = "00000000-0000-0000-C000-000000000046"
    Private Const CLASS_E_NOAGGREGATION As Integer = &H80040110
    Private Const E_NOINTERFACE As Integer = &H80004002


    Public Function CreateInstance(pUnkOuter As System.IntPtr, ByRef riid As System.Guid, <System.Runtime.InteropServices.Out> ByRef ppvObject As System.IntPtr) As Integer Implements IClassFactory.CreateInstance
        ' The out pointer is cleared first, so every failure path leaves the caller with a null
        ' pointer.
        ppvObject = IntPtr.Zero

        ' Aggregation is not supported. The thrown exception is turned back into
        ' CLASS_E_NOAGGREGATION for the COM caller.
        If pUnkOuter <> IntPtr.Zero Then
            Marshal.ThrowExceptionForHR(CLASS_E_NOAGGREGATION)
        End If


        Dim type_t As Type = GetType(t)
        ' Only the class's own GUID, IDispatch or IUnknown are accepted; any other IID fails with
        ' E_NOINTERFACE.
        If riid = type_t.GUID OrElse riid = New Guid(IID_IDispatch) OrElse riid = New Guid(IID_IUnknown) Then
            Dim ob = Activator.CreateInstance(type_t)
            ' QueryInterface adds a reference to the returned pointer, and the caller owns it.
            Dim unk = Marshal.GetIUnknownForObject(ob)
            Try
                ' An IUnknown request gets IUnknown. A request for the class GUID or for IDispatch
                ' both receive the IDispatch pointer.
                Dim hr = Marshal.QueryInterface(unk, If(riid = New Guid(IID_IUnknown), riid, New Guid(IID_IDispatch)), ppvObject)
                If hr <> 0 Then Marshal.ThrowExceptionForHR(hr)
            Finally
                ' Release balances the reference taken by GetIUnknownForObject. The pointer from
                ' QueryInterface keeps the object alive for the caller.
                Marshal.Release(unk)
            End Try
        Else
            Runtime.InteropServices.Marshal.ThrowExceptionForHR(E_NOINTERFACE)
        End If

        Return 0
    End Function

    Public Function LockServer(fLock As Boolean) As Integer Implements IClassFactory.LockServer
        ' When close_by_client is off, the lock request is ignored and S_OK (0) is returned.
        If main.close_by_client Then
            If fLock Then
                Return main.lock()
            Else
                Return main.unlock()
            End If
        End If
        Return 0
    End Function
End Class
End Namespace
