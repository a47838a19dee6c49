Namespace extensions
''' <summary>
''' Drawing helpers: system and per-monitor DPI, text output, image resampling and tinting.
''' </summary>
Public Module _gfx

#Region "DPI"
    <Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="MonitorFromWindow")>
    Private Function MonitorFromWindow(ByVal hwnd As IntPtr, ByVal flags As Integer) As IntPtr
    End Function
    <Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="MonitorFromRect")>
    Private Function MonitorFromRect(ByRef rect As _rectangle._RECT, ByVal flags As Integer) As IntPtr
    End Function
    <Runtime.InteropServices.DllImport("shcore.dll", EntryPoint:="GetDpiForMonitor")>
    Private Function GetDpiForMonitor(ByVal monitor As IntPtr, ByVal dpi_type As Integer, ByRef dpi_x As UInteger, ByRef dpi_y As UInteger) As Integer
    End Function
    <Runtime.InteropServices.DllImport("shcore.dll", EntryPoint:="GetProcessDpiAwareness")>
    Private Function GetProcessDpiAwareness(ByVal process As IntPtr, ByRef value As PROCESS_DPI_AWARENESS) As Integer
    End Function
    Private Const MONITOR_DEFAULTTONEAREST As Integer = 2, MDT_EFFECTIVE_DPI As Integer = 0

    Public Enum PROCESS_DPI_AWARENESS As Integer
        PROCESS_PER_MONITOR_DPI_AWARE = 2
    End Enum

    ''' <summary>
    ''' The awareness of a process (the current one for IntPtr.Zero).
    ''' </summary>
    Public Function dpi_awareness(Optional ByVal process As IntPtr = Nothing) As PROCESS_DPI_AWARENESS
        Dim value As PROCESS_DPI_AWARENESS
        GetProcessDpiAwareness(process, value)
        Return value
    End Function

    Private _system_dpi As SizeF = SizeF.Empty
    ''' <summary>
    ''' The system DPI, read once from the screen.
    ''' </summary>
    Private ReadOnly Property system_dpi As SizeF
        Get
            If _system_dpi.IsEmpty Then
                Using g As Graphics = Graphics.FromHwnd(IntPtr.Zero)
                    _system_dpi = New SizeF(g.DpiX, g.DpiY)
                End Using
            End If
            Return _system_dpi
        End Get
    End Property
    Public ReadOnly Property dpiX As Single
        Get
            Return system_dpi.Width
        End Get
    End Property
    Public ReadOnly Property dpiY As Single
        Get
            Return system_dpi.Height
        End Get
    End Property
    ''' <summary>
    ''' System DPI over 96: 1.25 at 120 DPI.
    ''' </summary>
    Public ReadOnly Property scale_to_system_dpi As Single
        Get
            Return dpiX / 96.0F
        End Get
    End Property
    Public ReadOnly Property dpiY_scale As Single
        Get
            Return dpiY / 96.0F
        End Get
    End Property

    Private Function monitor_dpi(ByVal monitor As IntPtr) As Size
        Dim x, y As UInteger
        If GetDpiForMonitor(monitor, MDT_EFFECTIVE_DPI, x, y) <> 0 Then Return New Size(CInt(dpiX), CInt(dpiY))
        Return New Size(CInt(x), CInt(y))
    End Function
    ''' <summary>
    ''' DPI of the monitor holding most of the rectangle (the nearest one when it lies outside all).
    ''' </summary>
    Public Function dpi(ByVal rect As Rectangle) As Size
        Dim r As New _rectangle._RECT(rect)
        Return monitor_dpi(MonitorFromRect(r, MONITOR_DEFAULTTONEAREST))
    End Function
    ''' <summary>
    ''' DPI of the monitor holding the window.
    ''' </summary>
    Public Function dpi(ByVal hwnd As IntPtr) As Size
        Return monitor_dpi(MonitorFromWindow(hwnd, MONITOR_DEFAULTTONEAREST))
    End Function

    ''' <summary>
    ''' Monitor DPI over 96: 1.5 on a 144 DPI monitor.
    ''' </summary>
    Public Function dpi_scale(ByVal rect As Rectangle) As SizeF
        Dim d As Size = dpi(rect)
        Return New SizeF(d.Width / 96.0F, d.Height / 96.0F)
    End Function
    <Runtime.CompilerServices.Extension()>
    Public Function dpi_scale(ByVal hwnd As IntPtr) As SizeF
        Dim d As Size = dpi(hwnd)
        Return New SizeF(d.Width / 96.0F, d.Height / 96.0F)
    End Function
    Public Function dpi_scale(ByVal screen As Screen) As SizeF
        Return dpi_scale(screen.Bounds)
    End Function
#End Region

#Region "fonts and text"
    ''' <summary>
    ''' The same font with its size multiplied.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function scale(ByVal font As Font, ByVal scale_value As Single) As Font
        Return New Font(font.FontFamily, font.Size * scale_value, font.Style, font.Unit, font.GdiCharSet, font.GdiVerticalFont)
    End Function

    ''' <summary>
    ''' The same font measured in pixels at the system DPI: 9 pt at 96 DPI becomes 12 px.
    ''' </summary>
    Public Function convert_to_pixel_units(ByVal font As Font) As Font
        If font.Unit = GraphicsUnit.Pixel Then Return font
        Return New Font(font.FontFamily, font.SizeInPoints * dpiY / 72.0F, font.Style, GraphicsUnit.Pixel, font.GdiCharSet, font.GdiVerticalFont)
    End Function

    ''' <summary>
    ''' The format print_text draws with; measure with it to get the drawn size.
    ''' </summary>
    Public ReadOnly string_draw_format As New StringFormat()

    ''' <summary>
    ''' A Graphics without a window, for measuring text anywhere.
    ''' </summary>
    Public Function create_measurement_graphics() As Graphics
        Return Graphics.FromImage(New Bitmap(1, 1))
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Sub print_text(ByVal g As Graphics, ByVal rect As Rectangle, ByVal horizontal As StringAlignment, ByVal vertical As StringAlignment, ByVal text As String, ByVal font As Font, ByVal brush As Brush)
        Using format As StringFormat = CType(string_draw_format.Clone, StringFormat)
            format.Alignment = horizontal
            format.LineAlignment = vertical
            g.DrawString(text, font, brush, rect, format)
        End Using
    End Sub

    ''' <summary>
    ''' The text drawn over an edge: copies in edge_brush shifted by edge_width in the eight
    ''' directions, then the text itself.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Sub print_text_with_edge(ByVal g As Graphics, ByVal rect As Rectangle, ByVal horizontal As StringAlignment, ByVal vertical As StringAlignment, ByVal text As String, ByVal font As Font, ByVal brush As Brush, ByVal edge_brush As Brush, ByVal edge_width As Integer)
        For dx As Integer = -1 To 1
            For dy As Integer = -1 To 1
                If dx <> 0 OrElse dy <> 0 Then
                    Dim r As Rectangle = rect
                    r.Offset(dx * edge_width, dy * edge_width)
                    print_text(g, r, horizontal, vertical, text, font, edge_brush)
                End If
            Next
        Next
        print_text(g, rect, horizontal, vertical, text, font, brush)
    End Sub

    Public Function horizontal_string_aligment(ByVal align As ContentAlignment) As StringAlignment
        If (align And (ContentAlignment.TopCenter Or ContentAlignment.MiddleCenter Or ContentAlignment.BottomCenter)) <> 0 Then Return StringAlignment.Center
        If (align And (ContentAlignment.TopRight Or ContentAlignment.MiddleRight Or ContentAlignment.BottomRight)) <> 0 Then Return StringAlignment.Far
        Return StringAlignment.Near
    End Function
    Public Function vartical_string_aligment(ByVal align As ContentAlignment) As StringAlignment
        If (align And (ContentAlignment.MiddleLeft Or ContentAlignment.MiddleCenter Or ContentAlignment.MiddleRight)) <> 0 Then Return StringAlignment.Center
        If (align And (ContentAlignment.BottomLeft Or ContentAlignment.BottomCenter Or ContentAlignment.BottomRight)) <> 0 Then Return StringAlignment.Far
        Return StringAlignment.Near
    End Function
#End Region

#Region "images"
    ''' <summary>
    ''' False for Nothing and for a disposed image.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function can_use(ByVal image As Image) As Boolean
        If image Is Nothing Then Return False
        Try
            Return image.Width > 0 AndAlso image.Height > 0
        Catch ex As ArgumentException
            Return False
        End Try
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function pixel_byte_length(ByVal format As Imaging.PixelFormat) As Integer
        Return Image.GetPixelFormatSize(format) \ 8
    End Function

    ''' <summary>
    ''' A new 32-bit ARGB copy of the image at new_size; Nothing for an unusable image or an empty
    ''' size.
    ''' </summary>
    Public Function resample(ByVal source As Image, ByVal new_size As Size, ByVal quality As bitmap_resample_quality) As Bitmap
        If Not can_use(source) OrElse new_size.Width <= 0 OrElse new_size.Height <= 0 Then Return Nothing
        Dim result As New Bitmap(new_size.Width, new_size.Height, Imaging.PixelFormat.Format32bppArgb)
        Using g As Graphics = Graphics.FromImage(result)
            If quality = bitmap_resample_quality.HighQuality Then
                g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
                g.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
                g.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
            End If
            SyncLock source
                g.DrawImage(source, New Rectangle(Point.Empty, new_size))
            End SyncLock
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Runs over the 32-bit ARGB pixels of the area (the whole bitmap for an empty one) and writes
    ''' back what the function returns.
    ''' </summary>
    Private Sub change_pixels(ByVal bitmap As Bitmap, ByVal area As Rectangle, ByVal change As Func(Of Integer, Integer))
        If area.IsEmpty Then area = New Rectangle(Point.Empty, bitmap.Size)
        Dim data As Imaging.BitmapData = bitmap.LockBits(area, Imaging.ImageLockMode.ReadWrite, Imaging.PixelFormat.Format32bppArgb)
        Try
            Dim line(area.Width - 1) As Integer
            For y As Integer = 0 To area.Height - 1
                Dim row As IntPtr = IntPtr.Add(data.Scan0, y * data.Stride)
                Runtime.InteropServices.Marshal.Copy(row, line, 0, area.Width)
                For x As Integer = 0 To area.Width - 1
                    line(x) = change(line(x))
                Next
                Runtime.InteropServices.Marshal.Copy(line, 0, row, area.Width)
            Next
        Finally
            bitmap.UnlockBits(data)
        End Try
    End Sub

    ''' <summary>
    ''' Paints every pixel in the colour, keeping the pixel's alpha (scaled by the colour's alpha),
    ''' so a glyph takes the colour and keeps its shape.
    ''' </summary>
    Public Sub overlay_color(ByVal bitmap As Bitmap, ByVal color As Color, Optional ByVal area As Rectangle = Nothing)
        Dim rgb As Integer = color.ToArgb And &HFFFFFF
        Dim a As Integer = color.A
        change_pixels(bitmap, area, Function(p As Integer) ((((p >> 24) And &HFF) * a \ 255) << 24) Or rgb)
    End Sub

    ''' <summary>
    ''' Turns the pixels to their grey level and multiplies their alpha by opacity (0.4 leaves 40 %).
    ''' </summary>
    Public Sub make_gray(ByVal bitmap As Bitmap, ByVal opacity As Single)
        change_pixels(bitmap, Rectangle.Empty, Function(p As Integer)
                                                   Dim r As Integer = (p >> 16) And &HFF, g As Integer = (p >> 8) And &HFF, b As Integer = p And &HFF
                                                   Dim gray As Integer = CInt(r * 0.299F + g * 0.587F + b * 0.114F)
                                                   Dim alpha As Integer = CInt(((p >> 24) And &HFF) * opacity)
                                                   Return (alpha << 24) Or (gray << 16) Or (gray << 8) Or gray
                                               End Function)
    End Sub
#End Region

End Module
End Namespace
