' Blurs and darkens the current output frame to form a backdrop, and hands renderer ownership from
' one view to the next. The module also holds shared padding sizes and brushes. graphics_options
' records a Graphics object's quality settings in its constructor so that restore can put them
' back after temporary changes.
Imports veg = core.extensions._gfx
Imports viewer_core.image

Module view_dimensions
    Public padding_bold As Int32 = 16
    Public padding_regular As Int32 = 10
    Public padding_thin As Int32 = 2
    Public default_text_brush As New SolidBrush(Color.FromArgb(-1))
    ''' <summary>
    ''' These two brushes use the same colors that overscreen_clear fills with in its regular and
    ''' extended_black branches, but that method creates its own brushes.
    ''' </summary>
    Public default_background_brush = New SolidBrush(Color.FromArgb(&H45000000))
    Public default_hard_background_brush = New SolidBrush(Color.FromArgb(&HA5000000))
    Public default_lite_background_brush = New SolidBrush(Color.FromArgb(&H25222222))

    ''' <summary>
    ''' Clear overscreen on background
    ''' </summary>
    ''' <param name="output">Output to screen</param>
    ''' <param name="extended_black">If true, use darker filler</param>
    Public Sub overscreen_clear(ByVal output As fast_image_output.normal_output,
                                ByVal extended_black As Boolean)
        ' The frame is copied in the output's own format and blurred. The unblurred copy is
        ' disposed once the blurred one exists, and the blurred one is disposed after it has been
        ' painted back over the output from the origin.
        Dim over0 = viewer_core.image.common.get_native_data(output.bitmap)
        Dim background1 = viewer_core.image.universal.copy_of(over0, output.format)
        Dim background2 = background1.GausianBlur(10)
        background1.Dispose()
        Dim sz_out As New Rectangle(Point.Empty, background2.size)
        background2.paint(sz_out, output.bitmap, sz_out, output.graphics)
        background2.Dispose()

        If extended_black Then
            Using filler As New SolidBrush(Color.FromArgb(&HA5000000))
                output.graphics.FillRectangle(filler, New Rectangle(Point.Empty, output.size))
            End Using
        Else
            Using filler As New SolidBrush(Color.FromArgb(&H45000000))
                output.graphics.FillRectangle(filler, New Rectangle(Point.Empty, output.size))
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Swaps ir1 for ir2 and disposes the old renderer, so ir1 owns whatever it ends up holding.
    ''' The same instance returns False and nothing is disposed; Nothing disposes the old renderer
    ''' and also returns False.
    ''' </summary>
    Friend Function replace_renderer(ByRef ir1 As image_renderer,
                                     ByVal ir2 As image_renderer) As Boolean
        ' A disposed renderer is rejected before ir1 is touched, so the current renderer survives.
        If ir2 IsNot Nothing AndAlso ir2.is_disposed Then Throw New Exception("Попытка показать уже выгруженный вью")
        If ir1 Is ir2 Then Return False
        If ir1 IsNot Nothing Then ir1.Dispose()
        ir1 = ir2
        Return ir2 IsNot Nothing
    End Function

End Module

Class graphics_options
    Public InterpolationMode As Drawing2D.InterpolationMode
    Public TextRenderingHint As Text.TextRenderingHint
    Public SmoothingMode As Drawing2D.SmoothingMode
    Public PixelOffsetMode As Drawing2D.PixelOffsetMode
    Public CompositingQuality As Drawing2D.CompositingQuality
    ''' <summary>
    ''' Call this on the same Graphics after temporary changes, using the settings captured in New.
    ''' </summary>
    Public Sub restore(ByVal g As Graphics)
        g.InterpolationMode = InterpolationMode
        g.TextRenderingHint = TextRenderingHint
        g.SmoothingMode = SmoothingMode
        g.PixelOffsetMode = PixelOffsetMode
        g.CompositingQuality = CompositingQuality
    End Sub
    Public Sub New(ByVal g As Graphics)
        InterpolationMode = g.InterpolationMode
        TextRenderingHint = g.TextRenderingHint
        SmoothingMode = g.SmoothingMode
        PixelOffsetMode = g.PixelOffsetMode
        CompositingQuality = g.CompositingQuality

    End Sub
End Class
