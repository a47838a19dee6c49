Imports build_с

''' <summary>
''' The viewer's main window as the program starts it: files from the command line, the queue
''' they form, navigation, key chords and the settings kept between runs. Needs an X display
''' (DISPLAY). Settings are written under a folder of the test's own (XDG_CONFIG_HOME).
''' </summary>
Public Class viewer_tests : Implements IDisposable

    ''' <summary>
    ''' Runs once, before any test of the class touches the program's settings. It points the XDG
    ''' config and data homes at a new folder under the temp path, named by a GUID without hyphens.
    ''' Every save made by these tests (on close, s.save, r.load) then reads and writes there, and a
    ''' later run of the tests starts from empty settings.
    ''' </summary>
    Shared Sub New()
        Dim home = Path.Combine(Path.GetTempPath(), "viewer_tests_home_" & Guid.NewGuid.ToString("N"))
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(home, "config"))
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(home, "data"))
    End Sub

    ''' <summary>
    ''' These are the folders that make_folder created for this test. xUnit builds a new instance of
    ''' the class for each test and calls Dispose after it, so each test deletes only its own
    ''' folders, with everything in them.
    ''' </summary>
    Private ReadOnly folders As New List(Of String)

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each folder In folders
            Directory.Delete(folder, True)
        Next
    End Sub

    ''' <summary>
    ''' A folder of PNG files named as given, each of its own size; deleted after the test.
    ''' </summary>
    Private Function make_folder(ParamArray names As String()) As String
        ' The GUID keeps folder names apart between tests and between runs. FullName is returned
        ' so the paths built from it are absolute, as the caption and the queue show them.
        Dim folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "viewer_tests_" & Guid.NewGuid.ToString("N"))).FullName
        folders.Add(folder)
        For i = 0 To names.Length - 1
            ' The width grows with the index, so a.png is 40×20, b.png 41×20 and so on. A test can
            ' then tell by the width which file has been loaded. Calling make_folder with no names
            ' gives an empty folder, which start uses as a home.
            Using bmp As New Bitmap(40 + i, 20)
                Using g = Graphics.FromImage(bmp) : g.Clear(Color.SteelBlue) : g.FillRectangle(Brushes.Red, 0, 0, 10, 5) : End Using
                bmp.Save(Path.Combine(folder, names(i)), Imaging.ImageFormat.Png)
            End Using
        Next
        Return folder
    End Function

    ''' <summary>
    ''' Polls the condition and pumps this thread's messages between checks, so the window's queued
    ''' work can go on while the test waits. If the condition already holds, it returns True at
    ''' once. After 20 s it returns False rather than throwing, so callers wrap it in Assert.True.
    ''' </summary>
    Private Shared Function wait(condition As Func(Of Boolean)) As Boolean
        Dim sw = Stopwatch.StartNew
        Do Until condition()
            If sw.ElapsedMilliseconds > 20000 Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Runs body on a thread of its own (STA, as Main is), with the main window shown after the
    ''' given settings and command line; the window is closed afterwards.
    ''' </summary>
    Private Shared Sub with_window(settings As wview_c_settings, args As String(), body As Action(Of MainForm))
        ' An exception on the worker thread does not reach the test thread through Join. It is
        ' kept here and rethrown after Join. Its full ToString goes into the message, so the
        ' failing test shows the window thread's stack.
        Dim failure As Exception = Nothing
        Dim t As New Threading.Thread(Sub()
                                          Try
                                              ' The settings and init_files are shared, so each
                                              ' test sets its own before the form exists.
                                              ' cmd_parse has to run before New MainForm, because
                                              ' the form takes the parsed files
                                              ' (one_file_opens_a_queue_of_its_folder finds
                                              ' init_files empty afterwards).
                                              app.wview_c_app.settings = settings
                                              MainForm.init_files.Clear()
                                              MainForm.cmd_parse(Array.AsReadOnly(args))
                                              Dim f As New MainForm
                                              Try
                                                  ' DoEvents lets the messages queued by Show be
                                                  ' handled before body starts checking the window.
                                                  f.Show()
                                                  Application.DoEvents()
                                                  body(f)
                                              Finally
                                                  ' This runs even when an assertion in body fails, so
                                                  ' no window is left open to the next test.
                                                  f.Close()
                                                  f.Dispose()
                                              End Try
                                          Catch ex As Exception
                                              failure = ex
                                          End Try
                                      End Sub)
        ' The thread is STA, as the clipboard and WinForms windows need. A fresh thread per test
        ' means no message queue carries over from an earlier test. Join makes with_window return
        ' only after the window is closed.
        t.SetApartmentState(Threading.ApartmentState.STA)
        t.Start()
        t.Join()
        ' The original exception is passed on as the inner exception, so its type is kept as well.
        If failure IsNot Nothing Then Throw New Exception(failure.ToString, failure)
    End Sub

    ''' <summary>
    ''' Builds the title the window is expected to show: each part followed by a tab and " - ", then
    ''' the product version. For example, caption("b.png", "2/3", folder) gives "b.png&lt;Tab&gt; -
    ''' 2/3&lt;Tab&gt; - &lt;folder&gt;&lt;Tab&gt; - &lt;version&gt;".
    ''' </summary>
    Private Shared Function caption(ParamArray parts As String()) As String
        Return Join(parts, vbTab & " - ") & vbTab & " - " & app.wview_c_app.product_version
    End Function

    <Fact>
    Public Sub cmd_parse_keeps_existing_files_and_toggles_use_slider()
        ' The arguments mix an existing file, a folder, a missing file and the use_slider switch.
        ' Only the existing file is kept in init_files. use_slider is a private shared field, so
        ' it is read by reflection.
        Dim folder = make_folder("a.png")
        Dim file = Path.Combine(folder, "a.png")
        Dim use_slider = GetType(MainForm).GetField("use_slider", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        MainForm.init_files.Clear()
        MainForm.cmd_parse(Array.AsReadOnly({file, folder, Path.Combine(folder, "missing.png"), "use_slider"}))
        Assert.Equal({file}, MainForm.init_files)
        Assert.True(use_slider.GetValue(Nothing))
        ' The upper-case "SLIDER" turns the switch back off, so this word is recognised whatever
        ' its case, and a second use flips the value again.
        MainForm.cmd_parse(Array.AsReadOnly({"SLIDER"}))
        Assert.False(use_slider.GetValue(Nothing))
        ' init_files is shared, so it is emptied here and no later test inherits this file.
        MainForm.init_files.Clear()
    End Sub

    <Fact>
    Public Sub one_file_opens_a_queue_of_its_folder()
        Dim folder = make_folder("a.png", "b.png", "c.png")
        with_window(New wview_c_settings, {Path.Combine(folder, "b.png")},
                    Sub(f)
                        ' A single file gives a queue of its whole folder, positioned at that
                        ' file: b.png is the second of three.
                        Assert.IsType(Of viewer_core.queue_some_files.directory)(f.active_queue)
                        Assert.Equal(caption("b.png", "2/3", folder), f.Text)
                        Assert.Empty(MainForm.init_files)
                    End Sub)
    End Sub

    <Fact>
    Public Sub several_files_form_a_queue_of_exactly_those_files()
        Dim folder = make_folder("a.png", "b.png", "c.png", "d.png")
        with_window(New wview_c_settings, {Path.Combine(folder, "a.png"), Path.Combine(folder, "c.png")},
                    Sub(f)
                        ' Two files give a list of exactly those two. a.png counts as 1/2 and
                        ' c.png would be 2/2, not its place in the folder.
                        Assert.IsType(Of viewer_core.queue_some_files)(f.active_queue)
                        Assert.Equal(caption("a.png", "1/2", "List of 2 files"), f.Text)
                    End Sub)
    End Sub

    <Fact>
    Public Sub navigation_stops_at_both_ends_of_the_queue()
        Dim folder = make_folder("a.png", "b.png", "c.png")
        with_window(New wview_c_settings, {Path.Combine(folder, "a.png")},
                    Sub(f)
                        ' The message shown at the end of the queue is a private field, read by
                        ' reflection. Nothing means no message is shown.
                        Dim edge_message = GetType(MainForm).GetField("previous_msg_overlay", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                        ' At a.png, the first file, there is no previous file. Two wheel steps
                        ' down then go a → b → c.
                        Assert.Null(f.previous_file())
                        f.view_scroll_wheel_down(Nothing, EventArgs.Empty)
                        f.view_scroll_wheel_down(Nothing, EventArgs.Empty)
                        Assert.Equal(caption("c.png", "3/3", folder), f.Text)
                        Assert.Null(f.next_file())
                        Assert.Null(edge_message.GetValue(f))
                        ' A third step down at c.png moves nowhere. It sets the message and leaves
                        ' the caption as it was.
                        f.view_scroll_wheel_down(Nothing, EventArgs.Empty)
                        Assert.NotNull(edge_message.GetValue(f))
                        Assert.Equal(caption("c.png", "3/3", folder), f.Text)
                        ' A step back clears the message.
                        f.view_scroll_wheel_Up(Nothing, EventArgs.Empty)
                        Assert.Null(edge_message.GetValue(f))
                        Assert.Equal(caption("b.png", "2/3", folder), f.Text)
                    End Sub)
    End Sub

    <Fact>
    Public Sub context_menu_next_and_last_move_the_caption_and_the_counter()
        Dim folder = make_folder("a.png", "b.png", "c.png")
        with_window(New wview_c_settings, {Path.Combine(folder, "a.png")},
                    Sub(f)
                        ' The Apps key opens the context menu. Its right label shows the same
                        ' position counter as the caption and follows each move.
                        press(f, Keys.Apps)
                        Assert.True(f.menu.Visible)
                        Assert.Equal("1/3", f.menu.right_label.Text)
                        f.menu.[next].PerformClick()
                        Assert.Equal(caption("b.png", "2/3", folder), f.Text)
                        Assert.Equal("2/3", f.menu.right_label.Text)
                        f.menu.last.PerformClick()
                        Assert.Equal(caption("c.png", "3/3", folder), f.Text)
                        Assert.Equal("3/3", f.menu.right_label.Text)
                    End Sub)
    End Sub

    Private Shared Function view_of(f As MainForm) As viewer_controls.bitmap_view
        ' Single throws unless the form holds exactly one bitmap_view, so a test fails at once if
        ' the view is missing or doubled.
        Return f.Controls.OfType(Of viewer_controls.bitmap_view).Single
    End Function

    ''' <summary>
    ''' A key pressed and let go on the view's drawing surface, where the keys arrive.
    ''' </summary>
    Private Shared Sub press(f As MainForm, key As Keys)
        ' Keys are sent straight to image_box's protected OnKeyDown and OnKeyUp handlers, so no
        ' focus or X event is needed. Modifiers travel in the Keys value: Keys.Control Or
        ' Keys.Enter gives Control = True and KeyCode = Enter.
        Dim surface = view_of(f).image_box
        For Each name In {"OnKeyDown", "OnKeyUp"}
            GetType(Control).GetMethod(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(surface, {New KeyEventArgs(key)})
        Next
    End Sub

    <Fact>
    Public Sub r_rotates_the_view_and_enter_toggles_auto_scale()
        Dim folder = make_folder("a.png")
        with_window(New wview_c_settings, {Path.Combine(folder, "a.png")},
                    Sub(f)
                        Dim v = view_of(f)
                        ' The test waits until a.png, 40 wide, is loaded. R then turns it a
                        ' quarter: 40×20 becomes 20×40.
                        Assert.True(wait(Function() v.display_image IsNot Nothing AndAlso v.display_image.width = 40))
                        press(f, Keys.R)
                        Assert.Equal(New Size(20, 40), v.display_image.size)
                        Assert.True(v.auto_scale)
                        ' Auto scale starts on. Each plain Enter flips it, so two presses bring it
                        ' back.
                        press(f, Keys.Enter)
                        Assert.False(v.auto_scale)
                        press(f, Keys.Enter)
                        Assert.True(v.auto_scale)
                    End Sub)
    End Sub

    ''' <summary>
    ''' Enter ends three chords; held with Control it runs the slide show and leaves the scale.
    ''' </summary>
    <Fact>
    Public Sub control_enter_starts_and_stops_the_slide_show_not_auto_scale()
        Dim folder = make_folder("a.png", "b.png")
        with_window(New wview_c_settings, {Path.Combine(folder, "a.png")},
                    Sub(f)
                        Dim v = view_of(f)
                        ' The slide show needs at least two files to step through, hence a.png and
                        ' b.png. Control with Enter starts it and a second press stops it. Auto
                        ' scale stays on both times.
                        press(f, Keys.Control Or Keys.Enter)
                        Assert.True(f.slide_show.running)
                        Assert.True(v.auto_scale)
                        press(f, Keys.Control Or Keys.Enter)
                        Assert.False(f.slide_show.running)
                        Assert.True(v.auto_scale)
                    End Sub)
    End Sub

    ''' <summary>
    ''' Ctrl+C copies the files, Ctrl+Shift+C the picture, Ctrl+Shift+X the path; on the logo nothing.
    ''' </summary>
    <Fact>
    Public Sub copy_chords_put_files_image_and_path_on_the_clipboard()
        Dim folder = make_folder("a.png")
        with_window(New wview_c_settings, {Path.Combine(folder, "a.png")},
                    Sub(f)
                        Dim v = view_of(f)
                        Assert.True(wait(Function() v.display_image IsNot Nothing AndAlso v.display_image.width = 40))
                        ' Ctrl+C puts on the clipboard a file drop list holding only the shown
                        ' file's path.
                        press(f, Keys.Control Or Keys.C)
                        Assert.Equal({v.file.path}, Clipboard.GetFileDropList.Cast(Of String))
                        press(f, Keys.Control Or Keys.Shift Or Keys.C)
                        ' Mono's X11 clipboard gives no image back, even to this process: the picture replaces the files.
                        Assert.False(Clipboard.ContainsFileDropList)
                        press(f, Keys.Control Or Keys.Shift Or Keys.X)
                        Assert.Equal(v.file.path, Clipboard.GetText)
                    End Sub)
        ' With no file given, nothing is loaded. None of the three chords then touches the
        ' clipboard, so the text set before them survives.
        with_window(New wview_c_settings, {},
                    Sub(f)
                        Clipboard.SetText("kept")
                        For Each chord In {Keys.C, Keys.Shift Or Keys.C, Keys.Shift Or Keys.X}
                            press(f, Keys.Control Or chord)
                        Next
                        Assert.Equal("kept", Clipboard.GetText)
                    End Sub)
    End Sub

    <Fact>
    Public Sub settings_are_saved_on_close_and_restored_on_the_next_start()
        Dim folder = make_folder("a.png", "b.png")
        Dim file = Path.Combine(folder, "b.png")
        ' These values differ from the defaults, so each one checked after load must come from the
        ' saved file. The window's bounds equal the saved location and size.
        Dim s As New wview_c_settings With {.window_normal_location = New Point(120, 90), .window_normal_size = New Size(640, 480), .slide_show_interval = 1500, .ss_loop = True}
        with_window(s, {file}, Sub(f) Assert.Equal(New Rectangle(120, 90, 640, 480), f.Bounds))
        ' The first window has been closed by now, which is when its settings were saved. A new
        ' object reads them back from disk.
        Dim r As New wview_c_settings
        r.load()
        ' The program keeps its paths with backslashes (MONO_IOMAP reads them).
        Assert.Equal(file, r.last_file.Replace("\"c, "/"c))
        Assert.Equal(New Point(120, 90), r.window_normal_location)
        Assert.Equal(New Size(640, 480), r.window_normal_size)
        Assert.Equal(1500, r.slide_show_interval)
        Assert.True(r.ss_loop)
        ' No file on the command line: the last one is opened again, in the saved place.
        with_window(r, {}, Sub(f)
                               Assert.Equal(r.last_file, view_of(f).file.path)
                               Assert.Equal(New Rectangle(120, 90, 640, 480), f.Bounds)
                           End Sub)
    End Sub

    <Fact>
    Public Sub reset_switch_drops_the_stored_settings()
        ' Saves settings with a file and random order set. Building the app then loads them into
        ' the shared settings, as the next assertion checks.
        Dim s As New wview_c_settings With {.last_file = "/tmp/x.png", .ss_random = True}
        s.save()
        Dim a As New app.wview_c_app
        Assert.True(app.wview_c_app.settings.ss_random)
        ' OnStartup is protected, so it is called by reflection with the reset switch. It returns
        ' True, and the shared settings are back at their defaults: random order off and no last
        ' file.
        Dim startup = GetType(app.wview_c_app).GetMethod("OnStartup", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Assert.True(startup.Invoke(a, {New Microsoft.VisualBasic.ApplicationServices.StartupEventArgs(Array.AsReadOnly({"/reset"}))}))
        Assert.False(app.wview_c_app.settings.ss_random)
        Assert.Null(app.wview_c_app.settings.last_file)
    End Sub

    ''' <summary>
    ''' The assemblies of the start folder (in a test, the test host's) with their whole file versions,
    ''' each line within the window.
    ''' </summary>
    <Fact>
    Public Sub about_lists_the_assemblies_with_whole_versions_within_the_window()
        with_window(New wview_c_settings, {},
                    Sub(f)
                        Using about As New _about
                            about.Show()
                            Dim versions = about.Controls.Find("LabelVersion", True).Single
                            Dim lines = versions.Text.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                            Assert.NotEmpty(lines)
                            For Each line In lines
                                Dim name = line.Remove(line.IndexOf(".dll") + 4)
                                Assert.EndsWith(FileVersionInfo.GetVersionInfo(Path.Combine(Application.StartupPath, name)).FileVersion, line)
                            Next
                            ' The label's right edge, taken into the about box's client
                            ' coordinates, must fall within 1 and the client width, so no line
                            ' runs past the window.
                            Assert.InRange(about.RectangleToClient(versions.RectangleToScreen(versions.ClientRectangle)).Right, 1, about.ClientSize.Width)
                        End Using
                    End Sub)
    End Sub

    ''' <summary>
    ''' An exception of the window's painting goes to the program's handler: the report is written under
    ''' error_reports, and the answer Exit closes the window while Continue leaves it open.
    ''' </summary>
    <Fact>
    Public Sub an_exception_of_the_ui_is_reported_and_the_answer_decides_the_exit()
        Dim folder = make_folder("a.png")
        ' Reports are looked for in an error_reports folder next to the user's application data
        ' folder.
        Dim reports = Path.Combine(Path.GetDirectoryName(Application.UserAppDataPath), "error_reports")
        ' Continue comes first, since Exit disposes the window.
        For Each answer In {"continue_btn", "exit_btn"}
            with_window(New wview_c_settings, {Path.Combine(folder, "a.png")},
                        Sub(f)
                            Dim a = If(app.wview_c_app.instance, New app.wview_c_app) ' its handler takes the UI's exceptions
                            Dim thrown = False
                            ' thrown lets only the first paint throw, so the paints that follow
                            ' the report don't raise it again.
                            AddHandler f.Paint, Sub() If Not thrown Then thrown = True : Throw New InvalidOperationException(answer)
                            Using t As New Timer With {.Interval = 100, .Enabled = True}
                                ' A WinForms timer ticks on this thread through its message
                                ' pumping, so it can click the chosen button on each open report
                                ' while the report is waiting.
                                AddHandler t.Tick, Sub() Application.OpenForms.OfType(Of core._error_report).ToList.ForEach(Sub(r) DirectCast(r.Controls.Find(answer, True).Single, core.controls.button).PerformClick())
                                f.Refresh()
                            End Using
                            ' Some report must name the png file type and hold the exception's
                            ' message, which here is the answer's name.
                            Assert.Contains(Directory.GetFiles(reports), Function(r) File.ReadAllText(r).Contains("file_extension=png") AndAlso File.ReadAllText(r).Contains(answer))
                            Assert.Equal(answer = "exit_btn", f.IsDisposed)
                        End Sub)
        Next
    End Sub

    ''' <summary>
    ''' build.exe as a process of its own, with HOME, settings and temporary files in home, so it meets
    ''' no viewer of another run.
    ''' </summary>
    Private Shared Function start(home As String, ParamArray args As String()) As Process
        ' Starts build.exe under mono, with the path to build.exe and each argument in double
        ' quotes. HOME, both XDG homes and TMPDIR all point at home.
        Dim ps As New ProcessStartInfo("mono", String.Join(" ", args.Prepend(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "build.exe")).Select(Function(a) """" & a & """"))) With {.UseShellExecute = False}
        For Each name In {"HOME", "XDG_CONFIG_HOME", "XDG_DATA_HOME", "TMPDIR"}
            ps.EnvironmentVariables(name) = home
        Next
        Return Process.Start(ps)
    End Function

    ''' <summary>
    ''' Waits (at most 30 s) for a window whose name matches, runs the xdotool commands on it and
    ''' returns what they print.
    ''' </summary>
    Private Shared Function xdotool(name As String, commands As String) As String
        ' timeout stops xdotool after 30 s. search --sync waits until a window name matches the
        ' regular expression, and the commands that follow act on that window. ReadToEnd blocks
        ' until xdotool ends.
        Using p = Process.Start(New ProcessStartInfo("timeout", "30 xdotool search --sync --name """ & name & """ " & commands) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Return p.StandardOutput.ReadToEnd
        End Using
    End Function

    ''' <summary>
    ''' A second start hands its file to the running window and exits; a window showing a list of
    ''' several files then shows the file in a queue of its folder.
    ''' </summary>
    <Fact>
    Public Sub a_second_start_hands_its_file_to_the_running_window()
        Dim folder = make_folder("a.png", "b.png", "c.png", "d.png")
        Dim home = make_folder()
        ' The first viewer shows a list of two files, a.png at 1/2. getwindowname prints the title
        ' with a newline, hence vbLf.
        Using first = start(home, Path.Combine(folder, "a.png"), Path.Combine(folder, "d.png"))
            Try
                Assert.Equal(caption("a.png", "1/2", "List of 2 files") & vbLf, xdotool("^a\.png", "getwindowname"))
                Using second = start(home, Path.Combine(folder, "c.png"))
                    ' The second start must end within 30 s. Its file then shows in the first
                    ' window, in a queue of the folder, as the third of four.
                    Assert.True(second.WaitForExit(30000))
                End Using
                Assert.Equal(caption("c.png", "3/4", folder) & vbLf, xdotool("^c\.png", "getwindowname"))
            Finally
                ' The first viewer is killed even when an assertion fails, so no process outlives
                ' the test.
                first.Kill()
                first.WaitForExit()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub an_unknown_culture_is_refused_and_the_program_does_not_start()
        ' The bad culture brings up a message window titled with the error. The "." in the pattern
        ' matches the backquote. Return closes it, and the program must then end within 20 s with
        ' exit code 0.
        Using p = start(make_folder(), "/lang=xx-bad")
            Try
                Assert.Equal("Can`t load culture: xx-bad" & vbLf, xdotool("^Can.t load culture", "getwindowname key --window %1 Return"))
                Assert.True(p.WaitForExit(20000))
                Assert.Equal(0, p.ExitCode)
            Finally
                If Not p.HasExited Then p.Kill()
            End Try
        End Using
    End Sub

End Class
