' Holds one image, either the current image of a file's image stack or a given stack image, and
' tracks its zoom scale and a normalized center position inside a viewport rectangle. For each
' paint it picks a suitably sized copy from the stack, maps the visible screen area back to source
' pixels, and draws it with overlay text into a back buffer. update_image_place must run before
' rendering, because it sets without_text_place and image_place, which the text bands and every
' position calculation read. Stack events and update() feed new images; a background function
' requests resampled copies and raises want_to_paint. Animated images advance through a Stopwatch
' and a 1 ms timer. Shared state is guarded by locks on Me and on the image object.
Imports core.extensions
Imports viewer_core.image
Imports r = System.Drawing.Rectangle
Imports pf = System.Drawing.PointF
Imports sf = System.Drawing.SizeF
Imports s = System.Drawing.Size
Imports p = System.Drawing.Point
Imports System.Threading

Friend Class image_renderer
    Implements IDisposable

    ''' <summary>
    ''' Strings drawn around and inside the image area by render_text; need_smart_wrap is set by
    ''' update_image_place, and image_view_info by the scale setter.
    ''' </summary>
    Public Structure over_text
        Public top As String
        Public black_top As String
        Public right As String
        Public left As String
        Public bottom As String

        Public in_image_top As String
        Public in_image_left As String
        Public in_image_right As String
        Public in_image_bottom As String

        Public need_smart_wrap As Boolean
        Public image_view_info As String

        ''' <summary>
        ''' Builds the bottom band text. An empty bottom yields the info alone, smart wrap puts the
        ''' info on its own line, and otherwise the two are joined by the separator, e.g. "a.jpg"
        ''' and "X" become "a.jpg    X".
        ''' </summary>
        Friend Function formated_bottom() As String
            Dim r = bottom
            If String.IsNullOrEmpty(r) Then
                r = image_view_info
            ElseIf need_smart_wrap Then
                r = r & vbCrLf & image_view_info
            Else
                r = r & view_separator & image_view_info
            End If
            Return r
        End Function
    End Structure

    ''' <summary>
    ''' Snapshot of a renderer's scale and center position. restore writes _scale straight into the
    ''' field, bypassing the scale setter's clamping, center recalculation, reset_select and info
    ''' update; the center values go through the clamping properties.
    ''' </summary>
    Public Class imaging_view_params
        Public scale As Double
        Public center_pos_x As Single
        Public center_pos_y As Single

        Public ReadOnly over As image_renderer

        Public Sub New(vpp As image_renderer)
            scale = vpp._scale
            center_pos_x = vpp.center_pos_x
            center_pos_y = vpp.center_pos_y
            over = vpp
        End Sub

        Public Function restore() As Boolean
            With over
                ' The comparison runs before the assignments, so the result tells whether
                ' restoring actually changed anything.
                restore = ._scale <> scale OrElse
                          .center_pos_x <> center_pos_x OrElse
                          .center_pos_y <> center_pos_y

                ._scale = scale
                .center_pos_x = center_pos_x
                .center_pos_y = center_pos_y
            End With
        End Function
    End Class

    ''' <summary>
    ''' Four spaces, used between the parts of the bottom text and the EXIF values.
    ''' </summary>
    Private Const view_separator As String = "    "
    ''' <summary>
    ''' The panning margin is image_place.Width divided by this, e.g. a 1000 px wide place gives a
    ''' 50 px margin before clamping.
    ''' </summary>
    Private Const border_is_part_of_width As Integer = 20
    Event want_to_paint As EventHandler
    Event change_image As EventHandler
    Public ReadOnly file As viewer_core.file
    ''' <summary>
    ''' balance_value clamps scale to the range 0.01 to 100.
    ''' </summary>
    Private Const scale_minimum As Double = 0.01
    Private Const scale_maximum As Integer = 100
    ''' <summary>
    ''' Lower limit for the panning margin in pixels; the upper limit is half the place width.
    ''' </summary>
    Private Shared min_out_of_image_border As Integer = 25
    ''' <summary>
    ''' Shared by all renderers: while True no new resampled images are made, and choose_image falls
    ''' back to existing smaller copies.
    ''' </summary>
    Public Shared resize_block As Boolean = False
    ''' <summary>
    ''' Used only to measure strings in update_image_place; it is never drawn on.
    ''' </summary>
    Private Shared measure_gfx As Graphics = core.extensions._gfx.create_measurement_graphics()

    Public Sub New(file As viewer_core.file)
        Me.file = file
        _stack = file.images

        ' Registers this renderer with the buffer manager under the file; Dispose removes it
        ' again.
        viewer_core.buffer.manager.push(Me, {file}, Integer.MaxValue, Integer.MaxValue)

        With file
            ' The original size is taken only when the property check passes; otherwise both stay
            ' 0 and update_image later adopts the image's own size through its <= 0 branch.
            If .properties.check(True) Then
                original_width = .originalWidth
                original_height = .originalHeight
            End If
        End With

        overlay_text = mk_text(file)

        ' An empty stack leaves _img unset until maximum_size_image_update delivers an image.
        If _stack.count > 0 Then
            update_image(_stack.image)
        End If
    End Sub

    ''' <summary>
    ''' Builds a renderer directly from a stack image: file stays Nothing, no overlay text is built,
    ''' and the originals start at 0, so update_image adopts the image size.
    ''' </summary>
    Public Sub New(image As viewer_core.image.universal)
        _stack = image.parent
        update_image(image)
    End Sub

#Region "move to marge"
    ''' <summary>
    ''' Extra margin in pixels by which the image may be panned past the viewport edge; recomputed
    ''' whenever image_place is set.
    ''' </summary>
    Private out_of_image_border_x, out_of_image_border_y As Integer
    Private _img As viewer_core.image.universal
    ''' <summary>
    ''' Declared WithEvents so the maximum_size_image_update and image_remove handlers below attach
    ''' to it; clear sets it to Nothing, which detaches them.
    ''' </summary>
    Private WithEvents _stack As viewer_core.image.stack
#End Region

    Public ReadOnly Property image As viewer_core.image.universal
        Get
            Return _img
        End Get
    End Property

    ''' <summary>
    ''' The image accepted by the last selection, possibly replaced by a select_drawing_image
    ''' handler, and Nothing when a handler cancelled.
    ''' </summary>
    Public ReadOnly Property rendered_image As viewer_core.image.universal
        Get
            Return after_select_image
        End Get
    End Property

#Region "render"
    ''' <summary>
    ''' before_select_image holds what choose_image proposed, and after_select_image what the
    ''' handlers accepted. reset_select clears both, which forces render_image to choose again.
    ''' </summary>
    Dim before_select_image, after_select_image As viewer_core.image.universal
    Dim render_token As Integer

    ''' <summary>
    ''' Returns False for a missing output, a zero-sized output, or when no usable image can be
    ''' chosen. The accepted image is reused across paints until a scale change or a cancel clears
    ''' it.
    ''' </summary>
    Public Function render_image(output As fast_image_output.normal_output, 
                                 clear_background As Boolean,
                                 Optional image_offset As p = Nothing) As Boolean
        If output Is Nothing Then Return False
        ' A rectangle at the origin with the output size, passed as the clip for drawing.
        Dim out_sz As New r(p.Empty, output.size)
        If out_sz.Width = 0 OrElse out_sz.Height = 0 Then Return False

        If Not after_select_image.can_use Then
            after_select_image = choose_image()
        End If
        Dim output_drawing_img = after_select_image
        If Not output_drawing_img.can_use Then Return False

        Dim r = draw_picture(output, out_sz, output_drawing_img, clear_background, image_offset)
        Interlocked.Exchange(render_token, Nothing)
        Return r
    End Function

    ''' <summary>
    ''' Draws the image over a cleared background and then the text; when the image fails, no text
    ''' is drawn.
    ''' </summary>
    Public Function render(output As fast_image_output.normal_output,
                           font As Font,
                           Optional image_offset As p = Nothing) As Boolean
        If render_image(output, True, image_offset) = False Then Return False
        render_text(output, font)
        Return True
    End Function

    ''' <summary>
    ''' Lays the texts in bands around without_text_place. The bottom band runs from its bottom edge
    ''' to the bottom of the output, the right band sits beside it, the left band lies left of it,
    ''' and the top band is above it. The second alignment argument places text vertically, as the
    ''' in-image top and bottom calls show.
    ''' </summary>
    Public Function render_text(output As fast_image_output.normal_output, font As Font) As Boolean

        Dim g As Graphics = output.graphics
        Dim out_sz As Size = output.size

        Const top_right_padding As Integer = 2
        ' Example: an 800x600 output with without_text_place.Bottom at 550 gives the band (0, 550,
        ' 800, 50).
        Dim whole_bottom_r As New r(0, without_text_place.Bottom, out_sz.Width, out_sz.Height - without_text_place.Bottom)

        g.FillRectangle(view_dimensions.default_background_brush, whole_bottom_r)
        g.print_text(whole_bottom_r,
                     StringAlignment.Center, StringAlignment.Center,
                     overlay_text.formated_bottom,
                     font,
                     view_dimensions.default_text_brush)

        'top-right
        If String.IsNullOrWhiteSpace(overlay_text.right) = False Then
            ' Starts 2 px right of the text-free area and reaches down to the top of the bottom
            ' band.
            Dim r As New r(without_text_place.Right + top_right_padding, 0, out_sz.Width - without_text_place.Right, out_sz.Height - whole_bottom_r.Height)
            g.FillRectangle(view_dimensions.default_lite_background_brush, r)
            g.print_text(r, StringAlignment.Near, StringAlignment.Center,
                         overlay_text.right, font,
                         view_dimensions.default_text_brush)
        End If

        'left
        If String.IsNullOrWhiteSpace(overlay_text.left) = False Then
            ' Left text is placed against the near horizontal edge and the far (bottom) vertical
            ' edge of the strip left of the text-free area.
            Dim r As New r(0, without_text_place.Y, without_text_place.Left, out_sz.Height - without_text_place.Y - whole_bottom_r.Height)
            g.print_text(r, StringAlignment.Near, StringAlignment.Far,
                         overlay_text.left, font,
                         view_dimensions.default_text_brush)
        End If

        'top
        If String.IsNullOrWhiteSpace(overlay_text.top) = False Then
            ' top takes priority over black_top; only black_top gets a filled background behind
            ' it.
            g.print_text(New r(0, 0, out_sz.Width, without_text_place.Y), StringAlignment.Center, StringAlignment.Center,
                         overlay_text.top, font,
                         view_dimensions.default_text_brush)
        ElseIf String.IsNullOrWhiteSpace(overlay_text.black_top) = False Then
            Dim r As New r(0, 0, out_sz.Width, without_text_place.Y)
            g.FillRectangle(view_dimensions.default_lite_background_brush, r)
            g.print_text(r, StringAlignment.Center, StringAlignment.Center,
                         overlay_text.black_top, font,
                         view_dimensions.default_text_brush)
        End If

        'in-image

        If String.IsNullOrWhiteSpace(overlay_text.in_image_top) = False Then
            ' In-image texts are drawn over image_place itself, with no background fill.
            g.print_text(image_place, StringAlignment.Center, StringAlignment.Near,
                         overlay_text.in_image_top, font,
                         view_dimensions.default_text_brush)
        End If

        If String.IsNullOrWhiteSpace(overlay_text.in_image_bottom) = False Then
            g.print_text(image_place, StringAlignment.Center, StringAlignment.Far,
                         overlay_text.in_image_bottom, font,
                         view_dimensions.default_text_brush)
        End If

        If String.IsNullOrWhiteSpace(overlay_text.in_image_right) = False Then
            g.print_text(image_place, StringAlignment.Far, StringAlignment.Center,
                         overlay_text.in_image_right, font,
                         view_dimensions.default_text_brush)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Maps the part of the on-screen image rectangle that falls inside paint_rect back to pixels
    ''' of img, which may be a resampled copy smaller or larger than the original, then paints it.
    ''' </summary>
    Private Function draw_picture(target_output As fast_image_output.back_buffer,
                                  paint_rect As r,
                                  ByVal img As viewer_core.image.universal,
                                  Optional clear_background As Boolean = True,
                                  Optional image_offset As p = Nothing
                                  ) As Boolean
        If Not img.can_use Then Return False

        ' Source pixels per screen pixel. Example: an original 4000 wide and an img 1000 wide at
        ' scale 0.25 give (1000/4000)/0.25 = 1; at scale 0.5 the ratio is 0.5, so the copy is
        ' stretched on screen.
        Dim FrontSizeToOriginalRatioWidth As Single = 1
        Dim FrontSizeToOriginalRatioHeight As Single = 1

        ' Only the innermost With supplies the members; .width and .height refer to img.
        With original_width
            With original_height
                With img
                    FrontSizeToOriginalRatioWidth = (.width / original_width) / _scale
                    FrontSizeToOriginalRatioHeight = (.height / original_height) / _scale
                End With
            End With
        End With

        ' The image's screen rectangle (offset plus front_size), shifted by the caller's
        ' image_offset.
        Dim image_r As r = image_rect
        image_r.Offset(image_offset)
        Dim visible_r As r = image_r
        If paint_rect.IntersectsWith(visible_r) Then
            visible_r.Intersect(paint_rect)

            ' Example: image_r.X = -200, visible_r.X = 0 and a ratio of 0.5 give a source X of
            ' 100.
            Dim source_r As New RectangleF((visible_r.X - image_r.X) * FrontSizeToOriginalRatioWidth,
                                           (visible_r.Y - image_r.Y) * FrontSizeToOriginalRatioHeight,
                                           visible_r.Width * FrontSizeToOriginalRatioWidth,
                                           visible_r.Height * FrontSizeToOriginalRatioHeight
                    )

            ' Trims the source rectangle to the bounds of img so that float rounding cannot reach
            ' past the bitmap.
            source_r.Intersect(New r(p.Empty, img.size))

            If target_output.is_disposed Then Return False

            Dim target_bitmap As Bitmap = target_output.bitmap
            ' Images with alpha get the square noise over the whole bitmap so it shows through;
            ' opaque images get noise only outside visible_r, since the image covers that area.
            If clear_background Then
                If viewer_core.image.has_alpha(img.format) Then
                    square_noise.default_square_noise.fill(target_bitmap, New r(p.Empty, target_bitmap.Size))
                Else
                    noise.default_noise.print_exclude_rect(target_bitmap, visible_r)
                End If
            End If
            ' An empty source rectangle skips painting, but paint_place is still recorded and True
            ' is returned.
            If source_r.Height > 0 AndAlso source_r.Width > 0 Then
                img.paint(source_r, target_bitmap, visible_r, target_output.graphics)
            End If
            ' Records the screen rectangle of the last drawn image.
            paint_place = visible_r
            Return True

        ElseIf clear_background Then
            noise.default_noise.fill(target_output.bitmap, New r(p.Empty, target_output.size))
            Return True
        End If
        Return False
    End Function
#End Region

#Region "update"
    ''' <summary>
    ''' Stops the animation timer first. It then clears the animation state and detaches the stack
    ''' and image under the image's lock, the same monitor animation_loop tries to enter, so a frame
    ''' step in progress finishes before its state disappears.
    ''' </summary>
    Public Sub clear()
        animation_timer.try_dispose()
        Dim img = _img
        If img IsNot Nothing Then
            SyncLock img
                animation_counter = Nothing
                animation_timer = Nothing

                _stack = Nothing
                _img = Nothing
            End SyncLock
        End If
        before_select_image = Nothing
        after_select_image = Nothing
    End Sub

    ''' <summary>
    ''' Adopts an image only when it is usable and not already current, and schedules an update only
    ''' when update_image reports that the selected image no longer matches the needed one.
    ''' </summary>
    Private Sub stack_has_new_image(sender As Object, e As viewer_core.image.stack.image_stack_event_arguments) Handles _stack.maximum_size_image_update
        If e.image.can_use AndAlso Not _img Is e.image Then
            If update_image(e.image) Then update()
        End If
    End Sub

    ''' <summary>
    ''' Rejects images that have no format or real size. It then reconciles original_width and
    ''' original_height with the image's own size, because scale and every position are measured
    ''' against the originals.
    ''' </summary>
    Private Function update_image(image As viewer_core.image.universal) As Boolean
        If image.format = Nothing OrElse image.real_size = Nothing Then Return False

        _img = image

        ' Relative size differences. With originals of 0 these divisions give non-finite doubles
        ' rather than errors, and the <= 0 test below then adopts the image size.
        Dim original_width_to_image_width As Single = Math.Abs(original_width - _img.width) / original_width
        Dim original_height_to_image_height As Single = Math.Abs(original_height - _img.height) / original_height
        Dim ro_width_to_ro_height As Boolean = _img.width / _img.height > 1
        Dim original_width_to_original_height As Boolean = original_width / original_height > 1

        ' When one size is landscape and the other is not, the originals are swapped, e.g.
        ' originals 4000x3000 with an image of 750x1000 become 3000x4000.
        If ro_width_to_ro_height XOr original_width_to_original_height Then
            swap(original_width, original_height)
        End If

        ' The image size is adopted when the originals are invalid, when exactly one side matches,
        ' when both differ by under 1.5%, or when the image is larger on both sides. Example:
        ' originals 4000x3000 and an image of 4030x3020 differ by 0.75% and 0.67%, so 4030x3020 is
        ' used.
        If original_height <= 0 OrElse
           original_width <= 0 OrElse
           ((original_height = _img.height AndAlso original_width <> _img.width) OrElse
            (original_height <> _img.height AndAlso original_width = _img.width) OrElse
            (original_width_to_image_width < 0.015F AndAlso
             original_height_to_image_height < 0.015F) OrElse
             (original_height < _img.height AndAlso
              original_width < _img.width)
           ) Then
            original_height = _img.height
            original_width = _img.width
        ElseIf Math.Round(original_height / original_width, 1) <> Math.Round(_img.height / _img.width, 1) Then
            If Math.Abs(original_height - _img.height) > Math.Abs(original_width - _img.width) Then
                original_height = original_width * (_img.height / _img.width)
            Else
                original_width = original_height * (_img.width / _img.height)
            End If
        End If

        ' True when the needed image differs from the last proposal, including when no needed
        ' image exists yet while something was selected before.
        Dim r = before_select_image IsNot necessary_image()

        on_change_image(New EventArgs)

        Return r
    End Function

    Public Sub update()
        update_function.run()
    End Sub

    Private update_function As New core.background.mono_function(AddressOf update_function_body, ThreadPriority.BelowNormal)

    ''' <summary>
    ''' front_size is read before taking the lock. The first locked step asks the stack for a
    ''' resampled copy when none fits and the image is not animated. The second step chooses and
    ''' selects an image and then asks for a repaint. The lock is released between the two steps.
    ''' </summary>
    Private Sub update_function_body()
        Dim sz = front_size
        SyncLock Me
            If is_disposed = False AndAlso
               is_animation() = False AndAlso
               has_necessary_image(sz) = False Then

                resize_front_image(sz)
            End If
        End SyncLock
        SyncLock Me
            If is_disposed = False Then
                If choose_image.can_use Then on_paint_want(New EventArgs)
            End If
        End SyncLock
    End Sub

    <CodeAnalysis.SuppressMessage("Microsoft.Performance", "CA1811")>
    Public Sub update_something()
        If choose_image(True).can_use Then
            If before_select_image IsNot necessary_image() Then 'Нужна ли перезагрузка изображения?
                update()
            Else
                on_paint_want(New EventArgs)
            End If
        End If
    End Sub

    Public Function has_necessary_image(Optional size As s = Nothing) As Boolean
        Return necessary_image(size) IsNot Nothing
    End Function

    ''' <summary>
    ''' At scale 1 or above the full image is needed. Below that, it returns the stack's copy for
    ''' the given size (front_size when the size is empty), accepted only if it was resampled from a
    ''' source at least as large as the current image's longest side. It returns Nothing when there
    ''' is no stack or no such copy.
    ''' </summary>
    Public Function necessary_image(Optional size As s = Nothing) As viewer_core.image.universal
        If _scale >= 1 Then Return _img

        Dim image_stack = _stack
        If image_stack IsNot Nothing Then
            If size = Nothing Then size = front_size
            Dim im = image_stack.get_image_by_size(size)
            If im.can_use AndAlso im.info.resampled_from >= _img.max_side Then Return im
            Return Nothing
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Candidate order: a current animation frame; the image itself at scale &gt;= 1; otherwise the
    ''' stack's copy of exactly front_size, then a smaller one (when resizing is blocked) or a newly
    ''' made Standart copy, then a smaller one, then a bigger one, and finally the full image. The
    ''' result goes through select_image, so a handler's replacement is returned; a cancelled choice
    ''' still returns the proposal while after_select_image becomes Nothing.
    ''' </summary>
    Private Function choose_image(Optional do_not_resize As Boolean = False) As viewer_core.image.universal
        Dim SizedImg As viewer_core.image.universal = Nothing

        ' Falls back to the stack's current image when _img is not usable.
        Dim ImageToRender As viewer_core.image.universal =
            If(_img.can_use, _img, _stack.image)

        If image_renderer.is_animation(ImageToRender) Then
            ' The first call starts the stopwatch and a 1 ms timer whose state is _img, which
            ' animation_loop compares against to notice an image change; later calls pick the
            ' frame for the elapsed time.
            SyncLock Me
                If animation_counter Is Nothing Then
                    animation_counter = Stopwatch.StartNew
                    SizedImg = ImageToRender
                    animation_timer.try_dispose()

                    animation_timer = New Threading.Timer(AddressOf animation_loop, _img, 1, 1)
                Else
                    SizedImg = get_current_frame()
                End If
            End SyncLock
        ElseIf ImageToRender IsNot Nothing Then
            If scale >= 1.0 Then
                SizedImg = ImageToRender
            Else
                ' Without a parent stack no sized copy can be looked up, so the selection is
                ' cleared.
                If ImageToRender.parent Is Nothing Then
                    reset_select()
                    Return Nothing
                End If

                Dim target_size = front_size

                SizedImg = ImageToRender.parent.get_image_by_size(target_size)

                If SizedImg.can_use = False Then
                    If resize_block Or do_not_resize Then
                        SizedImg = ImageToRender.parent.get_image_smaller(target_size)
                    Else
                        SizedImg = ImageToRender.parent.make_image(target_size, viewer_core.image.bitmap_resample_quality.Standart)
                        If SizedImg.can_use = False Then
                            SizedImg = ImageToRender.parent.get_image_smaller(target_size)
                        End If
                    End If


                    If SizedImg.can_use = False Then
                        SizedImg = ImageToRender.parent.get_image_bigger(s.Empty, -1)
                    End If

                    If SizedImg.can_use = False Then
                        SizedImg = ImageToRender
                    End If
                End If
            End If
        End If

        If SizedImg.can_use = False Then
            reset_select()
            Return Nothing
        Else
            select_image(SizedImg)
            Return SizedImg
        End If
    End Function

    ''' <summary>
    ''' ByRef: the caller's variable receives the handler's image unless the handler cancelled.
    ''' </summary>
    Private Sub select_image(ByRef image As viewer_core.image.universal)
        Dim event_arg As New viewer_core.image.stack.image_stack_event_arguments(image)
        on_select_image(event_arg)

        If Not event_arg.cancel Then image = event_arg.image
    End Sub

    ''' <summary>
    ''' Asks the stack to make a copy at new_size; nothing is done while resizing is blocked or when
    ''' there is no stack.
    ''' </summary>
    Private Sub resize_front_image(new_size As s)
        If resize_block = False AndAlso _stack IsNot Nothing Then _stack.make_image(new_size, viewer_core.image.bitmap_resample_quality.Standart)
    End Sub

    Friend Overridable Sub on_change_image(e As EventArgs)
        RaiseEvent change_image(Me, e)
    End Sub

    Friend Overridable Sub on_paint_want(e As EventArgs)
        RaiseEvent want_to_paint(Me, e)
    End Sub

    ''' <summary>
    ''' Records the proposal, lets select_drawing_image handlers replace or cancel it, and stores
    ''' the outcome as after_select_image.
    ''' </summary>
    Friend Overridable Sub on_select_image(e As viewer_core.image.stack.image_stack_event_arguments)
        before_select_image = e.image
        RaiseEvent select_drawing_image(Me, e)
        If e.cancel = False Then
            after_select_image = e.image
        Else
            after_select_image = Nothing
        End If
    End Sub

    Private Sub reset_select()
        before_select_image = Nothing
        after_select_image = Nothing
    End Sub

    Public Event select_drawing_image(s As image_renderer, e As viewer_core.image.stack.image_stack_event_arguments)

    ''' <summary>
    ''' Pannable range in pixels: scaled width minus place width plus two margins. Example: original
    ''' 4000 at scale 0.5, a 1000 px place and a 50 px margin give 2000 - 1000 + 100 = 1100.
    ''' </summary>
    Public Function get_x_pixels_delta()
        Return original_width * _scale -
               _image_place.Width +
               out_of_image_border_x +
               out_of_image_border_x
    End Function

    Public Function get_y_pixels_delta()
        Return original_height * _scale -
               _image_place.Height +
               out_of_image_border_y +
               out_of_image_border_y
    End Function
#End Region

#Region "animations"
    ''' <summary>
    ''' A Nothing counter means no animation is running; choose_image starts both fields, and clear
    ''' or an image change in animation_loop stops them.
    ''' </summary>
    Private animation_counter As Stopwatch
    Private animation_timer As Threading.Timer

    ''' <summary>
    ''' Sums every frame's show_delay, wraps ms into that total, then subtracts the delays in order
    ''' until the remainder is &lt;= 0. Example: delays of 100, 100, 100 and ms 1150 give 150, then
    ''' 50 after frame 0 and -50 after frame 1, so frame 1 is returned. A zero total returns _img
    ''' itself.
    ''' </summary>
    Private Function get_frame_for_ms(ms As Long) As viewer_core.image.universal
        If TypeOf _img Is viewer_core.image.universal.animated Then
            With DirectCast(_img, viewer_core.image.universal.animated)
                Dim animated_lenght As Integer = 0
                For Each frame In .frames
                    animated_lenght += frame.frame.show_delay
                Next
                animated_lenght *= 1
                If animated_lenght > 0 Then
                    ms = (ms) Mod animated_lenght

                    For i = 0 To .frames.Count - 1
                        Dim current = .frames(i)
                        ms -= current.frame.show_delay * 1
                        If ms <= 0 Then Return current
                    Next
                End If
                Return _img
            End With
        Else
            Return _img
        End If
    End Function

    Public Function is_animation() As Boolean
        Return is_animation(_img)
    End Function

    Public Shared Function is_animation(image As viewer_core.image.universal) As Boolean
        Return image IsNot Nothing AndAlso TypeOf image Is viewer_core.image.universal.animated
    End Function

    ''' <summary>
    ''' Elapsed time divided by one cycle's length gives the number of cycles played; with an
    ''' all-zero delay total the division yields a non-finite value instead of throwing.
    ''' </summary>
    Public Function animation_loops() As Single
        If animation_counter IsNot Nothing AndAlso
           is_animation() Then
            With DirectCast(_img, viewer_core.image.universal.animated)
                Dim animated_lenght As Integer = 0
                For Each frame In .frames
                    animated_lenght += frame.frame.show_delay
                Next

                Return animation_counter.ElapsedMilliseconds / animated_lenght
            End With
        End If
        Return 0
    End Function

    Private Function get_current_frame() As viewer_core.image.universal
        Return get_frame_for_ms(animation_counter.ElapsedMilliseconds)
    End Function

    ''' <summary>
    ''' Length of one cycle in milliseconds, or 0 when no animation is running.
    ''' </summary>
    Public Function animation_lenght() As Integer
        If animation_counter IsNot Nothing AndAlso is_animation() Then
            With DirectCast(_img, viewer_core.image.universal.animated)
                Dim animated_lenght As Integer = 0
                For Each frame In .frames
                    animated_lenght += frame.frame.show_delay
                Next
                Return animated_lenght
            End With
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Runs on the timer thread about every millisecond. If _img has changed, the timer and counter
    ''' stop. TryEnter skips a tick rather than waiting while clear holds the image's lock. A
    ''' repaint is requested only when the frame differs from the last proposal.
    ''' </summary>
    Private Sub animation_loop(a_img As Object)
        If _img Is a_img Then
            If System.Threading.Monitor.TryEnter(a_img) Then
                If animation_counter IsNot Nothing Then
                    Dim SizedImg As viewer_core.image.universal = get_frame_for_ms(animation_counter.ElapsedMilliseconds)

                    If SizedImg IsNot before_select_image AndAlso SizedImg.can_use Then
                        select_image(SizedImg)
                        on_paint_want(New EventArgs)
                    End If
                End If
                System.Threading.Monitor.Exit(a_img)
            End If
        Else
            animation_timer.try_dispose()
            animation_counter = Nothing
        End If
    End Sub
#End Region

#Region "px"
    Dim _image_place As Rectangle
    ''' <summary>
    ''' The setter is private and is only called from update_image_place.
    ''' </summary>
    Public Property image_place As Rectangle
        Private Set(value As Rectangle)
            ' The offset under the old place is kept so the image stays at the same screen
            ' position after the margins change. Any error from reading it leaves (0,0), and an
            ' offset of exactly (0,0) is not reapplied.
            Dim offset_before As New p
            Try
                offset_before = offset
            Catch
            End Try
            _image_place = value

            ' Example: width 300 gives 15, raised to 25; width 40 gives 2, raised to 25 and then
            ' lowered to half the width, 20. The vertical margin copies the horizontal one.
            out_of_image_border_x = _image_place.Width \ border_is_part_of_width

            If out_of_image_border_x < min_out_of_image_border Then
                out_of_image_border_x = min_out_of_image_border
            ElseIf out_of_image_border_x > _image_place.Width \ 2 Then
                out_of_image_border_x = _image_place.Width \ 2
            End If

            out_of_image_border_y = out_of_image_border_x

            If offset_before <> Nothing Then offset = offset_before

            ' Reassigning through the properties clamps values the offset setter may have pushed
            ' outside 0 to 1.
            center_pos_x = _center_pos_x
            center_pos_y = _center_pos_y
        End Set
        Get
            Return _image_place
        End Get
    End Property

    ''' <summary>
    ''' Converts a drag in pixels into a fraction of the pannable range, so dragging right lowers
    ''' center_pos_x. Example: delta.X = 110 over a range of 1100 lowers it by 0.1; the setters
    ''' clamp the result.
    ''' </summary>
    Public Sub move_offset(delta As Point)
        center_pos_x -= (delta.X / (original_width * _scale - _image_place.Width + out_of_image_border_x + out_of_image_border_x))
        center_pos_y -= (delta.Y / (original_height * _scale - _image_place.Height + out_of_image_border_y + out_of_image_border_y))
    End Sub

#Region "scale"
    ''' <summary>
    ''' Stored as Single while the property is Double, so assigned values are narrowed.
    ''' </summary>
    Private _scale As Single = 1
    Public Property scale As Double
        Get
            Return _scale
        End Get
        Set(value As Double)
            ' After clamping, a changed scale converts the normalized center into the image point
            ' shown at the viewport center, then back for the new size, so that point stays put.
            ' reset_select forces a new image choice. The info text is rebuilt even when the scale
            ' is unchanged.
            balance_value(value)
            If value <> _scale Then
                Dim center_pos_x_before, center_pos_y_before As Single

                With _image_place
                    Dim cent_x_scal_before As Integer = (original_width * _scale)
                    Dim cent_x_scal_after As Integer = (original_width * value)
                    Dim cent_x_before As Integer = (.Width \ 2) - out_of_image_border_x

                    Dim cent_y_scal_before As Integer = (original_height * _scale)
                    Dim cent_y_scal_after As Integer = (original_height * value)
                    Dim cent_y_before As Integer = (.Height \ 2) - out_of_image_border_y

                    ' pos.x before
                    If cent_x_scal_before <= .Width Then
                        center_pos_x_before = _center_pos_x
                    Else
                        ' Example: 4000 wide at scale 0.5 gives 2000; a 1000 px place with a 50 px
                        ' margin gives cent 450. Position 0 maps to 450/2000 = 0.225 of the image
                        ' width, and at scale 1 this becomes (900-450)/(4000-900) = 0.145.
                        center_pos_x_before =
                            (cent_x_before + (_center_pos_x * (cent_x_scal_before - cent_x_before - cent_x_before))) /
                            cent_x_scal_before
                    End If

                    'pos.y before
                    If cent_y_scal_before <= .Height Then
                        center_pos_y_before = _center_pos_y
                    Else
                        center_pos_y_before = (cent_y_before + (_center_pos_y * (cent_y_scal_before - cent_y_before - cent_y_before))) /
                                              cent_y_scal_before
                    End If

                    ' The result goes through the clamping setters.
                    center_pos_x = (((center_pos_x_before * cent_x_scal_after) - cent_x_before) / (cent_x_scal_after - cent_x_before - cent_x_before))
                    center_pos_y = (((center_pos_y_before * cent_y_scal_after) - cent_y_before) / (cent_y_scal_after - cent_y_before - cent_y_before))
                End With

                _scale = CSng(value)
                reset_select()
            End If
            overlay_text.image_view_info = __image_view_info()
        End Set
    End Property

    ''' <summary>
    ''' Keeps a screen point fixed while zooming: its distance from the offset is scaled by the
    ''' new/old ratio. Example: offset (100,100), stay point (300,300) and a scale going from 1 to 2
    ''' give a distance of (400,400), so the offset becomes (-100,-100).
    ''' </summary>
    Public Property scale(ByVal stay_point As p) As Double
        Get
            Return _scale
        End Get
        Set(value As Double)
            balance_value(value)
            If value <> _scale Then
                Dim PrevStayPoint As pf = (stay_point - offset).to_pointf
                PrevStayPoint.mul(1 / _scale)
                ' Runs the full scale setter, whose center update is then overwritten by the
                ' offset assignment.
                scale = value
                PrevStayPoint.mul(_scale)
                offset = stay_point - PrevStayPoint.to_point
            End If
        End Set
    End Property

    Private Shared Sub balance_value(ByRef value As Double)
        If value > 100 Then
            value = 100
        ElseIf value < scale_minimum Then
            value = scale_minimum
        End If
    End Sub

    ''' <summary>
    ''' Fit ratio, never above 1. Example: a 1000x700 place and a 4000x2000 original give min(0.25,
    ''' 0.35) = 0.25.
    ''' </summary>
    Public Function auto_scale() As Single
        Return Math.Min(CSng(Math.Min(CSng(image_place.Width / original_width), image_place.Height / original_height)), 1.0F)
    End Function
#End Region

    ''' <summary>
    ''' Absolute pixel position, within the scaled image, of the point at the viewport center, using
    ''' the same mapping as the scale setter; the setter is its inverse and has no branch for an
    ''' image that fits.
    ''' </summary>
    Public Property center_point As p
        Get
            With _image_place
                Dim cent_x_scal As Integer = (original_width * _scale)
                Dim cent_x As Integer = (.Width \ 2) - out_of_image_border_x

                Dim cent_y_scal As Integer = (original_height * _scale)
                Dim cent_y As Integer = (.Height \ 2) - out_of_image_border_y
                Return New p(cent_x + (_center_pos_x * (cent_x_scal - cent_x - cent_x)),
                             cent_y + (_center_pos_y * (cent_y_scal - cent_y - cent_y))
                             )
            End With
        End Get
        Set(value As p)
            With _image_place
                Dim cent_x_scal As Integer = (original_width * _scale)
                Dim cent_x As Integer = (.Width \ 2) - out_of_image_border_x

                Dim cent_y_scal As Integer = (original_height * _scale)
                Dim cent_y As Integer = (.Height \ 2) - out_of_image_border_y

                center_pos_x = (value.X - cent_x) / (cent_x_scal - cent_x - cent_x)
                center_pos_y = (value.Y - cent_y) / (cent_y_scal - cent_y - cent_y)
            End With
        End Set
    End Property

    ''' <summary>
    ''' Normalized pan position from 0 to 1; 0.5 centers the image. The setters clamp, but the
    ''' offset setter writes the fields directly.
    ''' </summary>
    Dim _center_pos_x As Single = 0.5
    Public Property center_pos_x As Single
        Get
            Return _center_pos_x
        End Get
        Set(value As Single)
            If value < 0 Then
                _center_pos_x = 0
            ElseIf value > 1 Then
                _center_pos_x = 1
            Else
                _center_pos_x = value
            End If
        End Set
    End Property

    Dim _center_pos_y As Single = 0.5
    Public Property center_pos_y As Single
        Get
            Return _center_pos_y
        End Get
        Set(value As Single)
            If value < 0 Then
                _center_pos_y = 0
            ElseIf value > 1 Then
                _center_pos_y = 1
            Else
                _center_pos_y = value
            End If
        End Set
    End Property

    Public Sub set_center_pos(x As Single, y As Single)
        center_pos_x = x
        center_pos_y = y
    End Sub

    ''' <summary>
    ''' Shifts the offset so that the screen point at location moves to the center of the place.
    ''' </summary>
    Public Sub posite_point_to_center(location As p)
        offset = _image_place.GetCenter - location + offset
    End Sub

    ''' <summary>
    ''' Screen position of the image's top-left corner. A scaled image wider than the place sits
    ''' margin px inside the left edge at position 0 and margin px inside the right edge at 1.
    ''' Example: a place at X 0 and 1000 wide, a 50 px margin and a 2000 px image give 50 at 0 and
    ''' -1050 at 1. A narrower image is centered at 0.5.
    ''' </summary>
    Public Property offset As Point
        Get
            Dim sz As s = front_size

            Dim r As New Point
            If sz.Width > _image_place.Width Then
                r.X = _image_place.X + out_of_image_border_x - ((sz.Width - _image_place.Width + out_of_image_border_x + out_of_image_border_x) * _center_pos_x)
            Else
                r.X = _image_place.X + (_image_place.Width \ 2) - (sz.Width * _center_pos_x)
            End If

            If sz.Height > _image_place.Height Then
                r.Y = _image_place.Y + out_of_image_border_y - ((sz.Height - _image_place.Height + out_of_image_border_y + out_of_image_border_y) * _center_pos_y)
            Else
                r.Y = _image_place.Y + (_image_place.Height \ 2) - (sz.Height * _center_pos_y)
            End If
            Return r
        End Get
        Set(value As Point)
            ' Inverse of the getter, solving each branch for the normalized position.
            Dim fsz = front_size

            If fsz.Width > _image_place.Width Then
                _center_pos_x = ((_image_place.X + out_of_image_border_x) - value.X) / (fsz.Width - _image_place.Width + out_of_image_border_x + out_of_image_border_x)
            Else
                _center_pos_x = ((_image_place.X + (_image_place.Width \ 2)) - value.X) / fsz.Width
            End If

            If fsz.Height > _image_place.Height Then
                _center_pos_y = ((_image_place.Y + out_of_image_border_y) - value.Y) / (fsz.Height - _image_place.Height + out_of_image_border_y + out_of_image_border_y)
            Else
                _center_pos_y = ((_image_place.Y + (_image_place.Height \ 2)) - value.Y) / fsz.Height
            End If
        End Set
    End Property

    Public ReadOnly Property front_size As s
        Get
            Return New s(original_width * _scale, original_height * _scale)
        End Get
    End Property

    Public ReadOnly Property image_rect As Rectangle
        Get
            Return New Rectangle(offset, front_size)
        End Get
    End Property

    ''' <summary>
    ''' Full-resolution size that scale refers to; update_image reconciles it with each new image.
    ''' </summary>
    Public original_width As Integer
    Public original_height As Integer

    ''' <summary>
    ''' paint_place is written by draw_picture; without_text_place by update_image_place.
    ''' </summary>
    Public paint_place As Rectangle
    Public without_text_place As Rectangle

    ''' <summary>
    ''' Fits the given size into image_place without enlarging it.
    ''' </summary>
    Public Function front_auto_size(for_width As Integer, for_height As Integer) As s
        Dim scl As Single = image_place.Width / for_width
        scl = Math.Min(scl, image_place.Height / for_height)
        scl = Math.Min(scl, 1)

        Return New s(for_width * scl, for_height * scl)
    End Function

    Public Function front_auto_size() As s
        Dim scl = auto_scale()

        Return New s(original_width * scl, original_height * scl)
    End Function

#End Region

#Region "text"

    ''' <summary>
    ''' Measures the overlay texts to size the top, bottom, left and right bands, stores the
    ''' remaining area as without_text_place, then sets image_place to the whole area when
    ''' fullscreen, or to the inner area widened along any side shorter than the threshold.
    ''' </summary>
    Friend Sub update_image_place(place_size As Size, 
                                  font As Font, 
                                  fullscreen As Boolean, 
                                  scale As System.Drawing.SizeF)
        Dim r_sz = New r(p.Empty, place_size)
        ' A Static local is initialized once per instance, so the scale given on the first call
        ' fixes the threshold for later calls.
        Static border_free_image_in_text_min_height = 200.0F * scale.Width
        overlay_text.need_smart_wrap = False

        ' Measures the name line as it will look with the separator; the dot keeps the trailing
        ' spaces inside the measured width.
        Dim text_to_be_displayed = overlay_text.bottom & view_separator & "."
        Dim bottom_size_measure As sf = measure_gfx.MeasureString(text_to_be_displayed, font, 0, core.extensions._gfx.string_draw_format)
        ' Measured from a sample filled with wide values, so the band size does not jump with the
        ' numbers.
        Dim info_size_measure As sf = measure_gfx.MeasureString(image_view_info_basic, font, 0, core.extensions._gfx.string_draw_format)

        ' Three cases: the bottom alone is too wide, so the whole line wraps to the place width;
        ' bottom plus info is too wide, so the info moves to its own line; otherwise both share
        ' one line, with widths added and the taller height kept.
        If bottom_size_measure.Width > place_size.Width Then
            overlay_text.need_smart_wrap = False
            bottom_size_measure = measure_gfx.MeasureString(overlay_text.bottom & view_separator & overlay_text.image_view_info,
                                                            font,
                                                            place_size.Width,
                                                            core.extensions._gfx.string_draw_format
                                                        )
        ElseIf bottom_size_measure.Width + info_size_measure.Width > place_size.Width Then
            overlay_text.need_smart_wrap = True
            bottom_size_measure = measure_gfx.MeasureString(overlay_text.bottom & vbCrLf & image_view_info_basic,
                                                            font,
                                                            place_size.Width,
                                                            core.extensions._gfx.string_draw_format
                                                        )
        Else
            overlay_text.need_smart_wrap = False
            bottom_size_measure.Width = bottom_size_measure.Width + info_size_measure.Width
            bottom_size_measure.Height = Math.Max(bottom_size_measure.Height, info_size_measure.Height)
        End If

        ' Bands are at least padding_bold times the scale high.
        Dim bottom_height As Integer = Math.Max(bottom_size_measure.Height,
                                                 view_dimensions.padding_bold * scale.Height)

        Dim top_height As Integer = Math.Max(measure_gfx.MeasureString(overlay_text.top,
                                                                       font,
                                                                       place_size.Width,
                                                                       core.extensions._gfx.string_draw_format).Height,
                                              view_dimensions.padding_bold * scale.Height)

        ' Left and right texts may take at most a third of the width.
        Dim free_size_for_left_right As New s(r_sz.Width \ 3, r_sz.Height - top_height - bottom_height)

        Dim right_width As Integer = Math.Max(measure_gfx.MeasureString(overlay_text.right, font, free_size_for_left_right.Width, core.extensions._gfx.string_draw_format).Width,
                                              view_dimensions.padding_bold * scale.Width)
        Dim left_width As Integer = Math.Max(measure_gfx.MeasureString(overlay_text.left, font, free_size_for_left_right.Width, core.extensions._gfx.string_draw_format).Width,
                                              view_dimensions.padding_bold * scale.Width)

        ' The inner area excludes all four bands and is then shrunk by padding_thin on each side.
        With r_sz
            .X = left_width
            .Width -= (right_width + left_width)

            .Y = top_height
            .Height -= (bottom_height + top_height)

            .Inflate(-view_dimensions.padding_thin * scale.Width, -view_dimensions.padding_thin * scale.Height)
        End With

        without_text_place = r_sz

        ' When the inner area is shorter than the threshold along an axis, the image spans the
        ' full place along that axis and the text overlaps it.
        If r_sz.Width < border_free_image_in_text_min_height Then
            r_sz.Width = place_size.Width
            r_sz.X = 0
        End If
        If r_sz.Height < border_free_image_in_text_min_height Then
            r_sz.Height = place_size.Height
            r_sz.Y = 0
        End If
        If fullscreen Then
            image_place = New Rectangle(p.Empty, place_size)
        Else
            image_place = r_sz
        End If
    End Sub

    ''' <summary>
    ''' The bottom text is the file name, followed by the shown EXIF values when there are any.
    ''' </summary>
    Private Shared Function mk_text(file As viewer_core.file) As over_text
        Dim r As New over_text
        Dim showd_exif = showd_exif_text(file)

        r.right = ""
        r.left = ""
        If String.IsNullOrWhiteSpace(showd_exif) = False Then
            r.bottom = file.file_info.name & view_separator & showd_exif
        Else
            r.bottom = file.file_info.name
        End If
        Return r
    End Function

    ''' <summary>
    ''' Collects the non-blank, trimmed values for the keys in VIEWER_SHOWD_EXIF, in that order,
    ''' joined by the separator; it returns an empty string when the file has no properties.
    ''' </summary>
    Private Shared Function showd_exif_text(file As viewer_core.file) As String
        If file Is Nothing OrElse file.properties Is Nothing OrElse file.properties.count = 0 Then Return ""

        Dim exif As String() = {}
        Dim val As String = Nothing
        For i = 0 To viewer_core.properties.common.VIEWER_SHOWD_EXIF.GetUpperBound(0)
            If file.properties.try_get_value(viewer_core.properties.common.VIEWER_SHOWD_EXIF(i), val) AndAlso
               String.IsNullOrWhiteSpace(val) = False Then
                exif.push(Trim(val))
            End If
        Next
        If exif IsNot Nothing AndAlso exif.Count > 0 Then
            Return Join(exif, view_separator)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' A Static local in a Shared function is formatted once per process and used only for
    ''' measurement.
    ''' </summary>
    Private Shared Function image_view_info_basic() As String
        Static s = String.Format(core.globals.resources.get_text("bitmap_view_view_info"), 90000, 90000, 100.23, 20.23)
        Return s
    End Function

    ''' <summary>
    ''' Current size, megapixels and scale, e.g. 4000x3000 gives 12 megapixels.
    ''' </summary>
    Private Function __image_view_info() As String
        Return String.Format(core.globals.resources.get_text("bitmap_view_view_info"),
                             original_width,
                             original_height,
                             (original_width * original_height) / 10 ^ 6,
                             _scale)
    End Function

    Public overlay_text As over_text = New over_text

#End Region

#Region "IDisposable Support"
    ''' <summary>
    ''' Read under SyncLock Me by the background body and the remove handler.
    ''' </summary>
    Friend is_disposed As Boolean

    ''' <summary>
    ''' Cancels the stack's removal of the image currently shown, so that image stays available.
    ''' </summary>
    Private Sub _stack_image_remove(sender As Object, e As viewer_core.image.stack.image_stack_event_arguments) Handles _stack.image_remove
        SyncLock Me
            If is_disposed Then Return
            If e.image Is _img Then e.cancel = True
        End SyncLock
    End Sub

    ''' <summary>
    ''' Works only when disposing is True: it marks the object, unregisters it from the buffer
    ''' manager, stops animation and detaches the stack, then disables the background function. The
    ''' lock on Me makes this wait for a locked step of update_function_body.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        SyncLock Me
            If is_disposed = False Then
                If disposing Then
                    is_disposed = True
                    viewer_core.buffer.manager.remove(Me)
                    clear()
                    update_function.disable()
                End If

            End If
        End SyncLock
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub

#End Region

End Class
