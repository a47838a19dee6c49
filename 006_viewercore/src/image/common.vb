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
End Module
End Namespace
