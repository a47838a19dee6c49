' A managed byte array of pixel rows together with the width, height, stride and format needed to
' read them.
Imports System.Drawing.Imaging
Namespace image
Public Class managed_copy
    Public width As Int32
    Public height As Int32
    Public stride As Int32
    Public pixel_format As PixelFormat
    Public bits As Byte() = Nothing
    Public ReadOnly Property Length As Int32
        Get
            Return height * Math.Abs(stride)
        End Get
    End Property
End Class
End Namespace
