' Displays one file's image in a modal window built around a bitmap_view control, with a popup
' button menu and keyboard actions for printing, editing, copying and closing. The shared open
' method registers the form with buffer.manager, starts loading the file on a thread-pool thread,
' opens the view control on the file and then blocks in ShowDialog. Once the dialog returns, open
' unregisters and disposes the form. The popup menu is built on first use and cached in a Static
' local. Every menu button and hotkey runs the same *_action methods, each of which closes the
' menu before acting.
Imports core.extensions
Imports viewer_core
Imports core.render
Imports core.controls.color_converter
Imports core.extensions._color
Imports core.controls
Imports core.extensions._gfx
Imports core.extensions._control
Imports core.extensions._form
Imports core
Imports System.Threading

Public Class form_bitmap_view
    Public actions As New action_manager
    ''' <summary>
    ''' Disposing the menu goes through make_menu, so a menu that was never opened is built here
    ''' only to be disposed.
    ''' </summary>
    Private Sub bitmap_view_form_Closed(sender As Object, e As System.EventArgs) Handles Me.Closed
        Me.view_control.Dispose
        Me.make_menu.Dispose()
    End Sub
    Public Shared Sub open(file As file, owner As Windows.Forms.IWin32Window)
        Dim new_form As New form_bitmap_view
        ' The form is registered before loading starts and removed again once ShowDialog returns.
        buffer.manager.push(new_form, {file}, Integer.MaxValue, Integer.MaxValue)
        ' The thumbnail and then the full file load on a pool thread, and nothing waits for them,
        ' so the dialog and view control open while loading may still be running.
        ThreadPool.QueueUserWorkItem(Sub()
                                         file.load_thumbnail
                                         file.load(CType(36872, viewer_core.file.load_options))
                                     End Sub)
        
        new_form.Text = core.IOF.common.path.get_file_name(file.path)
        With new_form
            .view_control.open(file, False, False)

            ' ShowDialog blocks until the form closes, so the removal and Dispose below run only
            ' after the user dismisses the window.
            .ShowDialog(owner)
        End With

        buffer.manager.remove(new_form)
        new_form.Dispose()
    End Sub
    Private Declare Function ReleaseCapture Lib "user32" Alias "ReleaseCapture" () As Integer
    Private Declare Auto Function SendMessage Lib "user32.dll" (hWnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
    Private Sub face_OutOfImageDblClick(sender As System.Object, e As System.EventArgs) Handles view_control.out_of_image_double_click
        
    End Sub

    Private Sub face_out_of_image_mouse_move(sender As System.Object, e As System.Windows.Forms.MouseEventArgs) Handles view_control.out_of_image_mouse_move
        ' Only left-button moves outside the image start a drag; mouse capture is released before
        ' the message is sent to the form's own handle.
        If (e.Button = Windows.Forms.MouseButtons.Left) Then
            'monitor window drag
            ReleaseCapture()
            SendMessage(MyBase.Handle, &HA1, CType(2,IntPtr), CType(0,IntPtr))
        End If

    End Sub

    ''' <summary>
    ''' Both the view control's and the form's Disposed events remove the form, so removal can run
    ''' more than once for one form, on top of the removal in open.
    ''' </summary>
    Private Sub bitmap_view_form_Disposed(sender As Object, e As System.EventArgs) Handles view_control.Disposed, Me.Disposed
        buffer.manager.remove(Me)
    End Sub
    Private Sub close_menu()
        Me.make_menu.Close
    End Sub
    ''' <summary>
    ''' Shared 50x50 image button for every popup entry, with 5-pixel content padding and a 3-pixel
    ''' margin.
    ''' </summary>
    Private Class menu_button
        Inherits core.controls.button.menu_image

        Public Sub New()
            MyBase.New(False, False, True)
            image_color_overlay = True
            Me.Size = New Size(50, 50)
            Me.content_padding = New Padding(5)
            Me.Margin = New Padding(3)
            Me.puff = 3
        End Sub
    End Class
    Private Sub edit_action()
        close_menu()
        ' The title becomes a path under TEMP_PATH with slashes turned into backslashes, e.g.
        ' title "a/b.jpg" gives TEMP_PATH & "a\b.jpg.png", so parts of the title can become
        ' subfolders.
        Dim file As String = viewer_core.globals.TEMP_PATH & Replace(Me.Text, "/", "\") & ".png"
        If core.IOF.common.path.check_create_directory(core.IOF.common.path.get_directory_name(file)) Then
            ' If the folder cannot be created or the PNG save fails, no message appears and no
            ' editor starts.
            If view_control.display_image.save_png(file) Then
                show_message(String.Format(resources.get_text("opening_editor"), Me.Text))
                viewer_core.globals.run_image_edit({file})
            End If
        End If
    End Sub
    Private Sub print_action()
        close_menu()
        viewer_controls_globals.print(view_control.display_image, Me)
    End Sub
    Private Sub copy_image_action()
        close_menu()
        Clipboard.Clear
        Clipboard.SetImage(view_control.display_image.Bitmap())
        ' The message stays 2400 ms, longer than the 1000 ms default.
        show_message(String.Format(resources.get_text("copy_image_message"), view_control.display_image), 2400)
    End Sub
    Private Sub close_action()
        close_menu()
        Me.Close
    End Sub
   

    ''' <summary>
    ''' The Static local is kept per form instance, so each form builds its four buttons once and
    ''' reuses the same popup afterwards.
    ''' </summary>
    Private Function make_menu() As core.controls.popup_window
        Static m As core.controls.popup_window = Nothing
        If m Is Nothing Then
            Dim controls As New List(Of Control)

            Dim menu_button As menu_button
            menu_button = New menu_button
            With menu_button
                .image = My.Resources.print_64
                AddHandler .Click, Sub()
                                       print_action()
                                   End Sub
                .tool_tip_text = localize("print")
            End With
            controls.Add(menu_button)
            menu_button = New menu_button
            With menu_button
                .image = My.Resources.edit_64
                AddHandler .Click, Sub()
                                       edit_action()
                                   End Sub
                .tool_tip_text = localize("edit")
            End With
            controls.Add(menu_button)

            menu_button = New menu_button
            With menu_button
                .image = My.Resources.copy_64
                AddHandler .Click, Sub()
                                       copy_image_action()
                                   End Sub
                .tool_tip_text = localize("copy_image")
            End With
            controls.Add(menu_button)

            menu_button = New menu_button
            With menu_button
                .image = My.Resources.cancel_64
                AddHandler .Click, Sub()
                                       close_action()
                                   End Sub
                .tool_tip_text = localize("close")
            End With
            controls.Add(menu_button)

            ' Colors are copied from view_control when the menu is first built, so later color
            ' changes do not reach the menu.
            m = New popup_window.button_set(controls, view_control.BackColor, view_control.ForeColor)
            m.union_padding = New Padding(8)
        End If
        Return m
    End Function
    Private Sub view_control_context_menu_click(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles view_control.context_menu_click
        Dim menu As core.controls.popup_window = make_menu()

        If menu.Visible = False Then
            ' A click that arrives within 400 ms of the popup hiding leaves it hidden; e.g. hidden
            ' 300 ms ago gives no show, 500 ms ago shows it.
            If Now.Subtract(menu.hide_time).TotalMilliseconds > 400 Then
                menu.show()
            End If
        End If
    End Sub
    Sub show_message(text As String, Optional pause_time As Integer = 1000)
        ' The text rectangle is created once per form and reused, but its font is rescaled on
        ' every call from current_scale.Width.
        Static trect As New simple_text_rectangle(Control.DefaultFont, Color.FromArgb(&H80101010), Color.FromArgb(-1))
        trect.font = inter_font(28).scale(current_scale.Width)
        ' The rendered message is sized to the whole view control, placed in the center, and kept
        ' for pause_time milliseconds.
        Me.view_control.overlay_replace(trect.render(view_control.Size, text), ContentAlignment.MiddleCenter, pause_time)

    End Sub
    ''' <summary>
    ''' Must run after view_control exists, because register_sender attaches the actions to that
    ''' control's input.
    ''' </summary>
    Private Sub make_actions()
        actions.register_action("edit_action", Sub()
                                                  edit_action()
                                               End Sub, {Keys.Space}, Nothing, Nothing)
        actions.register_action("print_action", Sub()
                                                  print_action()
                                               End Sub, {Keys.ControlKey, Keys.P}, Nothing, Nothing)
        actions.register_action("copy_image_action", Sub()
                                                  copy_image_action()
                                               End Sub, {Keys.ControlKey, Keys.C}, Nothing, Nothing)
        ' Same action name is registered again with a second key combination, so both Ctrl+C and
        ' Ctrl+Insert copy.
        actions.register_action("copy_image_action", Sub()
                                                  copy_image_action()
                                               End Sub, {Keys.ControlKey, Keys.Insert}, Nothing, Nothing)
        actions.register_action("fullscreen", Sub()
                                                  view_control.fullscreen = Not view_control.fullscreen
                                               End Sub, {Keys.Oemtilde}, Nothing, Nothing)
        ' Escape first leaves fullscreen; only a press while already windowed closes the form.
        actions.register_action("escape", Sub()
                                                  If view_control.fullscreen Then
                                                      view_control.fullscreen = False
                                                  Else
                                                      Me.Close()
                                                  End If
                                               End Sub, {Keys.Escape}, Nothing, Nothing)
        actions.register_sender(view_control)

    End Sub
    Public Sub New()
        ' The view control is created before InitializeComponent and scaling is turned off, then
        ' it is docked to fill the form and given its colors before the actions are registered.
        view_control = New viewer_controls.bitmap_view With {.AutoScaleMode = AutoScaleMode.None}

        InitializeComponent()
        Me.Controls.Add(view_control)
        view_control.BackColor = Color.FromArgb(&HFF8323A3)
        view_control.ForeColor = Color.White

        view_control.Dock = DockStyle.Fill
        
        make_actions()
    End Sub
End Class
