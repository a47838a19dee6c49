Namespace image
''' <summary>
''' Pixel memory of a picture: the fields follow the layout of a GDI+ BitmapData, so the fourth
''' field holds the GDI+ pixel format when the data came from a Bitmap.
''' </summary>
<System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential)>
Public Structure raw_bitmap
    Public Width As Integer
    Public Height As Integer
    Public Stride As UInt32
    Public unknown As Integer
    Public Scan0 As IntPtr
    Public reserved As IntPtr

    ''' <summary>
    ''' Stride times height, in bytes.
    ''' </summary>
    Public ReadOnly Property length As Integer
        Get
            Return CInt(Stride) * Height
        End Get
    End Property

    Public ReadOnly Property size As Size
        Get
            Return New Size(Width, Height)
        End Get
    End Property

    ''' <summary>
    ''' From the pixel format when one is held; otherwise the whole bytes of a row per pixel.
    ''' </summary>
    Public ReadOnly Property byte_per_pixel As Integer
        Get
            If unknown <> 0 AndAlso [Enum].IsDefined(GetType(System.Drawing.Imaging.PixelFormat), unknown) Then Return System.Drawing.Image.GetPixelFormatSize(CType(unknown, System.Drawing.Imaging.PixelFormat)) \ 8
            If Width > 0 Then Return CInt(Stride) \ Width
            Return 0
        End Get
    End Property

    Public ReadOnly Property can_use As Boolean
        Get
            Return Scan0 <> IntPtr.Zero AndAlso Width > 0 AndAlso Height > 0 AndAlso Stride <> 0
        End Get
    End Property

    Public Shared Function from_bitmap(bmp As Bitmap) As raw_bitmap
        Return common.get_native_data(bmp)
    End Function

    ''' <summary>
    ''' A GDI+ bitmap over this same memory: nothing is copied, so the memory must outlive it.
    ''' </summary>
    Public Function make_join_bitmap(format As System.Drawing.Imaging.PixelFormat) As Bitmap
        If Not can_use Then Return Nothing
        Return New Bitmap(Width, Height, CInt(Stride), format, Scan0)
    End Function

    ''' <summary>
    ''' Copies the rows of src_rect into dst_rect of destination, both clipped to their pictures.
    ''' Only equal sizes and equal pixel sizes are copied; anything else returns False.
    ''' </summary>
    Public Function rect_copy(destination As raw_bitmap, src_rect As Rectangle, dst_rect As Rectangle) As Boolean
        If Not can_use OrElse Not destination.can_use OrElse src_rect.Size <> dst_rect.Size Then Return False
        Dim pixel_size As Integer = byte_per_pixel
        If pixel_size = 0 OrElse pixel_size <> destination.byte_per_pixel Then Return False
        ' The source is clipped first, and the destination is moved by the same amounts.
        Dim clip As Rectangle = Rectangle.Intersect(src_rect, New Rectangle(Point.Empty, size))
        dst_rect = New Rectangle(dst_rect.X + clip.X - src_rect.X, dst_rect.Y + clip.Y - src_rect.Y, clip.Width, clip.Height)
        Dim dst_clip As Rectangle = Rectangle.Intersect(dst_rect, New Rectangle(Point.Empty, destination.size))
        clip = New Rectangle(clip.X + dst_clip.X - dst_rect.X, clip.Y + dst_clip.Y - dst_rect.Y, dst_clip.Width, dst_clip.Height)
        If clip.Width <= 0 OrElse clip.Height <= 0 Then Return True
        Dim row_length As Integer = clip.Width * pixel_size
        Dim source_row As IntPtr = Scan0 + CInt(clip.Y * Stride) + clip.X * pixel_size
        Dim destination_row As IntPtr = destination.Scan0 + CInt(dst_clip.Y * destination.Stride) + dst_clip.X * pixel_size
        For y As Integer = 1 To clip.Height
            extension.copy_memory(destination_row, source_row, CUInt(row_length))
            source_row += CInt(Stride)
            destination_row += CInt(destination.Stride)
        Next
        Return True
    End Function

    ''' <summary>
    ''' Writes the color into every pixel of the rectangle, clipped to the picture. Pixels are
    ''' stored blue, green, red, alpha; 3-byte pixels take no alpha, 2- and 1-byte pixels are left.
    ''' </summary>
    Public Sub fill_rectangle(color As Color, rect As Rectangle)
        If Not can_use Then Return
        rect.Intersect(New Rectangle(Point.Empty, size))
        Dim pixel_size As Integer = byte_per_pixel
        If rect.Width <= 0 OrElse rect.Height <= 0 OrElse pixel_size < 3 Then Return
        Dim pixel As Byte() = {color.B, color.G, color.R, color.A}
        Dim row(rect.Width * pixel_size - 1) As Byte
        For x As Integer = 0 To rect.Width - 1
            Array.Copy(pixel, 0, row, x * pixel_size, Math.Min(pixel_size, 4))
        Next
        Dim target As IntPtr = Scan0 + CInt(rect.Y * Stride) + rect.X * pixel_size
        For y As Integer = 1 To rect.Height
            System.Runtime.InteropServices.Marshal.Copy(row, 0, target, row.Length)
            target += CInt(Stride)
        Next
    End Sub
End Structure
End Namespace
