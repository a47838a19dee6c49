''' <summary>
''' The image view. An image_renderer places and draws the picture of a file (or of a lone bitmap)
''' into the fast_image_output surface, with the noise background, the caption text it lays out and
''' the overlays. Images come from the file's stack; the renderer registers the file with
''' viewer_core.buffer.manager and picks or resamples the copy the scale needs.
''' </summary>
Public Class bitmap_view
    Inherits UserControl

    ''' <summary>
    ''' Each zoom step multiplies or divides the scale by this factor.
    ''' </summary>
    Private Const zoom_step As Single = 1.25F

    Private WithEvents output As fast_image_output
    Private WithEvents renderer As image_renderer
    Private WithEvents image_stack As viewer_core.image.stack
    Private WithEvents fullscreen_hook As viewer_core.hook.fullscreen_form
    Private WithEvents overlay_timer As New Windows.Forms.Timer With {.Interval = 100}
    Private ReadOnly inertia As New inertia_driver
    Private ReadOnly paint_lock As New Object

    Private _file As viewer_core.file
    Private _auto_scale As Boolean = True
    Private _image_scale As Single = 1

    Public Event file_open(sender As bitmap_view, file As viewer_core.file)
    Public Event after_repaint(sender As bitmap_view, e As EventArgs)
    Public Event mouse_wheel_up As EventHandler
    Public Event mouse_wheel_down As EventHandler
    Public Event context_menu_click(sender As Object, e As MouseEventArgs)
    Public Event out_of_image_double_click As EventHandler
    Public Event out_of_image_mouse_move As MouseEventHandler

    Public Sub New()
        output = New fast_image_output With {.Dock = DockStyle.Fill}
        output.BeginInit()
        output.EndInit()
        Controls.Add(output)
    End Sub

#Region "properties"
    ''' <summary>
    ''' The drawing surface. Its size is the size the picture is laid out in.
    ''' </summary>
    <ComponentModel.Browsable(False)>
    Public ReadOnly Property image_box As Control
        Get
            Return output
        End Get
    End Property

    <ComponentModel.Browsable(False)>
    Public ReadOnly Property file As viewer_core.file
        Get
            Return _file
        End Get
    End Property

    ''' <summary>
    ''' The full image the renderer shows, not the resampled copy on screen.
    ''' </summary>
    <ComponentModel.Browsable(False)>
    Public ReadOnly Property display_image As viewer_core.image.universal
        Get
            Dim r = renderer
            If r Is Nothing Then Return Nothing
            Return r.image
        End Get
    End Property

    <ComponentModel.Category("Custom"), ComponentModel.DefaultValue(False)>
    Public Property additional_horizontal_gesture_image_panning As Boolean = False

    <ComponentModel.Category("Custom"), ComponentModel.DefaultValue(GetType(Control), Nothing)>
    Public Property gistorgam_control As Control

    <ComponentModel.Category("Custom"), ComponentModel.DefaultValue(GetType(Control), Nothing)>
    Public Property preview_control As Control

    Public Overrides Property AllowDrop As Boolean
        Get
            Return MyBase.AllowDrop
        End Get
        Set(value As Boolean)
            MyBase.AllowDrop = value
            output.AllowDrop = value
        End Set
    End Property

    ''' <summary>
    ''' On, the picture is fitted to the view (never enlarged). Off, it goes back to image_scale,
    ''' the last scale set by hand or by zooming.
    ''' </summary>
    <ComponentModel.Category("Custom"), ComponentModel.DefaultValue(True)>
    Public Property auto_scale As Boolean
        Get
            Return _auto_scale
        End Get
        Set(value As Boolean)
            _auto_scale = value
            Dim r = renderer
            If r Is Nothing Then Return
            If value Then r.scale = r.auto_scale() Else r.scale = _image_scale
            r.update()
            repaint()
        End Set
    End Property

    ''' <summary>
    ''' The scale on screen. Setting it keeps auto_scale as it is; with auto_scale on the value is
    ''' only stored for the moment auto_scale is switched off.
    ''' </summary>
    <ComponentModel.Category("Custom"), ComponentModel.DefaultValue(1.0F)>
    Public Property image_scale As Single
        Get
            Dim r = renderer
            If r Is Nothing Then Return _image_scale
            Return CSng(r.scale)
        End Get
        Set(value As Single)
            _image_scale = value
            Dim r = renderer
            If r Is Nothing OrElse _auto_scale Then Return
            r.scale = value
            r.update()
            repaint()
        End Set
    End Property

    <ComponentModel.Category("Custom"), ComponentModel.DefaultValue(False)>
    Public Property fullscreen As Boolean
        Get
            Return fullscreen_hook IsNot Nothing
        End Get
        Set(value As Boolean)
            If value = fullscreen Then Return
            If value Then
                fullscreen_hook = New viewer_core.hook.fullscreen_control(Me, False)
            Else
                Dim h = fullscreen_hook
                fullscreen_hook = Nothing
                h.close(False)
            End If
            layout_renderer()
            repaint()
        End Set
    End Property

    Private Sub fullscreen_hook_after_exit_fullscreen(sender As Object, e As EventArgs) Handles fullscreen_hook.after_exit_fullscreen
        fullscreen_hook = Nothing
    End Sub

    ''' <summary>
    ''' The part of the full image that is on screen now, at the image's own resolution.
    ''' </summary>
    <ComponentModel.Browsable(False)>
    Public ReadOnly Property visible_screen_crop As Bitmap
        Get
            Dim r = renderer
            If r Is Nothing OrElse Not viewer_core.image.extension.can_use(r.image) Then Return Nothing
            Dim img = r.image
            Dim on_screen As Rectangle = r.image_rect
            Dim shown As Rectangle = Rectangle.Intersect(on_screen, New Rectangle(Point.Empty, output.Size))
            If shown.Width <= 0 OrElse shown.Height <= 0 Then Return Nothing
            Dim kx As Single = CSng(img.width / on_screen.Width), ky As Single = CSng(img.height / on_screen.Height)
            Dim source As New RectangleF((shown.X - on_screen.X) * kx, (shown.Y - on_screen.Y) * ky, shown.Width * kx, shown.Height * ky)
            source.Intersect(New RectangleF(0, 0, img.width, img.height))
            Dim result As New Bitmap(Math.Max(1, CInt(source.Width)), Math.Max(1, CInt(source.Height)), Imaging.PixelFormat.Format32bppArgb)
            Using g = Graphics.FromImage(result)
                img.paint(source, result, New RectangleF(0, 0, result.Width, result.Height), g)
            End Using
            Return result
        End Get
    End Property
#End Region

#Region "open"
    ''' <summary>
    ''' Shows file. With load the view loads it in the background, the thumbnail first and then the
    ''' full image; otherwise the caller loads it. With raise_file_open, file_open is raised.
    ''' </summary>
    Public Sub open(file As viewer_core.file, load As Boolean, raise_file_open As Boolean)
        inertia.clear()
        _file = file
        image_stack = file.images
        show_renderer(New image_renderer(file))
        If load Then
            Threading.ThreadPool.QueueUserWorkItem(Sub()
                                             file.load_thumbnail()
                                             file.load(viewer_core.file.load_options.high_priority_full_load Or
                                                       viewer_core.file.load_options.check_buffer_before_full_load Or
                                                       viewer_core.file.load_options.check_buffer_after_full_load)
                                         End Sub)
        End If
        If raise_file_open Then RaiseEvent file_open(Me, file)
    End Sub

    Public Sub open(bitmap As Bitmap)
        open(New viewer_core.image.universal(bitmap))
    End Sub

    ''' <summary>
    ''' An image without a stack gets one of its own, so the renderer can keep resampled copies.
    ''' </summary>
    Public Sub open(image As viewer_core.image.universal)
        If image.parent Is Nothing Then
            Dim own_stack As New viewer_core.image.stack(Nothing)
            own_stack.add(image)
        End If
        inertia.clear()
        _file = Nothing
        image_stack = image.parent
        show_renderer(New image_renderer(image))
    End Sub

    Private Sub show_renderer(new_renderer As image_renderer)
        view_dimensions.replace_renderer(renderer, new_renderer)
        layout_renderer()
        If Not _auto_scale Then new_renderer.scale = _image_scale
        new_renderer.update()
        repaint()
    End Sub

    Private round_up() As viewer_core.file = New viewer_core.file(5) {}

    ''' <summary>
    ''' The neighbours of the shown file, row by row: top_left, top, top_right, left, center, right.
    ''' A horizontal swipe opens left or right.
    ''' </summary>
    Public Sub set_round_up(top_left As viewer_core.file, top As viewer_core.file, top_right As viewer_core.file,
                            left As viewer_core.file, center As viewer_core.file, right As viewer_core.file)
        round_up = {top_left, top, top_right, left, center, right}
    End Sub
#End Region

#Region "scale and rotation"
    Public Sub zoom_up()
        zoom(zoom_step)
    End Sub

    Public Sub zoom_down()
        zoom(1 / zoom_step)
    End Sub

    Private Sub zoom(factor As Single)
        Dim r = renderer
        If r Is Nothing Then Return
        _auto_scale = False
        r.scale = r.scale * factor
        _image_scale = CSng(r.scale)
        r.update()
        repaint()
    End Sub

    Public Sub rotate_right()
        rotate(RotateFlipType.Rotate90FlipNone)
    End Sub

    Public Sub rotate_left()
        rotate(RotateFlipType.Rotate270FlipNone)
    End Sub

    ''' <summary>
    ''' Every copy in the stack turns; a new renderer then takes the turned sizes.
    ''' </summary>
    Private Sub rotate(type As RotateFlipType)
        Dim s = image_stack
        If s Is Nothing OrElse s.count = 0 Then Return
        s.rotate(type)
        If _file IsNot Nothing Then
            show_renderer(New image_renderer(_file))
        Else
            show_renderer(New image_renderer(s.image))
        End If
    End Sub

    ''' <summary>
    ''' The control size that shows the whole picture at scale, captions included.
    ''' </summary>
    Public Function get_min_control_size_with_scale(scale As Single) As Size
        Dim r = renderer
        If r Is Nothing Then Return Drawing.Size.Empty
        layout_renderer()
        Dim picture As New Size(CInt(r.original_width * scale), CInt(r.original_height * scale))
        Return picture + (output.Size - r.image_place.Size)
    End Function
#End Region

#Region "animation"
    Public Function is_animation() As Boolean
        Dim r = renderer
        Return r IsNot Nothing AndAlso r.is_animation()
    End Function

    Public Function animation_loops() As Single
        Dim r = renderer
        If r Is Nothing Then Return 0
        Return r.animation_loops()
    End Function

    Public Function animation_lenght() As Integer
        Dim r = renderer
        If r Is Nothing Then Return 0
        Return r.animation_lenght()
    End Function
#End Region

#Region "paint"
    Private Function current_dpi_scale() As SizeF
        Dim f = TryCast(FindForm(), core.extensions.form_dpi_aware_per_monitor)
        If f IsNot Nothing Then Return f.current_scale
        Return New SizeF(1, 1)
    End Function

    ''' <summary>
    ''' Lays the captions and the picture out in the surface and refits the scale when auto_scale
    ''' is on. A new place keeps the picture's position (centred at first): the place itself
    ''' would carry over the on-screen offset of the old one.
    ''' </summary>
    Private Sub layout_renderer()
        Dim r = renderer
        If r Is Nothing OrElse output.Width <= 0 OrElse output.Height <= 0 Then Return
        Dim position As New image_renderer.imaging_view_params(r)
        r.update_image_place(output.Size, Font, fullscreen, current_dpi_scale)
        position.restore()
        If _auto_scale Then r.scale = r.auto_scale()
    End Sub

    ''' <summary>
    ''' Draws picture, captions and overlays into the surface's buffer and publishes it. Calls from
    ''' other threads are queued to the UI thread. Without a picture the background is noise.
    ''' </summary>
    Private Sub repaint()
        If IsDisposed Then Return
        If InvokeRequired Then
            BeginInvoke(New MethodInvoker(AddressOf repaint))
            Return
        End If
        SyncLock paint_lock
            Dim out = output.simple_paint()
            If out Is Nothing Then Return
            Dim r = renderer
            If r Is Nothing OrElse Not r.render(out, Font) Then
                noise.default_noise.fill(out.bitmap, New Rectangle(Point.Empty, out.size))
                If r IsNot Nothing Then r.render_text(out, Font)
            End If
            draw_overlays(out.graphics, New Rectangle(Point.Empty, out.size))
            out.paint()
        End SyncLock
        RaiseEvent after_repaint(Me, EventArgs.Empty)
    End Sub

    Private Sub output_query_redraw(sender As fast_image_output, width_change As Boolean, height_change As Boolean) Handles output.query_redraw
        layout_renderer()
        renderer?.update()
        repaint()
    End Sub

    Private Sub renderer_want_to_paint(sender As Object, e As EventArgs) Handles renderer.want_to_paint
        repaint()
    End Sub

    ''' <summary>
    ''' A new largest image may change the original size, so the fitted scale is computed again
    ''' before the renderer resamples.
    ''' </summary>
    Private Sub renderer_change_image(sender As Object, e As EventArgs) Handles renderer.change_image
        If _auto_scale Then
            Dim r = DirectCast(sender, image_renderer)
            r.scale = r.auto_scale()
        End If
    End Sub

    ''' <summary>
    ''' Copies added to the stack (for example by the preview conveyor) are used as soon as they
    ''' suit the scale better.
    ''' </summary>
    Private Sub image_stack_image_update(sender As Object, e As viewer_core.image.stack.image_stack_event_arguments) Handles image_stack.image_update
        renderer?.update_something()
    End Sub

    Protected Overrides Sub OnFontChanged(e As EventArgs)
        MyBase.OnFontChanged(e)
        layout_renderer()
        repaint()
    End Sub
#End Region

#Region "overlay"
    Private Class overlay
        Public image As Image
        Public align As ContentAlignment
        Public until As Date
    End Class

    Private ReadOnly overlays As New List(Of overlay)

    ''' <summary>
    ''' Shows image at align for ms milliseconds, in place of any overlay already at align.
    ''' </summary>
    Public Sub overlay_replace(image As Image, align As ContentAlignment, ms As Integer)
        SyncLock overlays
            overlays.RemoveAll(Function(o) o.align = align)
            If image IsNot Nothing Then overlays.Add(New overlay With {.image = image, .align = align, .until = Now.AddMilliseconds(ms)})
        End SyncLock
        overlay_timer.Start()
        repaint()
    End Sub

    Public Sub overlay_remove(image As Image)
        Dim removed As Integer
        SyncLock overlays
            removed = overlays.RemoveAll(Function(o) o.image Is image)
        End SyncLock
        If removed > 0 Then repaint()
    End Sub

    Private Sub overlay_timer_Tick(sender As Object, e As EventArgs) Handles overlay_timer.Tick
        Dim removed, left As Integer
        SyncLock overlays
            Dim time = Now
            removed = overlays.RemoveAll(Function(o) o.until <= time)
            left = overlays.Count
        End SyncLock
        If left = 0 Then overlay_timer.Stop()
        If removed > 0 Then repaint()
    End Sub

    Private Sub draw_overlays(g As Graphics, place As Rectangle)
        SyncLock overlays
            For Each o In overlays
                Dim location = core.extensions._size.get_aligned_location(o.image.Size, place, o.align)
                g.DrawImage(o.image, New Rectangle(location, o.image.Size))
            Next
        End SyncLock
    End Sub
#End Region

#Region "mouse and touch"
    Private panning As Boolean
    Private pan_last As Point
    Private pressed_out_of_image As Boolean

    Private Function is_in_image(location As Point) As Boolean
        Dim r = renderer
        Return r IsNot Nothing AndAlso r.image_rect.Contains(location)
    End Function

    ''' <summary>
    ''' A drag moves the picture only along the sides where it is larger than its place.
    ''' </summary>
    Private Function can_pan() As Boolean
        Dim r = renderer
        If r Is Nothing Then Return False
        Dim sz = r.front_size
        Return sz.Width > r.image_place.Width OrElse sz.Height > r.image_place.Height
    End Function

    Private Sub pan_by(delta As Point)
        Dim r = renderer
        If r Is Nothing Then Return
        Dim sz = r.front_size
        If sz.Width <= r.image_place.Width Then delta.X = 0
        If sz.Height <= r.image_place.Height Then delta.Y = 0
        If delta = Point.Empty Then Return
        r.move_offset(delta)
        repaint()
    End Sub

    Private Sub begin_pan(location As Point)
        inertia.clear()
        panning = True
        pan_last = location
        inertia.add(location)
    End Sub

    Private Sub continue_pan(location As Point)
        pan_by(location - pan_last)
        pan_last = location
        inertia.add(location)
    End Sub

    ''' <summary>
    ''' On release the picture glides on along the last movement and slows down.
    ''' </summary>
    Private Sub end_pan()
        panning = False
        inertia.run_inertia(Sub(p As Point)
                                pan_by(p - pan_last)
                                pan_last = p
                            End Sub)
    End Sub

    Private Sub output_MouseDown(sender As Object, e As MouseEventArgs) Handles output.MouseDown
        output.Focus()
        If e.Button <> Windows.Forms.MouseButtons.Left Then Return
        pressed_out_of_image = Not is_in_image(e.Location)
        If Not pressed_out_of_image AndAlso can_pan() Then begin_pan(e.Location)
    End Sub

    Private Sub output_MouseMove(sender As Object, e As MouseEventArgs) Handles output.MouseMove
        If panning Then
            continue_pan(e.Location)
        ElseIf pressed_out_of_image OrElse Not is_in_image(e.Location) Then
            RaiseEvent out_of_image_mouse_move(Me, e)
        End If
    End Sub

    Private Sub output_MouseUp(sender As Object, e As MouseEventArgs) Handles output.MouseUp
        If e.Button = Windows.Forms.MouseButtons.Left Then
            pressed_out_of_image = False
            If panning Then end_pan()
        ElseIf e.Button = Windows.Forms.MouseButtons.Right Then
            RaiseEvent context_menu_click(Me, e)
        End If
    End Sub

    Private Sub output_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles output.MouseDoubleClick
        If Not is_in_image(e.Location) Then RaiseEvent out_of_image_double_click(Me, EventArgs.Empty)
    End Sub

    Private Sub output_MouseWheel(sender As Object, e As MouseEventArgs) Handles output.MouseWheel
        If e.Delta > 0 Then
            RaiseEvent mouse_wheel_up(Me, EventArgs.Empty)
        ElseIf e.Delta < 0 Then
            RaiseEvent mouse_wheel_down(Me, EventArgs.Empty)
        End If
    End Sub

    Private gesture_distance As Integer
    Private gesture_last As Point
    Private swipe_x As Integer

    ''' <summary>
    ''' Zoom keeps the point between the fingers in place. Pan moves the picture; with
    ''' additional_horizontal_gesture_image_panning a horizontal pan over a picture that has no
    ''' horizontal room swipes to the left or right neighbour once it covers a quarter of the view.
    ''' </summary>
    Private Sub output_receive_gesture(sender As fast_image_output, gest As gesture.gesture.native_gest) Handles output.receive_gesture
        Dim r = renderer
        If r Is Nothing Then Return
        Dim is_begin As Boolean = (gest.flags And gesture.gesture.gesture_flags.begin) <> 0
        Select Case gest.id
            Case gesture.gesture.gesture_id.zoom
                If Not is_begin AndAlso gesture_distance > 0 AndAlso gest.distance > 0 Then
                    _auto_scale = False
                    r.scale(gest.location) = r.scale * gest.distance / gesture_distance
                    _image_scale = CSng(r.scale)
                    r.update()
                    repaint()
                End If
                gesture_distance = gest.distance
            Case gesture.gesture.gesture_id.pan
                If is_begin Then
                    swipe_x = 0
                Else
                    Dim delta As Point = gest.location - gesture_last
                    pan_by(delta)
                    If additional_horizontal_gesture_image_panning AndAlso r.front_size.Width <= r.image_place.Width Then swipe_x += delta.X
                End If
                gesture_last = gest.location
                If (gest.flags And gesture.gesture.gesture_flags.end) <> 0 AndAlso Math.Abs(swipe_x) > output.Width \ 4 Then
                    Dim target = If(swipe_x > 0, round_up(3), round_up(5))
                    swipe_x = 0
                    If target IsNot Nothing Then open(target, True, True)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' One finger drags the picture like the left mouse button.
    ''' </summary>
    Private Sub output_receive_touch(sender As fast_image_output, gest As gesture.gesture.touch_event_info) Handles output.receive_touch
        If gest.points.Count <> 1 Then Return
        Dim p = gest.points(0)
        Select Case p.state
            Case gesture.gesture.touch_state.down
                If is_in_image(p.location) AndAlso can_pan() Then begin_pan(p.location)
            Case gesture.gesture.touch_state.move
                If panning Then continue_pan(p.location)
            Case gesture.gesture.touch_state.up
                If panning Then end_pan()
        End Select
    End Sub
#End Region

#Region "input passed on"
    ' The surface covers the whole control and has the focus, so its keys and drops are raised as
    ' this control's own.
    ''' <summary>
    ''' Touch (or, before Windows 8.1, gestures) is asked for once the surface has its window.
    ''' </summary>
    Private Sub output_HandleCreated(sender As Object, e As EventArgs) Handles output.HandleCreated
        output.touch_enabled = True
    End Sub

    Private Sub output_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles output.PreviewKeyDown
        OnPreviewKeyDown(e)
    End Sub

    Private Sub output_KeyDown(sender As Object, e As KeyEventArgs) Handles output.KeyDown
        OnKeyDown(e)
    End Sub

    Private Sub output_KeyUp(sender As Object, e As KeyEventArgs) Handles output.KeyUp
        OnKeyUp(e)
    End Sub

    Private Sub output_LostFocus(sender As Object, e As EventArgs) Handles output.LostFocus
        OnLostFocus(e)
    End Sub

    Private Sub output_DragEnter(sender As Object, e As DragEventArgs) Handles output.DragEnter
        OnDragEnter(e)
    End Sub

    Private Sub output_DragOver(sender As Object, e As DragEventArgs) Handles output.DragOver
        OnDragOver(e)
    End Sub

    Private Sub output_DragDrop(sender As Object, e As DragEventArgs) Handles output.DragDrop
        OnDragDrop(e)
    End Sub

    Private Sub output_DragLeave(sender As Object, e As EventArgs) Handles output.DragLeave
        OnDragLeave(e)
    End Sub
#End Region

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            overlay_timer.Dispose()
            inertia.clear()
            If fullscreen Then fullscreen = False
            view_dimensions.replace_renderer(renderer, Nothing)
            image_stack = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
