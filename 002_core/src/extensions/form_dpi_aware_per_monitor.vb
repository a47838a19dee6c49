' A Windows Forms base form that rescales itself and its controls when moved between monitors of
' different DPI, keeping the scale applied so far in current_scale. The constructor turns off the
' framework's own autoscaling, and the shadowed AutoScaleMode keeps designer settings from
' switching it back on. OnHandleCreated does the first scaling and positioning, WndProc handles
' later DPI changes, and both compute factors relative to current_scale, which sub_scale and
' ScaleControl update. restore_bounds reads and writes a private Form field through reflection.
Imports System.ComponentModel
Imports core.app

Namespace extensions
Public Class form_dpi_aware_per_monitor
    Inherits Windows.Forms.Form

    ''' <summary>
    ''' Factors are computed as target scale divided by this value, so it must hold the scale
    ''' already applied; for example moving from 1.5 back to 1.0 gives 0.667.
    ''' </summary>
    Public current_scale As SizeF = New SizeF(1.0F, 1.0F)
    Private Declare Function EnableNonClientDpiScaling Lib "user32.dll" (ByVal hwnd As IntPtr) As IntPtr
    ''' <summary>
    ''' Checked once per type, so the call is only made where the export exists.
    ''' </summary>
    Private Shared has_EnableNonClientDpiScaling As Boolean = _win_api.is_api_present("user32.dll", "EnableNonClientDpiScaling")

    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Overloads Property AutoScaleMode() As AutoScaleMode
        Get
            ' The getter always reports Dpi and the setter ignores its value, while the real base
            ' mode stays None.
            Return Windows.Forms.AutoScaleMode.Dpi
        End Get
        Set(value As AutoScaleMode)
        End Set
    End Property

    Public Sub New()
        MyBase.AutoScaleMode = Windows.Forms.AutoScaleMode.None
    End Sub

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        If m.Msg = 129 AndAlso has_EnableNonClientDpiScaling Then
            EnableNonClientDpiScaling(m.HWnd)
            MyBase.WndProc(m)
        ElseIf m.Msg = 736 Then
            ' The rectangle arrives with right and bottom in Width and Height, so subtracting X
            ' and Y gives the size, e.g. (100, 50, 900, 650) becomes 800×600.
            Dim newDpiRect = CType(m.GetLParam(GetType(Rectangle)), Rectangle)
            newDpiRect.Width -= newDpiRect.X
            newDpiRect.Height -= newDpiRect.Y
            Dim new_scale = _gfx.dpi_scale(newDpiRect)
            Dim x_scale As Single = new_scale.Width / current_scale.Width
            Dim y_scale As Single = new_scale.Height / current_scale.Height
            If x_scale <> 1.0F OrElse y_scale <> 1.0F Then
                If Me.Visible Then
                    globals.send_message(Me.Handle, 11, IntPtr.Zero, IntPtr.Zero)

                    _control.suspend_all_layout(Me)
                    'Scale let auto-increase minimize bounds and after form reopening start position will be incorrect so fix new bounds
                ElseIf StartPosition = System.Windows.Forms.FormStartPosition.CenterParent Or StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen Then
                    ' A hidden centred form is shifted by half the size change so its centre stays
                    ' put; growing by 200×100 moves it by (-100, -50).
                    newDpiRect.Location -= _size.divide(newDpiRect.Size - Bounds.Size, 2.0F)
                End If

                Dim factor = New SizeF(x_scale, y_scale)
                ' Bounds are set after scaling so the suggested rectangle wins over any size the
                ' scaling produced.
                _form.view_params_scale(Me, factor)
                sub_scale(factor)
                _control.scale_font(Me, y_scale)

                Bounds = newDpiRect

                If Me.Visible Then
                    _control.resume_all_layout(Me, True)
                    globals.send_message(Me.Handle, 11, New IntPtr(-1), IntPtr.Zero)
                End If
                Me.Refresh()
            End If

            ' A zero result marks the message handled, and the base procedure is not called for
            ' it.
            m.Result = IntPtr.Zero
        Else
            MyBase.WndProc(m)
        End If
    End Sub

    ''' <summary>
    ''' Overridable so derived forms can scale extra elements; the base version scales each direct
    ''' child control.
    ''' </summary>
    Protected Overridable Sub sub_scale(factor As SizeF)
        _size.scale(current_scale, factor)
        For Each c As Control In Me.Controls
            c.Scale(factor)
        Next
    End Sub

    Protected Overrides Sub ScaleControl(factor As SizeF, specified As BoundsSpecified)
        ' Updates current_scale only when the size part is scaled, which covers the Scale calls in
        ' OnHandleCreated.
        If specified And BoundsSpecified.Size Then _size.scale(current_scale, factor)
        MyBase.ScaleControl(factor, specified)
    End Sub

    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        MyBase.OnHandleCreated(e)
        If DesignMode Then Exit Sub

        ' The size before scaling is used in the Manual case to shift Location by half the growth,
        ' e.g. 400×300 growing to 600×450 moves by (-100, -75).
        Dim desktop_size As Size = Size
        If _gfx.dpi_awareness(IntPtr.Zero) = _gfx.PROCESS_DPI_AWARENESS.PROCESS_PER_MONITOR_DPI_AWARE Then
            Dim startLocation = Location 'strange bug with win8 - form growing after initialisation down/right side
            globals.set_window_pos(Handle, IntPtr.Zero, 0, 0, 0, 0,
                               globals.set_window_pos_flags.IgnoreResize Or globals.set_window_pos_flags.IgnoreZOrder Or globals.set_window_pos_flags.DoNotChangeOwnerZOrder Or globals.set_window_pos_flags.DoNotRedraw Or globals.set_window_pos_flags.DoNotSendChangingEvent Or globals.set_window_pos_flags.DoNotCopyBits Or globals.set_window_pos_flags.DoNotActivate)
            _control.scale_font(Me, _gfx.dpiY_scale * current_scale.Height)

            ' Target scale for the monitor holding the window, turned into an incremental factor
            ' as in WndProc.
            Dim closest_scale As SizeF = _gfx.dpi_scale(Handle)
            Dim x_scale As Single = closest_scale.Width / current_scale.Width
            Dim y_scale As Single = closest_scale.Height / current_scale.Height

            If x_scale <> 1.0F OrElse y_scale <> 1.0F Then
                SuspendLayout()
                Scale(New SizeF(x_scale, y_scale))
                _control.scale_font(Me, x_scale)

                ResumeLayout()
            End If
            If StartPosition = System.Windows.Forms.FormStartPosition.WindowsDefaultLocation OrElse StartPosition = System.Windows.Forms.FormStartPosition.WindowsDefaultBounds Then Location = startLocation
        Else
            SuspendLayout()
            ' Without per-monitor awareness the form is scaled once to the system DPI.
            Scale(New SizeF(_gfx.scale_to_system_dpi, _gfx.scale_to_system_dpi))
            ResumeLayout()
        End If

        Select Case StartPosition
            Case System.Windows.Forms.FormStartPosition.CenterScreen
                CenterToScreen()
            Case System.Windows.Forms.FormStartPosition.CenterParent
                CenterToParent()
            Case Else  '.Manual
                Location += CType(New Point((desktop_size.Width - Width) \ 2, (desktop_size.Height - Height) \ 2), Size)
                _form.set_form_bounds(Me, New Rectangle)
        End Select
    End Sub

    ''' <summary>
    ''' The field is looked up once per type; when its value is Nothing the getter returns an empty
    ''' Rectangle.
    ''' </summary>
    Private Shared _restore_bounds As System.Reflection.FieldInfo = GetType(System.Windows.Forms.Form).GetField("restoredWindowBounds", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
    Public Property restore_bounds() As Rectangle
        Get
            Dim temp As Object = _restore_bounds.GetValue(Me)
            If temp Is Nothing Then Return Nothing
            Return CType(temp, Rectangle)
        End Get
        Set(value As Rectangle)
            _restore_bounds.SetValue(Me, value)
        End Set
    End Property
End Class
End Namespace
