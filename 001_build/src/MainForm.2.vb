' Runs the main window of an image viewer: it turns command-line arguments, dropped files or the
' last viewed file into a `viewer_core.queue`, opens files from that queue in the `view` control
' and keeps the title, the round-up preloading and the play menu in step. Every path to a file
' ends in `open`, which fills the preload list through `update_roundup_for` before `view.open`.
' The view then raises `file_open`, and `view_file_open` moves the queue's current item,
' neighbours, caption and HD preview conveyor to that file. Moving `file_queue.current_item` from
' elsewhere (deleting, first or last) raises `current_item_changed`, which opens the new item on
' the UI thread. Key chords registered in `make_actions` and slide show events drive navigation.
' Because of `Option Compare Text`, every `=` and `<>` on strings here ignores case.
Option Compare Text
Imports core.back_color
Imports core.controls
Imports core.draw
Imports core.extensions
Imports core.globals
Imports core.GDI
Imports core.render
Imports viewer_controls.viewer_controls_globals
Imports viewer_core.background.common
Imports viewer_core.globals
Public Class MainForm
    Inherits core.extensions.form_dpi_aware_per_monitor

    ''' <summary>
    ''' Used alone as the caption before a file opens and as the last caption part afterwards.
    ''' </summary>
    Dim app_name As String = app.wview_c_app.product_version
    ''' <summary>
    ''' Separator between caption parts; the tab comes before the dash.
    ''' </summary>
    Private Const app_caption_sep As String = vbTab & " - "

    Public WithEvents slide_show As viewer_controls.slide_show
    Public actions As New viewer_controls.action_manager
    ''' <summary>
    ''' Switches progress events off before closing, so the slide show stops sending progress
    ''' updates to a hidden menu; `view_context_menu_click` switches them on again.
    ''' </summary>
    Public Sub menu_close()
        If Not menu Is Nothing AndAlso menu.Visible Then
            slide_show.enable_progress_event = False
            menu.Close()
        End If
    End Sub
    ''' <summary>
    ''' Binds action names to handlers and key chords and then attaches the manager to `view`, so
    ''' the chords are only registered once the form has loaded. A chord is an array of keys, and an
    ''' action may be registered more than once under the same name to give it a second chord
    ''' (copy_file with C or Insert).
    ''' </summary>
    Private Sub make_actions()
        '###########################################################################################################################################################################################
        'DIRECTION KEYS BLOCK
        actions.register_action("first_file", AddressOf first_file, {Keys.Home}, Nothing, Nothing)
        ' Left arrow, page up and mouse wheel up share one handler, so each of them moves one
        ' queue element back.
        actions.register_action("previous_file", AddressOf view_scroll_wheel_Up, {Keys.Left}, Nothing, Nothing)
        actions.register_action("page_up", AddressOf view_scroll_wheel_Up, {Keys.PageUp}, Nothing, Nothing)
        ' Ctrl+Enter toggles the slide show, and plain Enter (below) toggles auto scale.
        actions.register_action("slide_show", AddressOf slide_show_start_stop, {Keys.ControlKey, Keys.Enter}, Nothing, Nothing)
        actions.register_action("next_file", AddressOf view_scroll_wheel_down, {Keys.Right}, Nothing, Nothing)
        actions.register_action("page_down", AddressOf view_scroll_wheel_down, {Keys.PageDown}, Nothing, Nothing)
        actions.register_action("last_file", AddressOf last_file, {Keys.End}, Nothing, Nothing)
        '###########################################################################################################################################################################################
        actions.register_action("porioerties_file", AddressOf show_file_properties, {Keys.Menu, Keys.Return}, Nothing, Nothing)
        actions.register_action("edit", AddressOf action_image_edit, {Keys.Space}, Nothing, Nothing)
        actions.register_action("print", AddressOf action_image_print, {Keys.ControlKey, Keys.P}, Nothing, Nothing)

        actions.register_action("settings", AddressOf show_settings, {Keys.F10}, Nothing, Nothing)
        actions.register_action("about", AddressOf show_about, {Keys.F12}, Nothing, Nothing)
        '###########################################################################################################################################################################################
        actions.register_action("delete", AddressOf action_image_delete, {Keys.Delete}, Nothing, Nothing)
        actions.register_action("undo_last_operation", AddressOf action_image_undo, {Keys.ControlKey, Keys.Z}, Nothing, Nothing)
        '###########################################################################################################################################################################################
        actions.register_action("context_menu", AddressOf view_context_menu_click, {Keys.Apps}, Nothing, Nothing)
        actions.register_action("fullscreen", AddressOf toggle_fullscreen, {Keys.Oemtilde}, Nothing, Nothing)
        actions.register_action("escape", AddressOf escape_pressed, {Keys.Escape}, Nothing, Nothing)
        '############################################################################################################################################################################################
        actions.register_action("scale_auto", AddressOf toggle_auto_scale, {Keys.Enter}, Nothing, Nothing)
        actions.register_action("scale_up", AddressOf zoom_up, {Keys.Add}, Nothing, Nothing)
        actions.register_action("scale_down", AddressOf zoom_down, {Keys.Subtract}, Nothing, Nothing)
        '############################################################################################################################################################################################
        actions.register_action("rotate_right", AddressOf rotate_right, {Keys.R}, Nothing, Nothing)
        actions.register_action("rotate_left", AddressOf rotate_left, {Keys.L}, Nothing, Nothing)
        '############################################################################################################################################################################################
        actions.register_action("copy_file", AddressOf copy_file, {Keys.ControlKey, Keys.C}, Nothing, Nothing)
        actions.register_action("copy_file", AddressOf copy_file, {Keys.ControlKey, Keys.Insert}, Nothing, Nothing)

        actions.register_action("copy_image", AddressOf copy_image, {Keys.ControlKey, Keys.Shift, Keys.C}, Nothing, Nothing)
        actions.register_action("copy_image", AddressOf copy_image, {Keys.ControlKey, Keys.Shift, Keys.Insert}, Nothing, Nothing)
        actions.register_action("copy_file_jpg", AddressOf copy_file_jpg, {Keys.ControlKey, Keys.X}, Nothing, Nothing)
        '############################################################################################################################################################################################
        actions.register_action("copy_crop_image", AddressOf copy_crop_image, {Keys.ControlKey, Keys.Alt, Keys.C}, Nothing, Nothing)
        actions.register_action("copy_path", AddressOf copy_path, {Keys.ControlKey, Keys.ShiftKey, Keys.X}, Nothing, Nothing)

        actions.register_sender(view)
    End Sub
    '############################################################################################################################################################################################
    Private Sub one_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Only the normal-state bounds are stored. When the form is maximized or minimized,
        ' `RestoreBounds` supplies the size it would return to, so a maximized close does not save
        ' the screen size as the normal size.
        If WindowState = System.Windows.Forms.FormWindowState.Normal Then
            app.wview_c_app.settings.window_normal_location = Bounds.Location
            ' The size is divided by the form's current per-monitor scale and multiplied by the
            ' system DPI factor before saving. For example, with `current_scale` 1.5 and a system
            ' factor of 1, 1500×900 is stored as 1000×600.
            app.wview_c_app.settings.window_normal_size = core.extensions._size.multiply(core.extensions._size.divide(Bounds.Size, current_scale), core.extensions._gfx.scale_to_system_dpi)
        Else
            app.wview_c_app.settings.window_normal_location = RestoreBounds.Location
            app.wview_c_app.settings.window_normal_size = core.extensions._size.multiply(core.extensions._size.divide(RestoreBounds.Size, current_scale), core.extensions._gfx.scale_to_system_dpi)

        End If
        app.wview_c_app.settings.window_state = WindowState
        ' Settings are saved before the slide show is stopped and the viewer core is unloaded, so
        ' the last file and window state are kept even if the unload takes time.
        app.wview_c_app.settings.save()
        viewer_controls.viewer_controls_globals.settings.save()
        slide_show.stop()
        viewer_core_soft_unload()
    End Sub
    Public Const CLOSING_PAUSE As Integer = 10000
    ''' <summary>
    ''' Number of round-up files handed to the HD preview conveyor. `IntPtr.Size` is 8 in a 64-bit
    ''' process, which gets the full 32, while a 32-bit process keeps only 4 to hold down memory for
    ''' decoded previews.
    ''' </summary>
    Private Shared ReadOnly previews_count As Integer = (Function()
                                                               If IntPtr.Size = 8 Then
                                                                   Return previews_round_up
                                                               Else
                                                                   Return 4
                                                               End If
                                                           End Function)()
    Const previews_round_up As Integer = 32
    ''' <summary>
    ''' Chooses between `queue_directory_slider` and `queue_some_files.directory` when a single file
    ''' is opened. Only command-line switches change it.
    ''' </summary>
    Private Shared use_slider As Boolean = False
    ''' <summary>
    ''' Paths waiting to be opened. It is filled by `cmd_parse` and drained by `open_files`, which
    ''' clears it once they are in a queue.
    ''' </summary>
    Public Shared init_files As New List(Of String)
    ''' <summary>
    ''' Sorts each argument into a file or a switch. An argument whose attributes can be read is a
    ''' path, and it is kept only if the directory bit (16 in the Win32 attributes) is clear, so
    ''' folders are dropped. Any other argument is matched as a switch. Each "slider" or
    ''' "use_slider" flips the flag, so giving it twice cancels it.
    ''' </summary>
    Public Shared Sub cmd_parse(arguments As ObjectModel.ReadOnlyCollection(Of String))
        ' Space, tab, double quote and single quote are stripped only for the attribute lookup.
        ' The list receives the argument as it was given.
        Static ff() As Char = {Chr(32), Chr(9), Chr(34), Chr(39)}
        Dim fa As core.IOF.common.WIN32_FILE_ATTRIBUTE_DATA
        For Each item In arguments
            If core.IOF.common.file.try_get_attributes(item.Trim(ff), fa) Then
                If (fa.fileAttributes And 16) = 0 Then init_files.Add(item)
            Else
                Select Case item.ToLower
                    Case "use_slider", "slider" : use_slider = Not use_slider
                End Select
            End If
        Next
    End Sub
    '############################################################################################################################################################################################
    Private Sub open_files(ByVal files As List(Of String))
        ' Several files get their own `queue_some_files` built from `init_files`. When the caller
        ' passed another list, its paths are appended first, so files from the command line and
        ' dropped files end up in one queue. The list is cleared once the queue has them.
        If files.Count > 1 Then
            If files IsNot MainForm.init_files Then MainForm.init_files.AddRange(files)
            file_queue = New viewer_core.queue_some_files(MainForm.init_files)
            MainForm.init_files.Clear()
            open(file_queue.current_item.top)
            Return
        ElseIf files.Count = 1 Then
            ' A single file is resolved through `get_fs_name`, and then either the current
            ' folder-style queue moves to it or a new queue is built according to `use_slider`. An
            ' empty list does nothing.
            Dim item = core.IOF.common.file.get_fs_name(files(0))
            ' A list of several files is left like no queue at all: the file opens in its own folder.
            If Not file_queue Is Nothing AndAlso Not file_queue.GetType Is GetType(viewer_core.queue_some_files) Then
                If TypeOf (file_queue) Is viewer_core.queue_directory_slider Then
                    DirectCast(file_queue, viewer_core.queue_directory_slider).open(item, False)
                ElseIf TypeOf (file_queue) Is viewer_core.queue_some_files.directory Then
                    DirectCast(file_queue, viewer_core.queue_some_files.directory).open(item)
                Else
                    Throw New Exception("Неизвестный тип очереди")
                End If
            Else
                If use_slider Then
                    Dim tmp = New viewer_core.queue_directory_slider()
                    tmp.open(item, False)
                    file_queue = tmp
                Else
                    Dim tmp = New viewer_core.queue_some_files.directory()
                    tmp.open(item)
                    file_queue = tmp
                End If
            End If
            MainForm.init_files.Clear()
            open(viewer_core.queue.get_file(item))
            ' Each single-file open is also put at the top of the localized "history" bookmark
            ' node, with 20 passed as the last argument.
            viewer_core.bookmarks.common.root.get_or_create_child_node(core.globals.localize("history")).add_bookmark_to_top(view.file.path, view.file.path, 20)
        End If
    End Sub
    Private WithEvents file_queue As viewer_core.queue

    '############################################################################################################################################################################################
    Public ReadOnly Property active_queue As viewer_core.queue
        Get
            Return file_queue
        End Get
    End Property
    ''' <summary>
    ''' Opens files that were added to `init_files` after `one_Load` had already run.
    ''' </summary>
    Public Sub try_show()
        If init_files.Count > 0 Then
            open_files(init_files)
        End If
    End Sub
    '############################################################################################################################################################################################
    Private Sub one_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Raises the UI thread's priority before anything is loaded, so decoding and painting work
        ' on this thread is scheduled ahead of ordinary threads.
        Threading.Thread.CurrentThread.Priority = Threading.ThreadPriority.Highest
        slide_show = New viewer_controls.slide_show(view)
        Text = app_name
        ' Start-up order: files from the command line first, then the last viewed file if it still
        ' exists, otherwise the built-in logo. Key actions are bound only after that first open.
        If init_files.Count > 0 Then
            open_files(init_files)
            init_files.Clear()
        Else
            If Not String.IsNullOrWhiteSpace(app.wview_c_app.settings.last_file) AndAlso core.IOF.common.file.exists(app.wview_c_app.settings.last_file) Then
                init_files.Add(app.wview_c_app.settings.last_file)
                open_files(init_files)
                init_files.Clear()
            Else
                view.open(My.Resources.large_logo)
            End If
        End If
        make_actions()
    End Sub
    ''' <summary>
    ''' Steps one queue element back. It stops a running slide show first. At the start of the list
    ''' it shows a one-second edge message, and otherwise it clears any previous message before
    ''' opening.
    ''' </summary>
    Public Sub view_scroll_wheel_Up(ByVal sender As Object, ByVal e As EventArgs) Handles view.mouse_wheel_up
        slide_show.stop()
        If file_queue Is Nothing Then Return
        Dim target As viewer_core.file = previous_file()
        If target Is Nothing Then
            show_message(core.globals.resources.get_text("get_edge_of_list"), 1000)
        Else
            show_message(Nothing, 0)
            Me.open(target)
        End If
    End Sub
    Public Sub view_scroll_wheel_down(ByVal sender As Object, ByVal e As EventArgs) Handles view.mouse_wheel_down
        slide_show.stop()
        If file_queue Is Nothing Then Return
        Dim target As viewer_core.file = next_file(Nothing)
        If target Is Nothing Then
            show_message(core.globals.resources.get_text("get_edge_of_list"), 1000)
        Else
            show_message(Nothing, 0)
            Me.open(target)
        End If
    End Sub
    ''' <summary>
    ''' Neighbours are found through `over.parent`, the queue element holding the file, so the step
    ''' moves between elements and not between files inside one element. It returns the top file of
    ''' the next element, or Nothing at the end or without a queue.
    ''' </summary>
    Public Function next_file(Optional ByVal over As viewer_core.file = Nothing) As viewer_core.file
        If over Is Nothing Then over = view.file
        If file_queue Is Nothing Then Return Nothing
        Dim items = file_queue.next_items(over.parent, 1, False)
        If Not items Is Nothing AndAlso items.Count > 0 Then Return items.First.top
        Return Nothing
    End Function
    Public Function previous_file() As viewer_core.file
        If file_queue Is Nothing Then Return Nothing
        Dim items = file_queue.previous_items(view.file.parent, 1, False)
        If Not items Is Nothing AndAlso items.Count > 0 Then Return items.First.top
        Return Nothing
    End Function
    ''' <summary>
    ''' Files that `view_file_open` hands to the HD preview conveyor for the current file.
    ''' </summary>
    Private current_file_round_up As List(Of viewer_core.file)
    ''' <summary>
    ''' Marks which file the round-up was last computed for, so `view_file_open` does not redo work
    ''' that `open` has just done.
    ''' </summary>
    Dim round_up_file As viewer_core.file
    ''' <summary>
    ''' After an 800 ms delay this would run the HD preview conveyor with the hardware thread count,
    ''' as opposed to the single thread used in `view_file_open`.
    ''' </summary>
    Dim increase_caching_acceleration As New core.background.delay(800, Sub() file_preview_hd_conveyor.run(viewer_core.hardware.managment.load_image_threads))
    Const copy_message_showing_ms As Integer = 2400

    ''' <summary>
    ''' Main entry point for showing a file. The round-up is computed before `view.open`, so the
    ''' buffer manager already holds the neighbours when the view raises `file_open`.
    ''' </summary>
    Public Function open(ByVal file As viewer_core.file) As Boolean
        update_roundup_for(file)
        view.open(file, True, True)
        Return True
    End Function
    Private Sub update_roundup_for(ByVal file As viewer_core.file)
        ' While a slide show runs, preloading is limited to the next slide. With a zero interval
        ' or random order the next slide can't be predicted, so the list is empty. Otherwise the
        ' current and next files are pushed at unlimited size, and the next file is put at the top
        ' of the full-load conveyor.
        If slide_show.running Then
            If app.wview_c_app.settings.slide_show_interval = 0 OrElse app.wview_c_app.settings.ss_random Then
                Static rup = New List(Of viewer_core.file)
                current_file_round_up = rup
            Else
                Dim next_file = Me.next_file(file)
                If Not next_file Is Nothing Then
                    current_file_round_up = New List(Of viewer_core.file)({file, next_file})
                    viewer_core.buffer.manager.push(Me, current_file_round_up, Integer.MaxValue, Integer.MaxValue)
                    file_full_load_conveyor.to_top += next_file
                Else
                    current_file_round_up = New List(Of viewer_core.file)({file})
                    viewer_core.buffer.manager.push(Me, current_file_round_up, Integer.MaxValue, Integer.MaxValue)
                End If
            End If
        Else

            ' When no slide show is running, up to `previews_round_up` (32) neighbours around the
            ' file plus the file itself are pushed at the larger of the image box and the HD
            ' preview size. Only the first `previews_count` of them are kept for the HD conveyor.
            Dim files As List(Of viewer_core.file) = viewer_core.queue_common.to_files_list(file_queue.roundup(Nothing, previews_round_up, file.parent))
            files.Add(file)
            Dim s = core.extensions._size.get_max(view.image_box.Size, viewer_core.image.extension.preview_hd_size)
            viewer_core.buffer.manager.push(Me, files, s.Width, s.Height)
            current_file_round_up = files.Take(previews_count).ToList
        End If
        round_up_file = file
    End Sub
    Private Sub view_file_open(ByVal sender As viewer_controls.bitmap_view, ByVal opened_file As viewer_core.file) Handles view.file_open
        ' Files opened by the view itself (not through `open`) get their round-up here. Files that
        ' went through `open` are skipped by the reference test.
        If Not round_up_file Is opened_file Then
            update_roundup_for(opened_file)
        End If
        ' A top message announces a change of folder. It appears only when the file has a
        ' grandparent name and that name differs, ignoring case, from the current item's parent
        ' name.
        If Not String.IsNullOrEmpty(opened_file?.parent?.parent?.name) Then
            If file_queue.current_item?.parent?.name <> opened_file?.parent?.parent?.name Then
                show_top_message(String.Format(core.globals.localize("open_directory"), opened_file.parent.parent.name), 3000)
            End If
        End If
        ' Setting the current item here raises `current_item_changed`. That handler returns at
        ' once because the item's top file is already `view.file`.
        file_queue.current_item = opened_file.parent
        ' Passes the previous and next files to the view as its neighbours.
        view.set_round_up(Nothing, Nothing, Nothing, previous_file(), Nothing, next_file(Nothing))
        ' The caption gets a counter only when the folder holds more than one element. The index
        ' is 1-based: the third of ten elements gives 3 and 10 to the `path_counter` format. The
        ' caption then lists name, counter, folder name and `app_name`, joined by the tab-and-dash
        ' separator.
        If Not file_queue.current_item Is Nothing AndAlso file_queue.current_item.parent.elements.Count > 1 Then
            Dim items = file_queue.current_item.parent.elements
            Dim current_item_index = items.IndexOf(file_queue.current_item) + 1
            Dim remote_folder_counter = String.Format(core.globals.resources.get_text("path_counter"), current_item_index, items.Count)
            Text = opened_file.file_info.name & app_caption_sep & remote_folder_counter & app_caption_sep & file_queue.current_item.parent.name & app_caption_sep & app_name
        Else
            Text = opened_file.file_info.name & app_caption_sep & app_name
        End If
        app.wview_c_app.settings.last_file = opened_file.path
        update_menu_controls()
        ' The preview size is keyed by this form and set to the current image box size before the
        ' conveyor is refilled, so previews match the visible area. Replacing the conveyor's list
        ' drops work queued for the previous file, and it then runs on one thread.
        file_preview_hd_sizes(Me) = view.image_box.Size
        file_preview_hd_conveyor.replace(current_file_round_up)
        file_preview_hd_conveyor.run(1)
    End Sub
    Private Sub update_menu_controls()
        If Not menu Is Nothing AndAlso menu.Visible Then
            menu.update_controls()
        End If
    End Sub
    '############################################################################################################################################################################################
    Private Sub view_after_repaint(ByVal sender As viewer_controls.bitmap_view, ByVal e As EventArgs) Handles view.after_repaint
        ' A form that was kept hidden is shown only after the view has painted once, so it does
        ' not appear empty. The handle check keeps `Show` from running during creation.
        If Not Visible AndAlso IsHandleCreated Then Show()
    End Sub
    Private Sub main_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles view.DragDrop
        ' Data marked with "sender" equal to this form comes from a drag started here, and
        ' dropping it back onto the same window is refused.
        If e.Data.GetDataPresent("sender") AndAlso e.Data.GetData("sender") Is Me Then
            e.Effect = DragDropEffects.None : Return
        End If
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            Dim items() As String = e.Data.GetData(DataFormats.FileDrop)
            ' Only the first path is checked against the temporary folder, which `copy_file_jpg`
            ' also writes into. A drop that starts with such a file is ignored. Otherwise the
            ' dropped paths go through `open_files`.
            If items.Length > 0 AndAlso Not items.First.Contains(viewer_core.globals.TEMP_PATH) Then
                open_files(items.ToList)
            End If
        End If
    End Sub
    Private Sub primary_form_DragEnter(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles view.DragEnter
        If e.Data.GetDataPresent("sender") AndAlso e.Data.GetData("sender") Is Me Then
            e.Effect = DragDropEffects.None : Return
        End If
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.Copy
        End If
    End Sub
    Private Sub primary_form_DragOver(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles view.DragOver
        ' While a drag started in this form passes over its middle, the window is minimized so
        ' that targets behind it can be reached. The window rectangle shrinks by a third of its
        ' width and height on each side. For example, 900×600 leaves a 300×200 area in the centre.
        If e.Data.GetDataPresent("sender") AndAlso e.Data.GetData("sender") Is Me Then
            Dim area As New Rectangle(Bounds.Location, Size)
            area.Inflate(-Width \ 3, -Height \ 3)
            If area.Contains(New Point(e.X, e.Y)) Then
                WindowState = FormWindowState.Minimized
            End If
            e.Effect = DragDropEffects.None : Return
        End If
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.Copy
        End If
    End Sub
    Public Sub last_file()
        slide_show.stop()
        If file_queue Is Nothing Then Return
        ' Jumps to the last element related to the current one. It returns when that element is
        ' already current, so the same file is not reloaded.
        Dim ce = file_queue.last_item(file_queue.current_item)
        If ce Is file_queue.current_item Then Return
        file_queue.current_item = ce
        open(ce.top)
    End Sub
    Public Sub first_file()
        slide_show.stop()
        If file_queue Is Nothing Then Return
        Dim ce = file_queue.first_item(file_queue.current_item)
        If ce Is file_queue.current_item Then Return
        file_queue.current_item = ce
        open(ce.top)
    End Sub
    ''' <summary>
    ''' Each copy action closes the menu and reports success or the exception message in the centre
    ''' overlay for 2.4 seconds.
    ''' </summary>
    Public Sub copy_path()
        If view.file Is Nothing Then Return
        menu_close()
        Try
            Clipboard.SetText(view.file.path)
            show_message(String.Format(core.globals.resources.get_text("copy_path_message"), view.file.file_info.name), copy_message_showing_ms)
        Catch ex As Exception
            show_message(ex.Message, copy_message_showing_ms)
        End Try
    End Sub
    Public Sub copy_image()
        If view.file Is Nothing Then Return
        menu_close()
        Try
            Clipboard.SetImage(view.file.images.image.bitmap)
            show_message(String.Format(core.globals.resources.get_text("copy_image_message"), view.file.file_info.name), copy_message_showing_ms)
        Catch ex As Exception
            show_message(ex.Message, copy_message_showing_ms)
        End Try
    End Sub
    Public Sub copy_crop_image()
        If view.file Is Nothing Then Return
        menu_close()
        Try
            ' Copies only what is visible on screen (`visible_screen_crop`), not the whole image.
            Clipboard.SetImage(view.visible_screen_crop)
            show_message(String.Format(core.globals.resources.get_text("copy_crop_image_message"), view.file.file_info.name), copy_message_showing_ms)
        Catch ex As Exception
            show_message(ex.Message, copy_message_showing_ms)
        End Try
    End Sub
    Public Sub copy_file()
        If view.file Is Nothing Then Return
        menu_close()
        ' Puts every file of the current queue element on the clipboard, not just the shown one.
        Dim fls As New System.Collections.Specialized.StringCollection
        For Each item In view.file.parent.items
            fls.Add(item.path)
        Next
        Try
            Clipboard.SetFileDropList(fls)
            show_message(String.Format(core.globals.resources.get_text("copy_file_message"), view.file.file_info.name), copy_message_showing_ms)
        Catch ex As Exception
            show_message(ex.Message, copy_message_showing_ms)
        End Try
    End Sub

    Public Sub copy_file_jpg()
        If view.file Is Nothing Then Return
        menu_close()
        Dim fls As New System.Collections.Specialized.StringCollection
        Dim tmp_jpg_dir As String = _string.with_slash(viewer_core.globals.TEMP_PATH) & "copy_file_jpg\"

        For Each item In view.file.parent.items
            ' Under `Option Compare Text`, "JPG" also matches here. Such files are added as they
            ' are, and every other format is written as a quality-80 JPEG under a free name in the
            ' temporary subfolder.
            If item.file_info.extension = "jpg" Then
                fls.Add(item.path)
            ElseIf core.IOF.common.path.check_create_directory(tmp_jpg_dir) Then
                Dim new_name = core.IOF.common.file.detect_free_name(tmp_jpg_dir & item.file_info.crop_name & ".jpg")
                ' Files at `Mode` 3 or below are loaded without HD first, so an image is there to
                ' encode. A save that returns False leaves the file out of the list without a
                ' message.
                If item.Mode <= 3 Then item.load(viewer_core.file.load_options.without_hd)
                If item.images.image.save_jpeg(new_name, 80) Then fls.Add(new_name)
            End If

        Next
        Try
            Clipboard.SetFileDropList(fls)
            show_message(String.Format(core.globals.resources.get_text("copy_file_jpg_message"), view.file.file_info.name), copy_message_showing_ms)
        Catch ex As Exception
            show_message(ex.Message, copy_message_showing_ms)
        End Try
    End Sub
    Public Sub action_refresh()
        ' Cached objects, properties, meta images and images are discarded before the file is
        ' opened again, so everything is read fresh. The properties are then saved back to the
        ' cache.
        If view.file Is Nothing OrElse view.file.is_disposed Then Return
        With view.file
            viewer_core.cache.common.delete_cached_objects(.path)
            .properties.clear()
            .properties.meta_images.clear()
            .images.clear()
        End With
        open(view.file)
        viewer_core.cache.common.save_properties({view.file})
    End Sub

    Public Sub action_image_edit()
        ' If `slide_show.stop` returns True, the key only ends the slide show and the editor does
        ' not open.
        If slide_show.stop Then Return
        If view.file Is Nothing Then Return
        ' Fullscreen is left before the external editor is launched.
        view.fullscreen = False : menu_close()
        show_message(String.Format(core.globals.resources.get_text("opening_editor"), view.file.file_info.name), 1000)
        viewer_core.globals.run_image_edit({view.file.path})
    End Sub
    Public Sub action_image_delete()
        If Not file_queue Is Nothing Then
            ' The neighbour to move to is chosen before deleting: the next element, or the
            ' previous one at the end of the list. The queue moves only when the recycle-bin call
            ' succeeds, and the change of current item then opens that neighbour. If no neighbour
            ' exists, the current item stays as it is.
            Dim new_item = file_queue.next_items(file_queue.current_item, 1, False)
            If new_item.Count = 0 Then new_item = file_queue.previous_items(file_queue.current_item, 1, False)
            Dim new_current_item As viewer_core.queue.store.element = Nothing
            If new_item.Count > 0 Then new_current_item = new_item.First()
            If Not view.file Is Nothing Then
                show_top_message(String.Format(core.globals.resources.get_text("deleting_file"), view.file.file_info.name), 3000)

                If viewer_core.ios.shell.delete_to_recycle_bin({view.file.path}, True) Then
                    If Not new_current_item Is Nothing Then file_queue.current_item = new_current_item
                End If
            End If
        End If
    End Sub
    Public Sub action_image_undo()
        If viewer_core.ios.shell.get_last_operation() Is Nothing Then
            Return
        End If
        ' The format arguments hold the file count at index 0 and the file names from index 1 on.
        ' With two sources the array has three slots.
        Dim act = viewer_core.ios.shell.get_last_operation()
        Dim files(act.source.Count) As Object
        files(0) = act.source.Count
        For i As Integer = 1 To act.source.Count
            files(i) = core.IOF.common.path.get_file_name(act.source(i - 1))
        Next
        Select Case act.operation
            Case viewer_core.ios.shell.ab.operation_type.copy : show_message(String.Format(core.globals.resources.get_text("undo_copy_message"), files), 1000)
            Case viewer_core.ios.shell.ab.operation_type.delete_to_recycle_bin : show_message(String.Format(core.globals.resources.get_text("undo_delete_to_recycle_bin"), files), 1000)
            Case viewer_core.ios.shell.ab.operation_type.move : show_message(String.Format(core.globals.resources.get_text("undo_move_files"), files), 1000)
        End Select
        ' After a successful undo, the first source path is opened again through `open_files`,
        ' which moves or builds the queue around it.
        If Not act.undo Then
            MsgBox("Почему то не получилось отменить последнее действие", MsgBoxStyle.Critical)
            Return
        End If
        open_files(New List(Of String) From {act.source.First})
    End Sub
    Public Sub action_image_print()
        If view Is Nothing OrElse view.file Is Nothing Then Return
        ' The print dialog is owned by the play menu whenever one exists, after closing it, and
        ' otherwise by the form.
        If Not menu Is Nothing Then
            menu_close()
            viewer_controls.viewer_controls_globals.print(view.file.images.image, menu)
        Else
            viewer_controls.viewer_controls_globals.print(view.file.images.image, Me)
        End If
    End Sub
    Private Sub slide_show_start_stop()
        If slide_show.running Then
            slide_show.stop()
        Else
            slide_show.start()
        End If
    End Sub
    ''' <summary>
    ''' Slide show events may arrive off the UI thread, so the interval is set here and the menu and
    ''' message work is passed to the form's thread.
    ''' </summary>
    Private Sub slide_show_starting() Handles slide_show.starting
        slide_show.delay = app.wview_c_app.settings.slide_show_interval
        core.extensions._control.try_begin_invoke(Me, AddressOf procces_slide_show_starting)
    End Sub
    Private Sub procces_slide_show_starting()
        ' The menu is created when a slide show starts, so its play control can show progress.
        create_menu()
        show_message(core.globals.resources.get_text("slide_show_start"), 1000)
        update_menu_controls()
    End Sub
    Private Sub slide_show_stoped() Handles slide_show.stopped
        core.extensions._control.try_begin_invoke(Me, AddressOf procces_slide_show_stopping)
    End Sub
    Private Sub procces_slide_show_stopping()
        show_message(core.globals.resources.get_text("slide_show_stop"), 1000)
        ' Resets the play progress bar to zero when the show stops.
        If Not menu Is Nothing AndAlso Not menu.play Is Nothing Then menu.play.progress = 0
        update_menu_controls()
    End Sub
    Private Sub slide_show_progress(sender As Object, e As viewer_controls.slide_show.progress_event_argument) Handles slide_show.progress
        ' When the menu is missing or hidden, progress events are switched off so the slide show
        ' stops raising them. The menu switches them on again when it is shown.
        If Not menu Is Nothing AndAlso Not menu.play Is Nothing AndAlso menu.Visible Then
            core.extensions._control.try_begin_invoke(Me, Sub() menu.play.progress = e.slide_completed)
        Else
            slide_show.enable_progress_event = False
        End If
    End Sub
    Private Sub slide_show_next_slide(sender As Object, e As viewer_controls.slide_show.next_slide_event_argument) Handles slide_show.next_slide
        ' The slide is chosen on the UI thread, and `e.stop_slide_show` is set inside that
        ' callback. A hidden form, a missing queue or no open file ends the show.
        core.extensions._control.try_invoke(Me, Sub()
                                                      If Visible AndAlso Not file_queue Is Nothing AndAlso Not view.file Is Nothing Then

                                                          ' In loop mode the show runs through the elements of
                                                          ' the current folder. Random mode may pick any
                                                          ' element, including the current one. Sequential
                                                          ' mode wraps: with ten elements, index 9 moves to 10
                                                          ' and restarts at 0.
                                                          If app.wview_c_app.settings.ss_loop Then
                                                              If Not Me.file_queue Is Nothing Then
                                                                  Dim items = file_queue.current_item.parent.elements
                                                                  If app.wview_c_app.settings.ss_random Then
                                                                      open(items(random_generator.Next(0, items.Count)).top)
                                                                  Else
                                                                      Dim index = items.IndexOf(Me.file_queue.current_item)
                                                                      index += 1
                                                                      If index >= items.Count Then index = 0
                                                                      open(items(index).top)
                                                                  End If
                                                                  Return
                                                              End If
                                                          Else
                                                              ' Without looping, the show follows the queue's next
                                                              ' file and stops at the end.
                                                              Dim nf = Me.next_file()
                                                              If Not nf Is Nothing Then
                                                                  open(nf)
                                                                  Return
                                                              End If
                                                              e.stop_slide_show = True
                                                              Return
                                                          End If
                                                      Else
                                                          e.stop_slide_show = True
                                                          Return
                                                      End If
                                                  End Sub)
        ' The interval is read again after every slide, so a change in settings applies from the
        ' next slide on.
        slide_show.delay = app.wview_c_app.settings.slide_show_interval
    End Sub
    Dim random_generator As New Random
    Public Sub New()
        SuspendLayout()
        ' Этот вызов является обязательным для конструктора форм Windows Forms.
        InitializeComponent()
        ' The shared `form` field points at this instance as soon as the controls exist.
        form = Me
        ' Добавьте все инициализирующие действия после вызова InitializeComponent().
        ResumeLayout()
        If app.wview_c_app.settings.window_state = FormWindowState.Maximized Then WindowState = FormWindowState.Maximized
        ' The saved size is applied only when one was stored, so the designer size remains on
        ' first start.
        If Not app.wview_c_app.settings.window_normal_size.IsEmpty Then Size = app.wview_c_app.settings.window_normal_size
    End Sub
    Public Shared form As MainForm

    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        MyBase.OnHandleCreated(e)
        Dim normal_size As Size = app.wview_c_app.settings.window_normal_size
        ' Sends the window to 0,0 without resizing, redrawing, activating or changing z-order, and
        ' then `prepare_form` applies the saved location, size and state.
        core.globals.set_window_pos(Handle, IntPtr.Zero, 0, 0, 0, 0, core.globals.set_window_pos_flags.SWP_NOSIZE Or core.globals.set_window_pos_flags.SWP_NOZORDER Or core.globals.set_window_pos_flags.SWP_NOREDRAW Or core.globals.set_window_pos_flags.SWP_NOACTIVATE Or core.globals.set_window_pos_flags.SWP_NOCOPYBITS Or core.globals.set_window_pos_flags.SWP_NOOWNERZORDER Or core.globals.set_window_pos_flags.SWP_NOSENDCHANGING)
        core.extensions._form.prepare_form(Me, app.wview_c_app.settings.window_normal_location, normal_size, app.wview_c_app.settings.window_state)
    End Sub
    Public menu As play_menu
    Private Sub create_menu()
        ' The menu is built on first use and reused after that.
        If menu Is Nothing Then menu = New play_menu(Me)
    End Sub
    Private Sub view_context_menu_click(ByVal sender As Object, e As MouseEventArgs) Handles view.context_menu_click
        create_menu()
        If menu.Visible Then Return
        ' A right-click within 400 ms of the menu hiding is ignored, so the click that closed the
        ' menu does not reopen it. The menu opens centred on the bottom edge of the client area, 2
        ' pixels up.
        If Now.Subtract(menu.hide_time).TotalMilliseconds > 400 Then
            menu.update_controls()
            menu.show_over(PointToScreen(New Point(ClientSize.Width \ 2, ClientSize.Height - 2)))
            slide_show.enable_progress_event = True
        End If
    End Sub
    Private Sub file_queue_current_item_changed(sender As Object, e As EventArgs) Handles file_queue.current_item_changed
        ' Returns when the view already shows the item's top file. Otherwise the open is posted to
        ' the UI thread, because the queue may raise this event from another thread.
        If file_queue.current_item?.top Is view.file Then Return
        BeginInvoke(Sub() update_current_caret())
    End Sub

    Private Sub update_current_caret()
        ' Checks again, because the state may have changed before the posted call runs.
        If file_queue.current_item Is Nothing OrElse file_queue.current_item.top Is view.file Then Return
        open(file_queue.current_item.top)
    End Sub
    Public Sub show_top_message(ByVal text As String, Optional ByVal pause_time As Integer = 3000)
        ' Short notices at the top centre in 20-point text. Whitespace-only text is ignored, and
        ' the renderer is created once and reused with a font scaled to the current DPI.
        If String.IsNullOrWhiteSpace(text) Then Return
        Static tr As New core.render.simple_text_rectangle(DefaultFont, Color.FromArgb(&H80101010), Color.FromArgb(&HFFFFFFFF))
        tr.font = core.extensions._gfx.scale(viewer_controls.viewer_controls_globals.inter_font(20.0F), current_scale.Width)
        Dim im As Image = tr.render(view.Size, text)
        view.overlay_replace(im, ContentAlignment.TopCenter, pause_time)
    End Sub
    Dim previous_msg_overlay As Image
    ''' <summary>
    ''' Centre messages in 28-point text. Passing empty text removes only the last overlay drawn by
    ''' this method, which is how navigation clears an earlier edge-of-list notice.
    ''' </summary>
    Public Sub show_message(ByVal text As String, Optional ByVal pause_time As Integer = 1000)
        If Not String.IsNullOrWhiteSpace(text) Then
            Static tr As New core.render.simple_text_rectangle(DefaultFont, Color.FromArgb(&H80101010), Color.FromArgb(&HFFFFFFFF))
            tr.font = core.extensions._gfx.scale(viewer_controls.viewer_controls_globals.inter_font(28.0F), current_scale.Width)
            previous_msg_overlay = tr.render(view.Size, text)
            view.overlay_replace(previous_msg_overlay, ContentAlignment.MiddleCenter, pause_time)
        ElseIf Not previous_msg_overlay Is Nothing Then
            view.overlay_remove(previous_msg_overlay)
            previous_msg_overlay = Nothing
        End If
    End Sub
    Private Sub show_file_properties()
        If Not view.file Is Nothing Then
            menu_close()
            Dim properties_form As New viewer_controls.form_file_properties
            properties_form.open(view.file, False)
            ' Double-clicking the preview in the properties window opens that window's file in
            ' this viewer.
            AddHandler properties_form.preview_dbl_click, Sub() open(properties_form.file)
        End If
    End Sub
    Private Sub show_settings()
        menu_close()
        Using settings_form As New _settings
            settings_form.StartPosition = FormStartPosition.CenterParent
            settings_form.ShowDialog(Me)
        End Using
    End Sub
    Private Sub show_about()
        menu_close()
        Using about_form As New _about
            about_form.StartPosition = FormStartPosition.CenterParent
            about_form.ShowDialog(Me)
        End Using
    End Sub
    Private Sub toggle_fullscreen()
        view.fullscreen = Not view.fullscreen
    End Sub
    ''' <summary>
    ''' Escape first leaves fullscreen, and only a press outside fullscreen closes the form.
    ''' </summary>
    Private Sub escape_pressed()
        If view.fullscreen Then
            view.fullscreen = False
            Return
        End If
        Close()
    End Sub
    Private Sub toggle_auto_scale()
        view.auto_scale = Not view.auto_scale
    End Sub
    Private Sub zoom_up()
        view.zoom_up()
    End Sub
    Private Sub zoom_down()
        view.zoom_down()
    End Sub
    Private Sub rotate_right()
        view.rotate_right()
    End Sub
    Private Sub rotate_left()
        view.rotate_left()
    End Sub

End Class
