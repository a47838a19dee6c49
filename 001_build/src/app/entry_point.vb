' Entry point that runs in two stages. Command-line actions are handled first, and if any of them
' is handled the process ends without starting the viewer. Arguments are read in two passes:
' culture switches first, then actions such as showing the about box, opening the main form with
' fresh settings, closing running instances, and installing, removing or editing file
' associations. Actions that need admin rights and lack them are collected, reported together, and
' end the process with exit code 5. When the app itself reports that it did not run, every other
' process with the same name is restored and brought to the front. Option Compare Text makes the
' string comparisons below case-insensitive.
Option Compare Text
Imports viewer_core
Imports viewer_controls._file_assoc

Namespace app
Public Module entry_point

    ''' <summary>
    ''' Win32 call that restores a minimized window from its handle.
    ''' </summary>
    <Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="OpenIcon")> _
    Private Function OpenIcon(ByVal hwnd As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Separators between list items in a value, as in "jpg,png;gif".
    ''' </summary>
    Friend sep_value As Char() = New Char() {","c, ";"c, " "c}

    ''' <summary>
    ''' A command is split from its value at the first of these characters, as in "assoc=jpg" or
    ''' "assoc:jpg"; any leading '-' or '/' is stripped from the command.
    ''' </summary>
    Friend sep_command As Char() = New Char() {"="c, ":"c}
    Friend command_prefix As Char() = New Char() {"-"c, "/"c}

    <STAThread()> _
    Sub Main(args As String())
        ' Exceptions on the UI thread are routed to Application.ThreadException instead of the
        ' Application.SetUnhandledExceptionMode setting in the config file.
        Windows.Forms.Application.SetUnhandledExceptionMode(Windows.Forms.UnhandledExceptionMode.CatchException)
        If parse_action_commands(args) Then Exit Sub

        Dim app As New wview_c_app
        app.Run(args)

        If Not app.is_app_did_runned Then
            Dim current As Process = Process.GetCurrentProcess
            Dim p() As Process = Process.GetProcessesByName(current.ProcessName)
            ' A process with no window yields a MainWindowHandle of IntPtr.Zero.
            For Each inst As Process In p
                If inst.Id <> current.Id Then
                    Dim hwnd As IntPtr = inst.MainWindowHandle
                    OpenIcon(hwnd)
                    core.globals.set_foreground_window(hwnd)
                End If
            Next
        End If
    End Sub
#Region "Parse command line-------------------------------------------------------------------------------"
    ''' <summary>
    ''' The culture pass covers all arguments before any action runs, so "/about lang=de" shows the
    ''' about box in the new culture whatever the argument order. Or, not OrElse, makes each stage
    ''' run for every argument even after changed is True.
    ''' </summary>
    Private Function parse_action_commands(ByVal arguments As String()) As Boolean

        Dim changed As Boolean = False
        Dim not_process_command_on_out_of_rights As New List(Of String)

        Dim command As String = Nothing
        Dim value As String = Nothing

        For Each item In arguments
            parse_command_value(item, command, value)
            changed = changed Or parse_command_stage_1(command, value, not_process_command_on_out_of_rights)
        Next
        For Each item In arguments
            parse_command_value(item, command, value)
            changed = changed Or parse_command_stage_2(command, value, not_process_command_on_out_of_rights)
        Next
        ' Commands that lacked rights do not set changed, so this check is what stops the process
        ' for them.
        If (not_process_command_on_out_of_rights.Count > 0) Then
            MsgBox("Required admin rights for commands:" & Join(not_process_command_on_out_of_rights.ToArray, ", "), MsgBoxStyle.Critical)
            Environment.Exit(5)
            Return True
        End If
        Return changed
    End Function
    ''' <summary>
    ''' Examples: "--About" gives "about" with value Nothing; "/assoc=jpg+png" gives "assoc" and
    ''' "jpg+png". An empty argument gives Nothing for both. Because empty entries are removed, "=x"
    ''' gives command "x".
    ''' </summary>
    Private Sub parse_command_value(ByVal line_command As String, ByRef command As String, ByRef value As String)
        Dim items As String() = line_command.Split(sep_command, 2, StringSplitOptions.RemoveEmptyEntries)
        If items IsNot Nothing AndAlso items.Length > 0 Then
            command = LCase(items(0).TrimStart(command_prefix))
            If items.Length = 2 Then
                value = items(1)
            Else
                value = Nothing
            End If
        Else
            command = Nothing
            value = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Only commands that carry a value are handled here. A culture name that cannot be found shows
    ''' a message and returns True, which ends Main.
    ''' </summary>
    Private Function parse_command_stage_1(ByVal command As String, ByVal value As String, ByRef not_process_command_on_out_of_rights As List(Of String)) As Boolean
        If Not String.IsNullOrEmpty(value) Then
            Select Case command
                Case "lang", "language", "culture", "location", "loc", "localizattion"
                    Try
                        System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.GetCultureInfo(value)
                        System.Threading.Thread.CurrentThread.CurrentUICulture = System.Globalization.CultureInfo.GetCultureInfo(value)
                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.Critical, "Can`t load culture: " & value)
                        Return True
                    End Try
            End Select
        End If
        Return False
    End Function
    ''' <summary>
    ''' The first branch handles commands without a value and the second handles commands with one,
    ''' so "about=1" or a bare "assoc" does nothing.
    ''' </summary>
    Private Function parse_command_stage_2(ByVal command As String, ByVal value As String, ByRef not_process_command_on_out_of_rights As List(Of String)) As Boolean
        If String.IsNullOrEmpty(value) Then
            Select Case command
                Case "about"
                    Dim f As New _about
                    f.ShowDialog()
                    Return True
                Case "no_app_base"
                    ' Loads settings and shows the main form modally without going through
                    ' wview_c_app.Run; Main then exits.
                    wview_c_app.settings = New wview_c_settings()
                    wview_c_app.settings.load()
                    Dim w As New MainForm
                    w.ShowDialog()
                    Return True
                Case "free", "unload"
                    unload()
                    Return True
                Case "install"

                    If core.globals.has_admin_rights Then
                        ' Install associates every embedded decoder, tested raw format and WIC
                        ' codec extension, then tells the system that associations changed.
                        Dim all_formats As New List(Of String)
                        all_formats.AddRange(formats.common.embeded_decoders)
                        all_formats.AddRange(formats.common.tested_raws)
                        all_formats.AddRange(formats.common.WIC_codecs())
                        file_assoc_helper.append_all_data(all_formats)
                        formats.file_associations.send_update_to_system()
                        Return True
                    Else
                        not_process_command_on_out_of_rights.Add(command)
                    End If

                Case "uninstall"
                    ' Running instances are asked to close before the rights check, so this
                    ' happens even without admin rights.
                    unload()
                    If core.globals.has_admin_rights Then
                        file_assoc_helper.remove_all_data()
                        viewer_core.explorer.thumbnail_provider.unregister()
                        formats.file_associations.send_update_to_system()
                        Return True
                    Else
                        not_process_command_on_out_of_rights.Add(command)
                    End If
            End Select
        Else
            Select Case command

                Case "associations_add"
                    If core.globals.has_admin_rights Then

                        ' "associations_add=jpg,png" adds jpg and png; an unknown command with a
                        ' value falls through and returns False.
                        For Each extension In value.Split(sep_value, StringSplitOptions.RemoveEmptyEntries)
                            reg(extension, True)
                        Next
                        formats.file_associations.send_update_to_system()
                        Return True
                    Else
                        not_process_command_on_out_of_rights.Add(command)
                    End If

                Case "associations_remove"
                    If core.globals.has_admin_rights Then
                        For Each extension In value.Split(sep_value, StringSplitOptions.RemoveEmptyEntries)
                            reg(extension, False)
                        Next
                        formats.file_associations.send_update_to_system()
                        Return True
                    Else
                        not_process_command_on_out_of_rights.Add(command)
                    End If


                Case "associations", "assoc", "associate"
                    If core.globals.has_admin_rights Then
                        Dim stream As Boolean = True
                        Dim sb As String
                        ' A '+' or '-' applies to the extension after it, and an extension with no
                        ' sign is added. Trace of "jpg-png+tif": '-' adds "jpg" and sets removal,
                        ' '+' removes "png", and the end of the item adds "tif". A leading sign
                        ' flushes an empty name, which reg ignores. Dots and invalid file-name
                        ' characters are dropped, so ".JPG" becomes "JPG".
                        For Each extensions As String In value.Split(sep_value, StringSplitOptions.RemoveEmptyEntries)
                            Dim s As Integer = 0
                            ' Each comma- or space-separated item starts again in add mode.
                            stream = True
                            sb = ""
                            Do While s < extensions.Length
                                Select Case extensions(s)
                                    Case "+"c
                                        reg(sb, stream)
                                        stream = True
                                        sb = Nothing
                                    Case "-"c
                                        reg(sb, stream)
                                        stream = False
                                        sb = Nothing
                                    Case Else
                                        If Not core.IOF.common.path.invalid_name_chars.Contains(extensions(s)) Then
                                            If extensions(s) <> "." Then
                                                sb &= extensions(s)
                                            End If
                                        End If
                                End Select
                                s += 1
                            Loop

                            reg(sb, stream)
                        Next
                        formats.file_associations.send_update_to_system()
                        Return True
                    Else
                        not_process_command_on_out_of_rights.Add(command)
                    End If

            End Select

        End If
        Return False
    End Function
    Private Sub unload()
        Try
            ' Other instances are signalled through this named event. If no instance has created
            ' it, OpenExisting throws and the exception is ignored.
            Using ev As Threading.EventWaitHandle = Threading.EventWaitHandle.OpenExisting("viewer_core::close_all_instances")
                ev.Set()
            End Using
        Catch ex As Exception
        End Try
    End Sub

    Private Sub reg(ByVal ext As String, ByVal state As Boolean)
        ' Static: bound to file_assoc_helper on the first call and reused after that. Empty or
        ' Nothing names are skipped.
        Static m_reg As formats.file_associations = file_assoc_helper
        If Not String.IsNullOrEmpty(ext) Then
            If state Then
                m_reg.append(ext)
            Else
                m_reg.remove(ext)
            End If
        End If
    End Sub
#End Region
End Module
End Namespace
