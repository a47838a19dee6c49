''' <summary>
''' A user control for choosing a directory path, typed into a text box, picked through a folder
''' dialog, or chosen from a popup menu built from the common bookmarks tree. The holder's layout
''' handler sizes the text box to fill whatever width the two buttons leave. Every edit to the text
''' box, whether typed, from the dialog, from a bookmark or through the path property, is raised
''' again as this control's own TextChanged.
''' </summary>
Public Class path_selector

    Private Sub SelectPath_Click(sender As Object, e As EventArgs)
        If (FBD.ShowDialog = Windows.Forms.DialogResult.OK) Then
            path_text.Text = FBD.SelectedPath
        End If
    End Sub

    Private Sub holder_Paint(sender As Object, e As PaintEventArgs) Handles holder.Paint

    End Sub

    Private Sub holder_Layout(sender As Object, e As LayoutEventArgs) Handles holder.Layout
        ' Subtracts padding, both buttons with their margins and the text box's own margin, less
        ' one more pixel; e.g. width 300, padding 6, buttons 30+6 each, text margin 6 gives 215.
        path_text.MinimumSize = New Size( _
                                holder.Size.Width - _
                                holder.Padding.Horizontal - _
                                select_button.Width - _
                                select_button.Margin.Horizontal - _
                                open_bookmarks.Width - _
                                open_bookmarks.Margin.Horizontal - _
                                path_text.Margin.Horizontal - 1, _
                                0)
        ' Maximum width equals the minimum, pinning the width, while height is capped at the
        ' holder's display height.
        path_text.MaximumSize = New Size( _
                                path_text.MinimumSize.Width, _
                                holder.DisplayRectangle.Height)
    End Sub

    Private Sub open_bookmarks_Click(sender As Object, e As EventArgs) Handles open_bookmarks.Click
        ' The menu is rebuilt from the bookmarks root on each click, so it reflects the current
        ' tree.
        Dim selector = make_selector_menu(viewer_core.bookmarks.common.root)
        ' Keeps the toggle button checked only while the popup is visible.
        AddHandler selector.VisibleChanged, _
            Sub()
                open_bookmarks.checked = selector.Visible
            End Sub
        selector.show_down_up(open_bookmarks)
    End Sub

    ''' <summary>
    ''' Recursive: bookmark items become clickable entries, nodes become submenus, and items of any
    ''' other type are skipped.
    ''' </summary>
    Function make_selector_menu(ByVal root As viewer_core.bookmarks.node) As core.controls.popup_window.button_set

        ' lets make a selector
        Dim lst As List(Of Object) = root.items
        Dim menus As New List(Of Windows.Forms.Control)

        For Each v In lst
            If TypeOf v Is viewer_core.bookmarks.bookmark Then
                Dim b_as_book As viewer_core.bookmarks.bookmark = DirectCast(v, viewer_core.bookmarks.bookmark)
                Dim menu As New core.controls.button.menu_text(b_as_book.name, True, False)
                menu.image = My.Resources.folder_item_64
                ' The click handler assumes the entry's grandparent is a popup_window; any other
                ' parent chain makes the cast throw.
                AddHandler menu.Click, _
                    Sub()
                        ' A bookmark that is not an existing directory falls back to its parent
                        ' path, so a file path yields its containing folder.
                        If core.IOF.common.directory.exists(b_as_book.path) Then
                            path_text.Text = b_as_book.path
                        Else
                            Dim parent = core.IOF.common.path.get_parent(b_as_book.path)
                            path_text.Text = parent
                        End If
                        ' close it
                        DirectCast(menu.Parent.Parent, core.controls.popup_window).close_all()
                    End Sub
                menus.Add(menu)
            ElseIf TypeOf v Is viewer_core.bookmarks.node Then
                Dim b_as_node As viewer_core.bookmarks.node = DirectCast(v, viewer_core.bookmarks.node)
                Dim menu As New core.controls.button.menu_text(b_as_node.name, True, False)
                ' Recursion depth follows the depth of the bookmark tree.
                menu.sub_menu = make_selector_menu(b_as_node)
                menus.Add(menu)
            End If
        Next

        Dim cbuttons = New core.controls.popup_window.menu( _
                            menus.ToArray, _
                            BackColor, ForeColor, True)

        Return cbuttons
    End Function


    Private Sub open_bookmarks_Click_1(sender As Object, e As EventArgs)

    End Sub

    Public Property path As String
        Get
            Return path_text.Text
        End Get
        Set(value As String)
            path_text.Text = value
        End Set
    End Property

    Private Sub path_text_TextChanged(sender As Object, e As EventArgs) Handles path_text.TextChanged
        ' Forwarding lets users of this control watch path changes.
        Me.OnTextChanged(e)
    End Sub

    Private Sub select_button_click(sender As Object, e As EventArgs) Handles select_button.Click
        ' A cancelled dialog leaves the current text unchanged.
        If (FBD.ShowDialog = Windows.Forms.DialogResult.OK) Then
            path_text.Text = FBD.SelectedPath
        End If
    End Sub

    Private Sub open_bookmarks_Click_2(sender As Object, e As EventArgs) Handles open_bookmarks.Click

    End Sub

    Private Sub path_selector_Load(sender As Object, e As EventArgs) Handles Me.Load

    End Sub

    ''' <summary>
    ''' Each child is set enabled on every change; while this control is disabled, WinForms still
    ''' shows the children disabled through their parent.
    ''' </summary>
    Private Sub path_selector_EnabledChanged(sender As Object, e As EventArgs) Handles Me.EnabledChanged
        ' fix enabled statuses
        For Each c As Windows.Forms.Control In holder.Controls
            c.Enabled = True
        Next
    End Sub

    Private Sub path_selector_BackColorChanged(sender As Object, e As EventArgs) Handles Me.BackColorChanged
        ' Alpha is forced to 255, so a translucent back color is passed to both buttons as its
        ' opaque version.
        Dim color = Drawing.Color.FromArgb(255, BackColor)
        Me.open_bookmarks.redefine_parent_back_color = color
        Me.open_bookmarks.BackColor = color

        Me.select_button.redefine_parent_back_color = color
        Me.select_button.BackColor = color
    End Sub
End Class
