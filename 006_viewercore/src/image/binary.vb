' Holds one raw pixel buffer with its geometry, and turns it into or back from a flat byte array
' made of a 24-byte header (width, height, stride, pixel format, resample_from, data length)
' followed by the pixel bytes. The byte-array constructor copies the pixels into unmanaged memory
' that the object owns and frees on Dispose. The raw_bitmap constructor only wraps a pointer it
' never frees. get_native_data hands that same pointer back out without copying.
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Namespace image
Public Class binary
    Implements IDisposable
    Public ReadOnly width As Int32
    Public ReadOnly height As Int32
    Public ReadOnly stride As Int32
    Public ReadOnly pixel_format As PixelFormat
    Public ReadOnly resample_from As Integer = 0
    Public ReadOnly scan0 As IntPtr
    ''' <summary>
    ''' True means scan0 is not owned here, so Dispose must not free it. Only a successful
    ''' byte-array load sets it to False.
    ''' </summary>
    Private no_create_memory_space As Boolean = True
    ''' <summary>
    ''' Header size: six Int32 values of 4 bytes each.
    ''' </summary>
    Private Const data_offset As Int32 = 4 * 6
    Public ReadOnly Property Length As Int32
        Get
            ' Bytes covered by the rows whatever the row order. For example, height 50 with stride
            ' -400 gives 20000.
            Return height * Math.Abs(stride)
        End Get
    End Property
    ''' <summary>
    ''' The header order written here is the exact order the byte-array constructor reads back, so
    ''' the two must change together.
    ''' </summary>
    Public Function convert_to_bytes() As Byte()
        Dim result(data_offset + Length - 1) As Byte
        Dim pos As Int32 = 0
        BitConverter.GetBytes(width).CopyTo(result, pos) : pos += 4
        BitConverter.GetBytes(height).CopyTo(result, pos) : pos += 4
        BitConverter.GetBytes(stride).CopyTo(result, pos) : pos += 4
        BitConverter.GetBytes(CInt(pixel_format)).CopyTo(result, pos) : pos += 4
        BitConverter.GetBytes(resample_from).CopyTo(result, pos) : pos += 4
        BitConverter.GetBytes(Length).CopyTo(result, pos) : pos += 4
        ' Copies Length bytes straight from scan0, so the pointer must still be valid and cover
        ' the whole image.
        Marshal.Copy(scan0, result, data_offset, Length)
        Return result
    End Function
    Public Function get_native_data() As raw_bitmap
        ' The returned structure shares scan0 with this object, so it must not be used after
        ' Dispose frees owned memory.
        Return New raw_bitmap With {.Width = width, .Height = height, .Stride = CUInt(stride), .Scan0 = scan0}
    End Function
    Public Sub New(ByVal bytes As Byte())
        ' A buffer too short for the header leaves every field at its default and marks the object
        ' disposed.
        If bytes.Length < data_offset Then disposedValue = True : Return
        Dim pos As Int32 = 0
        width = BitConverter.ToInt32(bytes, pos) : pos += 4
        height = BitConverter.ToInt32(bytes, pos) : pos += 4
        stride = BitConverter.ToInt32(bytes, pos) : pos += 4
        pixel_format = BitConverter.ToInt32(bytes, pos) : pos += 4
        resample_from = BitConverter.ToInt32(bytes, pos) : pos += 4
        Dim l = BitConverter.ToInt32(bytes, pos) : pos += 4
        ' The buffer is accepted only when its stated data length matches the buffer size exactly
        ' and equals height times the absolute stride.
        ' Otherwise the object stays empty and is already marked disposed, so Dispose frees
        ' nothing.
        If data_offset + l = bytes.Length AndAlso CLng(height) * Math.Abs(CLng(stride)) = l Then
            ' This is the only place memory is allocated, which is why ownership is switched on
            ' only here.
            scan0 = Marshal.AllocHGlobal(l)
            Marshal.Copy(bytes, data_offset, scan0, l)
            no_create_memory_space = False
        Else
            width = 0 : height = 0 : stride = 0 : pixel_format = PixelFormat.Undefined : resample_from = 0 : scan0 = 0
            disposedValue = True
        End If
    End Sub
    ''' <summary>
    ''' Takes the caller's pointer as is. The caller keeps ownership and must keep the memory alive
    ''' while this object is used.
    ''' </summary>
    Public Sub New(ByVal raw As raw_bitmap, ByVal pixel_format As PixelFormat, ByVal resample_from As Integer)
        Me.pixel_format = pixel_format
        Me.resample_from = resample_from
        Me.width = raw.Width
        Me.height = raw.Height
        Me.stride = raw.stride
        Me.scan0 = raw.Scan0
        Me.no_create_memory_space = True
    End Sub
#Region "IDisposable Support"
    Friend disposedValue As Boolean
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            ' Frees only memory this object allocated, and clears the flag so a second call cannot
            ' free it twice.
            If Not Me.no_create_memory_space AndAlso Not scan0 = IntPtr.Zero Then
                Marshal.FreeHGlobal(Me.scan0)
                Me.no_create_memory_space = True
            End If
        End If
        Me.disposedValue = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
End Namespace
