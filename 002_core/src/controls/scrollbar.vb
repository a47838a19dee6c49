Namespace controls
''' <summary>
''' A flat scroll bar over a Single range. The thumb takes bar_size of the track; a click on the
''' track pages by large_change, the wheel steps by small_change, and dragging the thumb follows the
''' mouse. scroll is raised on every change, with is_code telling changes made by the program from
''' those made by the user.
''' </summary>
<ComponentModel.DefaultEvent("scroll")>
Public Class scrollbar
    Inherits Control

    ''' <summary>
    ''' Vertical is the only type. All the geometry below uses Height as the track length.
    ''' </summary>
    Public Enum scrollbar_type
        vertical
    End Enum

    Public Class scrollbar_event
        Inherits EventArgs
        Public ReadOnly is_code As Boolean
        Public Sub New(is_code As Boolean)
            Me.is_code = is_code
        End Sub
    End Class

    Public Event scroll(sender As Object, e As scrollbar_event)

    Private _value As Single = 0
    Private _minimum As Single = 0
    Private _maximum As Single = 1
    Private _bar_size As Single = 0.3
    ''' <summary>
    ''' A value of -1 means no drag is in progress. Otherwise it is the pixel distance from the
    ''' thumb's top to the point where the mouse grabbed it.
    ''' </summary>
    Private drag_offset As Integer = -1

    <ComponentModel.DefaultValue(scrollbar_type.vertical)>
    Public Property scroll_type As scrollbar_type = scrollbar_type.vertical
    <ComponentModel.DefaultValue(0.01F)>
    Public Property small_change As Single = 0.01
    <ComponentModel.DefaultValue(0.1F)>
    Public Property large_change As Single = 0.1

    Public Sub New()
        ' Double buffering and ResizeRedraw repaint the thumb cleanly on resize. Clearing
        ' Selectable keeps clicks from taking the focus.
        SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
        SetStyle(ControlStyles.Selectable, False)
    End Sub

    ''' <summary>
    ''' The share of the track the thumb takes, from 0 to 1.
    ''' </summary>
    <ComponentModel.DefaultValue(0.3F)>
    Public Property bar_size As Single
        Get
            Return _bar_size
        End Get
        Set(value As Single)
            ' The value is clamped to 0 to 1, so 1.5 is stored as 1 and -0.2 as 0.
            _bar_size = Math.Max(0, Math.Min(1, value))
            Invalidate()
        End Set
    End Property

    <ComponentModel.DefaultValue(0.0F)>
    Public Property minimum_value As Single
        Get
            Return _minimum
        End Get
        Set(value As Single)
            _minimum = value
            ' The current value is clamped again against the new bound. This may raise scroll with
            ' is_code True.
            change_value(_value, True)
        End Set
    End Property

    <ComponentModel.DefaultValue(1.0F)>
    Public Property maximum_value As Single
        Get
            Return _maximum
        End Get
        Set(value As Single)
            _maximum = value
            change_value(_value, True)
        End Set
    End Property

    ''' <summary>
    ''' Kept between minimum_value and maximum_value.
    ''' </summary>
    <ComponentModel.DefaultValue(0.0F)>
    Public Property value As Single
        Get
            Return _value
        End Get
        Set(value As Single)
            change_value(value, True)
        End Set
    End Property

    ''' <summary>
    ''' The value rounded to a whole number.
    ''' </summary>
    <ComponentModel.DefaultValue(0)>
    Public Property int_value As Integer
        Get
            Return CInt(Math.Round(_value))
        End Get
        Set(value As Integer)
            ' The Integer is widened to Single and then clamped like value.
            change_value(value, True)
        End Set
    End Property

    Private Sub change_value(new_value As Single, is_code As Boolean)
        new_value = Math.Max(_minimum, Math.Min(_maximum, new_value))
        ' Clamping comes first, so a value that clamps to the current one raises no scroll event.
        If new_value = _value Then Exit Sub
        _value = new_value
        Invalidate()
        RaiseEvent scroll(Me, New scrollbar_event(is_code))
    End Sub

    Private ReadOnly Property thumb_length As Integer
        Get
            ' The thumb never gets shorter than the bar's smaller side. With Height 200 and Width
            ' 12, bar_size 0.3 gives max(60, 12) = 60, and bar_size 0 gives 12.
            Return Math.Max(CInt(Height * _bar_size), Math.Min(Width, Height))
        End Get
    End Property

    Private ReadOnly Property thumb As Rectangle
        Get
            Dim range As Single = _maximum - _minimum
            ' A range of zero or less leaves the thumb at the top.
            Dim share As Single = If(range > 0, (_value - _minimum) / range, 0)
            ' With Height 200, a thumb length of 60 and value 0.5 on 0 to 1, the top is (200 - 60)
            ' * 0.5 = 70.
            Return New Rectangle(0, CInt((Height - thumb_length) * share), Width, thumb_length)
        End Get
    End Property

    Private Function value_at(thumb_top As Integer) As Single
        Dim free As Integer = Height - thumb_length
        If free <= 0 Then Return _minimum
        ' This is the inverse of thumb: a top of 70 with 140 free pixels gives 0.5. Tops outside
        ' the track are clamped later by change_value.
        Return _minimum + (_maximum - _minimum) * thumb_top / free
    End Function

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        e.Graphics.Clear(BackColor)
        If Enabled Then
            ' The thumb colour comes from extensions._color.increase with -64 when BackColor
            ' brightness is above 0.5, and with 64 otherwise. A disabled bar shows only the
            ' background.
            Using b As New SolidBrush(If(BackColor.GetBrightness > 0.5, extensions._color.increase(BackColor, -64), extensions._color.increase(BackColor, 64)))
                e.Graphics.FillRectangle(b, thumb)
            End Using
        End If
        MyBase.OnPaint(e)
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If e.Button <> MouseButtons.Left Then Exit Sub
        Dim t As Rectangle = thumb
        If t.Contains(e.Location) Then
            ' Keeping the grab offset stops the thumb from jumping so that its top sits under the
            ' cursor.
            drag_offset = e.Y - t.Top
        ElseIf e.Y < t.Top Then
            ' A click above the thumb pages the value down, and a click below pages it up.
            change_value(_value - large_change, False)
        Else
            change_value(_value + large_change, False)
        End If
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If drag_offset >= 0 Then change_value(value_at(e.Y - drag_offset), False)
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        drag_offset = -1
    End Sub

    Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
        MyBase.OnMouseWheel(e)
        ' Math.Sign makes each wheel message one small_change step, whatever its Delta. Rolling
        ' away from the user (positive Delta) lowers the value.
        change_value(_value - Math.Sign(e.Delta) * small_change, False)
    End Sub
End Class
End Namespace
