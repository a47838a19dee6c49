Namespace image
Public Module common
    ''' <summary>
    ''' Reads the pixel memory of a GDI+ bitmap through LockBits in its own format. The lock is
    ''' released at once, so the pointer stays good only while GDI+ keeps the pixels in that same
    ''' format in place (libgdiplus does so for 32-bit pictures, not for 24-bit or indexed ones).
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function get_native_data(bmp As Bitmap) As raw_bitmap
        Dim data As raw_bitmap = Nothing
        If bmp Is Nothing Then Return data
        Dim locked As System.Drawing.Imaging.BitmapData = bmp.LockBits(New Rectangle(Point.Empty, bmp.Size), System.Drawing.Imaging.ImageLockMode.ReadWrite, bmp.PixelFormat)
        Try
            data.Width = locked.Width
            data.Height = locked.Height
            data.Stride = CUInt(Math.Abs(locked.Stride))
            data.unknown = CInt(locked.PixelFormat)
            data.Scan0 = locked.Scan0
        Finally
            bmp.UnlockBits(locked)
        End Try
        Return data
    End Function

    ''' <summary>
    ''' A new bitmap in format with the pixels and resolution of bmp, copied through LockBits.
    ''' libgdiplus keeps the memory of such a fresh 32bpp RGB bitmap where get_native_data points,
    ''' and it can turn it with RotateFlip; a 24 or 32bpp RGB picture that has been drawn it
    ''' cannot turn (it frees the pixels twice).
    ''' </summary>
    Public Function copy_pixels(bmp As Bitmap, format As System.Drawing.Imaging.PixelFormat) As Bitmap
        Dim result As New Bitmap(bmp.Width, bmp.Height, format)
        If bmp.HorizontalResolution > 0 AndAlso bmp.VerticalResolution > 0 Then result.SetResolution(bmp.HorizontalResolution, bmp.VerticalResolution)
        Dim area As New Rectangle(Point.Empty, bmp.Size)
        Dim source = bmp.LockBits(area, System.Drawing.Imaging.ImageLockMode.ReadOnly, format)
        Dim target = result.LockBits(area, System.Drawing.Imaging.ImageLockMode.WriteOnly, format)
        Dim row(Math.Min(Math.Abs(source.Stride), Math.Abs(target.Stride)) - 1) As Byte
        For y As Integer = 0 To area.Height - 1
            System.Runtime.InteropServices.Marshal.Copy(source.Scan0 + y * source.Stride, row, 0, row.Length)
            System.Runtime.InteropServices.Marshal.Copy(row, 0, target.Scan0 + y * target.Stride, row.Length)
        Next
        result.UnlockBits(target)
        bmp.UnlockBits(source)
        Return result
    End Function
End Module
End Namespace
