' Shows one file's properties in an embedded checkable, filterable list next to a small preview
' image, and coordinates every such window that is open. Each instance adds itself to a shared
' list when constructed. Shared helpers read that list under a lock to find sibling windows on the
' same screen working area, to place a new window beside the newest one, to tile siblings in a
' row, and to show the positioning button only where a screen holds more than one window. A caller
' constructs the form and then calls open, which loads metadata and the preview, hands the file to
' the list and shows the window. Filter text, filter history, checked-only mode and keyboard
' actions are all routed to the embedded list.
Imports viewer_core.extensions.string
Imports viewer_core.extensions.Control
Imports core

Public Class form_file_properties
    Inherits core.extensions.form_dpi_aware_per_monitor

    ''' <summary>
    ''' Every constructed instance, added in the constructor and read by the shared helpers under
    ''' SyncLock. The helpers skip entries whose window handle is not created, so closed and
    ''' disposed windows are ignored.
    ''' </summary>
    Private Shared all_instances As New List(Of form_file_properties)
    ''' <summary>
    ''' Spacing between neighbouring windows. Because it is negative, neighbours overlap by 10
    ''' pixels: a window at Left 100 and 400 wide puts its neighbour at 100 + 400 - 10 = 490.
    ''' </summary>
    Private Const w_separator As Int32 = -10


    Private WithEvents fpv As list_view_checks_file_properties


    Shared Sub New()
        ensure_loaded()
    End Sub

    Public Event preview_dbl_click As EventHandler

    Sub New()
        InitializeComponent()

        ' Registered under the same lock the shared helpers take while they walk the list.
        SyncLock all_instances
            all_instances.Add(Me)
        End SyncLock

        SuspendLayout()

        ' The list is created in code and docked to Fill. BringToFront makes it dock last, so it
        ' takes only the space the other docked controls leave.
        fpv = New list_view_checks_file_properties
        ' The checkbox starts from the list's own setting so the two agree from the first paint.
        check_option.checked = fpv.only_checked
        fpv.TabStop = True
        Controls.Add(fpv)
        fpv.Dock = DockStyle.Fill
        fpv.BringToFront()
        fpv.TabIndex = 0

        fpv.multi_select = True


        localize(Me)

        ' Must run after the list exists, because the actions bind fpv.refresh_properties and
        ' register fpv as a sender.
        make_actions()

        ResumeLayout()
    End Sub

    Public Sub open(file As viewer_core.file, modal As Boolean)
        file.properties.check(True)
        ' Marks the calling thread as a foreground thread, so it keeps the process alive while it
        ' runs.
        Threading.Thread.CurrentThread.IsBackground = False
        ' Metadata is loaded in two steps. The cache is tried first, and the internal EXIF reader
        ' runs only if the cache still did not supply the "viewer_general.refresh_metadata" key.
        ' That key is treated as the marker that metadata is present.
        If Not file.properties.contains_key("viewer_general.refresh_metadata") Then
            viewer_core.cache.common.load_properties(file)
            If Not file.properties.contains_key("viewer_general.refresh_metadata") Then
                viewer_core.properties.exif_internal.read_metadata(file)
            End If
        End If

        ' A thumbnail is loaded only when the file's view mode is icon or a lower mode.
        If file.Mode <= viewer_core.file.file_view_mode.icon Then 'load small preview
            file.load_thumbnail()
        End If

        ' An existing image smaller than the preview box is used when it can be. Otherwise one is
        ' built at the box's exact size with fast resampling. In both cases a copy's Bitmap is
        ' what gets displayed.
        Dim b As viewer_core.image.universal
        b = file.images.get_image_smaller(small_preview.Size)
        If viewer_core.image.extension.can_use(b) Then
            small_preview.Image = b.copy_without_wpf.Bitmap
        Else
            b = file.images.make_image_in_dimension(small_preview.Width, small_preview.Height, viewer_core.image.bitmap_resample_quality.HighSpeed)
            small_preview.Image = b.copy_without_wpf.Bitmap
        End If

        ' The list gets the file first and then plugin-supplied properties; the window title
        ' becomes the file name.
        fpv.set_properties(file, False)
        fpv.do_load_from_plugins()
        Me.Text = core.IOF.common.path.get_file_name(file.path)

        ' ShowDialog blocks until the window closes, while Show returns at once.
        If modal Then
            ShowDialog()
        Else
            Show()
        End If
    End Sub

    Private Sub file_properties_form_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        ' Disposing on close makes IsHandleCreated false, which is how the shared helpers stop
        ' counting this window.
        Dispose()
    End Sub

    ''' <summary>
    ''' The dropdown is rebuilt from history on every opening, newest first, with at most 25
    ''' entries. With 30 stored, i runs from 29 down to 5; with 10 stored, it runs from 9 down to 0.
    ''' </summary>
    Private Sub filter_drop_down(sender As Object, e As EventArgs) Handles filter.DropDown
        filter.Items.Clear()

        If Not settings.property_filter_history Is Nothing Then
            For i = settings.property_filter_history.Count - 1 To Math.Max(0, settings.property_filter_history.Count - 25) Step -1
                filter.Items.Add(settings.property_filter_history(i))
            Next
        End If
    End Sub

    Private Sub filter_lost_focus(sender As Object, e As EventArgs) Handles filter.LostFocus
        ' On leaving the box, trimmed text is stored in history unless it is empty, already in the
        ' dropdown, or already stored. The history collection is created the first time it is
        ' needed.
        Dim s = Trim(filter.Text)
        If s <> "" AndAlso Not filter.Items.Contains(s) Then
            If settings.property_filter_history Is Nothing Then
                settings.property_filter_history = New Specialized.StringCollection
            End If
            If Not settings.property_filter_history.Contains(s) Then
                settings.property_filter_history.Add(s)
            End If
        End If
    End Sub

    Private Sub filter_text_changed(sender As Object, e As EventArgs) Handles filter.TextChanged
        ' Spaces become wildcards, so "iso speed" is searched as "iso*speed". The check below
        ' covers both a Nothing and an empty result. An empty filter becomes "*", which shows
        ' everything and disables the cancel button.
        Dim sfilter = Replace(Trim(filter.Text), " ", "*")
        If sfilter Is Nothing OrElse sfilter.Length = 0 Then
            fpv.filter = "*"
            filter_cancel_action.Enabled = False
        Else
            filter_cancel_action.Enabled = True
            fpv.filter = form_list_view_search.PrepareSearchString(sfilter)
        End If
    End Sub

    Private Sub show_small_image_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        file_info_panel.Visible = Not file_info_panel.Visible
    End Sub

    Private Sub reposite_all_forms_on_this_screen_Click(sender As Object, e As EventArgs) Handles forms_positing.Click
        ' Tiles the sibling windows on this screen in a row to the right of this one, reusing the
        ' previous arrangement when there is one.
        Dim a = screen.GetWorkingArea(Me)
        ' This form and its siblings, sorted by title so the order is stable between clicks.
        Dim all_on_this_screen = get_other_forms(Me)
        all_on_this_screen.Add(Me)
        all_on_this_screen.Sort(Function(x As form_file_properties, y As form_file_properties) x.Text.CompareTo(y.Text))


        Dim follow_forms = all_on_this_screen.ToList
        ' Starts from all windows and drops any pair already sitting edge to edge: same Top, and
        ' x.Right - 10 = y.Left, such as Right 500 and Left 490. What remains are windows not
        ' already part of a row.
        Dim only_none_left_left = all_on_this_screen.ToList
        For Each x In all_on_this_screen
            For Each y In all_on_this_screen
                If Not x Is Me AndAlso Not y Is Me Then
                    If x.Top = y.Top AndAlso x.Right + w_separator = y.Left Then
                        only_none_left_left.Remove(x)
                        only_none_left_left.Remove(y)
                    End If
                End If
            Next
        Next


        ' When this form tiled before, that same set is placed first, followed by any loose
        ' windows not yet in it.
        If Not last_follow_forms Is Nothing Then 'but first try to open the same forms...
            follow_forms = last_follow_forms.ToList
            For Each a_form In only_none_left_left
                If Not follow_forms.Contains(a_form) Then
                    follow_forms.Add(a_form)
                End If
            Next
        Else
            ' With no earlier arrangement, the loose windows are used if there is more than one.
            ' They are ordered by distance from this form in title order: with this form at index
            ' 3, the windows at 2 and 4 come before the one at 0.
            Dim me_index = all_on_this_screen.IndexOf(Me)
            If only_none_left_left.Count > 1 Then
                follow_forms = only_none_left_left
            End If
            follow_forms.Sort(Function(x As form_file_properties, y As form_file_properties) Math.Abs(all_on_this_screen.IndexOf(x) - me_index).CompareTo(Math.Abs(all_on_this_screen.IndexOf(y) - me_index)))
        End If

        ' Windows that cover a target slot but are not due to be placed are queued, and they are
        ' moved before the next planned window so no slot stays covered.
        Dim to_check_forms As New Queue(Of form_file_properties)

        Dim current_size = Me.Size
        ' The first slot sits just right of this form, with the same top and size.
        Dim first_left_pos = Left + current_size.Width + w_separator
        Dim forms_left = 0

        last_follow_forms = New List(Of form_file_properties)

        ' This form stays where it is and is never one of the windows moved.
        follow_forms.Remove(Me)
        ' Slots are filled while one more fits inside the working area. For example, with a right
        ' edge of 1920, a width of 400 and a slot at 1100, 1100 + 400 - 10 = 1490 < 1920, so the
        ' slot is filled.
        While first_left_pos + current_size.Width + w_separator < a.Right AndAlso forms_left < follow_forms.Count
            Dim test_bounds = New Rectangle(first_left_pos, Top, current_size.Width, current_size.Height)
            Dim test_bounds_for_self As Rectangle
            test_bounds_for_self = test_bounds
            ' The overlap test shrinks the slot by 10 pixels on every side and keeps only its top
            ' half, so windows that merely touch or share the overlap strip are not treated as
            ' covering it.
            test_bounds_for_self.Inflate(-Math.Abs(w_separator), -Math.Abs(w_separator))
            test_bounds_for_self.Height = test_bounds_for_self.Height \ 2


            Dim form_to_resize As form_file_properties = Nothing
            For Each x In all_on_this_screen
                Dim check_on_intersect As Rectangle = x.Bounds
                If check_on_intersect.IntersectsWith(test_bounds_for_self) AndAlso Not x Is Me Then 'a control is interset the current rectangle?
                    If Not follow_forms.Contains(x) Then
                        to_check_forms.Enqueue(x)
                    End If
                End If
            Next

            If to_check_forms.Count > 0 Then
                form_to_resize = to_check_forms.Dequeue()
            Else
                form_to_resize = follow_forms(forms_left)
                forms_left += 1
            End If

            ' Only visible windows in the normal state with live handles are moved. For any other
            ' window the slot does not advance and is offered to the next candidate. A moved
            ' window forgets its own remembered row so it cannot replay an older arrangement.
            If form_to_resize.IsHandleCreated AndAlso form_to_resize.Visible AndAlso form_to_resize.WindowState = FormWindowState.Normal Then 'resize this contrl to new position
                If Not form_to_resize Is Me Then
                    form_to_resize.last_follow_forms = Nothing
                End If
                last_follow_forms.Add(form_to_resize)

                ' Invoke runs the move and the foreground call on the thread that created that
                ' window's handle.
                form_to_resize.Invoke(Sub()
                                          form_to_resize.Bounds = test_bounds
                                          set_foreground_window(form_to_resize.Handle)
                                      End Sub)
                first_left_pos += current_size.Width + w_separator
            End If
        End While

        ' Windows just placed are removed from every other window's remembered row, so a later
        ' click on those windows does not pull them back.
        For Each x In all_on_this_screen
            If Not x Is Me AndAlso Not x.last_follow_forms Is Nothing Then
                For Each ok In last_follow_forms
                    x.last_follow_forms.Remove(ok)
                Next
            End If
        Next

        ' This form is brought forward last so it ends up on top of its row.
        set_foreground_window(Handle)
    End Sub
    Private Sub close_all_windows_Click(sender As Object, e As EventArgs)
        ' The other windows are closed through BeginInvoke, so each Close runs later on its own
        ' window's thread and OpenForms is not changed while it is being enumerated.
        For Each a In System.Windows.Forms.Application.OpenForms
            If TypeOf a Is form_file_properties Then
                If Not a Is Me Then
                    Dim item = CType(a, form_file_properties)
                    item.BeginInvoke(Sub() item.Close())
                End If
            End If
        Next

        Close()
    End Sub
    Private Sub close_windows_on_this_screen_Click(sender As Object, e As EventArgs)
        ' Same as closing all, but limited to windows whose working area equals this one's.
        Dim a = screen.GetWorkingArea(Bounds)
        For Each x As Object In System.Windows.Forms.Application.OpenForms
            If TypeOf x Is form_file_properties Then
                If Not x Is Me Then
                    If a = Screen.GetWorkingArea(x.Bounds) Then
                        Dim item = CType(x, form_file_properties)
                        item.BeginInvoke(Sub() item.Close())
                    End If
                End If
            End If
        Next

        Close()
    End Sub

    Private Sub check_option_Click(sender As Object, e As EventArgs) Handles check_option.Click
        ' Also reached through the tilde shortcut, which toggles checked-only mode the same way.
        check_option.checked = Not check_option.checked
        fpv.only_checked = check_option.checked
    End Sub

    Private Sub refresh_action_click(sender As Object, e As EventArgs) Handles refresh_action.Click
        fpv.refresh_properties()
    End Sub

    Private Sub filter_cancel_action_click(sender As Object, e As EventArgs) Handles filter_cancel_action.Click
        filter.Text = ""
    End Sub


    Private Sub small_preview_DoubleClick(sender As Object, e As EventArgs) Handles small_preview.DoubleClick
        RaiseEvent preview_dbl_click(Me, New EventArgs)
    End Sub

    Private Sub file_properties_form_Move(sender As Object, e As EventArgs) Handles MyBase.Move
    End Sub

    Private Sub file_properties_form_LocationChanged(sender As Object, e As EventArgs) Handles MyBase.LocationChanged
        ' Any move can change how many windows share a screen, so the positioning buttons of all
        ' windows are recomputed.
        refresh_all_forms_posite_buttons()
    End Sub

    Private Sub file_properties_form_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        fpv.Focus()
    End Sub

    Private Sub show_thumbnail_action_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles show_thumbnail_action.Click
        ' The preview panel setting is copied to the sibling windows on the same screen so they
        ' all look alike.
        file_info_panel.Visible = Not file_info_panel.Visible
        show_thumbnail_action.checked = file_info_panel.Visible

        For Each item In get_other_forms(Me)
            item.file_info_panel.Visible = file_info_panel.Visible
            item.show_thumbnail_action.checked = file_info_panel.Visible
        Next
    End Sub

    Private Sub forms_positing_right_click(ByVal sender As Object, ByVal e As System.EventArgs) Handles forms_positing.right_click
        ' The popup menu is built once and cached in cr. The per-screen close entry is added only
        ' when more than one screen is attached.
        If cr Is Nothing Then
            Dim match_buttons As New List(Of core.controls.button)
            Dim close_all_windows As core.controls.button = New core.controls.button.menu_text(localize("Close all properties windows"), True, False)
            match_buttons.Add(close_all_windows)
            close_all_windows.image = My.Resources.cancel_64
            close_all_windows.AutoSize = True
            AddHandler close_all_windows.Click, AddressOf close_all_windows_Click
            If Screen.AllScreens.Count > 1 Then
                close_all_windows = New core.controls.button.menu_text(localize("Close all properties windows on this screen"), True, False)
                match_buttons.Add(close_all_windows)
                close_all_windows.image = My.Resources.cancel_64
                close_all_windows.AutoSize = True
                AddHandler close_all_windows.Click, AddressOf close_windows_on_this_screen_Click
            End If

            cr = New core.controls.popup_window.button_set(match_buttons.ToArray, forms_positing.BackColor, forms_positing.ForeColor)
            cr.animation_show = core.controls.popup_window.popup_animation.fade_open Or core.controls.popup_window.popup_animation.top_down
            cr.union_padding = New Padding(3)
            ' Keeps the positioning button's checked look in step with whether the popup is open.
            AddHandler cr.VisibleChanged, Sub() forms_positing.checked = cr.Visible
        End If

        cr.show_down_up(forms_positing)
    End Sub

    Private Sub form_file_properties_Activated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        ' With these flags, set_window_pos can change only the z-order, not activation, position
        ' or size. Each sibling is brought forward and then this form, so the group comes to the
        ' front together with this form on top.
        For Each b In get_other_forms(Me)
            set_window_pos(b.Handle, Nothing, Nothing, Nothing, Nothing, Nothing, set_window_pos_flags.SWP_NOACTIVATE Or set_window_pos_flags.SWP_NOMOVE Or set_window_pos_flags.SWP_NOSIZE)
        Next
        set_window_pos(Handle, Nothing, Nothing, Nothing, Nothing, Nothing, set_window_pos_flags.SWP_NOACTIVATE Or set_window_pos_flags.SWP_NOMOVE Or set_window_pos_flags.SWP_NOSIZE)
    End Sub


#Region "Actions"
    Private Sub make_actions()
        ' Ctrl+C and Ctrl+Insert are registered under the same action name and both copy.
        actions.register_action("copy_item", AddressOf copy_to_clipboard, {Keys.ControlKey, Keys.C}, Nothing, Nothing)
        actions.register_action("copy_item", AddressOf copy_to_clipboard, {Keys.ControlKey, Keys.Insert}, Nothing, Nothing)
        actions.register_action("refresh", AddressOf fpv.refresh_properties, {Keys.F5}, Nothing, Nothing)
        ' The first Escape leaves checked-only mode; an Escape while it is off closes the window.
        actions.register_action("escape", Sub()
                                              If check_option.checked Then
                                                  check_option.checked = False
                                                  fpv.only_checked = check_option.checked
                                              Else
                                                  Close()
                                              End If
                                          End Sub, {Keys.Escape}, Nothing, Nothing)
        actions.register_action("show_only_checked", AddressOf check_option_Click, {Keys.Oemtilde}, Nothing, Nothing)
        actions.register_action("show_preview", AddressOf show_thumbnail_action_Click, {Keys.Enter}, Nothing, Nothing)
        actions.register_action("close_all", AddressOf close_all_windows_Click, {Keys.Alt, Keys.X}, Nothing, Nothing)

        actions.register_sender(fpv)
    End Sub

    Private Sub copy_to_clipboard()
        ' Copies one line per selected row in the form group.name = value; nothing happens when
        ' the selection is empty.
        Dim selection = fpv.selection
        If Not selection Is Nothing AndAlso selection.Length > 0 Then
            Dim sr As New System.Text.StringBuilder
            For Each x In selection
                sr.AppendLine(x.group.display_name + "." + x.display_name + " = " + x.value)
            Next
            Clipboard.Clear()
            Clipboard.SetText(sr.ToString)
        End If
    End Sub
#End Region

    Private Sub form_file_properties_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Places a new window to the right of the newest other live window, at the same size and
        ' overlapping it by 10 pixels.
        Dim other_form = get_last_form(Me)

        If Not other_form Is Nothing Then
            StartPosition = FormStartPosition.Manual
            Dim win_area = Screen.GetWorkingArea(other_form.Bounds)
            Dim size_form = other_form.Size
            Dim loc = other_form.Location

            loc.X = loc.X + (size_form.Width + w_separator)
            Dim new_bounds = New Rectangle(loc, size_form)

            ' When the window would pass the right edge, it wraps to the working area's left edge
            ' one window height lower. Placement is left to Windows if that new top falls below
            ' 90% of the area's height. For example, in a 1920x1080 area with the other window at
            ' (1600,100) and 400x300, X becomes 0 and Y becomes 400, which is under 972, so the
            ' bounds are used.
            If new_bounds.Right > win_area.Right Then
                new_bounds.X = win_area.X
                new_bounds.Y = new_bounds.Y + size_form.Height
                If new_bounds.Y > win_area.Y + win_area.Height * 0.9 Then
                    StartPosition = FormStartPosition.WindowsDefaultLocation
                Else
                    set_bounds_without_scaling(new_bounds)
                End If
            Else
                set_bounds_without_scaling(new_bounds)
            End If

        ElseIf Application.OpenForms.Count > 0 Then
            ' With no sibling window, the form is placed left of the application's first open
            ' form.
            posite_me_at_left_of(Application.OpenForms.Item(0))
            posite_me_at_left_of(Application.OpenForms.Item(0))
        Else
            StartPosition = FormStartPosition.WindowsDefaultLocation
        End If

        extensions._form.prepare_form(Me, Nothing, Nothing, FormWindowState.Normal)
    End Sub

    Private Sub set_bounds_without_scaling(new_bounds As Rectangle)
        Location = new_bounds.Location
        Bounds = new_bounds
    End Sub

    ''' <summary>
    ''' Centres this form vertically beside a_form and clamps it to the screen's left edge. For
    ''' example, with a_form at Left 500, Top 100 and Height 600, and this form at 400x300, the
    ''' location is (100, 250).
    ''' </summary>
    Private Sub posite_me_at_left_of(a_form As Form)
        Dim screen_me = Screen.FromControl(a_form)
        StartPosition = FormStartPosition.Manual

        Dim new_location = New Point(a_form.Left - Size.Width, a_form.Top + (a_form.Height - Size.Height) / 2)
        If new_location.X < screen_me.Bounds.X Then
            new_location.X = screen_me.Bounds.X
        End If
        Location = new_location
    End Sub
    Private cr As core.controls.popup_window.button_set

    Private Shared Function get_other_forms(to_form As form_file_properties) As List(Of form_file_properties)
        ' Returns the live instances other than to_form whose working area equals to_form's. The
        ' result is a new list, so callers can walk it without holding the lock.
        Dim me_working_area = Screen.GetWorkingArea(to_form.Bounds)
        Dim all_windows = New List(Of form_file_properties)
        SyncLock all_instances
            For Each x In all_instances
                If x.IsHandleCreated AndAlso Not x Is to_form AndAlso me_working_area = Screen.GetWorkingArea(x.Bounds) Then
                    all_windows.Add(x)
                End If
            Next
        End SyncLock
        Return all_windows
    End Function

    Private Shared Function get_last_form(to_form As form_file_properties) As form_file_properties
        Dim last As form_file_properties = Nothing
        SyncLock all_instances
            ' Scans from the end because instances are appended in construction order, so the
            ' first live match is the newest.
            For i = all_instances.Count - 1 To 0 Step -1
                Dim item = all_instances.Item(i)
                If item.IsHandleCreated AndAlso Not item Is to_form Then
                    last = item
                    Exit For
                End If
            Next
        End SyncLock
        Return last
    End Function
    Private Shared Sub refresh_all_forms_posite_buttons()
        ' Groups live instances by the working area they sit in. A screen with two or more windows
        ' shows the positioning button on each of them, and a screen with a single window hides
        ' it. Screens with no windows, and windows whose area matches no screen, are left alone.
        Dim working_areas As New List(Of Rectangle)
        For Each a_screen In Screen.AllScreens
            working_areas.Add(a_screen.WorkingArea)
        Next

        Dim screen_forms(working_areas.Count - 1) As List(Of form_file_properties)
        For i = 0 To working_areas.Count - 1
            screen_forms(i) = New List(Of form_file_properties)
        Next


        SyncLock all_instances
            For Each x In all_instances
                If x.IsHandleCreated Then
                    Dim index_in_screen_forms = working_areas.IndexOf(Screen.GetWorkingArea(x))
                    If index_in_screen_forms >= 0 Then
                        screen_forms(index_in_screen_forms).Add(x)
                    End If
                End If
            Next

            For Each x In screen_forms
                If x.Count > 1 Then
                    For Each item In x
                        If item.IsHandleCreated Then
                            item.forms_positing.Visible = True
                        End If
                    Next
                ElseIf x.Count = 1 AndAlso x.First.IsHandleCreated Then
                    x.First.forms_positing.Visible = False
                End If
            Next
        End SyncLock
    End Sub

    Public ReadOnly Property file As viewer_core.file
        Get
            Return fpv.file
        End Get
    End Property
    Public actions As New viewer_controls.action_manager
    ''' <summary>
    ''' The row this form placed at its last tiling. It is Nothing before the first tiling, and it
    ''' is cleared when another form's tiling moves this one.
    ''' </summary>
    Private last_follow_forms As List(Of form_file_properties)

End Class
