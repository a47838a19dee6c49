' Holds shared viewer state: settings, a UI lock that wait_UI blocks on, and a per-process temp
' folder named with a random suffix. The module's shared constructor loads the settings before any
' member is first used, and viewer_core_soft_unload tears this setup down. The other functions
' classify extensions through the format lists or launch external programs through the shell.
Imports System.IO
Imports System.Runtime.InteropServices
Imports core.background
Imports core.IOF.common.path
Imports core.extensions._string
Public Module globals
    Public settings As New viewer_core_settings
    Public ReadOnly UI As New core.background.extended_lock
    Public ReadOnly TEMP_PATH As String = with_slash(with_slash(core.IOF.common.path.get_temp_path) & "wview_cache_" & System.IO.Path.GetRandomFileName)

    Sub New()
        settings.load()
    End Sub

    ''' <summary>
    ''' Calling it only makes sure the module constructor, and so settings.load, has run.
    ''' </summary>
    Public Sub ensure_loaded()
    End Sub

    Public Sub viewer_core_soft_unload()
        ' Each step runs even if an earlier one throws. Directory.Delete without the recursive
        ' flag removes the temp folder only when it is empty.
        On Error Resume Next

        plug_in.common.unload()
        cache.holders.clear()
        bookmarks.common.save()
        Directory.Delete(TEMP_PATH)
        settings.save()
    End Sub
    Public Sub wait_UI()
        UI.wait_unlock()
    End Sub

    Public ReadOnly Property preprocessor_define As String
        Get
            ' Built once, on first access; joining the single entry gives release.
            Static define As String = (Function() Join((New List(Of String) From {"release"}).ToArray(), "+"))()
            Return define
        End Get
    End Property

    Public Function is_image(extension As String) As Boolean
        Return formats.common.images_extensions.Contains(extension)
    End Function
    Public Function is_video(extension As String) As Boolean
        Return Not is_image(extension) AndAlso
            formats.common.video.Contains(extension)
    End Function

    ''' <summary>
    ''' For lists that include an image, it first opens a fixed external editor, then tries the edit
    ''' verb, then open for non-image lists only. ShellExecute values above 32 mean success, so
    ''' &gt;= 33 and &gt; 32 test the same thing.
    ''' </summary>
    Public Function run_image_edit(files As String()) As Boolean
        Dim is_image_file = False
        For Each fn In files
            Dim extension As String = LCase(without_dot(get_extension(fn)))
            If formats.common.images_extensions.Contains(extension) Then
                is_image_file = True
                Exit For
            End If
        Next

        If is_image_file AndAlso
            CInt(core.globals.shell_execute(core.globals.desktop_window,
                                            "open",
                                            "photoshop.exe",
                                            """" & Join(files, """ """) & """",
                                            "",
                                            core.globals.show_commands.SW_SHOWDEFAULT)) >= 33 Then Return True

        If CInt(core.globals.shell_execute(core.globals.desktop_window,
                                           "edit",
                                           """" & Join(files, """ """) & """",
                                           "",
                                           "",
                                           core.globals.show_commands.SW_SHOWDEFAULT)) > 32 Then Return True

        If Not is_image_file AndAlso
            CInt(core.globals.shell_execute(core.globals.desktop_window,
                                            "open",
                                            """" & Join(files, """ """) & """",
                                            "",
                                            "",
                                            core.globals.show_commands.SW_SHOWDEFAULT)) > 32 Then Return True
        Return False
    End Function

    Public Function run_command(cmd As String) As Boolean
        ' Shell does not wait for the command, so True only means no exception was thrown.
        Shell(cmd, AppWinStyle.NormalFocus)
        Return True
    End Function


End Module
