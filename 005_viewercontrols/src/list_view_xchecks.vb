' Shows list items with a red cross image on checked rows instead of a plain check mark, and draws
' checked rows with faded text. The two cross bitmaps are sized to the check area when the control
' is built and are only tinted when the back color changes. print_item paints one row per call:
' background, separator lines, name and value text, then the cross. It returns the row height, so
' a caller can stack rows.
Imports core.extensions
Imports viewer_core
Public Class list_view_xchecks
    Inherits list_view_checks
    ''' <summary>
    ''' The plain cross is for normal and hover rows; the second is drawn only on the selected row.
    ''' </summary>
    Private x_image As Bitmap, selected_x_image As Bitmap
    Public Sub New()
        MyBase.New()
        ' Both bitmaps start as the same resource scaled to the check size; they get their colors
        ' only in OnBackColorChanged.
        x_image = New Bitmap(My.Resources.cancel_64, check_source_rectangle.Size)
        selected_x_image = New Bitmap(My.Resources.cancel_64, check_source_rectangle.Size)
    End Sub
    ''' <summary>
    ''' The item's checked flag is flipped only when from_code is True; the result is True either
    ''' way.
    ''' </summary>
    Protected Overrides Function invert_item_checked(itm As item, Optional from_code As Boolean = True) As Boolean
        If from_code Then itm.checked = Not itm.checked
        Return True
    End Function
    Protected Overrides Sub OnBackColorChanged(e As EventArgs)
        MyBase.OnBackColorChanged(e)
        _gfx.overlay_color(x_image, Color.Red)
        ' The selected cross is red faded toward the back color by 50, so it stands out less on
        ' the selected row.
        _gfx.overlay_color(selected_x_image, _color.fade(Color.Red, BackColor, 50))
    End Sub
#Region "Printing items"

    Protected Overrides Function print_item(g As Graphics, itm As item, width As Integer, at_y As Integer, state As item_state) As Integer
        Dim cback As SolidBrush = colors.item_back, cpen As Pen = colors.item_sub_line
        Dim ctext As Color, bt As Color
        itm.set_y(at_y)
        Dim ih As Integer = itm.height
        Select Case state
            Case item_state.Normal
                ctext = colors.item_text : bt = colors.item_value
                If itm.click_action IsNot Nothing Then bt = colors.item_value_action
                If itm.checked Then
                    ' A checked row fades its text toward the row background by 100, and its value
                    ' uses the same faded color.
                    ctext = _color.fade(ctext, cback.Color, 100) : bt = ctext
                ElseIf alter_colors Then
                    ' With alternating colors on, rows whose in_group_index is odd get the
                    ' alternate background.
                    If itm.in_group_index Mod 2 = 1 Then cback = colors.item_alter_back
                End If
            Case item_state.MouseHover
                cback = colors.item_hover_back : ctext = colors.item_text : bt = colors.item_value

            Case item_state.Selected
                cback = colors.item_selected_back
                ctext = colors.item_selected_text
                If itm.checked Then ctext = _color.fade(colors.item_selected_text, cback.Color, 100) Else ctext = colors.item_selected_text
                bt = ctext
        End Select
        With g
            .FillRectangle(cback, New Rectangle(0, at_y, width, ih))
            .DrawLine(cpen, 0, at_y + ih - 1, width, at_y + ih - 1)
            ' This vertical separator sits 2 pixels left of the name column's right edge.
            .DrawLine(cpen, itm.view_name_rect.Right - 2, at_y, itm.view_name_rect.Right - 2, at_y + ih - 1)

            ' The item is moved down 1 pixel while its text is drawn, and moved back at 60 so the
            ' check rectangle uses the true row top.
            itm.set_y(at_y + 1)
            TextRenderer.DrawText(g, itm.name, Font, itm.view_name_rect, ctext, cback.Color, TextFormatFlags.ExpandTabs Or TextFormatFlags.NoPrefix Or TextFormatFlags.WordBreak)
            ' Only the value cell of a selected row is recolored, because the row background was
            ' already filled with the earlier brush.
            If state = item_state.Selected AndAlso Not String.IsNullOrEmpty(itm.compare_value) Then
                Select Case itm.compare_value.CompareTo(itm.value)
                    Case -1 : cback = colors.item_selected_value_up_back
                    Case 1 : cback = colors.item_selected_value_down_back
                End Select
            End If
            TextRenderer.DrawText(g, itm.value, Font, itm.view_value_rect, bt, cback.Color, TextFormatFlags.ExpandTabs Or TextFormatFlags.NoPrefix Or TextFormatFlags.WordBreak)
            itm.set_y(at_y)
            If itm.checked Then
                If state = item_state.Selected Then
                    ' The cross is placed at the check rectangle's corner, offset by the check
                    ' source rectangle's location.
                    .DrawImageUnscaled(selected_x_image, itm.view_check_rect.Location + check_source_rectangle.Location)
                Else
                    .DrawImageUnscaled(x_image, itm.view_check_rect.Location + check_source_rectangle.Location)
                End If
            End If
        End With
        Return ih
    End Function
#End Region
End Class
