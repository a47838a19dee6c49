' Implements an owner-drawn tooltip that paints and sizes tips for button controls itself, while
' other controls get the default look. Popup runs before Draw. It first sets or clears the
' drop-shadow class style on the tooltip window according to shadow, then sets the tip size from
' the measured text plus DPI-scaled padding. Draw then fills the tip with the button's back color,
' draws a border of scaled thickness in its fore color and centers the text inside. The window
' handle comes from ToolTip's non-public Handle property, read through reflection.
Imports core.extensions

Namespace controls
Public Class tool_tip : Inherits ToolTip
    <System.Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="GetClassLong")> _
    Public Shared Function GetClassLong(ByVal hWnd As IntPtr, _
        ByVal nIndex As Integer) As Integer
    End Function

    <System.Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="SetClassLong")> _
    Public Shared Function SetClassLong(ByVal hWnd As IntPtr, _
        ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer
    End Function

    Private Const CS_DROPSHADOW As Int32 = &H20000

    ''' <summary>
    ''' Each read creates a new tool_tip rather than returning a shared one.
    ''' </summary>
    Public Shared ReadOnly Property instance() As tool_tip
        Get
            Return New tool_tip
        End Get
    End Property

    ''' <summary>
    ''' Border and padding are in unscaled pixels and are multiplied by the screen's DPI scale in
    ''' both Popup and Draw.
    ''' </summary>
    Private border_width As Integer = 2
    Private padding_size As Integer = 4
    Private is_shadow As Boolean = False

    Public Sub New()
        MyBase.New()

        Me.Active = True
        Me.AutomaticDelay = 1000
        ' OwnerDraw must be on for the Draw handler to be raised at all.
        Me.OwnerDraw = True
    End Sub

    Public ReadOnly Property handle() As IntPtr
        Get
            ' If the property lookup finds nothing, the null-conditional yields Nothing and the
            ' handle returned is IntPtr.Zero.
            Dim pinfo As Object = GetType(ToolTip).GetProperty("Handle", System.Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)?.GetValue(Me, Nothing)
            If pinfo Is Nothing Then Return Nothing
            Return CType(pinfo, IntPtr)
        End Get
    End Property

    Public Property shadow() As Boolean
        Get
            Return is_shadow
        End Get
        Set(ByVal value As Boolean)
            is_shadow = value
        End Set
    End Property

    Private Sub tool_tip_Draw(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawToolTipEventArgs) Handles Me.Draw
        If TypeOf e.AssociatedControl Is button Then
            Dim button As button = CType(e.AssociatedControl, button)
            ' Only the horizontal scale factor is used, for both directions.
            Dim dpi_scale As Single = _gfx.dpi_scale(Screen.FromControl(button)).Width
            Dim font As Font = button.Font
            Dim tips_str As String = Me.GetToolTip(button)
            Dim padding_ As New Padding(CInt((padding_size + border_width) * dpi_scale))
            Dim str_measure As SizeF = button.measurement_graphics.MeasureString(tips_str, font)

            e.Graphics.Clear(button.BackColor)

            ' One pixel is taken off the width and height so the right and bottom border lines
            ' fall inside the bounds.
            Dim border_rect As New Rectangle(e.Bounds.Left, e.Bounds.Top, e.Bounds.Width - 1, e.Bounds.Height - 1)
            Using border_pen As New Pen(button.ForeColor)
                ' Draws one 1-pixel rectangle per scaled border pixel, shrinking inward each time;
                ' at scale 1.5 the loop runs from 1 to 3, giving three nested rectangles.
                For i As Single = 1 To CSng(border_width * dpi_scale)
                    e.Graphics.DrawRectangle(border_pen, border_rect)
                    border_rect.Inflate(-1, -1)
                Next
            End Using
            ' Leaves a one-pixel gap between the border and the text area.
            border_rect.Inflate(-1, -1)

            'print text
            e.Graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            Using text_brush As New SolidBrush(button.ForeColor)
                _gfx.print_text(e.Graphics, border_rect, StringAlignment.Center, StringAlignment.Center, tips_str, font, text_brush)
            End Using
        Else

            e.DrawBackground()
            e.DrawBorder()
            e.DrawText()
        End If
    End Sub

    Private Sub tool_tip_Popup(ByVal sender As Object, ByVal e As System.Windows.Forms.PopupEventArgs) Handles Me.Popup
        'shadow
        Dim handle_ As IntPtr = Me.handle
        If is_shadow Then
            ' The class style is read on every popup, and it is written back only when the shadow
            ' bit does not match the shadow setting.
            Dim cs As Integer = GetClassLong(handle_, -26)
            If (cs And CS_DROPSHADOW) = 0 Then
                cs = cs Or CS_DROPSHADOW
                SetClassLong(handle_, -26, cs)
            End If
        Else
            Dim cs As Integer = GetClassLong(handle_, -26)
            If (cs And CS_DROPSHADOW) <> 0 Then
                cs = cs And (Not CS_DROPSHADOW)
                SetClassLong(handle_, -26, cs)
            End If
        End If

        'size
        If TypeOf e.AssociatedControl Is button Then
            'calc the size of tool tip
            Dim button As button = CType(e.AssociatedControl, button)
            Dim dpi_scale As Single = _gfx.dpi_scale(Screen.FromControl(button)).Width
            Dim font As Font = button.Font
            Dim tips_str As String = Me.GetToolTip(button)
            Dim padding_ As New Padding(CInt((padding_size + border_width) * dpi_scale))
            Dim str_measure As SizeF = button.measurement_graphics.MeasureString(tips_str, font)

            ' The size is the text size plus padding on both sides; for 80x16 text at scale 1.0
            ' the padding is 4+2=6 per side, so the tip is 92x28.
            e.ToolTipSize = str_measure.ToSize + padding_.Size
        End If
    End Sub
End Class
End Namespace
