' Registers a thumbnail provider COM class with the Windows shell and starts the local COM server
' that hosts it. start_server passes a class factory for viewer_thumbnail_provider to
' exe_server.main, then runs that module's message loop either on the calling thread or on a pool
' thread. append_thumbnail_provider points a file type's ShellEx handler key at the provider's
' CLSID. It performs the one-time COM registration first and keeps any earlier handler under
' old_provider. remove_thumbnail_provider puts that saved handler back, or deletes the key, and
' then prunes the values append wrote. Vista and later use the IThumbnailProvider key, and older
' systems use the IExtractImage key.
Imports core
Imports core.extensions
Imports core.lib.win32
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports System.Threading
Imports core.lib.system
Imports System.Reflection

<ComVisible(False)> Public Module common

    ''' <summary>
    ''' Runs once, before the first use of the module. When need_upgrade is set, settings are
    ''' upgraded, and the flag is then cleared and saved so later starts skip Upgrade.
    ''' </summary>
    Sub New()
        If My.Settings.need_upgrade Then
            My.Settings.Upgrade()
            My.Settings.need_upgrade = False
            My.Settings.Save()
        End If
    End Sub


    ''' <summary>
    ''' The factory must be handed over before run, because run throws when no factories are set.
    ''' When lock_thread is True, the caller blocks until the message loop ends. Otherwise the call
    ''' returns at once and the loop runs on a pool thread.
    ''' </summary>
    Sub start_server(lock_thread As Boolean)
        exe_server.main.register_localserver_factory(GetType(viewer_thumbnail_provider).GUID.ToString, _
                                                     New viewer_com.exe_server.TypeClassFactory(Of viewer_thumbnail_provider)())
        If lock_thread Then
            exe_server.main.run()
        Else
            ThreadPool.QueueUserWorkItem(Sub() exe_server.main.run())
        End If
    End Sub

    Function is_server_run() As Boolean
        Return exe_server.main.running
    End Function

    ''' <summary>
    ''' Entries are compared after LCase and without_dot, so they are listed in lower case and
    ''' without a dot. For example, ".PNG" matches "png" and no handler is written.
    ''' </summary>
    Public ReadOnly not_use_provider_exts() As String = {"ico", "icon", "icn", "png"}

    Private Const ShellEx As String = "ShellEx"
    Private Const Treatment As String = "Treatment"
    Private Const TypeOverlay As String = "TypeOverlay"
    Private Const old_provider As String = "old_provider"
    ''' <summary>
    ''' Braced "B" form, the same text that is written as the handler value and compared against it
    ''' when removing.
    ''' </summary>
    Private GUID_viewer_thumbnail As String = GetType(viewer_thumbnail_provider).GUID.ToString("B")

    ''' <summary>
    ''' Прописать в реестр обработчик для генерации эскизов картинок
    ''' </summary>
    ''' <returns></returns>
    Function append_thumbnail_provider(for_HKCR_entry As String) As Boolean

        If not_use_provider_exts.Contains(LCase(for_HKCR_entry.without_dot)) Then Return False

        ' Static flag, so register runs only on the first call in this process.
        Static all_register As Boolean = False
        If Not all_register Then
            register()
            all_register = True
        End If

        Using k As RegistryKey = Registry.ClassesRoot.OpenSubKey(for_HKCR_entry, RegistryKeyPermissionCheck.ReadWriteSubTree)
            If k IsNot Nothing Then
                ' Treatment 0 and an empty TypeOverlay are written here. remove_thumbnail_provider
                ' deletes them only while they still hold these exact values.
                k.SetValue(Treatment, 0, RegistryValueKind.DWord)
                k.SetValue(TypeOverlay, "", RegistryValueKind.String)

                Dim sub_k As RegistryKey
                If os_type() >= OSType.windows_vista Then
                    sub_k = k.CreateSubKey("ShellEx\" & GetType(IThumbnailProvider).GUID.ToString("B"), RegistryKeyPermissionCheck.ReadWriteSubTree)
                Else
                    sub_k = k.CreateSubKey("ShellEx\" & GetType(IExtractImage).GUID.ToString("B"), RegistryKeyPermissionCheck.ReadWriteSubTree)
                End If
                If sub_k IsNot Nothing Then
                  Using sub_k
                    Dim old_value As String = sub_k.GetValue(Nothing)
                    ' If the handler is already ours, return without touching old_provider.
                    ' Otherwise our own CLSID would be saved as the earlier handler and the real
                    ' one would be lost.
                    If old_value = GUID_viewer_thumbnail Then Return True

                    If Not String.IsNullOrWhiteSpace(old_value) Then sub_k.SetValue(old_provider, old_value, RegistryValueKind.String)
                    sub_k.SetValue(Nothing, GUID_viewer_thumbnail, RegistryValueKind.String)

                    Return True
                  End Using
                End If
            End If
        End Using
        ' Reached when the HKCR entry does not exist or the ShellEx subkey could not be created.
        Return False
    End Function

    Function remove_thumbnail_provider(for_HKCR_entry As String) As Boolean
        Using k As RegistryKey = Registry.ClassesRoot.OpenSubKey(for_HKCR_entry, RegistryKeyPermissionCheck.ReadWriteSubTree)
            If k IsNot Nothing Then
                Dim sub_k As RegistryKey
                If os_type() >= OSType.windows_vista Then
                    sub_k = k.OpenSubKey("ShellEx\" & GetType(IThumbnailProvider).GUID.ToString("B"), RegistryKeyPermissionCheck.ReadWriteSubTree)
                Else
                    sub_k = k.OpenSubKey("ShellEx\" & GetType(IExtractImage).GUID.ToString("B"), RegistryKeyPermissionCheck.ReadWriteSubTree)
                End If
                If sub_k IsNot Nothing Then
                    Dim old_value As String = sub_k.GetValue(old_provider)
                    Dim cur_value As String = sub_k.GetValue(Nothing)

                    ' A saved earlier handler is restored as the default value and its backup is
                    ' deleted. With no backup, the key is deleted only if it still names this
                    ' provider, so another program's handler stays.
                    If Not String.IsNullOrWhiteSpace(old_value) Then
                        sub_k.DeleteValue(old_provider)
                        sub_k.SetValue(Nothing, old_value, RegistryValueKind.String)
                        sub_k.Close()
                    Else
                        If cur_value = GUID_viewer_thumbnail Then
                            sub_k.Close()
                            k.DeleteSubKeyTree("ShellEx\" & If(os_type() >= OSType.windows_vista, GetType(IThumbnailProvider), GetType(IExtractImage)).GUID.ToString("B"))
                        Else
                            sub_k.Close()
                        End If
                    End If
                End If
                ' ShellEx is removed only when no handler subkeys are left under it.
                sub_k = k.OpenSubKey(ShellEx)
                If sub_k IsNot Nothing Then
                    If sub_k.GetSubKeyNames.Length = 0 Then
                        sub_k.Close()
                        k.DeleteSubKeyTree(ShellEx)
                    Else
                        sub_k.Close()
                    End If
                End If
                Dim enum_vals = k.GetValueNames()
                If enum_vals.Contains(Treatment) AndAlso k.GetValue(Treatment) = 0 Then k.DeleteValue(Treatment)
                If enum_vals.Contains(TypeOverlay) AndAlso k.GetValue(TypeOverlay) = "" Then k.DeleteValue(TypeOverlay)

                ' Returns True whenever the HKCR entry exists, even if nothing needed to change.
                Return True
            End If
        End Using
        Return False
    End Function

    ''' <summary>
    ''' Выполнить общую регистрацию объектов COM
    ''' </summary>
    ''' <returns></returns>
    Function register() As Boolean
        Dim this_ass As Assembly = GetType(common).Assembly
        Dim rs As New RegistrationServices
        ' SetCodeBase also records the assembly's file location in the COM registration.
        rs.RegisterAssembly(this_ass, AssemblyRegistrationFlags.SetCodeBase)

        Using cls As RegistryKey = Registry.ClassesRoot.OpenSubKey("CLSID\" & GetType(viewer_thumbnail_provider).GUID.ToString("B"), RegistryKeyPermissionCheck.ReadWriteSubTree)
            ' Sets DisableProcessIsolation as DWORD 1 on the provider's CLSID key, but only if
            ' RegisterAssembly created that key.
            If cls IsNot Nothing Then cls.SetValue("DisableProcessIsolation", 1, RegistryValueKind.DWord)
        End Using

        ' Adds the CLSID to the shell's Approved list under HKLM, with the value name set to the
        ' CLSID and the data set to the full type name. True is returned whether or not this key
        ' could be opened.
        Using cls As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Shell Extensions\Approved", RegistryKeyPermissionCheck.ReadWriteSubTree)
            If cls IsNot Nothing Then
                cls.SetValue(GetType(viewer_thumbnail_provider).GUID.ToString("B"), GetType(viewer_thumbnail_provider).FullName)
                Return True
            End If
        End Using

        Return True
    End Function

    Function unregister() As Boolean
        Dim this_ass As Assembly = GetType(common).Assembly
        Dim rs As New RegistrationServices
        rs.UnregisterAssembly(this_ass)
        Try
            ' A missing key is not an error here, and any other failure to delete is ignored as
            ' well.
            Registry.ClassesRoot.DeleteSubKeyTree("CLSID\" & GUID_viewer_thumbnail, False)
        Catch ex As Exception

        End Try

        Using cls As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Shell Extensions\Approved", RegistryKeyPermissionCheck.ReadWriteSubTree)
            ' With False, DeleteValue does not throw when the value is absent.
            If cls IsNot Nothing Then cls.DeleteValue(GUID_viewer_thumbnail, False)
        End Using
        Return True
    End Function

End Module
