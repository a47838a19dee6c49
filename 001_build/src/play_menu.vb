' Builds the viewer's popup menu of navigation, file and copy buttons, and keeps those buttons in
' step with the file being shown. The constructor stores the owning form and then adds the
' controls returned by make_buttons. make_buttons passes each named control to setup_actions,
' which finds the entry with the same name in parent.actions, then attaches its click handler and
' tooltip. update_controls reads the active queue and the current file to fill the labels and the
' position counter and to enable buttons, and the copy sub-menu items follow the edit button.
' Option Compare Text makes string equality here case-insensitive.
Option Compare Text

Imports core

Public Class play_menu : Inherits controls.popup_window.button_set


    ''' <summary>
    ''' Opaque dark grey background and white foreground, passed to both the file sub-menu and the
    ''' copy sub-menu.
    ''' </summary>
    Public Shared menu_background = Color.FromArgb(&HFF202020) '#FF202020
    Public Shared menu_foreground = Color.White

#Region "Buttons"
    Public ReadOnly parent As MainForm

    ''' <summary>
    ''' Assigned only in make_buttons, so update_controls and OnVisibleChanged depend on the
    ''' constructor having run.
    ''' </summary>
    Public first, prew, play, [next], last As controls.button.sub_menu_holder_button
    Public label, right_label As controls.label

    Public file_porioerties, copy, file_key, edit, print, bookmarks, settings, about, delete, undo_last_operation As controls.button.sub_menu_holder_button

    ''' <summary>
    ''' Returns the top-level controls in flow order; the sub-menu items are not in the result but
    ''' hang off file_key and copy.
    ''' </summary>
    Private Function make_buttons() As List(Of Windows.Forms.Control)
        Dim _result As New List(Of Windows.Forms.Control)
#Region "Buttons"
        label = New controls.label With {.AutoSize = True}
        ' The path is read when the double-click happens, so Explorer selects whichever file is
        ' current at that moment.
        AddHandler label.DoubleClick, Sub() Call viewer_core.globals.run_command("explorer /select,""" & parent.view.file.path & """")
        right_label = New controls.label With {.AutoSize = True}

        ' new_line:=True starts the navigation row on a fresh line below the labels.
        first = New MenuButton.square(new_line:=True) With {.image = My.Resources.first_128, .Name = "first_file"}
        prew = New MenuButton.square With {.image = My.Resources.prew_128, .Name = "previous_file"}
        play = New MenuButton.square With {.image = My.Resources.play_128, .Name = "slide_show"}
        [next] = New MenuButton.square With {.image = My.Resources.next_128, .Name = "next_file"}
        last = New MenuButton.square With {.image = My.Resources.end_128, .Name = "last_file"}

        bookmarks = New MenuButton.small_square With {.image = My.Resources.bookmark_book_64, .Name = "bookmarks", .image_color_overlay = False, .triangle_shape = core.controls.button.triangle_direction.top}
        print = New MenuButton.small_square(new_line:=True) With {.image = My.Resources.print_64, .Name = "print", .content_padding = New Padding(7)}

        file_key = New MenuButton.small_square With {.image = My.Resources.file_key_64, .Name = "file_key", .content_padding = New Padding(7), .triangle_shape = core.controls.button.triangle_direction.top}
        ' Widens the 50-pixel small square to 62 pixels; copy gets the same widening below.
        file_key.Width += 12

        ' The list gathers the sub-menu's controls, and setup_actions runs on them before the menu
        ' is built so each item gets its action and tooltip.
        With New List(Of Windows.Forms.Control)
            undo_last_operation = New MenuButton.small_text With {.image = My.Resources.undo_64, .Name = "undo_last_operation"}
            undo_last_operation.Text = localize(undo_last_operation.Name)

            delete = New MenuButton.small_text With {.image = My.Resources.cancel_64, .Name = "delete"}
            delete.Text = localize(delete.Name)

            edit = New MenuButton.small_text With {.image = My.Resources.edit_64, .Name = "edit"}
            edit.Text = localize(edit.Name)

            .Add(New controls.label With {.Text = localize("file_menu_title"), .Font = [Font].scale(2), .AutoSize = True})

            .Add(edit)
            .Add(delete)
            .Add(undo_last_operation)

            setup_actions(.ToArray)
            file_key.sub_menu = New controls.popup_window.menu(.ToArray, menu_background, menu_foreground, True)
            file_key.sub_menu.union_padding = New Padding(10)
            file_key.sub_menu.content.Font = file_key.sub_menu.content.Font.scale(1.5)
        End With

        copy = New MenuButton.small_square With {.image = My.Resources.copy_64, .Name = "copy", .content_padding = New Padding(7), .triangle_shape = core.controls.button.triangle_direction.top}
        copy.Width += 12

        With New List(Of Windows.Forms.Control)
            .Add(New controls.label With {.Text = localize("copy_menu_title"), .Font = [Font].scale(2), .AutoSize = True})
            .Add(New controls.button.menu_text(localize("copy_file_menu"), True, False) With {.Name = "copy_file", .can_be_checked = False})
            .Add(New controls.button.menu_text(localize("copy_file_jpg_menu"), True, False) With {.Name = "copy_file_jpg", .can_be_checked = False})
            .Add(New controls.button.menu_text(localize("copy_path_menu"), True, False) With {.Name = "copy_path", .can_be_checked = False})
            .Add(New controls.button.menu_text(localize("copy_image_menu"), True, False) With {.Name = "copy_image", .can_be_checked = False})
            .Add(New controls.button.menu_text(localize("copy_crop_image_menu"), True, False) With {.Name = "copy_crop_image", .can_be_checked = False})

            setup_actions(.ToArray)
            ' Unlike file_key, which uses popup_window.menu, this sub-menu is a static_menu.
            copy.sub_menu = New controls.popup_window.static_menu(.ToArray, menu_background, menu_foreground, True)
            copy.sub_menu.union_padding = New Padding(10)
            copy.sub_menu.content.Font = copy.sub_menu.content.Font.scale(1.5)
        End With

        file_porioerties = New MenuButton.small_square With {.image = My.Resources.properties_64, .Name = "porioerties_file"}
        settings = New MenuButton.small_square(right_align:=True) With {.image = My.Resources.settings_64, .Name = "settings"}
        about = New MenuButton.small_square(right_align:=True) With {.image = My.Resources.info_64, .Name = "about"}
#End Region

        ' The order of these calls is the flow order in which the menu lays the controls out.
        _result.Add(label)
        _result.Add(right_label)
        _result.Add(first)
        _result.Add(prew)
        _result.Add(play)
        _result.Add([next])
        _result.Add(last)
        _result.Add(print)
        _result.Add(file_key)
        _result.Add(copy)
        _result.Add(file_porioerties)
        _result.Add(settings)
        _result.Add(about)

        ' Wires the top-level controls; the sub-menu items were wired separately inside their With
        ' blocks.
        setup_actions(_result)

        ' label starts its own line and right_label is right-aligned, so the counter sits on the
        ' same row as the name.
        content.Setflow_new_line(label, True)
        content.Setflow_right_align(right_label, True)

        ' Caps the name label so it and the counter fit within the five navigation buttons. For
        ' example, square buttons are 75 wide with zero horizontal margin, giving 375; a counter
        ' 60 wide leaves a maximum of 375 - 60 - 2 = 313.
        AddHandler right_label.TextChanged, Sub()
                                                Dim size As Size = right_label.GetPreferredSize(Drawing.Size.Empty)
                                                label.MaximumSize = New Size((first.Width + first.Margin.Horizontal) * 5 - size.Width - 2, 0)
                                            End Sub

        Return _result
    End Function

    ''' <summary>
    ''' Image menu button whose nested subclasses only change the size, padding, puff and overlay
    ''' set by the base constructor.
    ''' </summary>
    Public Class MenuButton : Inherits controls.button.menu_image
        Private Shared menu_small_button_size = New Size(50, 38)
        Private Shared menu_middle_button_size = New Size(75, 75)
        Private Shared menu_square_button_size = New Size(75, 75)
        Private Shared menu_small_square_button_size = New Size(50, 50)
        Private Shared menu_large_button_size = New Size(200, 150)

        ''' <summary>
        ''' Sets the large-size defaults; each subclass calls this first and then overwrites Size
        ''' and puff.
        ''' </summary>
        Public Sub New(Optional text As String = Nothing, Optional new_line As Boolean = False, Optional right_align As Boolean = False)
            MyBase.New(new_line, right_align, True)
            Me.Text = text
            Size = menu_large_button_size
            puff = 4
            content_padding = New Padding(5)
            content_align = Drawing.ContentAlignment.MiddleCenter
            Margin = New Padding(0, 2, 0, 0)
        End Sub

        Public Class middle : Inherits MenuButton
            Public Sub New(Optional text As String = Nothing, Optional new_line As Boolean = False, Optional right_align As Boolean = False)
                MyBase.New(text, new_line, right_align)
                Size = menu_middle_button_size
                puff = 3
            End Sub
        End Class

        Public Class small : Inherits MenuButton
            Public Sub New(Optional text As String = Nothing, Optional new_line As Boolean = False, Optional right_align As Boolean = False)
                MyBase.New(text, new_line, right_align)
                Size = menu_small_button_size
                puff = 2
            End Sub
        End Class

        Public Class square : Inherits MenuButton
            Public Sub New(Optional text As String = Nothing, Optional new_line As Boolean = False, Optional right_align As Boolean = False)
                MyBase.New(text, new_line, right_align)
                Size = menu_square_button_size
                content_padding = New Padding(12)
                puff = 4
                image_color_overlay = True
            End Sub
        End Class

        Public Class small_square : Inherits MenuButton
            Public Sub New(Optional text As String = Nothing, Optional new_line As Boolean = False, Optional right_align As Boolean = False)
                MyBase.New(text, new_line, right_align)
                Size = menu_small_square_button_size
                content_padding = New Padding(4)
                puff = 3
                image_color_overlay = True
            End Sub
        End Class

        ''' <summary>
        ''' Derives from menu_text rather than MenuButton, so it gets none of the base defaults and
        ''' sizes itself to its text.
        ''' </summary>
        Public Class small_text : Inherits controls.button.menu_text
            Public Sub New(Optional text As String = Nothing, Optional new_line As Boolean = False, Optional right_align As Boolean = False)
                MyBase.New(text, new_line, right_align)
                content_padding = New Padding(4)
                puff = 0
                image_color_overlay = True
                option_image_resize = False
                can_be_checked = False
                AutoSize = True
                image_text_padding = 8
                image_box_size = 32
            End Sub
        End Class
    End Class
#End Region

    ''' <summary>
    ''' For each control, the tooltip starts as the localized Name and is dropped if it equals the
    ''' control's Text. The shortcut is then appended after a blank line, or stands alone. For
    ''' example, tooltip "Delete" and Text "delete" compare equal, so the tooltip becomes just the
    ''' shortcut.
    ''' </summary>
    Private Sub setup_actions(controls As IEnumerable(Of Windows.Forms.Control))
        For Each control In controls
            Dim tool_tip_text As String = localize(control.Name)
            If tool_tip_text = control.Text Then tool_tip_text = Nothing
            Dim action = parent.actions.item(control.Name)

            Dim shortcut As String = Nothing
            If Not action Is Nothing Then
                shortcut = action.key_combination
                If TypeOf control Is controls.button Then
                    ' VB declares the For Each variable fresh on each pass, so each lambda
                    ' captures its own control and action.
                    AddHandler DirectCast(control, controls.button).Click, Sub() Call action.invoke(control)
                Else
                    AddHandler control.Click, Sub() Call action.invoke(control)
                End If
            End If

            If Not String.IsNullOrEmpty(shortcut) Then
                If String.IsNullOrEmpty(tool_tip_text) Then
                    tool_tip_text = shortcut
                Else
                    tool_tip_text &= vbLf & vbLf & shortcut
                End If
            End If

            ' Only controls.button instances show tooltips; labels get none even when they have a
            ' shortcut.
            If Not String.IsNullOrEmpty(tool_tip_text) Then
                If TypeOf control Is controls.button Then
                    DirectCast(control, controls.button).tool_tip_text = tool_tip_text
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Clears any minimum size on the name label when the menu hides.
    ''' </summary>
    Protected Overrides Sub OnVisibleChanged(e As EventArgs)
        MyBase.OnVisibleChanged(e)
        If Not Visible Then
            label.MinimumSize = Drawing.Size.Empty
        End If
    End Sub

    Public Sub update_controls()
        Dim file As viewer_core.file = parent.view.file
        ' Layout is suspended so the many text and Enabled changes cause a single relayout at
        ' ResumeLayout.
        content.SuspendLayout()
        If Not parent.active_queue Is Nothing AndAlso Not file Is Nothing Then
            Dim current As viewer_core.queue.store.element = file.parent

            Dim first_index As Integer = -1
            Dim last_index As Integer = -1
            ' Fallback count when the file has no parent element: use the store of the queue's
            ' current item, or the only store if there is exactly one.
            If Not parent.active_queue.current_item Is Nothing AndAlso Not parent.active_queue.current_item.parent Is Nothing Then
                last_index = parent.active_queue.current_item.parent.elements.Count - 1
            ElseIf parent.active_queue.stores.Count = 1 Then
                last_index = parent.active_queue.stores.First.elements.Count - 1
            End If

            Dim next_enable As Boolean = False
            Dim prev_enable As Boolean = False

            ' With a known element, the indices come from its siblings. If current is third of 10,
            ' first_index is 2 and last_index is 9, and the counter shows 3 and 10.
            If Not current Is Nothing Then
                With current.parent.elements
                    first_index = .IndexOf(current)
                    last_index = .Count - 1
                End With
                ' Asks the queue for one item after or before current, with the third argument
                ' False.
                next_enable = parent.active_queue.next_items(current, 1, False).Count > 0
                prev_enable = parent.active_queue.previous_items(current, 1, False).Count > 0

                right_label.Text = String.Format(resources.get_text("path_counter"), first_index + 1, last_index + 1)
                label.Text = current.parent.name & vbNewLine & file.file_info.name
            End If

            ' first_index stays -1 when current is Nothing, so with a single store of 5 both first
            ' and last stay enabled because -1 is neither 0 nor 4.
            first.Enabled = Not first_index = 0 AndAlso Not last_index < 0
            prew.Enabled = prev_enable
            last.Enabled = Not first_index = last_index AndAlso Not last_index < 0
            [next].Enabled = next_enable

            ' Playing needs either a next item or the loop setting.
            play.Enabled = [next].Enabled OrElse app.wview_c_app.settings.ss_loop
            play.pressed = play.Enabled AndAlso parent.slide_show.running
            ' A 75-wide play button with puff 4 gives 75 - 4 * 2 = 67.
            parent.slide_show.progress_grade = play.Width - play.puff * 2

            file_porioerties.Enabled = True
            edit.Enabled = True
            print.Enabled = True
            delete.Enabled = True
            ' Undo depends only on the shell, so both branches set it the same way.
            undo_last_operation.Enabled = viewer_core.IOS.shell.can_undo_last_operation
        Else
            label.Text = ""
            right_label.Text = ""
            first.Enabled = False
            prew.Enabled = False
            last.Enabled = False
            [next].Enabled = False
            play.checked = False
            play.Enabled = False
            file_porioerties.Enabled = False
            edit.Enabled = False
            print.Enabled = False
            delete.Enabled = False
            undo_last_operation.Enabled = viewer_core.IOS.shell.can_undo_last_operation
        End If

        ' Every copy action is enabled exactly when edit is, that is, when a file is shown in the
        ' active queue.
        For Each obj In copy.sub_menu.content.Controls
            If TypeOf obj Is controls.button Then DirectCast(obj, controls.button).Enabled = edit.Enabled
        Next

        content.ResumeLayout()
    End Sub

    ''' <summary>
    ''' parent is assigned before make_buttons runs because setup_actions looks up parent.actions
    ''' and the handlers read parent.
    ''' </summary>
    Public Sub New(parent As MainForm)
        MyBase.New()
        Me.parent = parent
        content.AddRange(make_buttons)
    End Sub
End Class
