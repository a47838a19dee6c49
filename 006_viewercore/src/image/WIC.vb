' Runs native Windows Imaging Component (WIC) scaling, flip/rotation and pixel-format conversion
' on a WPF BitmapSource, and returns the result as a new WPF bitmap. Each public function takes
' the image's internal WIC source handle by reflection and feeds it to a WIC transform created
' from a per-thread imaging factory. It copies the transform's output into a cached WIC bitmap and
' wraps that pointer back into a CachedBitmap through non-public constructors. The reflection
' metadata is looked up once by __init and shared by all threads. The factory pointer is
' thread-static, created at the start of each call and released in Finally, so it lives for a
' single operation.
Imports System.Runtime.ConstrainedExecution
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Reflection
Imports System.Drawing.Imaging
Imports System.Windows
Imports System.Windows.Media.Imaging

Namespace image


    Module WIC
        ''' <summary>
        ''' Native WPF graphics library that provides the MILRelease export used to free the
        ''' transform objects.
        ''' </summary>
        Private Const MilCore As String = "wpfgfx_v0400.dll"
        Private Const MilSdkVersion As UInteger = &H200184C0UI
        ''' <summary>
        ''' SDK version passed to WICCreateImagingFactory_Proxy when init_factories creates the
        ''' factory.
        ''' </summary>
        Private Const WINCODEC_SDK_VERSION As Integer = &H236

        ''' <summary>
        ''' Only CacheOnLoad is used: the new bitmap copies its pixels when it is created, so it
        ''' stays valid after the scaler, rotator or converter it was read from is released in
        ''' Finally.
        ''' </summary>
        Private Enum WICBitmapCreateCacheOptions
            NoCache = 0
            CacheOnDemand = 1
            CacheOnLoad = 2
        End Enum

        ''' <summary>
        ''' The numeric values go unchanged to the native scaler, so they must keep their WIC
        ''' values.
        ''' </summary>
        Public Enum WICInterpolationMode As UInteger
            NearestNeighbor = 0 'The nearest neighbor interpolation mode.
            Linear = &H1 'The bilinear interpolation mode.
            Cubic = &H2 'The bicubic interpolation mode.
            Fant = &H3 'The Fant resampling algorithm.
            HighQualityCubic = &H4 'Combined interpolation and prefiltering mode that uses a high-quality, 4x4 Gaussian kernel.
        End Enum
        ''' <summary>
        ''' Rotations use the low values and flips are separate bits, so they can be combined with
        ''' Or; for example, Rotate90 Or FlipHorizontal gives &amp;H9.
        ''' </summary>
        Public Enum WICBitmapTransformOptions
            Rotate0 = 0
            Rotate90 = &H1
            Rotate180 = &H2
            Rotate270 = &H3
            FlipHorizontal = &H8
            FlipVertical = &H10
        End Enum
        ''' <summary>
        ''' convert only passes Custom, together with a null palette pointer.
        ''' </summary>
        Private Enum WICPaletteType
            Custom = 0
            Optimal = &H1
            FixedBW = &H2
            FixedHalftone8 = &H3
            FixedHalftone27 = &H4
            FixedHalftone64 = &H5
            FixedHalftone125 = &H6
            FixedHalftone216 = &H7
            FixedWebPalette = &H7
            FixedHalftone252 = &H8
            FixedHalftone256 = &H9
            FixedGray4 = &HA
            FixedGray16 = &HB
            FixedGray256 = &HC
        End Enum
        ''' <summary>
        ''' Pixel-format GUIDs for the to_format argument of convert; the four values differ only in
        ''' their last byte.
        ''' </summary>
        Public NotInheritable Class WICPixelFormat
            Public Shared pf24bppBGR As Guid = New Guid(1876804388, CShort(19971), CShort(19454), &HB1, &H85, &H3D, &H77, &H76, &H8D, &HC9, &HC)
            Public Shared pf32bppBGR As Guid = New Guid(1876804388, CShort(19971), CShort(19454), &HB1, &H85, &H3D, &H77, &H76, &H8D, &HC9, &HE)
            Public Shared pf32bppBGRA As Guid = New Guid(1876804388, CShort(19971), CShort(19454), &HB1, &H85, &H3D, &H77, &H76, &H8D, &HC9, &HF)
            Public Shared pf32bppPBGRA As Guid = New Guid(1876804388, CShort(19971), CShort(19454), &HB1, &H85, &H3D, &H77, &H76, &H8D, &HC9, &H10)
        End Class

        ''' <summary>
        ''' COM slots are bound by position, so these placeholder methods must keep their order.
        ''' </summary>
        <ComImport(), Guid("ec5ec8a9-c395-4314-9c77-54d7a935ff70"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
        Private Interface IWICImagingFactory
            Sub CreateDecoderFromFilenameDummy()
            Sub CreateDecoderFromStreamDummy()
            Sub CreateDecoderFromFileHandleDummy()
            Sub CreateComponentInfoDummy()
            Sub CreateDecoderDummy()
            Sub CreateEncoderDummy()
            Sub CreatePaletteDummy()
            Sub CreateFormatConverter()
        End Interface
        <DllImport(MilCore, EntryPoint:="MILCreateFactory")> _
        Private Function create_factory(ByRef ppIFactory As IntPtr, ByVal SDKVersion As UInteger) As Integer
        End Function
        <DllImport("WindowsCodecs.dll", EntryPoint:="WICCreateImagingFactory_Proxy")> _
        Private Function create_imaging_factory(ByVal SDKVersion As UInteger, ByRef ppICodecFactory As IntPtr) As Integer
        End Function
        ''' <summary>
        ''' Frees the scaler, rotator and converter objects; the contract marks the call as not
        ''' corrupting state, which lets it run inside constrained regions.
        ''' </summary>
        <DllImport(MilCore, EntryPoint:="MILRelease"), ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)> _
            Friend Function release(ByVal pIUnkown As IntPtr) As Integer
        End Function
        ''' <summary>
        ''' Each _Proxy export takes the interface pointer as its first argument instead of calling
        ''' through the vtable, and returns an HRESULT where 0 means success.
        ''' </summary>
        <DllImport("WindowsCodecs.dll", EntryPoint:="IWICImagingFactory_CreateBitmapScaler_Proxy")> _
                Private Function create_bitmap_scaler(ByVal pICodecFactory As IntPtr, ByRef ppBitmapScaler As IntPtr) As Integer
        End Function
        <DllImport("WindowsCodecs.dll", EntryPoint:="IWICImagingFactory_CreateBitmapFlipRotator_Proxy")> _
                Private Function create_bitmapfliprotator(ByVal pICodecFactory As IntPtr, ByRef ppBitmapFlipRotator As IntPtr) As Integer
        End Function
        <DllImport("WindowsCodecs.dll", EntryPoint:="IWICBitmapFlipRotator_Initialize_Proxy")> _
        Private Function bitmapfliprotator_do(ByVal ppBitmapFlipRotator As IntPtr, ByVal wic_source As SafeHandle, ByVal options As WICBitmapTransformOptions) As Integer
        End Function

        <DllImport("WindowsCodecs.dll", EntryPoint:="IWICBitmapScaler_Initialize_Proxy")> _
        Private Function bitmap_scaler_do(ByVal scaler_ptr As IntPtr, ByVal wic_source As SafeHandle, <[In]()> ByVal width As UInteger, <[In]()> ByVal height As UInteger, <[In]()> ByVal mode As WICInterpolationMode) As Integer
        End Function


        <DllImport("WindowsCodecs.dll", EntryPoint:="IWICImagingFactory_CreateFormatConverter_Proxy")> _
                Private Function create_formatconverter(ByVal pICodecFactory As IntPtr, ByRef ppFormatConverter As IntPtr) As Integer
        End Function

        ''' <summary>
        ''' convert calls this with no dithering, no palette and an alpha threshold of 0.
        ''' </summary>
        <DllImport("WindowsCodecs.dll", EntryPoint:="IWICFormatConverter_Initialize_Proxy")> _
                Private Function formatconverter_do(ByVal fcptr As IntPtr, ByVal source As SafeHandle, ByRef dstFormat As Guid, dither As Integer, bitmapPalette As IntPtr, alphaThreshold As Double, paletteTranslate As WICPaletteType) As Integer
        End Function


        <DllImport("WindowsCodecs.dll", EntryPoint:="IWICImagingFactory_CreateBitmapFromSource_Proxy")> _
                Private Function create_bitmap_from_source(ByVal image_factory As IntPtr, ByVal pIBitmapSource As IntPtr, ByVal options As WICBitmapCreateCacheOptions, ByRef ppIBitmap As IntPtr) As Integer
        End Function

        ''' <summary>
        ''' Thread-static fields start at zero on every thread, so each thread creates its own
        ''' factory through init_factories.
        ''' </summary>
        <ThreadStatic()> Dim wic_factory As IntPtr = IntPtr.Zero 'wpf graphics компоненты
        <ThreadStatic()> Dim wic_image_factory As IntPtr = IntPtr.Zero 'WIC компоненты
        ''' <summary>
        ''' Creates the factory only when the pointer is zero, so repeated calls on one thread do
        ''' not create a second factory.
        ''' </summary>
        Private Sub init_factories()
            If wic_image_factory = IntPtr.Zero Then
                Dim hr = create_imaging_factory(WINCODEC_SDK_VERSION, wic_image_factory)
            End If
        End Sub
        ''' <summary>
        ''' Resetting the pointer to zero makes the next init_factories call on this thread create a
        ''' fresh factory.
        ''' </summary>
        Private Sub release_factories()
            If (wic_image_factory <> IntPtr.Zero) Then
                Marshal.Release(wic_image_factory)
                wic_image_factory = IntPtr.Zero
            End If
        End Sub
        ''' <summary>
        ''' Reflection cache shared by all threads; CachedBitmap_type doubles as the flag that
        ''' __init has finished.
        ''' </summary>
        Public CachedBitmap_type As Type
        Public cached_bitmap_constructor As ConstructorInfo
        Public cached_bitmap_init_with_source As MethodInfo
        Public _wicSource_field As FieldInfo
        Public BitmapSourceSafeMILHandle_type As Type
        Public BitmapSourceSafeMILHandle_constructor As ConstructorInfo
        ''' <summary>
        ''' Looks up the private _wicSource field of CachedBitmap, the handle type that field holds,
        ''' that type's constructor taking an IntPtr, and the CachedBitmap constructor taking that
        ''' handle. If the field is not found, reading FieldType throws.
        ''' </summary>
        Friend Sub __init()
            Dim flags = BindingFlags.NonPublic Or BindingFlags.Instance
            Dim cached_type = GetType(CachedBitmap)
            _wicSource_field = cached_type.GetField("_wicSource", flags)
            BitmapSourceSafeMILHandle_type = _wicSource_field.FieldType
            BitmapSourceSafeMILHandle_constructor = BitmapSourceSafeMILHandle_type.GetConstructor(flags, Nothing, New Type() {GetType(System.IntPtr)}, Nothing)
            cached_bitmap_constructor = cached_type.GetConstructor(flags, Nothing, New Type() {BitmapSourceSafeMILHandle_type}, Nothing)
            ' The barrier keeps the other fields' writes ahead of the write to CachedBitmap_type,
            ' so a thread that sees it set also sees complete metadata.
            System.Threading.Thread.MemoryBarrier()
            CachedBitmap_type = cached_type
        End Sub
        ''' <summary>
        ''' Scales image to exactly new_width by new_height using the chosen interpolation; for
        ''' example, 800x600 with 400 and 300 gives a 400x300 bitmap.
        ''' </summary>
        Public Function resize(ByVal image As BitmapSource, ByVal new_width As Integer, ByVal new_height As Integer, ByVal quality As WICInterpolationMode) As BitmapSource
            If CachedBitmap_type Is Nothing Then
                __init()
            End If
            init_factories()
            Dim scaler As IntPtr
            Dim hr As Integer
            ' The image's own WIC source handle becomes the input of the native transform.
            Dim wic_source = CType(_wicSource_field.GetValue(image), SafeHandle)
            Try
            ' Despite its name, scaler holds whichever WIC transform each function creates.
            hr = create_bitmap_scaler(wic_image_factory, scaler)
            If hr <> 0 Then Throw Marshal.GetExceptionForHR(hr)
            hr = bitmap_scaler_do(scaler, wic_source, new_width, new_height, quality)
            If hr <> 0 Then Throw Marshal.GetExceptionForHR(hr)
            Dim new_bitmap As IntPtr
            ' Materialises the scaler's output into a new WIC bitmap owned by new_bitmap.
            hr = create_bitmap_from_source(wic_image_factory, scaler, WICBitmapCreateCacheOptions.CacheOnLoad, new_bitmap)
            If hr <> 0 Then Throw Marshal.GetExceptionForHR(hr)
            If new_bitmap = IntPtr.Zero Then Throw New Exception("Не получается ресайзнуть %-(")
            ' new_bitmap is not released here; it is passed into the reflected handle type, which
            ' in turn becomes the CachedBitmap returned to the caller.
            Dim real_handle = BitmapSourceSafeMILHandle_constructor.Invoke(New Object() {new_bitmap})
            Return cached_bitmap_constructor.Invoke(New Object() {real_handle})
            Finally
            ' scaler is still zero if creation failed, so release runs only on an object that
            ' exists; this step runs on both success and error paths.
            If scaler <> IntPtr.Zero Then release(scaler)
            release_factories()
            End Try
        End Function
        ''' <summary>
        ''' Applies rotate_type through a WIC flip/rotator; for example, Rotate90 on an 800x600
        ''' image yields a 600x800 bitmap.
        ''' </summary>
        Public Function rotate(ByVal image As BitmapSource, ByVal rotate_type As WICBitmapTransformOptions) As BitmapSource
            If CachedBitmap_type Is Nothing Then
                __init()
            End If
            init_factories()
            Dim scaler As IntPtr
            Dim hr As Integer
            Dim wic_source = CType(_wicSource_field.GetValue(image), SafeHandle)
            Try
            hr = create_bitmapfliprotator(wic_image_factory, scaler)
            If hr <> 0 Then Throw Marshal.GetExceptionForHR(hr)
            hr = bitmapfliprotator_do(scaler, wic_source, rotate_type)
            If hr <> 0 Then Throw Marshal.GetExceptionForHR(hr)
            Dim new_bitmap As IntPtr
            hr = create_bitmap_from_source(wic_image_factory, scaler, WICBitmapCreateCacheOptions.CacheOnLoad, new_bitmap)
            If hr <> 0 Then Throw Marshal.GetExceptionForHR(hr)
            If new_bitmap = IntPtr.Zero Then Throw New Exception("Не получается повернуть %-(")
            Dim real_handle = BitmapSourceSafeMILHandle_constructor.Invoke(New Object() {new_bitmap})
            Return cached_bitmap_constructor.Invoke(New Object() {real_handle})
            Finally
            If scaler <> IntPtr.Zero Then release(scaler)
            release_factories()
            End Try
        End Function
        ''' <summary>
        ''' Converts image to the pixel format identified by to_format, such as
        ''' WICPixelFormat.pf32bppBGRA, using the same create, initialise, copy and wrap sequence as
        ''' resize.
        ''' </summary>
        Public Function convert(ByVal image As BitmapSource, ByVal to_format As Guid) As BitmapSource

            If CachedBitmap_type Is Nothing Then
                __init()
            End If
            init_factories()
            Dim scaler As IntPtr
            Dim hr As Integer
            Dim wic_source = CType(_wicSource_field.GetValue(image), SafeHandle)
            Try
            hr = create_formatconverter(wic_image_factory, scaler)
            If hr <> 0 Then Throw Marshal.GetExceptionForHR(hr)
            ' to_format is passed by reference, as the native signature expects a GUID pointer.
            hr = formatconverter_do(scaler, wic_source, to_format, 0, IntPtr.Zero, 0, WICPaletteType.Custom)
            If hr <> 0 Then Throw Marshal.GetExceptionForHR(hr)
            Dim new_bitmap As IntPtr
            hr = create_bitmap_from_source(wic_image_factory, scaler, WICBitmapCreateCacheOptions.CacheOnLoad, new_bitmap)
            If hr <> 0 Then Throw Marshal.GetExceptionForHR(hr)
            If new_bitmap = IntPtr.Zero Then Throw New Exception("Не получается повернуть %-(")
            Dim real_handle = BitmapSourceSafeMILHandle_constructor.Invoke(New Object() {new_bitmap})
            Return cached_bitmap_constructor.Invoke(New Object() {real_handle})
            Finally
            If scaler <> IntPtr.Zero Then release(scaler)
            release_factories()
            End Try

        End Function

    End Module
End Namespace
