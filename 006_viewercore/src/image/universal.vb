' Holds one decoded picture in up to three forms: a GDI+ Bitmap, a WPF BitmapSource and a binary
' buffer, plus a raw_bitmap view of the pixels of whichever form is current. The init overloads
' make one form the owner of the pixels and dispose the others. Bitmap, BitmapSource and binary
' rebuild a missing form on demand from raw_data or from another form. Read and write locks from
' the base class guard these conversions, and they are refused once the object is disposed or
' holds nothing. Shared counters track live surfaces and their pixels from registration in the
' constructors to disposal, and frame offsets let an animation frame be smaller than its logical
' canvas.
Imports viewer_core.binary_functions
Imports core.extensions

Imports System.Drawing.Imaging
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Interop.Imaging
Imports PixelFormat = System.Drawing.Imaging.PixelFormat

Imports wic

Imports core
Imports core.IOF

Imports viewer_core.common


Namespace image
Public Class universal : Inherits core.background.read_write_lock_object : Implements IDisposable

    ''' <summary>
    ''' Running total of width*height over all registered instances; it is changed only through
    ''' Interlocked calls, so constructors and disposals on different threads keep it consistent.
    ''' </summary>
    Private Shared pixels_used As Long = 0
    Public parent As stack
    Public width, height As Integer
    Public format As PixelFormat
    ''' <summary>
    ''' After an init call only one of the three joint_ fields holds pixels; the others are rebuilt
    ''' from raw_data when asked for.
    ''' </summary>
    Private joint_bitmap As Bitmap
    Private joint_bitmap_source As BitmapSource
    Private joint_binary As binary
    ''' <summary>
    ''' Reassigned whenever the owning form changes; the conversions, crops, copies and save paths
    ''' read pixels through it.
    ''' </summary>
    Friend raw_data As raw_bitmap
    Private Declare Function GdipImageRotateFlip Lib "GdiPlus.dll" (ByVal handle As IntPtr, ByVal palette As Integer) As Integer

    ''' <summary>
    ''' Both lock overrides fail at once when useble is False, so every caller that checks the
    ''' result skips work on a disposed or empty picture.
    ''' </summary>
    Protected Overrides Function lock_for_read() As Boolean
        Return useble() AndAlso MyBase.lock_for_read()
    End Function

    Protected Overrides Function lock_for_write() As Boolean
        Return useble() AndAlso MyBase.lock_for_write()
    End Function
    ''' <summary>
    ''' Pixel size of the stored form without frame offsets, tried from BitmapSource, then Bitmap,
    ''' then raw_data, falling back to the logical size when none is present.
    ''' </summary>
    Public ReadOnly Property real_size As Size
        Get
            If joint_bitmap_source IsNot Nothing Then
                Return New Size(joint_bitmap_source.PixelWidth, joint_bitmap_source.PixelHeight)
            End If
            If joint_bitmap IsNot Nothing Then
                Return New Size(joint_bitmap.Width, joint_bitmap.Height)
            End If
            If raw_data.can_use Then
                Return New Size(raw_data.Width, raw_data.Height)
            End If
            Return size
        End Get
    End Property
    ''' <summary>
    ''' Logical size, which includes the frame offsets added in init: a GIF frame of 300x200 on a
    ''' 500x400 canvas reports 500x400 here while real_size gives 300x200.
    ''' </summary>
    Public ReadOnly Property size As Size
        Get
            Return New Size(width, height)
        End Get
    End Property
    Public ReadOnly Property max_side As Integer
        Get
            Return Math.Max(width, height)
        End Get
    End Property
    Private Shared instances As Integer
    ''' <summary>
    ''' registered_pixels keeps the amount added at registration, so unregister subtracts exactly
    ''' that even if width and height changed since.
    ''' </summary>
    Private registered As Boolean
    Private registered_pixels As Long
    ''' <summary>
    ''' Serialises the on-demand build in Bitmap, which holds only a read lock and so can run on
    ''' several threads at once.
    ''' </summary>
    Private ReadOnly bitmap_build_sync As New Object
    Public Shared Function surfaces_count() As Integer
        Return instances
    End Function
    Public Shared Function pixel_count() As Long
        Return pixels_used
    End Function
    ''' <summary>
    ''' Counts the instance only when it already holds usable pixels; an instance left empty is
    ''' never counted, and unregister_instance then does nothing for it.
    ''' </summary>
    Protected Shared Sub register_instance(ByVal Bitmap As universal)
        If Bitmap.can_use Then
            Threading.Interlocked.Increment(instances)
            Bitmap.registered_pixels = Bitmap.width * Bitmap.height
            Threading.Interlocked.Add(pixels_used, Bitmap.registered_pixels)
            Bitmap.registered = True
            Bitmap.info.create_time = Now
        End If
    End Sub
    Protected Shared Sub unregister_instance(ByVal Bitmap As universal)
        If Bitmap.registered Then
            Threading.Interlocked.Decrement(instances)
            Threading.Interlocked.Add(pixels_used, -Bitmap.registered_pixels)
            Bitmap.registered = False
        End If
    End Sub
    ''' <summary>
    ''' Takes a BitmapSource as the new owner of the pixels: the previous source is disposed unless
    ''' it is the same object, the GDI and binary forms are dropped, and the source is frozen before
    ''' its pixel pointer is read, so WPF lets other threads use it.
    ''' </summary>
    Private Sub init(ByVal source As BitmapSource)
        If source IsNot Nothing Then
            If source IsNot joint_bitmap_source Then
                joint_bitmap_source.try_dispose()
                joint_bitmap_source = Nothing
            End If
            joint_bitmap.try_dispose()
            joint_bitmap = Nothing
            joint_binary.try_dispose()
            joint_binary = Nothing
            source.try_freeze()
            raw_data = source.get_native_data
            joint_bitmap_source = source
            If joint_bitmap_source IsNot Nothing Then
                ' The logical size adds the frame offsets to the pixel size, so frame must already
                ' be set before init runs, as the resizing constructor does.
                width = joint_bitmap_source.PixelWidth + frame.offsets.width
                height = joint_bitmap_source.PixelHeight + frame.offsets.height
                format = joint_bitmap_source.Format.pixel_format
            Else
                width = 0
                height = 0
                format = PixelFormat.Undefined
                info = Nothing
            End If
        End If
    End Sub
    ''' <summary>
    ''' Same hand-over as the BitmapSource overload, for a GDI bitmap; an unusable bitmap leaves the
    ''' current state untouched.
    ''' </summary>
    Private Sub init(ByVal source As Bitmap)
        If source.can_use Then
            joint_bitmap_source.try_dispose()
            joint_bitmap_source = Nothing
            If source IsNot joint_bitmap Then joint_bitmap.try_dispose() : joint_bitmap = Nothing
            joint_binary.try_dispose()
            joint_binary = Nothing
            raw_data = source.get_native_data
            joint_bitmap = source
            If joint_bitmap.can_use Then
                width = joint_bitmap.Width + frame.offsets.width
                height = joint_bitmap.Height + frame.offsets.height
                format = joint_bitmap.PixelFormat
            Else
                width = 0
                height = 0
                format = PixelFormat.Undefined
                info = Nothing
            End If
        End If
    End Sub
    ''' <summary>
    ''' The binary carries resample_from. When it is larger than the longer side, info records the
    ''' scale-down: an 800x600 buffer with resample_from 3000 is marked as resampled from 3000.
    ''' </summary>
    Private Sub init(ByVal source As binary)
        If source.can_use Then
            joint_bitmap_source.try_dispose()
            joint_bitmap_source = Nothing
            joint_bitmap.try_dispose()
            joint_bitmap = Nothing
            If source IsNot joint_binary Then joint_binary.try_dispose() : joint_binary = Nothing
            raw_data = source.get_native_data
            joint_binary = source
            If joint_binary.can_use Then
                width = joint_binary.width + frame.offsets.width
                height = joint_binary.height + frame.offsets.height
                format = joint_binary.pixel_format
                If joint_binary.resample_from > Math.Max(joint_binary.width, joint_binary.height) Then
                    info.is_resampled = True
                    info.resampled_from = joint_binary.resample_from
                End If
            Else
                width = 0
                height = 0
                format = PixelFormat.Undefined
                info = Nothing
            End If
        End If
    End Sub
    ''' <summary>
    ''' Clears every form under the write lock when that lock can be taken; when the lock is
    ''' refused, the fields are still cleared.
    ''' </summary>
    Private Sub full_free()
        Dim control As Boolean = lock_for_write()
        joint_bitmap_source.try_dispose()
        joint_bitmap_source = Nothing
        joint_bitmap.try_dispose()
        joint_bitmap = Nothing
        joint_binary.try_dispose()
        joint_binary = Nothing
        raw_data = Nothing
        format = PixelFormat.Undefined
        width = 0
        height = 0

        If control Then unlock_for_write()
    End Sub
    Friend ReadOnly dispose_sync As New Object
    Protected disposedValue As Boolean
    ''' <summary>
    ''' The release runs only once; later calls just set disposedValue again.
    ''' </summary>
    Sub Dispose(ByVal disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                ' Unregister before full_free; the pixel total is reduced by the amount recorded
                ' at registration.
                unregister_instance(Me)
                full_free()
            End If
        End If
        disposedValue = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub
    ''' <summary>
    ''' Builds the GDI form on first use from raw_data, else the binary, else the BitmapSource. The
    ''' check is repeated inside the SyncLock so two readers do not both build it. It returns
    ''' whatever joint_bitmap then holds, which may be Nothing.
    ''' </summary>
    Public Function Bitmap() As Bitmap
        If Not joint_bitmap.can_use AndAlso lock_for_read() Then
            SyncLock bitmap_build_sync
                If Not joint_bitmap.can_use Then
                    If raw_data.can_use Then
                        joint_bitmap = raw_data.make_join_bitmap(format)
                    ElseIf joint_binary.can_use Then
                        raw_data = joint_binary.get_native_data
                        joint_bitmap = raw_data.make_join_bitmap(format)
                    ElseIf joint_bitmap_source IsNot Nothing Then
                        raw_data = joint_bitmap_source.get_native_data
                        joint_bitmap = raw_data.make_join_bitmap(format)
                    End If
                End If
            End SyncLock
            unlock_for_read()
        End If
        Return joint_bitmap
    End Function
    ''' <summary>
    ''' Builds the WPF form under the write lock, because on success the GDI and binary forms are
    ''' disposed and raw_data is moved to the new source, which is then the only form.
    ''' </summary>
    Public Function BitmapSource() As BitmapSource
        If joint_bitmap_source Is Nothing AndAlso lock_for_write() Then
            If raw_data.can_use = False Then
                If joint_bitmap.can_use Then
                    raw_data = joint_bitmap.get_native_data
                ElseIf joint_binary.can_use Then
                    raw_data = joint_binary.get_native_data
                End If
            End If

            If raw_data.can_use Then
                If joint_bitmap_source IsNot Nothing Then
                    joint_bitmap_source.try_dispose()
                End If
                Try

                    joint_bitmap_source = Windows.Media.Imaging.BitmapSource.Create(raw_data.Width, raw_data.Height, dpiX, dpiY, format.pixel_format, Nothing, raw_data.Scan0, raw_data.length, raw_data.Stride)
                Catch ex As Exception
                    ' Err.Number 7 is the Visual Basic out-of-memory code: memory is collected and
                    ' creation is tried once more, while any other failure is rethrown.
                    Select Case Err.Number
                        Case 7
                            memory_free()
                            joint_bitmap_source = Windows.Media.Imaging.BitmapSource.Create(raw_data.Width, raw_data.Height, dpiX, dpiY, format.pixel_format, Nothing, raw_data.Scan0, raw_data.length, raw_data.Stride)
                        Case Else
                            Throw ex
                    End Select
                End Try
                joint_bitmap.try_dispose() : joint_bitmap = Nothing
                joint_binary.try_dispose() : joint_binary = Nothing
                raw_data = joint_bitmap_source.get_native_data
            End If
            unlock_for_write()
        End If
        Return joint_bitmap_source
    End Function
    ''' <summary>
    ''' Builds the binary form from raw_data, the GDI bitmap or the BitmapSource, in that order,
    ''' passing info.resampled_from so the resample origin travels with the buffer; unlike
    ''' BitmapSource it leaves the other forms in place.
    ''' </summary>
    Public Function binary() As binary
        If Not joint_binary.can_use Then
            joint_binary = Nothing
            If lock_for_read() Then
                If raw_data.can_use Then
                    joint_binary = New binary(raw_data, format, info.resampled_from)
                ElseIf joint_bitmap.can_use Then
                    raw_data = joint_bitmap.get_native_data
                    joint_binary = New binary(raw_data, format, info.resampled_from)
                ElseIf joint_bitmap_source.can_use Then
                    raw_data = joint_bitmap_source.get_native_data
                    joint_binary = New binary(raw_data, format, info.resampled_from)
                End If
                unlock_for_read()
            End If
        End If
        Return joint_binary
    End Function
    Sub New(ByVal Source As universal, ByVal NewSize As Size, Optional ByVal Quality As bitmap_resample_quality = bitmap_resample_quality.Standart)
        Me.New(Source, NewSize.Width, NewSize.Height, Quality)
    End Sub
    ''' <summary>
    ''' Creates a blank WriteableBitmap of the given size. When the format has no WPF counterpart,
    ''' or creation throws, the instance stays empty and is not counted.
    ''' </summary>
    Sub New(ByVal NewWidth As Integer, ByVal NewHeight As Integer, ByVal PixelFormat As PixelFormat)
        Dim wpf_pf As Windows.Media.PixelFormat
        If PixelFormat.pixel_format(wpf_pf) Then
            Try
                init(New WriteableBitmap(NewWidth, NewHeight, dpiX, dpiY, wpf_pf, Nothing))
            Catch ex As Exception

            End Try
        End If
        register_instance(Me)
    End Sub

    Sub New(ByVal bmp As BitmapSource)
        init(bmp)
        register_instance(Me)
    End Sub
    Sub New(ByVal bmp As Bitmap)
        init(bmp)
        register_instance(Me)
    End Sub
    Sub New(ByVal bmp As binary)
        init(bmp)
        register_instance(Me)
    End Sub

    ''' <summary>
    ''' Makes a resized copy of Source while holding its read lock. Frame offsets are scaled by the
    ''' same factors and taken off the target, so only the pixel area is resampled. Example: a
    ''' 4000x3000 source with NewWidth 800 and no height gives NewHeight 600 and both scales 0.2.
    ''' The WPF path is used whenever Source has a BitmapSource or binary, the GDI path only for a
    ''' bitmap alone, and an equal size clones instead of resampling.
    ''' </summary>
    Sub New(ByVal Source As universal, ByVal NewWidth As Integer, Optional ByVal NewHeight As Integer = -1, Optional ByVal Quality As bitmap_resample_quality = bitmap_resample_quality.Standart)
        If Source IsNot Nothing AndAlso Source.lock_for_read Then
            If NewHeight = -1 Then NewHeight = CInt(NewWidth / Source.width * Source.height)
            Dim scale_k As Single = CSng(NewWidth / Source.width)
            Dim scale_c As Single
            If NewHeight = -1 Then
                scale_c = scale_k
                NewHeight = CInt(Source.height * scale_c)
            Else
                scale_c = CSng(NewHeight / Source.height)
            End If
            frame = Source.frame
            frame.offsets.scale(scale_k, scale_c)
            Dim w As Integer = NewWidth - frame.offsets.width
            Dim h As Integer = NewHeight - frame.offsets.height
            Dim new_size As Size = New Size(w, h)
            Dim type As universal_content_type = Source.content
            Select Case True
                Case (type And universal_content_type.bitmap_source) <> 0, (type And universal_content_type.binary) <> 0
                    If Source.real_size <> new_size Then
                        Dim _bmp As BitmapSource = Source.BitmapSource.resample_bitmap_source_by_api(new_size, Quality, True)
                        info.is_resampled = True
                        ' resampled_from keeps the first original side across chains: resizing a
                        ' copy already resampled from 4000 still records 4000, not the copy's own
                        ' size.
                        If Source.info.is_resampled Then info.resampled_from = Source.info.resampled_from Else info.resampled_from = Source.max_side
                        init(_bmp)
                    Else
                        Source.BitmapSource.try_freeze()
                        Dim bmp As BitmapSource = Source.BitmapSource.Clone
                        info.is_resampled = Source.info.is_resampled
                        info.resampled_from = Source.info.resampled_from
                        info.is_copy = True
                        init(bmp)
                    End If
                Case (type And universal_content_type.bitmap) <> 0
                    If Source.real_size <> new_size Then
                        Dim _bmp As Bitmap = Source.Bitmap.resample_bitmap(new_size, Quality)
                        info.is_resampled = True
                        If Source.info.is_resampled Then info.resampled_from = Source.info.resampled_from Else info.resampled_from = Source.max_side
                        init(_bmp)
                    Else
                        Dim _bmp As Bitmap = DirectCast(Source.Bitmap.Clone, Bitmap)
                        info.is_resampled = Source.info.is_resampled
                        info.resampled_from = Source.info.resampled_from
                        info.is_copy = True
                        init(_bmp)
                    End If
                ' No form to copy from: the instance stays empty, and register_instance below does
                ' not count it.
                Case Else

            End Select
            Source.unlock_for_read()
        End If
        register_instance(Me)
    End Sub
    ''' <summary>
    ''' Wraps a GDI HBITMAP. A Bgra32 result is frozen and re-created as Bgr32 over the same pixel
    ''' buffer, so the fourth byte of each pixel is not read as alpha.
    ''' </summary>
    Shared Function from_hbitmap(ByVal hbitmap As IntPtr) As universal
        Dim _bmp As BitmapSource = CreateBitmapSourceFromHBitmap(hbitmap, IntPtr.Zero, Windows.Int32Rect.Empty, BitmapSizeOptions.FromEmptyOptions())
        If _bmp.Format = PixelFormats.Bgra32 Then 'Небольшая бага WIC
            _bmp.Freeze()
            Dim raw As raw_bitmap = _bmp.get_native_data
            Return New universal(Windows.Media.Imaging.BitmapSource.Create(raw.Width, raw.Height, dpiX, dpiY, PixelFormats.Bgr32, Nothing, raw.Scan0, raw.length, raw.Stride))
        Else
            Return New universal(_bmp)
        End If
    End Function

    ''' <summary>
    ''' Builds a new instance from a pixel pointer and format; the raw_bitmap pointer must stay
    ''' valid until BitmapSource.Create returns.
    ''' </summary>
    Shared Function copy_of(ByVal raw_data As raw_bitmap, ByVal format As PixelFormat) As universal
        Return New universal(Windows.Media.Imaging.BitmapSource.Create(raw_data.Width, raw_data.Height, dpiX, dpiY, format.pixel_format, Nothing, raw_data.Scan0, raw_data.length, raw_data.Stride))
    End Function

    ''' <summary>
    ''' Converts the BitmapSource to another pixel format through a frozen FormatConvertedBitmap;
    ''' nothing happens when the format has no WPF counterpart or already matches.
    ''' </summary>
    Private Sub rebit(ByVal Pixel As PixelFormat)
        Dim _pf As Windows.Media.PixelFormat
        If Pixel.pixel_format(_pf) Then
            If Not joint_bitmap_source.Format = _pf Then
                Dim _convbmp As New FormatConvertedBitmap
                With _convbmp
                    .BeginInit()
                    .Source = joint_bitmap_source
                    .DestinationFormat = _pf
                    .EndInit()
                    .Freeze()
                End With
                init(_convbmp)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The copy is built from a clone of the BitmapSource, which is created on demand. Its init ran
    ''' with empty frame offsets, so info, frame and the logical size are copied over afterwards.
    ''' </summary>
    Public Function copy() As universal
        If lock_for_read() = False Then Return Nothing
        BitmapSource.try_freeze()
        copy = New universal(BitmapSource.Clone)
        unlock_for_read()
        copy.info = info
        copy.frame = frame
        copy.width = width
        copy.height = height
    End Function


    ''' <summary>
    ''' Copies the pixels into a new GDI bitmap of the same pixel size and format. The bytes are
    ''' copied only when both buffers have the same length, that is the same stride and height;
    ''' otherwise the new bitmap keeps its initial content.
    ''' </summary>
    Function copy_without_wpf() As universal
        Dim bmp As New Bitmap(raw_data.Width, raw_data.Height, format)
        If lock_for_read() = False Then Return Nothing
        Dim a As raw_bitmap = Me.raw_data
        Dim b As raw_bitmap = bmp.get_native_data
        If a.length = b.length Then copy_memory(b.Scan0, a.Scan0, a.length)
        unlock_for_read()
        Return New universal(bmp) With {.info = info, .frame = frame, .width = width, .height = height}
    End Function


#Region "Transform"
    ''' <summary>
    ''' GDI+ rotation is used only when the picture holds a GDI bitmap and no BitmapSource; every
    ''' other case goes through WIC, which builds the BitmapSource first if needed.
    ''' </summary>
    Public Overridable Sub rotate(ByVal type As RotateFlipType)
        If Not lock_for_write() Then Return
        Dim content As universal_content_type = Me.content
        If (content And universal_content_type.bitmap_source) = 0 AndAlso (content And universal_content_type.bitmap) <> 0 Then
            inner_gdi_rotate(type, False)
        Else
            inner_wic_rotate(type)
        End If
        unlock_for_write()
    End Sub

    ''' <summary>
    ''' Rotates a copy of the bitmap, turns the frame offsets to match and installs the copy through
    ''' init. joint_bitmap is cleared first, so init does not dispose the old bitmap. memory_free
    ''' runs beforehand so a large copy has room.
    ''' </summary>
    Private Sub inner_gdi_rotate(ByVal type As RotateFlipType, ByVal is_full_file As Boolean)
        Dim bmp As Bitmap = Bitmap()
        Dim free As Boolean = memory_free()

        ' The branch that suspends file._load needs both low memory and is_full_file; rotate, the
        ' only caller, passes False.
        If free AndAlso is_full_file Then
            With file._load
                .suspend_functiuon()
                bmp = common.copy_pixels(bmp, bmp.PixelFormat) : joint_bitmap = Nothing : bmp.RotateFlip(type)
                .resume_functiuon()
            End With
        Else
            ' The lock on the bitmap keeps paint from drawing it while it rotates (a fresh copy turns:
            ' libgdiplus cannot turn a drawn picture in place, see common.copy_pixels; the old one is
            ' left to the collector, as paint may still hold it).
            SyncLock bmp
                bmp = common.copy_pixels(bmp, bmp.PixelFormat) : joint_bitmap = Nothing : bmp.RotateFlip(type)
            End SyncLock
        End If

        rotate_offsets(type)
        init(bmp)

    End Sub

    ''' <summary>
    ''' Maps the GDI+ rotate-flip value to WIC transform flags. The eight cases cover every value of
    ''' the enum, whose other names are aliases of these, and RotateNoneFlipNone returns before the
    ''' offsets or pixels change.
    ''' </summary>
    Private Sub inner_wic_rotate(ByVal type As RotateFlipType)
        Dim t As WICBitmapTransformOptions
        Select Case type
            Case RotateFlipType.Rotate90FlipNone
                t = WICBitmapTransformOptions.Rotate90
            Case RotateFlipType.Rotate180FlipNone
                t = WICBitmapTransformOptions.Rotate180
            Case RotateFlipType.Rotate270FlipNone
                t = WICBitmapTransformOptions.Rotate270
            Case RotateFlipType.RotateNoneFlipX
                t = WICBitmapTransformOptions.FlipHorizontal
            Case RotateFlipType.Rotate90FlipX
                t = WICBitmapTransformOptions.Rotate90 Or WICBitmapTransformOptions.FlipVertical
            Case RotateFlipType.Rotate180FlipX
                t = WICBitmapTransformOptions.FlipVertical
            Case RotateFlipType.Rotate270FlipX
                t = WICBitmapTransformOptions.Rotate90 Or WICBitmapTransformOptions.FlipHorizontal
            Case RotateFlipType.RotateNoneFlipNone
                Return
        End Select
        rotate_offsets(type)
        init(WIC.rotate(BitmapSource, t))
    End Sub

    ''' <summary>
    ''' The low two bits of the RotateFlipType value count quarter turns, and bit value 4 marks a
    ''' horizontal flip; each turn moves the margins one side round. Example: top 1, left 2, bottom
    ''' 3, right 4 become top 2, left 3, bottom 4, right 1 after one turn, and Rotate270FlipNone (3)
    ''' repeats this three times.
    ''' </summary>
    Private Sub rotate_offsets(ByVal type As RotateFlipType)
        With frame.offsets
            For i As Integer = 1 To (CInt(type) And 3)
                Dim old_top As Integer = .top
                .top = .left : .left = .bottom : .bottom = .right : .right = old_top
            Next
            If (CInt(type) And 4) <> 0 Then
                Dim old_left As Integer = .left : .left = .right : .right = old_left
            End If
        End With
    End Sub

    ''' <summary>
    ''' Draws the BitmapSource through a TransformedBitmap into a frozen Pbgra32 RenderTargetBitmap
    ''' sized to the transformed pixels, which becomes the only form. joint_bitmap_source is cleared
    ''' rather than disposed, as the drawing came from it, and the forced full collection frees the
    ''' old buffers at once.
    ''' </summary>
    Private Sub apply_transform(ByVal t As Transform)
        Dim _tbmp As TransformedBitmap
        Dim _dv As DrawingVisual
        Dim _dc As DrawingContext
        Dim _rtb As RenderTargetBitmap
        If Not lock_for_write() Then Return
        _tbmp = New TransformedBitmap
        With _tbmp
            .BeginInit()
            .Source = joint_bitmap_source
            .Transform = t
            .EndInit()
        End With

        _dv = New DrawingVisual
        _dc = _dv.RenderOpen
        _dc.DrawImage(_tbmp, New Windows.Rect(0.0, 0.0, _tbmp.PixelWidth, _tbmp.PixelHeight))
        _dc.Close()

        _rtb = New RenderTargetBitmap(_tbmp.PixelWidth, _tbmp.PixelHeight, 0, 0, PixelFormats.Pbgra32)
        _rtb.Render(_dv)
        _rtb.Freeze()

        _tbmp = Nothing
        _dv = Nothing
        joint_bitmap_source = Nothing
        joint_bitmap.try_dispose()
        joint_bitmap = Nothing
        init(_rtb)
        GC.Collect(2)
        GC.WaitForPendingFinalizers()
        unlock_for_write()
    End Sub

    ''' <summary>
    ''' Turns the picture by the EXIF orientation read for the file.
    ''' </summary>
    Public Function rotate_for_file(ByVal file As file) As Boolean
        Return rotate_for_orientanon(file.orientation)
    End Function

    ''' <summary>
    ''' When more than half of the memory is in use, collects garbage and returns True.
    ''' </summary>
    Private Shared Function memory_free() As Boolean
        If Not core.globals.half_memory_fill() Then Return False
        GC.Collect()
        GC.WaitForPendingFinalizers()
        GC.Collect()
        Return True
    End Function

    ''' <summary>
    ''' The table is indexed by the EXIF orientation and gives a RotateFlipType value: orientation 6
    ''' gives 1 (Rotate90FlipNone), 3 gives 2 and 8 gives 3. An orientation of 1 or lower does
    ''' nothing, and the result is True in every case.
    ''' </summary>
    Private Function rotate_for_orientanon(ByVal exif_orientation As Integer) As Boolean
        Const orientationNormal As Integer = 1

        Static orientation_rotate As Integer() = {0, 0, 4, 2, 6, 5, 1, 7, 3}
        If exif_orientation > orientationNormal Then rotate(orientation_rotate(exif_orientation))
        Return True
    End Function
#End Region
    ''' <summary>
    ''' Reads a property item from the GDI bitmap by a numeric id passed as a string. Id 34850 first
    ''' maps its first byte to a shooting-mode label, and other byte values fall through to the
    ''' general decoding. The item type then picks the decoding: 1 a byte, 2 ASCII without the
    ''' trailing null, 3 unsigned 16-bit, 4 signed 32-bit, 5 an unsigned 32-bit numerator and
    ''' denominator. Any other type gives an empty string.
    ''' </summary>
    Public Function ReadProperty(ByVal PropName As String) As Object
        Dim id As Integer = CInt(PropName)
        Dim item As PropertyItem = joint_bitmap.GetPropertyItem(id)
        If id = 34850 Then
            Select Case item.Value(0)
                Case 1
                    Return "M"
                Case 2
                    Return "AUTO"
                Case 3
                    Return "А (Av)"
                Case 4
                    Return "S (Tv)"
                Case 5
                    Return "LOW"
                Case 6
                    Return "ACTION"
                Case 7
                    Return "PORTRAIT"
                Case 8
                    Return "LANDSCAPE"
            End Select
        End If
        With item
            Select Case .Type
                Case 1
                    Return .Value(0)
                Case 2
                    Return Text.Encoding.ASCII.GetString(.Value, 0, .Value.Length - 1)
                Case 3
                    Return BitConverter.ToUInt16(.Value, 0)
                Case 4
                    Return BitConverter.ToInt32(.Value, 0)
                Case 5
                    Dim numerator As UInteger = BitConverter.ToUInt32(.Value, 0)
                    Dim denominator As UInteger = BitConverter.ToUInt32(.Value, 4)
                    ' For 33437 the rational is returned as a Double. Otherwise both parts are
                    ' divided by what NOD returns and joined as text: for 10/1000 with a divisor
                    ' of 10 the text is "1/100".
                    If id = 33437 Then
                        Return numerator / denominator
                    Else
                        Dim divisor As Integer = NOD(CInt(denominator), CInt(numerator))
                        Return CStr(numerator / divisor) & "/" & CStr(denominator / divisor)
                    End If
            End Select
        End With
        Return ""
    End Function
    ''' <summary>
    ''' Encodes with WPF when a BitmapSource exists, otherwise with GDI+ from the Bitmap, which is
    ''' built from the binary when needed. Quality is capped at 100 but never raised. An existing
    ''' file is deleted and the new one opened with CreateNew, so a file that cannot be removed
    ''' makes the save fail; any exception gives False instead of propagating.
    ''' </summary>
    Public Function save_jpeg(ByVal file_name As String, ByVal quality_percent As Integer) As Boolean
        Dim result As Boolean = False
        If lock_for_read() Then
            If joint_bitmap_source IsNot Nothing Then
                Dim encoder As New JpegBitmapEncoder
                encoder.QualityLevel = Math.Min(quality_percent, 100)
                encoder.Frames.Add(Me.to_bitmapframe)
                Try
                    If IOF.common.file.exists(file_name) Then IO.File.Delete(file_name)
                    Using stream As New IO.FileStream(file_name, IO.FileMode.CreateNew)
                        encoder.Save(stream)
                    End Using
                    encoder.Frames.Clear()
                    result = True
                Catch ex As Exception

                End Try
            ElseIf joint_bitmap.can_use OrElse joint_binary.can_use Then
                Dim codec As ImageCodecInfo = ImageFormat.Jpeg.get_encoder_info
                Dim quality_encoder As Encoder = Encoder.Quality
                Dim parameters As New EncoderParameters(1)
                Dim parameter As New EncoderParameter(quality_encoder, CLng(Math.Min(quality_percent, 100)))
                parameters.Param(0) = parameter
                Try
                    If IOF.common.file.exists(file_name) Then IO.File.Delete(file_name)
                    ' Saved through a managed stream, so the path goes through the same mapping as the exists check.
                    Using stream As New IO.FileStream(file_name, IO.FileMode.CreateNew)
                        Bitmap().Save(stream, codec, parameters)
                    End Using
                    result = True
                Catch ex As Exception

                End Try
            End If
            unlock_for_read()
        End If
        Return result
    End Function
    ''' <summary>
    ''' Same flow as save_jpeg, with interlacing off; a BitmapSource that is already a BitmapFrame
    ''' is added directly, and the GDI branch saves by path instead of through a stream.
    ''' </summary>
    Public Function save_png(ByVal file_name As String) As Boolean
        Dim result As Boolean = False
        If lock_for_read() Then
            If joint_bitmap_source IsNot Nothing Then
                Dim encoder As New PngBitmapEncoder
                encoder.Interlace = PngInterlaceOption.Off
                If TypeOf joint_bitmap_source Is BitmapFrame Then
                    encoder.Frames.Add(DirectCast(joint_bitmap_source, BitmapFrame))
                Else
                    encoder.Frames.Add(BitmapFrame.Create(joint_bitmap_source))
                End If
                Try
                    If IOF.common.file.exists(file_name) Then IO.File.Delete(file_name)
                    Using stream As New IO.FileStream(file_name, IO.FileMode.CreateNew)
                        encoder.Save(stream)
                    End Using
                    encoder.Frames.Clear()
                    result = True
                Catch ex As Exception

                End Try
            ElseIf joint_bitmap.can_use OrElse joint_binary.can_use Then
                Try
                    If IOF.common.file.exists(file_name) Then IO.File.Delete(file_name)
                    Bitmap().Save(file_name, ImageFormat.Png)
                    result = True
                Catch ex As Exception

                End Try
            End If
            unlock_for_read()
        End If
        Return result
    End Function
    ''' <summary>
    ''' True when not disposed and any form, or the raw view, is present; both lock overrides depend
    ''' on it.
    ''' </summary>
    Friend Function useble() As Boolean
        If disposedValue Then Return False
        Return joint_binary.can_use OrElse joint_bitmap.can_use OrElse raw_data.can_use OrElse joint_bitmap_source.can_use
    End Function
    ''' <summary>
    ''' Copies a rectangle of the pixel area into a tightly packed managed array, row by row.
    ''' Example: rect (10,5,100,50) with 4-byte pixels and a source stride of 8000 starts 40+40000
    ''' bytes into the buffer and copies 50 rows of 400 bytes, 20000 bytes in all. Without pixels or
    ''' a read lock the result is Nothing.
    ''' </summary>
    Public Function extract_managed_crop(ByVal rect As Rectangle) As managed_copy
        Dim crop As New managed_copy
        If raw_data.Scan0 <> IntPtr.Zero AndAlso lock_for_read() Then
            Dim pixel_size As Integer = format.pixel_byte_length
            Dim stride As Integer = rect.Width * pixel_size
            Dim length As Integer = stride * rect.Height
            crop.width = rect.Width
            crop.height = rect.Height
            crop.pixel_format = format
            crop.stride = stride
            crop.bits = New Byte(length - 1) {}
            Dim offset As Integer = 0
            Dim pointer As IntPtr = raw_data.Scan0 + CInt(rect.X * pixel_size + rect.Y * raw_data.Stride)
            For row As Integer = 1 To rect.Height
                Runtime.InteropServices.Marshal.Copy(pointer, crop.bits, offset, stride)
                offset += stride
                pointer += CInt(raw_data.Stride)
            Next
            unlock_for_read()
            Return crop
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Fast path for paint: raw bytes are copied only when both bitmaps share a pixel format
    ''' without alpha, since a byte copy does no blending. The destination is locked during the copy
    ''' so other painters keep off it.
    ''' </summary>
    Public Function try_copy(ByVal destination As Bitmap, ByVal source_rect As Rectangle, ByVal destination_rect As Rectangle) As Boolean
        Dim result As Boolean = False
        If format = destination.PixelFormat AndAlso Not format.has_alpha AndAlso raw_data.can_use AndAlso lock_for_read() Then
            SyncLock destination
                Dim target As raw_bitmap = destination.get_native_data
                If target.can_use Then result = raw_data.rect_copy(target, source_rect, destination_rect)
            End SyncLock
            unlock_for_read()
        End If
        Return result
    End Function
    ''' <summary>
    ''' Draws source_rect, given in logical coordinates, into destination_rect. With frame offsets,
    ''' the source is first clipped to the pixel area inside the margins, the destination is shrunk
    ''' by the same amounts times the scale, and the source is shifted into pixel coordinates.
    ''' Example: left margin 20, source X 0 width 100, destination width 200: scale 2 and shift 20
    ''' give source X 20 width 80, destination X+40 width 160, and the source then starts at X 0.
    ''' </summary>
    Public Function paint(ByVal source_rect As RectangleF, ByVal destination As Bitmap, ByVal destination_rect As RectangleF, Optional ByVal destination_graphics As Graphics = Nothing) As Boolean
        Dim result As Boolean = False
        If frame.offsets.left <> 0 OrElse frame.offsets.top <> 0 OrElse frame.offsets.bottom <> 0 OrElse frame.offsets.right <> 0 Then
            Dim scale_x As Single = destination_rect.Width / source_rect.Width
            Dim scale_y As Single = destination_rect.Height / source_rect.Height
            Dim image_size As Size = real_size
            If source_rect.X < frame.offsets.left Then
                Dim shift As Integer = CInt(frame.offsets.left - source_rect.X)
                source_rect.X = source_rect.X + shift
                source_rect.Width = source_rect.Width - shift
                shift = CInt(shift * scale_x)
                destination_rect.X = destination_rect.X + shift
                destination_rect.Width = destination_rect.Width - shift
            End If
            If source_rect.Y < frame.offsets.top Then
                Dim shift As Integer = CInt(frame.offsets.top - source_rect.Y)
                source_rect.Y = source_rect.Y + shift
                source_rect.Height = source_rect.Height - shift
                shift = CInt(shift * scale_y)
                destination_rect.Y = destination_rect.Y + shift
                destination_rect.Height = destination_rect.Height - shift
            End If
            If source_rect.Right > frame.offsets.left + image_size.Width Then
                Dim excess As Integer = CInt(source_rect.Right - (frame.offsets.left + image_size.Width))
                source_rect.Width = source_rect.Width - excess
                destination_rect.Width = destination_rect.Width - excess * scale_x
            End If
            If source_rect.Bottom > frame.offsets.top + image_size.Height Then
                Dim excess As Integer = CInt(source_rect.Bottom - (frame.offsets.top + image_size.Height))
                source_rect.Height = source_rect.Height - excess
                destination_rect.Height = destination_rect.Height - excess * scale_y
            End If
            source_rect.Offset(-frame.offsets.left, -frame.offsets.top)
        End If
        ' Whole-pixel rectangles first try the raw copy; otherwise GDI+ draws the picture with
        ' scaling. A Graphics supplied by the caller is reused and left open, while one created
        ' here is disposed.
        If Not source_rect.has_floats AndAlso Not destination_rect.has_floats AndAlso try_copy(destination, source_rect.to_integer, destination_rect.to_integer) Then
            result = True
        Else
            Dim canvas As Graphics = If(destination_graphics, Graphics.FromImage(destination))
            Dim source_bitmap As Bitmap = Bitmap()
            If source_bitmap.can_use AndAlso lock_for_read() Then
                Try
                    ' The lock on the bitmap is the same one inner_gdi_rotate takes, so drawing
                    ' and rotating the same bitmap do not overlap.
                    SyncLock source_bitmap
                        canvas.DrawImage(source_bitmap, destination_rect, source_rect, GraphicsUnit.Pixel)
                        result = True
                    End SyncLock
                Catch ex As Exception
                    result = False
                End Try
                unlock_for_read()
            End If
            If destination_graphics Is Nothing Then canvas.Dispose()
            canvas = Nothing
        End If
        Return result
    End Function
    ''' <summary>
    ''' Names the file through parent.parent when present, otherwise uses the parent's own text,
    ''' then adds the logical size and whether the picture was resampled.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim description As String = TypeName(Me)
        If parent IsNot Nothing Then
            If parent.parent IsNot Nothing Then
                description = description & " " & parent.parent.file_info.name
            Else
                description = description & " //" & parent.ToString & "//"
            End If
        End If
        description = description & " size:" & size.ToString
        If info.is_resampled Then
            description = description & " resampled from: " & CStr(info.resampled_from)
        Else
            description &= " direct"
        End If
        Return description
    End Function
    ''' <summary>
    ''' Empty margins between the pixel area and the logical canvas; width and height give the total
    ''' margin on each axis. scale stores each product back into an Integer, so fractional results
    ''' are rounded.
    ''' </summary>
    Structure offsets
        Dim top, bottom, left, right As Integer
        Public ReadOnly Property width As Integer
            Get
                Return left + right
            End Get
        End Property
        Public ReadOnly Property height As Integer
            Get
                Return top + bottom
            End Get
        End Property
        Public Sub scale(ByVal x As Single, ByVal y As Single)
            top = top * y
            bottom = bottom * y
            left = left * x
            right = right * x
        End Sub
    End Structure
    Structure image_info_structure
        Dim is_resampled, is_copy As Boolean
        Dim resampled_from As Integer
        Dim create_time As DateTime
    End Structure
    Structure frame_info_structure
        Dim offsets As offsets
        Dim show_delay As UInt16
        Dim clear As frame_clear_control

        ''' <summary>
        ''' Reads the frame position on the GIF canvas and derives the right and bottom margins from
        ''' the canvas size. Example: canvas width 500, frame width 300 and left 50 give right 150.
        ''' </summary>
        Friend Shared Function extract_gif_metadata(ByVal BMI As BitmapMetadata, ByVal original_size As Size) As frame_info_structure
            extract_gif_metadata = New frame_info_structure
            extract_gif_metadata.offsets = New universal.offsets
            With extract_gif_metadata.offsets
                .left = CInt(BMI.GetQuery("/imgdesc/Left"))
                .top = CInt(BMI.GetQuery("/imgdesc/top"))
                .right = original_size.Width - CInt(BMI.GetQuery("/imgdesc/Width")) - .left
                .bottom = original_size.Height - CInt(BMI.GetQuery("/imgdesc/Height")) - .top
            End With
            ' The GIF delay is counted in hundredths of a second, so multiplying by 10 gives
            ' milliseconds; a zero delay becomes 100 ms.
            extract_gif_metadata.show_delay = CInt(BMI.GetQuery("/grctlext/Delay")) * 10
            If extract_gif_metadata.show_delay = 0 Then extract_gif_metadata.show_delay = 100
            extract_gif_metadata.clear = CByte(BMI.GetQuery("/grctlext/Disposal"))

        End Function
    End Structure
    ''' <summary>
    ''' When init gets a form without usable pixels, info is reset to its default values.
    ''' </summary>
    Public info As image_info_structure
    Public frame As frame_info_structure

    ''' <summary>
    ''' The values follow the GIF disposal methods read into frame.clear.
    ''' </summary>
    Enum frame_clear_control As Byte
        as_you_wish = 0
        do_not_clear = 1
        clear_background = 2
        restore_previous_image = 3
    End Enum

    ''' <summary>
    ''' Bit flags: several can be set together, e.g. a BitmapSource with its raw view gives 2 Or 8 =
    ''' 10.
    ''' </summary>
    Enum universal_content_type As UInt32
        bitmap = 1
        bitmap_source = 2
        binary = 4
        raw = 8
    End Enum
    Public ReadOnly Property content As universal_content_type
        Get
            With Me
                content = 0
                If .joint_bitmap.can_use Then content = content Or universal_content_type.bitmap
                If .joint_bitmap_source.can_use Then content = content Or universal_content_type.bitmap_source
                If .joint_binary.can_use Then content = content Or universal_content_type.binary
                If .raw_data.can_use Then content = content Or universal_content_type.raw
            End With
        End Get
    End Property
    ''' <summary>
    ''' An animation whose own pixels are the first frame. width and height are overwritten with the
    ''' canvas size after the base constructor has run, so registration counted the first frame's
    ''' size.
    ''' </summary>
    Class animated
        Inherits universal
        Public ReadOnly frames As New List(Of universal)
        Sub New(ByVal first_frame As BitmapSource, ByVal width As Integer, ByVal height As Integer)
            MyBase.New(first_frame)
            Me.width = width
            Me.height = height
        End Sub
        Sub New(ByVal first_frame As Bitmap, ByVal width As Integer, ByVal height As Integer)
            MyBase.New(first_frame)
            Me.width = width
            Me.height = height
        End Sub

        ''' <summary>
        ''' Rotates itself and then each listed frame; the IsNot Me check keeps it from turning
        ''' twice when it appears in its own list.
        ''' </summary>
        Public Overrides Sub rotate(ByVal type As RotateFlipType)
            MyBase.rotate(type)
            For Each frame As universal In frames
                If frame IsNot Me Then frame.rotate(type)
            Next
        End Sub


    End Class

End Class
End Namespace
