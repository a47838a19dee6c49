' Collects image helpers for a viewer that work on both System.Drawing bitmaps and WPF
' BitmapSource objects: usability checks, JPEG saving, size classification, raw pixel access,
' block copying and scaling, resampling, blur, pixel-format mapping and conversion between the two
' image models. Raw access takes two routes: GDI+ bitmaps go through common.get_native_data or
' get_native_data_vb, and BitmapSources go through reflection into internal PresentationCore
' types, whose methods init_reflection finds once and caches in module fields. Conversions read or
' write pixels straight into the native buffer that raw access returns, so both sides must agree
' on format through the pixel_format mappings. Many BitmapSource paths freeze the source or
' marshal onto its Dispatcher first, because WPF objects may only be touched from their own thread
' unless frozen.
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Runtime
Imports System.Windows.Media.Imaging

Namespace image
Public Module [extension]

#Region "BASE TYPE "

    ''' <summary>
    ''' These fields are derived from constants declared further down. Being Const, those values are
    ''' already known when the module fields initialise, so the size here is 384 x 256 and the max
    ''' is 384.
    ''' </summary>
    Public thumbnail256_size As Size = New Size(thumbnail256_size_width, thumbnail256_size_height)
    Public thumbnail256_max As Integer = Math.Max(thumbnail256_size_width, thumbnail256_size_height)

    ''' <summary>
    ''' The HD preview follows the same pattern: 1920 x 1080, a longest side of 1920, and a square
    ''' 1920 x 1920 bounding size built from that max.
    ''' </summary>
    Public preview_hd_size As Size = New Size(preview_hd_width, preview_hd_height)
    Public preview_hd_max As Integer = Math.Max(preview_hd_width, preview_hd_height)
    Public preview_hd_max_size As Size = New Size(preview_hd_max, preview_hd_max)

    ''' <summary>
    ''' A binary counts as usable only when it exists and its disposedValue flag is still False.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> Public Function can_use(ByRef bmp As binary) As Boolean
        If bmp Is Nothing Then Return False
        Return bmp.disposedValue = False
    End Function
    ''' <summary>
    ''' For a BitmapSource, existence is the only test; no disposed state is checked.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> Public Function can_use(ByRef bmp As BitmapSource) As Boolean
        Return bmp IsNot Nothing
    End Function
    ''' <summary>
    ''' A universal is usable when it exists and its own useble flag is set. AndAlso keeps the flag
    ''' from being read on Nothing.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> Public Function can_use(ByRef bmp As universal) As Boolean
        Return bmp IsNot Nothing AndAlso bmp.useble
    End Function

    ''' <summary> Сохраняет битмап в Jpeg файл с определённым качеством </summary>
    Public Function save_jpeg(image As Bitmap, file_name As String, quality_percent As Int32) As Boolean
        ' Looks up the JPEG encoder, then passes the quality as the single Quality parameter. CLng
        ' selects the EncoderParameter constructor that takes a Long value.
        Dim jpgEncoder As System.Drawing.Imaging.ImageCodecInfo = get_encoder_info(System.Drawing.Imaging.ImageFormat.Jpeg)
        Dim myEncoder As System.Drawing.Imaging.Encoder = System.Drawing.Imaging.Encoder.Quality
        Dim myEncoderParameters As System.Drawing.Imaging.EncoderParameters = New EncoderParameters(1)
        Dim myEncoderParameter As System.Drawing.Imaging.EncoderParameter = New Imaging.EncoderParameter(myEncoder, CLng(quality_percent))
        myEncoderParameters.Param(0) = myEncoderParameter
        ' Any failure from Save, such as an unwritable path, is swallowed and reported only as
        ' False, so callers get no exception detail.
        Try
            image.Save(file_name, jpgEncoder, myEncoderParameters)
            Return True
        Catch err As Exception
        End Try
        Return False
    End Function
    ''' <summary>Возвращает кодек для указанного формата изображения</summary>
    ''' <param name="format">Интересующий формат изображения</param>
    ''' <returns>Кодек для работы с указанным форматом изображения</returns>
    <System.Runtime.CompilerServices.Extension()> Friend Function get_encoder_info(ByVal format As ImageFormat) As ImageCodecInfo
        ' Searches the installed GDI+ encoders one by one, matching on the format's GUID. Returns
        ' Nothing when no encoder handles the format.
        Dim j As Integer
        Dim encoders As ImageCodecInfo()
        encoders = ImageCodecInfo.GetImageEncoders()
        For j = 0 To encoders.Length - 1
            If encoders(j).FormatID = format.Guid Then
                Return encoders(j)
            End If
        Next j
        Return Nothing
    End Function
#End Region

#Region "IMAGE RESOLUTION TYPES"
    Public Const thumbnail256_size_width As Integer = 384
    Public Const thumbnail256_size_height As Integer = 256
    ''' <summary>
    ''' Returns True when one side matches the thumbnail box exactly and the other fits inside it.
    ''' For example, 384 x 200 and 300 x 256 pass, 400 x 256 fails because 400 exceeds 384, and 300
    ''' x 300 fails because neither side is exact.
    ''' </summary>
    Public Function is_thumbnail256(size As Size) As Boolean
        If size.Width = thumbnail256_size_width Then
            Return size.Height <= thumbnail256_size_height
        ElseIf size.Height = thumbnail256_size_height Then
            Return size.Width <= thumbnail256_size_width
        End If
        Return False
    End Function
    Public Const preview_hd_width As Integer = 1920
    Public Const preview_hd_height As Integer = 1080
    ''' <summary>
    ''' Applies the same rule against 1920 x 1080: 1920 x 800 and 1440 x 1080 pass, while 1000 x
    ''' 1000 does not.
    ''' </summary>
    Public Function is_preview_hd(size As Size) As Boolean
        If size.Width = preview_hd_width Then
            Return size.Height <= preview_hd_height
        ElseIf size.Height = preview_hd_height Then
            Return size.Width <= preview_hd_width
        End If
        Return False
    End Function
    ''' <summary>
    ''' Orders images by width only, so two images of equal width but different heights compare as
    ''' 0. Neither x nor y may be Nothing.
    ''' </summary>
    Public Function compare_images(x As universal, y As universal) As Integer
        Return x.width.CompareTo(y.width)
    End Function
#End Region

    ''' <summary>
    ''' Reads the native GDI+ image pointer from the private nativeImage field of
    ''' System.Drawing.Bitmap. It then follows a chain of pointer reads whose offsets depend on
    ''' process bitness and marshals the structure found there into a raw_bitmap.
    ''' </summary>
    Public Function get_native_data_vb(bmp As Bitmap) As raw_bitmap
        ' Static locals are evaluated once, so the reflection lookup and the pointer size are paid
        ' for only on the first call.
        Static ptrSize As Int32 = IntPtr.Size
        Static sys_bitmap As System.Reflection.FieldInfo = GetType(System.Drawing.Bitmap).GetField("nativeImage", System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic)
        Dim nativeLockData As IntPtr = sys_bitmap.GetValue(bmp)
        Dim data As raw_bitmap = Nothing
        ' Only 4-byte and 8-byte pointer sizes are handled. For any other size, data stays Nothing
        ' and that default is returned.
        If ptrSize = 4 Then
            Dim lck As Object = Marshal.PtrToStructure(Marshal.ReadIntPtr(Marshal.ReadIntPtr(nativeLockData + 20) + 52) + 16, GetType(raw_bitmap))
            data = If(lck IsNot Nothing, CType(lck, raw_bitmap), Nothing)
        ElseIf ptrSize = 8 Then
            Dim lck As Object = Marshal.PtrToStructure(Marshal.ReadIntPtr(Marshal.ReadIntPtr(nativeLockData + 32) + 88) + 32, GetType(raw_bitmap))
            data = If(lck IsNot Nothing, CType(lck, raw_bitmap), Nothing)
        End If
        Return data
    End Function

#Region "Protected new nativeLock().GetNativeBitmapPoiner()"
    ''' <summary>
    ''' Resolves two internal PresentationCore types by assembly-qualified name and stores their
    ''' static non-public Lock, GetStride and GetDataPointer methods in the fields used by
    ''' get_native_data.
    ''' </summary>
    Private Sub init_reflection()
        Dim bitmap As Type = Type.GetType("MS.Win32.PresentationCore.UnsafeNativeMethods+WICBitmap, PresentationCore, Version=4.0.0.0, Culture=neutral, PublicKeyToken=31bf3856ad364e35")
        Dim bitmap_lock As Type = Type.GetType("MS.Win32.PresentationCore.UnsafeNativeMethods+WICBitmapLock, PresentationCore, Version=4.0.0.0, Culture=neutral, PublicKeyToken=31bf3856ad364e35")
        Dim bitmap_methods As Reflection.MethodInfo() = bitmap.GetMethods(Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic)
        Dim bitmap_lock_methods As Reflection.MethodInfo() = bitmap_lock.GetMethods(Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic)
        _lockmethod = get_method(bitmap_methods, "Lock")
        _getStrideMethod = get_method(bitmap_lock_methods, "GetStride")
        _getBufferMethod = get_method(bitmap_lock_methods, "GetDataPointer")
    End Sub

    ''' <summary>
    ''' Returns the first method whose name matches exactly, or Nothing; same-named overloads are
    ''' not told apart.
    ''' </summary>
    Private Function get_method(methods As Reflection.MethodInfo(), name As String) As Reflection.MethodInfo
        For Each m As System.Reflection.MethodInfo In methods
            If m.Name = name Then Return m
        Next
        Return Nothing
    End Function
#End Region

#Region "BitmapSource nate data"
    ''' <summary>
    ''' These fields are filled by init_reflection. get_native_data treats _lockmethod being Nothing
    ''' as the sign that the lookup has not run yet.
    ''' </summary>
    Private _lockmethod As System.Reflection.MethodInfo
    Private _getStrideMethod As System.Reflection.MethodInfo
    Private _getBufferMethod As System.Reflection.MethodInfo

    ''' <summary>
    ''' Closes and disposes the native handle behind a BitmapSource, then clears the caller's
    ''' variable through ByRef. A Nothing input does nothing.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> Public Sub try_dispose(ByRef bmp As BitmapSource)
        If bmp IsNot Nothing Then
            If IntPtr.Size = 8 Then
                Dim handle As SafeHandle = get_wicSource(bmp)
                handle.Close()
                handle.Dispose()
                bmp = Nothing
            Else
                Dim handle As SafeHandle = get_wicSource(bmp)
                handle.Close()
                handle.Dispose()
                ' The generation is read before the reference is dropped, because GC.GetGeneration
                ' needs the object. When core.globals.half_memory_fill() returns True, only that
                ' generation is collected and pending finalizers are awaited.
                Dim generation As Integer = GC.GetGeneration(bmp)
                bmp = Nothing
                If core.globals.half_memory_fill() Then
                    GC.Collect(generation)
                    GC.WaitForPendingFinalizers()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads the native source handle through the reflected field held by WIC, running WIC.__init
    ''' first if that field is still Nothing.
    ''' </summary>
    Public Function get_wicSource(bmp As BitmapSource) As SafeHandle
        If WIC._wicSource_field Is Nothing Then WIC.__init()
        Return CType(WIC._wicSource_field.GetValue(bmp), SafeHandle)
    End Function

    ''' <summary>
    ''' Locks the BitmapSource's native bitmap through the reflected methods and returns its size,
    ''' stride, buffer pointer and buffer length in a raw_bitmap.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> Public Function get_native_data(bmp As BitmapSource) As raw_bitmap
        If _lockmethod Is Nothing Then init_reflection()
        Dim data As New raw_bitmap
        ' PixelWidth and PixelHeight must be read on the owning thread. A Dispatcher of Nothing (a
        ' frozen source) or CheckAccess returning True lets the current thread read them directly;
        ' otherwise the read is marshalled with Invoke.
        If bmp.Dispatcher Is Nothing OrElse bmp.Dispatcher.CheckAccess Then
            data.Width = bmp.PixelWidth
            data.Height = bmp.PixelHeight
        Else
            bmp.Dispatcher.Invoke(Sub()
                                      data.Width = bmp.PixelWidth
                                      data.Height = bmp.PixelHeight
                                  End Sub)
        End If
        Dim wicbitmap As SafeHandle = get_wicSource(bmp)
        Dim uri As Object
        ' The lock covers the whole image. The last element is an out slot: MethodInfo.Invoke
        ' writes ByRef results back into the args array, which is why the lock object is read from
        ' args(3) afterwards.
        Dim args() As Object = {wicbitmap, New System.Windows.Int32Rect With {.Width = data.Width, .Height = data.Height}, 2, wicbitmap}
        _lockmethod.Invoke(Nothing, args)                       ' [SecurityCritical]HRESULT UnsafeNativeMethods.WICBitmap.Lock(WicSourceHandle wicBitmap, Int32Rect prc, Int32 flags, [Out] WicBitmapLock ppILock);
        uri = args(3)
        ' args is rebuilt before each call so each out value lands in a known slot: the stride
        ' comes back in args(1), then the buffer size in args(1) and the pointer in args(2).
        args = {uri, data.Stride}
        _getStrideMethod.Invoke(Nothing, args)                  ' [SecurityCritical]HRESULT UnsafeNativeMethods.WICBitmapLock.GetStride([Out] UInt32& pcbStride);
        data.Stride = CUInt(args(1))
        args = {uri, data.length, data.Scan0}
        _getBufferMethod.Invoke(Nothing, args)                  ' [SecurityCritical]HRESULT UnsafeNativeMethods.WICBitmapLock.GetDataPointer([Out] UInt32& pcbBufferSize, [Out] DangerousHandle& ppbData);
        data.Scan0 = args(2)
        data.unknown = CInt(args(1))
        ' Static locals fetch Close and Dispose from the lock object's type only on the first call
        ' and reuse them afterwards. The lock is released before the data is returned.
        Static refclose As System.Reflection.MethodInfo = uri.GetType().GetMethod("Close")
        Static refdispose As System.Reflection.MethodInfo = uri.GetType().GetMethod("Dispose")
        refclose.Invoke(uri, Nothing)
        refdispose.Invoke(uri, Nothing)
        Return data
    End Function
#End Region

#Region "FillRectangle"
    ''' <summary>
    ''' Delegates to the raw view of the GDI+ bitmap, so the fill writes to its pixel buffer rather
    ''' than going through a Graphics object.
    ''' </summary>
    Public Sub fill_rectangle(bitmap As Bitmap, Color As Color, Rect As Rectangle)
        common.get_native_data(bitmap).fill_rectangle(Color, Rect)
    End Sub
#End Region

#Region "paint"
    ''' <summary>
    ''' Copies a rectangle of pixels between two raw buffers with the same pixel size, scaling when
    ''' the rectangles differ; pixel_bytes is the byte width of one pixel. Nothing happens if either
    ''' buffer pointer or stride is zero.
    ''' </summary>
    Private Sub bit_translate_inner_b(src As raw_bitmap, dst As raw_bitmap, src_rect As Rectangle, dst_rect As Rectangle, pixel_bytes As Int32)
        If src.Scan0 <> IntPtr.Zero AndAlso dst.Scan0 <> IntPtr.Zero AndAlso src.Stride <> 0 AndAlso dst.Stride <> 0 Then
            ' When both rectangles are the same size, start at column 0 and span full rows of
            ' matching width, the block is contiguous and one memcpy of Stride * Height bytes
            ' moves it. For example, 100 rows at stride 400 become a single 40000-byte copy.
            If dst_rect.Size = src_rect.Size AndAlso dst_rect.Width = dst.Width AndAlso src.Width = src_rect.Width AndAlso dst_rect.X = 0 AndAlso src_rect.X = 0 Then
                ' simple case
                Dim _length As Int64 = src.Stride * src_rect.Height
                Dim source_row As IntPtr = src.Scan0 + CInt(src_rect.Y * src.Stride)
                CopyMemory_crt(dst.Scan0 + CInt(dst_rect.Y * dst.Stride), source_row, _length)
            ElseIf src_rect.Size = dst_rect.Size Then
                Dim dest_stride As UInt32 = dst.Stride
                Dim destX As IntPtr = dst.Scan0 + CInt(dst_rect.X * pixel_bytes) + CInt(dst_rect.Y * dest_stride)
                Dim copy_data_width As Int32 = dst_rect.Width * pixel_bytes
                Dim sourceX As IntPtr = src.Scan0 + CInt(src_rect.Y * src.Stride) + CInt(src_rect.X * pixel_bytes)
                Dim sourceStride As Int32 = src.Stride
                For y As Int32 = 1 To dst_rect.Height
                    CopyMemory_crt(destX, sourceX, copy_data_width)
                    destX += dest_stride
                    sourceX += sourceStride
                Next
            Else
                ' complex
                Dim dest_stride As UInt32 = dst.Stride
                Dim destX As IntPtr = dst.Scan0 + CInt(dst_rect.X * pixel_bytes) + CInt(dst_rect.Y * dest_stride)
                Dim destStartRowX As IntPtr = destX
                Dim copy_data_width As Int32 = dst_rect.Width * pixel_bytes
                Dim sourceX As IntPtr = src.Scan0 + CInt(src_rect.Y * src.Stride) + CInt(src_rect.X * pixel_bytes)
                Dim sourceStride As Int32 = src.Stride
                ' dx is the horizontal scale factor and is used for both axes, so width and height
                ' are assumed to scale alike.
                Dim dx As Single = dst_rect.Width / src_rect.Width
                ' Handles integer enlargement. For example, 10 px to 30 px gives dx = 3: each
                ' source pixel is written 3 times across, the finished row is then copied into the
                ' next 2 destination rows, and the row start jumps 3 strides.
                If dx > 1.5 AndAlso Math.Round(dx, 3) = Math.Round(dx) Then
                    Dim deltaX As Int32 = CInt(dx)
                    For y As Int32 = 1 To src_rect.Height
                        destX = destStartRowX
                        For x As Int32 = 1 To src_rect.Width
                            For i As Int32 = 1 To deltaX
                                copy_memory(destX, sourceX, pixel_bytes)
                                destX += pixel_bytes
                            Next
                            sourceX += pixel_bytes
                        Next
                        ' Vertical repeats copy the already widened destination row instead of
                        ' redoing the per-pixel work.
                        destX = destStartRowX + dest_stride
                        For i As Int32 = 2 To deltaX
                            copy_memory(destX, destStartRowX, copy_data_width)
                            destX += dest_stride
                        Next
                        destStartRowX += CInt(dest_stride * deltaX)
                    Next
                ElseIf dx > 0 Then
                    ' The table is sized by the larger source side so that it can serve both rows
                    ' and columns.
                    Dim deltaX As UShort() = New UInt16(Math.Max(src_rect.Width, src_rect.Height) - 1) {}
                    Dim dest_delta As Single = 1 / dx
                    Dim start As Single = 0
                    ' For 4 to 2 (dx = 0.5, step 2), start goes 0 then 2, giving counts 1, 0, 1,
                    ' 0, so source pixels 1 and 3 are dropped. For 4 to 6 (step about 0.667), the
                    ' counts come out near 2, 1, 2, 1, and Single rounding can shift an entry.
                    For i As Int32 = 0 To Math.Max(dst_rect.Width, dst_rect.Height) - 1
                        deltaX(CInt(Math.Floor(start))) += CType(1, UInt16)
                        start += dest_delta
                    Next
                    For y As Int32 = 0 To src_rect.Height - 1
                        Dim ystep As UInt16 = deltaX(y)
                        destX = destStartRowX
                        For x As Int32 = 0 To src_rect.Width - 1
                            Dim xstep As UInt16 = deltaX(x)
                            ' A count of 0 writes nothing for this pixel; this is how shrinking
                            ' drops columns.
                            For i As Int32 = 1 To xstep
                                copy_memory(destX, sourceX, pixel_bytes)
                                destX += pixel_bytes
                            Next
                            sourceX += pixel_bytes
                        Next
                        destX = destStartRowX + dest_stride
                        ' For a row count of 0 this loop does not run and the row start does not
                        ' advance, so the next source row overwrites the same destination row.
                        For i As Int32 = 2 To ystep
                            copy_memory(destX, destStartRowX, copy_data_width)
                            destX += dest_stride
                        Next
                        destStartRowX += CInt(dest_stride) * ystep
                    Next
                End If
            End If
        End If
    End Sub

    ''' <summary> конечно странно что эта функция не подверглась рефакторингу </summary>
    Private Sub bit_translate_inner_a_old(src_raw As raw_bitmap, dest_raw As raw_bitmap, source_rect As Rectangle, destination_rect As Rectangle, pixel_bytes As Int32)
        ' Clips the destination rectangle to the destination bitmap, shrinks the source rectangle
        ' to the clipped size, then hands over to bit_translate_inner_b.
        Dim re As Rectangle = New Rectangle(Point.Empty, dest_raw.size)
        re.Intersect(destination_rect)
        If re.Width <> source_rect.Width Then
            ' When clipping cuts the left edge, the source start moves inward. For example, a
            ' 50-wide rectangle at X = -10 on a 100-wide bitmap clips to 40 wide, so source X
            ' becomes 50 - 40 = 10.
            If destination_rect.X < 0 Then source_rect.X = source_rect.Width - re.Width
            source_rect.Width = re.Width
        End If
        If re.Height <> source_rect.Height Then
            ' The same adjustment is made vertically for a destination that starts above the top
            ' edge.
            If destination_rect.Y < 0 Then source_rect.Y = source_rect.Height - re.Height
            source_rect.Height = re.Height
        End If
        bit_translate_inner_b(src_raw, dest_raw, source_rect, re, pixel_bytes)
    End Sub

    ''' <summary>
    ''' Tries a raw block copy first, then falls back to GDI+ DrawImage, which also handles scaling
    ''' and format conversion.
    ''' </summary>
    Public Sub paint(source As Bitmap, source_rect As Rectangle, destination As Bitmap, destination_rect As Rectangle, Optional destination_graphics As Graphics = Nothing)
        ' The raw path needs identical pixel formats and sizes. If rect_copy returns False, the
        ' drawing path below still runs.
        If source.PixelFormat = destination.PixelFormat AndAlso source_rect.Size = destination_rect.Size Then
            Dim src_raw As raw_bitmap = common.get_native_data(source)
            If src_raw.rect_copy(common.get_native_data(destination), source_rect, destination_rect) Then Exit Sub
        End If
        ' A Graphics is created and disposed here only when the caller passed none. A Using over
        ' Nothing disposes nothing, so the caller's Graphics stays open.
        Using own_graphics As Graphics = If(destination_graphics Is Nothing, Graphics.FromImage(destination), Nothing)
            With If(destination_graphics, own_graphics)
                If core.extensions._gfx.can_use(source) Then
                    ' Locking on the source bitmap serialises access with any other code that
                    ' locks the same object, since a GDI+ Bitmap must not be used by two threads
                    ' at once.
                    SyncLock source
                        .DrawImage(source, destination_rect, source_rect, GraphicsUnit.Pixel)
                    End SyncLock
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' RtlMoveMemory copies correctly even when the two ranges overlap. copy_memory performs the
    ''' per-pixel and per-row copies of the scaling paths.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="RtlMoveMemory", BestFitMapping:=False, CallingConvention:=CallingConvention.StdCall, ThrowOnUnmappableChar:=False)>
    Friend Sub copy_memory(destination As IntPtr, source As IntPtr, length As UInt32)
    End Sub
    <DllImport("kernel32.dll", EntryPoint:="RtlMoveMemory", BestFitMapping:=False, CallingConvention:=CallingConvention.StdCall, ThrowOnUnmappableChar:=False)>
    Private Sub MoveMemory(dest As IntPtr, src As IntPtr, size As Int32)
    End Sub
    ''' <summary>
    ''' memcpy from the C runtime performs the contiguous block and row copies in
    ''' bit_translate_inner_b.
    ''' </summary>
    <DllImport("msvcrt.dll", EntryPoint:="memcpy", CallingConvention:=CallingConvention.Cdecl)>
    Private Sub CopyMemory_crt(dest As IntPtr, src As IntPtr, count As Int32)
    End Sub
    <DllImport("kernel32.dll", EntryPoint:="RtlZeroMemory", BestFitMapping:=False, CallingConvention:=CallingConvention.StdCall, ThrowOnUnmappableChar:=False)>
    Private Sub ZeroMemory(dest As IntPtr, size As Int32)
    End Sub

    ''' <summary>
    ''' Moves a block of rows inside one bitmap's buffer. Only blocks spanning the full bitmap width
    ''' are handled, because only then is the block one contiguous byte range.
    ''' </summary>
    Public Sub move_inner_rect(target As Bitmap, source_rect As Rectangle, to_point As Point)
        Dim rect As Rectangle = New Rectangle(Point.Empty, target.Size)
        ' Если предлагают передвинуть блок вершину к верхней границе то это эффективнее сделать через один канал
        If source_rect.Width = rect.Width Then
            Dim data As raw_bitmap = common.get_native_data(target)
            ' Stride * Height bytes are moved with MoveMemory because source and destination lie
            ' in the same buffer and may overlap, for example when shifting rows 10 to 59 up to
            ' row 0.
            Dim length As Int64 = data.Stride * source_rect.Height
            Dim source As IntPtr = data.Scan0 + CInt(source_rect.Y * data.Stride) + source_rect.X * data.byte_per_pixel
            MoveMemory(data.Scan0 + CInt(to_point.Y * data.Stride) + to_point.X * data.byte_per_pixel, source, length)
        Else
            Throw New System.Exception("Эта функция должна это уметь, но не умеет потому что программист был слишком ленив")
        End If
    End Sub

#End Region

#Region "Blur"


    ''' <summary> It just works </summary>
    Public Function apply_WPF_effect(image As universal, Effect As System.Windows.Media.Effects.Effect) As universal
        ' Draws the image into a DrawingVisual that carries the effect, renders that visual into a
        ' new RenderTargetBitmap of the same pixel size, and returns the result wrapped in a
        ' universal.
        Dim src As BitmapSource = image.BitmapSource()
        Dim group As New System.Windows.Media.DrawingGroup
        group.Children.Add(New System.Windows.Media.ImageDrawing(src, New System.Windows.Rect(0, 0, image.width, image.height)))
        Dim _format As System.Windows.Media.PixelFormat
        Dim effectedDrawingVisual As New System.Windows.Media.DrawingVisual
        effectedDrawingVisual.Effect = Effect
        Dim drawingContext As System.Windows.Media.DrawingContext = effectedDrawingVisual.RenderOpen()
        drawingContext.DrawDrawing(group)
        Dim bmp As New System.Windows.Media.Imaging.RenderTargetBitmap(image.width, image.height, 0, 0, _format)
        ' The drawing context must be closed before Render, because a DrawingVisual's content is
        ' committed only on Close.
        drawingContext.Close()
        bmp.Render(effectedDrawingVisual)
        Return New universal(bmp)
    End Function

    ''' <summary>
    ''' Applies a Gaussian blur through WPF's BlurEffect, with Amount as the blur radius (4 by
    ''' default).
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> Public Function GausianBlur(image As universal, Optional Amount As Integer = 4) As universal
        Dim blur As New System.Windows.Media.Effects.BlurEffect
        blur.Radius = Amount
        Return apply_WPF_effect(image, blur)
    End Function
#End Region

#Region "resample"
    ''' <summary>
    ''' If another thread owns the source, Freeze runs on that thread through Invoke. Otherwise the
    ''' source is frozen only when it is not frozen yet and can be. A frozen source can then be read
    ''' from any thread.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> Friend Sub try_freeze(bitmap_source As BitmapSource)
        If bitmap_source.Dispatcher IsNot Nothing AndAlso Not bitmap_source.Dispatcher.CheckAccess Then
            bitmap_source.Dispatcher.Invoke(Sub() bitmap_source.Freeze())
        ElseIf Not bitmap_source.IsFrozen AndAlso bitmap_source.CanFreeze Then
            bitmap_source.Freeze()
        End If
    End Sub

    ''' <summary>
    ''' Forwards to resample_bitmap with the same size and quality.
    ''' </summary>
    Public Function resample(source As System.Drawing.Image, new_size As Size, quality As bitmap_resample_quality) As Bitmap
        Return resample_bitmap(source, new_size, quality)
    End Function

    ''' <summary> Resample image (create a new object) </summary>
    ''' <param name="source">Image for resample</param>
    ''' <param name="Size">Size of new image</param>
    ''' <param name="Quality">Quality of resample</param>
    <System.Runtime.CompilerServices.Extension()> Public Function resample_bitmap(ByRef source As Drawing.Bitmap, Size As Size, Quality As bitmap_resample_quality) As Drawing.Bitmap
        ' Жесткая обработка
        If Not core.extensions._gfx.can_use(source) Then Return Nothing
        ' A non-positive width or height yields Nothing instead of reaching the Bitmap
        ' constructor.
        If Size.Width <= 0 OrElse Size.Height <= 0 Then Return Nothing
        Dim dest_bmp As Bitmap = Nothing
        Dim src As Bitmap = source
        ' Standart draws into a 32bpp PArgb bitmap with GDI+ default scaling. The other
        ' qualities draw through a Graphics object with the settings below.
        If Quality = bitmap_resample_quality.Standart Then
            SyncLock src
                dest_bmp = New Bitmap(Size.Width, Size.Height, PixelFormat.Format32bppPArgb) : Using g As Graphics = Graphics.FromImage(dest_bmp) : g.DrawImage(src, New Rectangle(Point.Empty, Size)) : End Using
            End SyncLock
        Else
            ' Qualities other than Standart keep the source pixel format and configure the
            ' Graphics for that quality before drawing.
            dest_bmp = New Bitmap(Size.Width, Size.Height, source.PixelFormat)
            If dest_bmp Is Nothing Then Return Nothing
            Using r_graph As Graphics = Graphics.FromImage(dest_bmp)
                ' Устанавливаем свойства изображения
                With r_graph
                    ' HighQuality uses bicubic filtering, HighSpeed uses bilinear, and
                    ' NearestNeighbor copies the closest pixel. Standart never reaches this
                    ' branch.
                    Select Case Quality
                        Case bitmap_resample_quality.HighQuality
                            .InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                            .SmoothingMode = Drawing2D.SmoothingMode.HighQuality
                            .PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
                            .CompositingQuality = Drawing2D.CompositingQuality.HighQuality
                        Case bitmap_resample_quality.HighSpeed
                            .InterpolationMode = Drawing2D.InterpolationMode.Bilinear
                            .SmoothingMode = Drawing2D.SmoothingMode.Default
                            .PixelOffsetMode = Drawing2D.PixelOffsetMode.HighSpeed
                            .CompositingQuality = Drawing2D.CompositingQuality.HighSpeed
                        Case bitmap_resample_quality.NearestNeighbor
                            .InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor
                            .SmoothingMode = Drawing2D.SmoothingMode.Default
                            .PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
                            .CompositingQuality = Drawing2D.CompositingQuality.HighQuality
                    End Select
                End With
                ' Usability is checked again under the lock, because the source may have been
                ' disposed since the first check. In that case the half-made result is disposed
                ' and Nothing is returned.
                SyncLock src
                    If core.extensions._gfx.can_use(src) Then
                        r_graph.DrawImage(src, New Rectangle(Point.Empty, Size))
                    Else
                        dest_bmp.Dispose()
                        dest_bmp = Nothing
                    End If
                End SyncLock
            End Using
        End If
        Return dest_bmp
    End Function

    ''' <summary> Масштабирует источник с помощью графической фигуры </summary>
    ''' <param name="sourceBitmap">Оригинал</param>
    ''' <param name="Size">Конечный размер битмапа</param>
    ''' <param name="Quality">Качество масштабирования</param>
    ''' <param name="save_format">Сохраняет формат пикселей</param>
    ''' <returns>Масштабированный битмап</returns>
    ''' <remarks>save_format=true довольно медленная штука, если пойду резать превью то поставлю в false</remarks>
    Public Function resample_bitmap_source_by_render(sourceBitmap As BitmapSource, Size As Size, Quality As bitmap_resample_quality, Optional save_format As Boolean = True) As BitmapSource
        ' Жесткая обработка
        If Size.Width <= 0 OrElse Size.Height <= 0 OrElse sourceBitmap Is Nothing Then Return Nothing
        ' Freezing first lets rendering read the source regardless of which thread created it.
        try_freeze(sourceBitmap)
        Dim group As New Windows.Media.DrawingGroup
        ' Only the scaling mode differs between qualities, and HighQuality also sets aliased
        ' edges. Standart and HighSpeed both map to LowQuality.
        Select Case Quality
            Case bitmap_resample_quality.Standart
                System.Windows.Media.RenderOptions.SetBitmapScalingMode(group, System.Windows.Media.BitmapScalingMode.LowQuality)
            Case bitmap_resample_quality.HighQuality
                System.Windows.Media.RenderOptions.SetBitmapScalingMode(group, System.Windows.Media.BitmapScalingMode.HighQuality)
                System.Windows.Media.RenderOptions.SetEdgeMode(group, System.Windows.Media.EdgeMode.Aliased)
            Case bitmap_resample_quality.HighSpeed
                System.Windows.Media.RenderOptions.SetBitmapScalingMode(group, System.Windows.Media.BitmapScalingMode.LowQuality)
            Case bitmap_resample_quality.NearestNeighbor
                System.Windows.Media.RenderOptions.SetBitmapScalingMode(group, System.Windows.Media.BitmapScalingMode.NearestNeighbor)
        End Select
        ' The ImageDrawing is stretched to the target rectangle, so the scaling happens when the
        ' visual is rendered.
        group.Children.Add(New System.Windows.Media.ImageDrawing(sourceBitmap, New System.Windows.Rect(0, 0, Size.Width, Size.Height)))
        Dim drawingVisual As New System.Windows.Media.DrawingVisual()
        Using drawingContext As System.Windows.Media.DrawingContext = drawingVisual.RenderOpen()
            drawingContext.DrawDrawing(group)
            drawingContext.Close()
        End Using
        ' Renders at the requested pixel size with the default pixel format. The result's format
        ' can therefore differ from the source's, which the save_format branch below corrects.
        Dim bmp As New System.Windows.Media.Imaging.RenderTargetBitmap(Size.Width, Size.Height, 0, 0, System.Windows.Media.PixelFormats.Default)
        bmp.Render(drawingVisual)
        Dim result As BitmapSource
        If save_format AndAlso sourceBitmap.Format <> bmp.Format Then
            ' При рендере последние пиксели лишь интерполируются, по этому теряется точность
            bmp.Freeze()
            Dim converted As New FormatConvertedBitmap()
            converted.BeginInit()
            converted.Source = bmp
            converted.DestinationFormat = sourceBitmap.Format
            converted.EndInit()
            ' OnLoad makes the CachedBitmap perform the conversion now, so the result no longer
            ' depends on the intermediate bitmap.
            result = New CachedBitmap(converted, BitmapCreateOptions.IgnoreColorProfile Or BitmapCreateOptions.IgnoreImageCache, BitmapCacheOption.OnLoad)
        Else
            result = bmp
        End If
        ' Freezing the result makes it usable from other threads.
        result.Freeze()
        group.Freeze()
        Return result
    End Function

    ''' <summary> Масштабирует источник с помощью графической фигуры </summary>
    ''' <param name="sourceBitmap">Оригинал</param>
    ''' <param name="Size">Конечный размер битмапа</param>
    ''' <param name="Quality">Качество масштабирования</param>
    ''' <param name="save_format">Сохраняет формат пикселей</param>
    ''' <returns>Масштабированный битмап</returns>
    ''' <remarks>save_format=true довольно медленная штука, если пойду резать превью то поставлю в false</remarks>
    <System.Runtime.CompilerServices.Extension()> Public Function resample_bitmap_source_by_api(sourceBitmap As BitmapSource, Size As Size, Quality As bitmap_resample_quality, save_format As Boolean) As BitmapSource
        ' Жесткая обработка
        If Size.Width <= 0 OrElse Size.Height <= 0 OrElse sourceBitmap Is Nothing Then Return Nothing
        try_freeze(sourceBitmap)
        ' Each quality maps to a WIC interpolation mode. Standart falls into Case Else and uses
        ' Fant, the same as HighSpeed.
        Select Case Quality
            Case bitmap_resample_quality.HighQuality : Return WIC.resize(sourceBitmap, Size.Width, Size.Height, WIC.WICInterpolationMode.HighQualityCubic)
            Case bitmap_resample_quality.HighSpeed : Return WIC.resize(sourceBitmap, Size.Width, Size.Height, WIC.WICInterpolationMode.Fant)
            Case bitmap_resample_quality.NearestNeighbor : Return WIC.resize(sourceBitmap, Size.Width, Size.Height, WIC.WICInterpolationMode.NearestNeighbor)
            Case Else : Return WIC.resize(sourceBitmap, Size.Width, Size.Height, WIC.WICInterpolationMode.Fant)
        End Select
    End Function
#End Region

#Region "pixel format casting"
    ''' <summary>
    ''' Maps four GDI+ formats to their WPF equivalents and returns True. For Undefined it sets out
    ''' to the default value; for any other format it leaves out unchanged; in both cases it returns
    ''' False.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> Public Function pixel_format(bitmap_pixel_format As PixelFormat, ByRef [out] As System.Windows.Media.PixelFormat) As Boolean
        Select Case bitmap_pixel_format
            Case Imaging.PixelFormat.Format32bppPArgb : [out] = System.Windows.Media.PixelFormats.Pbgra32 : Return True
            Case Imaging.PixelFormat.Format32bppArgb : [out] = System.Windows.Media.PixelFormats.Bgra32 : Return True
            Case Imaging.PixelFormat.Format24bppRgb : [out] = System.Windows.Media.PixelFormats.Bgr24 : Return True
            Case Imaging.PixelFormat.Format32bppRgb : [out] = System.Windows.Media.PixelFormats.Bgr32 : Return True
            Case Imaging.PixelFormat.Undefined : [out] = Nothing
        End Select
        Return False
    End Function
    ''' <summary>
    ''' Performs the same mapping without a success flag; any unmapped format gives the default WPF
    ''' PixelFormat.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> Public Function pixel_format(bitmap_pixel_format As PixelFormat) As System.Windows.Media.PixelFormat
        Select Case bitmap_pixel_format
            Case PixelFormat.Format32bppPArgb : Return System.Windows.Media.PixelFormats.Pbgra32
            Case PixelFormat.Format32bppArgb : Return System.Windows.Media.PixelFormats.Bgra32
            Case PixelFormat.Format24bppRgb : Return System.Windows.Media.PixelFormats.Bgr24
            Case PixelFormat.Format32bppRgb : Return System.Windows.Media.PixelFormats.Bgr32
            Case PixelFormat.Undefined
                Return Nothing
            Case Else : Return Nothing
        End Select
    End Function
    ''' <summary>
    ''' Returns True when the PixelFormat.Alpha flag bit is set in the enum value, as it is for
    ''' 32bppArgb and 32bppPArgb.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> Public Function has_alpha(bitmap_pixel_format As PixelFormat) As Boolean
        Return (bitmap_pixel_format And PixelFormat.Alpha) <> 0
    End Function

    ''' <summary>
    ''' Reverse mapping. Indexed formats and any other WPF format fall through to Undefined, which
    ''' to_bitmap tests as 0.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> Public Function pixel_format(bitmapsource_pixel_format As System.Windows.Media.PixelFormat) As PixelFormat
        Select Case bitmapsource_pixel_format
            Case System.Windows.Media.PixelFormats.Pbgra32 : Return PixelFormat.Format32bppPArgb
            Case System.Windows.Media.PixelFormats.Bgra32 : Return PixelFormat.Format32bppArgb
            Case System.Windows.Media.PixelFormats.Bgr24 : Return PixelFormat.Format24bppRgb
            Case System.Windows.Media.PixelFormats.Bgr32 : Return PixelFormat.Format32bppRgb
            Case System.Windows.Media.PixelFormats.Indexed8,
                 System.Windows.Media.PixelFormats.Indexed4,
                 System.Windows.Media.PixelFormats.Indexed2,
                 System.Windows.Media.PixelFormats.Indexed1
        End Select
        Return PixelFormat.Undefined
    End Function
#End Region

#Region "get_bitmap source"
    ''' <summary> Конвертирует картинку в BitmapSource </summary>
    Friend Function to_bitmap_source(image As Bitmap) As BitmapSource
        ' Direct path: the bitmap's native buffer goes to BitmapSource.Create with its own stride
        ' and a length of Height * Stride, so the pixel layout must match the mapped WPF format.
        Dim pixel_format As System.Windows.Media.PixelFormat
        If core.extensions._gfx.can_use(image) AndAlso [extension].pixel_format(image.PixelFormat, pixel_format) Then
            If pixel_format.BitsPerPixel > 0 Then
                Dim raw_data As raw_bitmap = common.get_native_data(image)
                Dim _Stride As UInt32 = raw_data.Stride
                Dim _length As Int64 = raw_data.Height * _Stride
                Dim dd As BitmapSource = BitmapSource.Create(raw_data.Width, raw_data.Height, core.extensions._gfx.dpiX, core.extensions._gfx.dpiY, pixel_format, Nothing, raw_data.Scan0, CInt(_length), CInt(raw_data.Stride))
                dd.Freeze()
                Return dd
            Else
                ' Fallback path: GDI+ converts the pixels to 32bpp PArgb under LockBits. The
                ' source is created before UnlockBits, while the locked buffer is still valid.
                Dim op As System.Windows.Media.PixelFormat = System.Windows.Media.PixelFormats.Pbgra32
                Dim pf As PixelFormat = PixelFormat.Format32bppPArgb
                Dim rect As New Rectangle(Point.Empty, image.Size)
                Dim data As Imaging.BitmapData = image.LockBits(rect, ImageLockMode.ReadOnly, pf)
                Dim siz As Int32 = data.Stride * data.Height
                Dim dd As BitmapSource = BitmapSource.Create(image.Width, image.Height, core.extensions._gfx.dpiX, core.extensions._gfx.dpiY, op, Nothing, data.Scan0, siz, data.Stride)
                image.UnlockBits(data)
                dd.Freeze()
                Return dd
            End If
        Else
            Return Nothing
        End If
    End Function

    ''' <summary> Конвертирует картинку в BitmapFrame </summary>
    <System.Runtime.CompilerServices.Extension()> Friend Function to_bitmapframe(image As universal) As BitmapFrame
        ' Works like to_bitmap_source but for a universal: it uses the universal's raw_data and
        ' dpi 0 and returns a frozen BitmapFrame. The fallback goes through the universal's own
        ' BitmapSource.
        Dim pixel_format As System.Windows.Media.PixelFormat
        If can_use(image) AndAlso [extension].pixel_format(image.format, pixel_format) Then
            If pixel_format.BitsPerPixel > 0 Then
                Dim raw_data As raw_bitmap = image.raw_data
                Dim _Stride As UInt32 = raw_data.Stride
                Dim _length As Int64 = raw_data.Height * _Stride
                Dim df As BitmapFrame = BitmapFrame.Create(BitmapSource.Create(raw_data.Width, raw_data.Height, 0.0, 0.0, pixel_format, Nothing, raw_data.Scan0, CInt(_length), CInt(raw_data.Stride)))
                df.Freeze()
                Return df
            Else
                Return BitmapFrame.Create(image.BitmapSource())
            End If
        Else
            Return Nothing
        End If
    End Function
#End Region

#Region "get_bitmap"
#Disable Warning IDE0051 ' Удалите неиспользуемые закрытые члены
    ''' <summary>
    ''' Converts a BitmapSource to the requested GDI+ format through FormatConvertedBitmap, then
    ''' copies the converted pixels straight into a new Bitmap's native buffer. Int32Rect.Empty
    ''' selects the whole image.
    ''' </summary>
    Friend Function get_bitmap(source As BitmapSource, format As PixelFormat) As Bitmap
        Dim frame_convertor As New FormatConvertedBitmap
        With frame_convertor
            .BeginInit()
            .Source = source
            .DestinationFormat = [extension].pixel_format(format)
            .EndInit()
        End With
        If frame_convertor IsNot Nothing Then
            Dim width As Int32 = source.PixelWidth
            Dim height As Int32 = source.PixelHeight
            Dim src As Bitmap = New Bitmap(width, height, format)
            If Not src Is Nothing Then
                Dim raw_data As raw_bitmap = common.get_native_data(src)
                ' The buffer size passed is Height * Stride of the new Bitmap, so CopyPixels
                ' writes each row at the Bitmap's own stride.
                frame_convertor.CopyPixels(System.Windows.Int32Rect.Empty, raw_data.Scan0, CInt(raw_data.Height * raw_data.Stride), CInt(raw_data.Stride))
                Return src
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Copies directly when the BitmapSource format has a GDI+ equivalent; otherwise it converts to
    ''' Pbgra32 and fills a 32bpp PArgb bitmap. A Nothing input gives Nothing.
    ''' </summary>
    Friend Function to_bitmap(source As BitmapSource) As Bitmap
        If source Is Nothing Then Return Nothing
        try_freeze(source)
        Dim pixel_format As PixelFormat = [extension].pixel_format(source.Format)
        ' Undefined is 0, so any mapped format passes this test.
        If pixel_format > 0 Then
            ' The new Bitmap uses the mapped format, so CopyPixels can write the source rows
            ' unchanged at the Bitmap's stride.
            Dim dst As Bitmap = New Bitmap(source.PixelWidth, source.PixelHeight, pixel_format)
            If Not dst Is Nothing Then
                Dim raw_data As raw_bitmap = common.get_native_data(dst)
                source.CopyPixels(System.Windows.Int32Rect.Empty, raw_data.Scan0, CInt(raw_data.Height * raw_data.Stride), CInt(raw_data.Stride))
                If Not dst Is Nothing Then Return dst
            End If
            Return Nothing
        End If
        ' Formats without a GDI+ match are converted to Pbgra32, whose byte layout is the same as
        ' 32bpp PArgb.
        Dim frame_convertor As New FormatConvertedBitmap
        With frame_convertor
            .BeginInit()
            .Source = source
            .DestinationFormat = System.Windows.Media.PixelFormats.Pbgra32
            .EndInit()
        End With
        If frame_convertor IsNot Nothing Then
            Dim width As Int32 = source.PixelWidth
            Dim height As Int32 = source.PixelHeight
            Dim src As Bitmap = New Bitmap(width, height, PixelFormat.Format32bppPArgb)
            If Not src Is Nothing Then
                Dim raw_data As raw_bitmap = common.get_native_data(src)
                frame_convertor.CopyPixels(System.Windows.Int32Rect.Empty, raw_data.Scan0, CInt(raw_data.Height * raw_data.Stride), CInt(raw_data.Stride))
                If Not src Is Nothing Then Return src
            End If
        End If
        Return Nothing
    End Function
#Enable Warning IDE0051 ' Удалите неиспользуемые закрытые члены
#End Region

#Region "rotate opperators"
    ''' <summary>
    ''' Wraps the source in a TransformedBitmap rotated by 90, 180 or 270 degrees. Any other
    ''' RotateFlipType, including the flips, leaves the transform unset.
    ''' </summary>
    Friend Function get_transform_rotate(source As BitmapSource, Type As RotateFlipType) As BitmapSource
        Dim TB As New TransformedBitmap()
        With TB
            .BeginInit()
            .Source = source
            Select Case Type
                Case RotateFlipType.Rotate180FlipNone
                    .Transform = New System.Windows.Media.RotateTransform(180.0)
                Case RotateFlipType.Rotate270FlipNone
                    .Transform = New System.Windows.Media.RotateTransform(270.0)
                Case RotateFlipType.Rotate90FlipNone
                    .Transform = New System.Windows.Media.RotateTransform(90.0)
            End Select
            .EndInit()
        End With
        Return TB
    End Function

    ''' <summary>
    ''' Rounds a row length in bytes up to a multiple of 4. For example, 15 gives add 1 and returns
    ''' 16, while 16 gives add 4, which is not below 4, so 16 is kept.
    ''' </summary>
    Friend Function quantization_stride(ByRef stride As Int32) As Integer
        Dim add As Int32 = 4 - stride Mod 4
        If add < 4 Then Return stride + add
        Return stride
    End Function

    ''' <summary>
    ''' Copies a BitmapSource's pixels into a newly allocated unmanaged buffer and reports its
    ''' geometry through the ByRef arguments. Returns False only when source is Nothing.
    ''' </summary>
    Friend Function read_bits(source As BitmapSource, ByRef Width As Int32, ByRef Height As Int32, ByRef Length As Int32, ByRef Stride As Int32, ByRef pixel_size As Int32, ByRef format As Int32, ByRef Scan0 As IntPtr) As Boolean
        If source IsNot Nothing Then
            With source
                try_freeze(source)
                format = [extension].pixel_format(.Format)
                pixel_size = .Format.BitsPerPixel \ 8
                Width = .PixelWidth
                Height = .PixelHeight
                ' Rows are padded to 4 bytes: a 5-pixel Bgr24 row is 15 bytes and is stored with
                ' stride 16, so Length is 16 * Height.
                Stride = quantization_stride(Width * pixel_size)
                Length = Stride * Height
                ' Nothing here releases this buffer; the caller owns Scan0 and must free it with
                ' Marshal.FreeHGlobal.
                Scan0 = Marshal.AllocHGlobal(Length)
                .CopyPixels(New System.Windows.Int32Rect(0, 0, Width, Height), Scan0, Length, Stride)
                Return True
            End With
        End If
        Return False
    End Function

    ''' <summary>
    ''' Writes the source pixels into target in rotated order. Both must have the same pixel size
    ''' and total length, or an exception is raised. Only Rotate90FlipNone is carried out; any other
    ''' type leaves target untouched.
    ''' </summary>
    Friend Sub rotate_bits(source As raw_bitmap, target As raw_bitmap, type As RotateFlipType)
        If source.byte_per_pixel <> target.byte_per_pixel OrElse target.length <> source.length Then Throw New System.Exception("Форматы изображений не совпадают")
        Select Case type
            Case RotateFlipType.Rotate90FlipNone
                Dim pixel_size As Int32 = source.byte_per_pixel
                Dim target_zero, source_zero As IntPtr
                For y As Int32 = 0 To source.Height - 1
                    ' Source row y becomes target column Width - y - 1, and each step along the
                    ' source row moves one target row down. For a 3 x 2 source into a 2 x 3
                    ' target, pixel (0,0) lands at column 1 row 0 and (2,1) lands at column 0 row
                    ' 2, which is a clockwise turn.
                    target_zero = target.Scan0 + ((target.Width - y - 1) * pixel_size)
                    source_zero = source.Scan0 + CInt(y * source.Stride)
                    For x As Int32 = 0 To source.Width - 1
                        copy_memory(target_zero, source_zero, pixel_size)
                        target_zero += target.Stride
                        source_zero += pixel_size
                    Next
                Next
        End Select
    End Sub
#End Region

End Module
End Namespace
