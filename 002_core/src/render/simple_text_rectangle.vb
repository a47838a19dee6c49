Namespace render
''' <summary>
''' Draws a text string centred on a filled rectangle whose size follows the measured text. The
''' public fields are read on every render call, so changing them affects the next image.
''' </summary>
Public Class simple_text_rectangle
    Public font As Font
    Public back_color As Color
    Public fore_color As Color
    ''' <summary>
    ''' Padding in pixels on each side. It is also subtracted twice from the width used for
    ''' wrapping.
    ''' </summary>
    Public border_width As Integer = 10

    Public Sub New(ByVal font As Font, ByVal back_color As Color, ByVal fore_color As Color)
        Me.font = font
        Me.back_color = back_color
        Me.fore_color = fore_color
    End Sub

    ''' <summary>
    ''' Only maximum_size.Width is used, as the wrap width less both borders. The bitmap is the
    ''' measured size rounded up plus both borders. For example, text measuring 93.2 by 18.4 with a
    ''' border of 10 gives a bitmap of 114 by 39. The returned Bitmap is not disposed here.
    ''' </summary>
    Public Overridable Function render(ByVal maximum_size As Size, ByVal text As String) As Image
        Dim min_size As SizeF = controls.button.measurement_graphics.MeasureString(text, font, maximum_size.Width - border_width * 2)
        Dim fixed_size As Size = New Size(CInt(Math.Ceiling(min_size.Width) + border_width * 2), CInt(Math.Ceiling(min_size.Height) + border_width * 2))
        Dim result_bitmap As Bitmap = New Bitmap(fixed_size.Width, fixed_size.Height, Imaging.PixelFormat.Format32bppArgb)
        Using gfx As Graphics = Graphics.FromImage(result_bitmap)
            gfx.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
            Dim r As Rectangle = New Rectangle(Point.Empty, fixed_size)
            Using back_brush As New SolidBrush(back_color)
                gfx.FillRectangle(back_brush, r)
            End Using
            r.padding(-border_width)
            Using fore_brush As New SolidBrush(fore_color)
                gfx.print_text(r, StringAlignment.Center, StringAlignment.Center, text, font, fore_brush)
            End Using
        End Using
        Return result_bitmap
    End Function
End Class
End Namespace
