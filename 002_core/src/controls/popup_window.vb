Namespace controls
''' <summary>
''' A borderless window that pops up next to a control or a point and hides again when another
''' window takes the focus. Its controls live in content; union_padding is the margin around them.
''' A popup shown from a control inside another popup is its child (owner_popup): it hides with its
''' owner, and close_all hides the whole chain. Closing only hides, so a popup can be shown again.
''' </summary>
Public Class popup_window
    Inherits Form

    <Flags()>
    Public Enum popup_animation
        fade_open = 1
        top_down = 2
    End Enum

    Public ReadOnly content As New panel_toolbar With {.Dock = DockStyle.Fill, .Margin = New Padding(0)}
    Public owner_popup As popup_window
    Public animation_show As popup_animation = 0
    ''' <summary>
    ''' When the popup was last hidden (Date.MinValue before that).
    ''' </summary>
    Public hide_time As Date = Date.MinValue

    Private Shared ReadOnly shown_popups As New List(Of popup_window)

    Public Sub New()
        FormBorderStyle = FormBorderStyle.None
        ShowInTaskbar = False
        StartPosition = FormStartPosition.Manual
        TopMost = True
        KeyPreview = True
        Controls.Add(content)
    End Sub

    Public Property union_padding As Padding
        Get
            Return Padding
        End Get
        Set(value As Padding)
            Padding = value
        End Set
    End Property

    ''' <summary>
    ''' The outer size that fits the content and the padding.
    ''' </summary>
    Private Function fit_size() As Size
        Return content.GetPreferredSize(Size.Empty) + Padding.Size
    End Function

    ''' <summary>
    ''' Shows the popup where place puts it for its size, kept inside the working area of that
    ''' screen. The size is measured again once the popup is visible, because hidden children do not
    ''' count in the layout.
    ''' </summary>
    Private Sub show_at(place As Func(Of Size, Rectangle))
        If Not Visible Then
            Bounds = fit_to_screen(place(fit_size))
            If animation_show <> 0 Then animate(Bounds)
            MyBase.Show()
        End If
        Bounds = fit_to_screen(place(fit_size))
        Activate()
    End Sub

    Private Shared Function fit_to_screen(bounds As Rectangle) As Rectangle
        Dim area As Rectangle = Screen.GetWorkingArea(bounds)
        bounds.Width = Math.Min(bounds.Width, area.Width)
        bounds.Height = Math.Min(bounds.Height, area.Height)
        bounds.X = Math.Max(area.Left, Math.Min(bounds.X, area.Right - bounds.Width))
        bounds.Y = Math.Max(area.Top, Math.Min(bounds.Y, area.Bottom - bounds.Height))
        Return bounds
    End Function

    Private Sub animate(bounds As Rectangle)
        Dim steps As Integer = 8, i As Integer = 0
        If (animation_show And popup_animation.fade_open) <> 0 Then Opacity = 0
        If (animation_show And popup_animation.top_down) <> 0 Then Height = 1
        Dim t As New Timer With {.Interval = 15}
        AddHandler t.Tick, Sub()
                               i += 1
                               If (animation_show And popup_animation.fade_open) <> 0 Then Opacity = i / steps
                               If (animation_show And popup_animation.top_down) <> 0 Then Height = fit_size.Height * i \ steps
                               If i >= steps Then t.Dispose()
                           End Sub
        t.Start()
    End Sub

    ''' <summary>
    ''' The owner chain follows the popup the control lives in.
    ''' </summary>
    Private Function place_near(ctl As Control) As Rectangle
        owner_popup = TryCast(ctl.FindForm, popup_window)
        Return ctl.RectangleToScreen(ctl.ClientRectangle)
    End Function

    ''' <summary>
    ''' At the cursor.
    ''' </summary>
    Public Overloads Sub show()
        Dim p As Point = Cursor.Position
        show_at(Function(s) New Rectangle(p, s))
    End Sub

    ''' <summary>
    ''' Centred above the point: its bottom edge sits on the point.
    ''' </summary>
    Public Sub show_over(point As Point)
        show_at(Function(s) New Rectangle(point.X - s.Width \ 2, point.Y - s.Height, s.Width, s.Height))
    End Sub

    ''' <summary>
    ''' Below the control, or above it when the screen has no room below.
    ''' </summary>
    Public Sub show_down_up(ctl As Control)
        Dim r As Rectangle = place_near(ctl)
        show_at(Function(s)
                    Dim y As Integer = r.Bottom
                    If y + s.Height > Screen.GetWorkingArea(r).Bottom Then y = r.Top - s.Height
                    Return New Rectangle(r.Left, y, s.Width, s.Height)
                End Function)
    End Sub

    ''' <summary>
    ''' Above the control, or below it when the screen has no room above.
    ''' </summary>
    Public Sub show_up_down(ctl As Control)
        Dim r As Rectangle = place_near(ctl)
        show_at(Function(s)
                    Dim y As Integer = r.Top - s.Height
                    If y < Screen.GetWorkingArea(r).Top Then y = r.Bottom
                    Return New Rectangle(r.Left, y, s.Width, s.Height)
                End Function)
    End Sub

    ''' <summary>
    ''' Right of the control, or left of it when the screen has no room on the right.
    ''' </summary>
    Public Sub show_right_left(ctl As Control)
        Dim r As Rectangle = place_near(ctl)
        show_at(Function(s)
                    Dim x As Integer = r.Right
                    If x + s.Width > Screen.GetWorkingArea(r).Right Then x = r.Left - s.Width
                    Return New Rectangle(x, r.Top, s.Width, s.Height)
                End Function)
    End Sub

    ''' <summary>
    ''' Left of the control, or right of it when the screen has no room on the left.
    ''' </summary>
    Public Sub show_left_right(ctl As Control)
        Dim r As Rectangle = place_near(ctl)
        show_at(Function(s)
                    Dim x As Integer = r.Left - s.Width
                    If x < Screen.GetWorkingArea(r).Left Then x = r.Right
                    Return New Rectangle(x, r.Top, s.Width, s.Height)
                End Function)
    End Sub

    ''' <summary>
    ''' Hides this popup and every owner up the chain (children hide with them).
    ''' </summary>
    Public Sub close_all()
        Dim p As popup_window = Me
        Do While p IsNot Nothing
            p.Hide()
            p = p.owner_popup
        Loop
    End Sub

    Private Function is_owner_of(popup As popup_window) As Boolean
        Do While popup IsNot Nothing
            If popup Is Me Then Return True
            popup = popup.owner_popup
        Loop
        Return False
    End Function

    Protected Overrides Sub OnVisibleChanged(e As EventArgs)
        SyncLock shown_popups
            If Visible Then
                shown_popups.Add(Me)
            Else
                shown_popups.Remove(Me)
                hide_time = Now
            End If
        End SyncLock
        If Not Visible Then
            ' Children hide with their owner.
            For Each p In shown_popups.ToArray
                If p.owner_popup Is Me Then p.Hide()
            Next
        End If
        MyBase.OnVisibleChanged(e)
    End Sub

    ''' <summary>
    ''' Losing the focus to an own child keeps the popup; to an owner it hides this branch; to any
    ''' other window it hides the whole chain.
    ''' </summary>
    Protected Overrides Sub OnDeactivate(e As EventArgs)
        MyBase.OnDeactivate(e)
        BeginInvoke(Sub()
                        Dim active As popup_window = TryCast(Form.ActiveForm, popup_window)
                        If active IsNot Nothing AndAlso is_owner_of(active) Then Exit Sub
                        If active IsNot Nothing AndAlso active.is_owner_of(Me) Then
                            Hide()
                        Else
                            close_all()
                        End If
                    End Sub)
    End Sub

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        If e.KeyCode = Keys.Escape Then Hide()
        MyBase.OnKeyDown(e)
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        If e.CloseReason = CloseReason.UserClosing OrElse e.CloseReason = CloseReason.None Then
            e.Cancel = True
            Hide()
        End If
        MyBase.OnFormClosing(e)
    End Sub

    ''' <summary>
    ''' A popup holding the given controls, in the given colours; with vertical each control starts
    ''' its own row.
    ''' </summary>
    Public Class button_set
        Inherits popup_window

        Public Sub New()
        End Sub

        Public Sub New(controls As IEnumerable(Of Control), back As Color, fore As Color, Optional vertical As Boolean = False)
            BackColor = back
            ForeColor = fore
            content.SuspendLayout()
            For Each c As Control In controls
                content.Controls.Add(c)
                If vertical Then content.Setflow_new_line(c, True)
            Next
            content.ResumeLayout()
        End Sub
    End Class

    ''' <summary>
    ''' A button_set that hides its whole chain once one of its buttons is clicked.
    ''' </summary>
    Public Class menu
        Inherits button_set

        Public Sub New(controls As IEnumerable(Of Control), back As Color, fore As Color, Optional vertical As Boolean = False)
            MyBase.New(controls, back, fore, vertical)
            For Each c As Control In content.Controls
                If TypeOf c Is button Then AddHandler c.Click, AddressOf item_click
            Next
        End Sub

        Private Sub item_click(sender As Object, e As EventArgs)
            close_all()
        End Sub
    End Class

    ''' <summary>
    ''' A menu that stays open when its buttons are clicked.
    ''' </summary>
    Public Class static_menu
        Inherits button_set

        Public Sub New(controls As IEnumerable(Of Control), back As Color, fore As Color, Optional vertical As Boolean = False)
            MyBase.New(controls, back, fore, vertical)
        End Sub
    End Class
End Class
End Namespace
