Imports core.extensions
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Text

Module main
    ''' <summary>
    ''' Every delegate here is Nothing until load_dll has run.
    ''' </summary>
    Public get_number_of_format As gflGetNumberOfFormat
    Public get_format_information_by_index As gflGetFormatInformationByIndex
    Public free_file_information As gflFreeFileInformation
    Public free_bitmap As gflFreeBitmap
    Public free_bitmap_data As gflFreeBitmapData
    Public memory_free As gflMemoryFree
    Public load_thumbnail As gflLoadThumbnail
    Public load_bitmap As gflLoadBitmap
    Public load_EXIF As gflLoadEXIF
    Public bitmap_get_EXIF As gflBitmapGetEXIF
    Public free_EXIF As gflFreeEXIF
    Public _library_init As gflLibraryInit
    Public library_exit As gflLibraryExit
    Public get_default_load_params As gflGetDefaultLoadParams
    Public change_color_depth As gflChangeColorDepth

    Declare Function delete_object Lib "gdi32" Alias "DeleteObject" (ByVal hObject As IntPtr) As Integer

    <DllImport("kernel32.dll", EntryPoint:="GetProcAddress", ExactSpelling:=True, CharSet:=CharSet.Auto)> _
    Public Function get_proc_address(<[In]()> ByVal hModule As IntPtr, <[In](), MarshalAs(UnmanagedType.LPStr)> ByVal lpProcName As String) As IntPtr
    End Function

    Declare Auto Function load_library Lib "kernel32.dll" Alias "LoadLibrary" _
    (<[In](), MarshalAs(UnmanagedType.LPTStr)> ByVal lpFileName As String) As IntPtr

    <DllImport("kernel32.dll", EntryPoint:="FreeLibrary", SetLastError:=True)> _
    Public Function free_library(ByVal hModule As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Returns one native bitmap pointer for each page that loaded. The caller owns each one and
    ''' releases it with free_bitmap. An empty array means the first load failed.
    ''' </summary>
    Function load_images(ByVal fileName As String, ByRef file_load_info As GFL_FILE_INFORMATION) As IntPtr()
        Dim load_params = New main.GFL_LOAD_PARAMS()
        ' The defaults must be filled in before the overrides below, otherwise they would replace
        ' those overrides.
        main.get_default_load_params(load_params)
        ' Assigning Flags replaces whatever flags the defaults set, so only GFL_LOAD_METADATA
        ' stays on.
        load_params.Flags = main.GFL_LOAD_PARAMS_FLAGS.GFL_LOAD_METADATA
        ' GFL_LEFT has the same value, 0, as GFL_TOP_LEFT, so rows come top row first, which is
        ' the order BitmapSource.Create expects.
        load_params.Origin = main.GFL_ORIGIN.GFL_LEFT
        load_params.ColorModel = main.GFL_BITMAP_TYPE.GFL_BGRA
        ' extract_bgra takes the stride from BytesPerLine, not Width * BytesPerPixel, so padded
        ' rows are read as laid out. If rows are padded to a multiple of 4 bytes, a 3-pixel BGR
        ' row holds 9 bytes of pixels in a 12-byte stride.
        load_params.LinePadding = 4
        load_params.FormatIndex = -1

        Dim err As GFL_ERROR

        Dim gfl_bmp_ptr As IntPtr
        Try
            ' An exception from the call is reported as GFL_ERROR_BAD_PARAMETERS. This includes a
            ' delegate that is still Nothing because load_dll has not run.
            err = main.load_bitmap(fileName, gfl_bmp_ptr, load_params, file_load_info)
        Catch
            err = GFL_ERROR.GFL_ERROR_BAD_PARAMETERS
        End Try

        Dim images As New List(Of IntPtr)
        If err = GFL_ERROR.GFL_NO_ERROR Then
            If file_load_info.NumberOfImages > 1 Then
                images.Add(gfl_bmp_ptr)

                ' ImageWanted counts from 0, and page 0 is the bitmap already loaded above, so the
                ' loop starts at 1. For example, NumberOfImages = 3 loads pages 1 and 2 here.
                For i = 1 To file_load_info.NumberOfImages - 1
                    load_params.ImageWanted = i
                    ' A fresh GFL_FILE_INFORMATION is passed here so that file_load_info keeps
                    ' what the first call returned. A page that fails to load is skipped without
                    ' an error, so the array can be shorter than NumberOfImages, and an array
                    ' index need not equal the page number.
                    If main.load_bitmap(fileName, gfl_bmp_ptr, load_params, New GFL_FILE_INFORMATION()) = GFL_ERROR.GFL_NO_ERROR Then images.Add(gfl_bmp_ptr)
                Next
            Else
                images.Add(gfl_bmp_ptr)
            End If
        End If

        Return images.ToArray
    End Function

    ''' <summary>
    ''' Uses the same load settings as load_images but reads only the first image. Returns
    ''' IntPtr.Zero on any failure. A nonzero result is owned by the caller and released with
    ''' free_bitmap.
    ''' </summary>
    Function load_image(ByVal fileName As String, ByRef file_load_info As GFL_FILE_INFORMATION) As IntPtr
        Dim load_params = New main.GFL_LOAD_PARAMS()
        main.get_default_load_params(load_params)
        load_params.Flags = main.GFL_LOAD_PARAMS_FLAGS.GFL_LOAD_METADATA
        load_params.Origin = main.GFL_ORIGIN.GFL_LEFT
        load_params.ColorModel = main.GFL_BITMAP_TYPE.GFL_BGRA
        load_params.LinePadding = 4
        load_params.FormatIndex = -1

        Dim err As GFL_ERROR
        Dim gfl_bmp_ptr As IntPtr
        Try
            err = main.load_bitmap(fileName, gfl_bmp_ptr, load_params, file_load_info)
        Catch
            err = GFL_ERROR.GFL_ERROR_BAD_PARAMETERS
        End Try

        If err = GFL_ERROR.GFL_NO_ERROR Then
            Return gfl_bmp_ptr
        Else
            Return IntPtr.Zero
        End If
    End Function

    ''' <summary>
    ''' Converts without taking ownership: G_BMP_PTR is never freed here. Returns Nothing when
    ''' conversion or extraction fails.
    ''' </summary>
    Function gfl_to_bitmapsource(ByVal G_BMP_PTR As IntPtr) As System.Windows.Media.Imaging.BitmapSource
        Dim source As System.Windows.Media.Imaging.BitmapSource = Nothing

        Dim g_bmp = GFL_BITMAP.from_ptr(G_BMP_PTR)
        Select Case g_bmp.Type
            Case GFL_BITMAP_TYPE.GFL_BGR, GFL_BITMAP_TYPE.GFL_BGRA
                source = extract_bgra(g_bmp)
            Case Else
                ' Any other type, such as grey or palette images, is first converted into a
                ' temporary BGRA bitmap. That bitmap is freed only after extract_bgra has read its
                ' Data.
                Dim new_g_bmp_ptr As IntPtr
                Dim err = main.change_color_depth(g_bmp, new_g_bmp_ptr, main.GFL_MODE.GFL_MODE_TO_BGRA, main.GFL_MODE_PARAMS.GFL_MODE_ADAPTIVE)
                If (err = GFL_ERROR.GFL_NO_ERROR) Then
                    source = extract_bgra(GFL_BITMAP.from_ptr(new_g_bmp_ptr))
                    main.free_bitmap(new_g_bmp_ptr)
                Else
                    If Debugger.IsAttached Then Debugger.Break()
                End If
        End Select

        Return source
    End Function

    Function extract_bgra(ByVal g_bmp As GFL_BITMAP) As System.Windows.Media.Imaging.BitmapSource
        If g_bmp.Width = 0 OrElse g_bmp.Height = 0 OrElse g_bmp.BytesPerLine = 0 Then
            Return Nothing
        End If

        ' Type and BytesPerPixel must both match the pixel format passed to Create. Any other
        ' pairing returns Nothing rather than reading the buffer with the wrong layout.
        If g_bmp.BytesPerPixel = 4 AndAlso g_bmp.Type = main.GFL_BITMAP_TYPE.GFL_BGRA Then

            ' The buffer size is Length = BytesPerLine * Height. For example, a 1000 x 500 BGRA
            ' image with 4000-byte rows gives 2,000,000 bytes.
            Return System.Windows.Media.Imaging.BitmapSource.Create(
                g_bmp.Width, g_bmp.Height, 0, 0,
                System.Windows.Media.PixelFormats.Bgra32, Nothing, g_bmp.Data,
                g_bmp.Length, g_bmp.BytesPerLine)
        ElseIf g_bmp.BytesPerPixel = 3 AndAlso g_bmp.Type = main.GFL_BITMAP_TYPE.GFL_BGR Then

            Return System.Windows.Media.Imaging.BitmapSource.Create(
                g_bmp.Width, g_bmp.Height, 0, 0,
                System.Windows.Media.PixelFormats.Bgr24, Nothing, g_bmp.Data,
                g_bmp.Length, g_bmp.BytesPerLine)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Frees the pixel data dest currently holds before dest is overwritten from src. In the
    ''' reverse order the only pointer to that data would be lost. dest must hold library-allocated
    ''' data or none.
    ''' </summary>
    Sub ptr_to_GFL_BITMAP(ByRef src As IntPtr, ByRef dest As GFL_BITMAP)
        main.free_bitmap_data(dest)
        dest = Marshal.PtrToStructure(src, GetType(GFL_BITMAP))
    End Sub

    Private libgfl340 As IntPtr
    ''' <summary>
    ''' The delegates keep their values after FreeLibrary, so none of them may be called after this
    ''' until load_dll runs again.
    ''' </summary>
    Sub unload_dll() 'use when close or program stop
        If (libgfl340 <> IntPtr.Zero) Then Call free_library(libgfl340)
    End Sub


    Sub load_dll()
        Dim dest_path = Application.LocalUserAppDataPath.with_slash

        ' IntPtr is 4 bytes in a 32-bit process and 8 in a 64-bit one. Each gets its own folder,
        ' so both copies can exist side by side. For any other size the handle stays zero.
        Select Case Marshal.SizeOf(IntPtr.Zero)
            Case 4 'x32
                dest_path &= "x32\"
                core.IOF.common.path.check_create_directory(dest_path)
                Dim dest_filename = dest_path & "libgfl340.dll"
                ' An existing file is reused as it is and never overwritten.
                If Not core.IOF.common.file.exists(dest_filename) Then File.WriteAllBytes(dest_filename, My.Resources.libgfl340)
                ' LoadLibrary returns IntPtr.Zero on failure, and GetProcAddress then yields zero
                ' as well.
                libgfl340 = main.load_library((dest_filename))
            Case 8 'x64
                dest_path &= "x64\"
                core.IOF.common.path.check_create_directory(dest_path)
                Dim dest_filename = dest_path & "libgfl340.dll"
                If Not core.IOF.common.file.exists(dest_filename) Then File.WriteAllBytes(dest_filename, My.Resources.libgfl340_x64)
                libgfl340 = main.load_library((dest_filename))
        End Select

        ' GetDelegateForFunctionPointer throws on a zero pointer. A library that failed to load,
        ' or that lacks one of these exports, makes load_dll throw, and only the delegates
        ' assigned before that line are set.
        get_default_load_params = Marshal.GetDelegateForFunctionPointer(get_proc_address(libgfl340, "gflGetDefaultLoadParams"), GetType(gflGetDefaultLoadParams))
        library_exit = Marshal.GetDelegateForFunctionPointer(get_proc_address(libgfl340, "gflLibraryExit"), GetType(gflLibraryExit))
        _library_init = Marshal.GetDelegateForFunctionPointer(get_proc_address(libgfl340, "gflLibraryInit"), GetType(gflLibraryInit))
        free_EXIF = Marshal.GetDelegateForFunctionPointer(get_proc_address(libgfl340, "gflFreeEXIF"), GetType(gflFreeEXIF))
        bitmap_get_EXIF = Marshal.GetDelegateForFunctionPointer(get_proc_address(libgfl340, "gflBitmapGetEXIF"), GetType(gflBitmapGetEXIF))
        load_EXIF = Marshal.GetDelegateForFunctionPointer(get_proc_address(libgfl340, "gflLoadEXIF"), GetType(gflLoadEXIF))
        load_bitmap = Marshal.GetDelegateForFunctionPointer(get_proc_address(libgfl340, "gflLoadBitmap"), GetType(gflLoadBitmap))
        load_thumbnail = Marshal.GetDelegateForFunctionPointer(get_proc_address(libgfl340, "gflLoadThumbnail"), GetType(gflLoadThumbnail))
        memory_free = Marshal.GetDelegateForFunctionPointer(get_proc_address(libgfl340, "gflMemoryFree"), GetType(gflMemoryFree))
        free_bitmap_data = Marshal.GetDelegateForFunctionPointer(get_proc_address(libgfl340, "gflFreeBitmapData"), GetType(gflFreeBitmapData))
        free_bitmap = Marshal.GetDelegateForFunctionPointer(get_proc_address(libgfl340, "gflFreeBitmap"), GetType(gflFreeBitmap))
        free_file_information = Marshal.GetDelegateForFunctionPointer(get_proc_address(libgfl340, "gflFreeFileInformation"), GetType(gflFreeFileInformation))
        get_number_of_format = Marshal.GetDelegateForFunctionPointer(get_proc_address(libgfl340, "gflGetNumberOfFormat"), GetType(gflGetNumberOfFormat))
        get_format_information_by_index = Marshal.GetDelegateForFunctionPointer(get_proc_address(libgfl340, "gflGetFormatInformationByIndex"), GetType(gflGetFormatInformationByIndex))
        change_color_depth = Marshal.GetDelegateForFunctionPointer(get_proc_address(libgfl340, "gflChangeColorDepth"), GetType(gflChangeColorDepth))

    End Sub

#Region "explode" 'gflLibraryExit, gflLibraryInit, gflLoadBitmap, gflFileInformation
    Enum GFL_BITMAP_TYPE As Short
        GFL_BINARY = 1
        GFL_GREY = 2
        GFL_COLORS = 4
        GFL_RGB = 16
        GFL_RGBA = 32
        GFL_BGR = 64
        GFL_ABGR = 128
        GFL_BGRA = 256
        GFL_ARGB = 512
        GFL_CMYK = 1024
    End Enum

    ''' <summary>
    ''' Horizontal and vertical bits combine: GFL_BOTTOM_RIGHT = GFL_BOTTOM (16) + GFL_RIGHT (1) =
    ''' 17. GFL_LEFT, GFL_TOP and GFL_TOP_LEFT all equal 0.
    ''' </summary>
    Enum GFL_ORIGIN As Short
        GFL_LEFT = 0
        GFL_RIGHT = 1
        GFL_TOP = 0
        GFL_BOTTOM = 16
        GFL_TOP_LEFT = 0
        GFL_BOTTOM_LEFT = 16
        GFL_TOP_RIGHT = 1
        GFL_BOTTOM_RIGHT = 17
    End Enum

    Enum GFL_MODE
        GFL_MODE_TO_BINARY = 1
        GFL_MODE_TO_4GREY = 2
        GFL_MODE_TO_8GREY = 3
        GFL_MODE_TO_16GREY = 4
        GFL_MODE_TO_32GREY = 5
        GFL_MODE_TO_64GREY = 6
        GFL_MODE_TO_128GREY = 7
        GFL_MODE_TO_216GREY = 8
        GFL_MODE_TO_256GREY = 9
        GFL_MODE_TO_8COLORS = 12
        GFL_MODE_TO_16COLORS = 13
        GFL_MODE_TO_32COLORS = 14
        GFL_MODE_TO_64COLORS = 15
        GFL_MODE_TO_128COLORS = 16
        GFL_MODE_TO_216COLORS = 17
        GFL_MODE_TO_256COLORS = 18
        GFL_MODE_TO_RGB = 19
        GFL_MODE_TO_RGBA = 20
        GFL_MODE_TO_BGR = 21
        GFL_MODE_TO_ABGR = 22
        GFL_MODE_TO_BGRA = 23
        GFL_MODE_TO_ARGB = 24
    End Enum

    Enum GFL_MODE_PARAMS
        GFL_MODE_NO_DITHER = 0
        GFL_MODE_PATTERN_DITHER = 1
        GFL_MODE_HALTONE45_DITHER = 2
        GFL_MODE_HALTONE90_DITHER = 3
        GFL_MODE_ADAPTIVE = 4
        GFL_MODE_FLOYD_STEINBERG = 5
    End Enum

    Enum GFL_ERROR As Short
        GFL_NO_ERROR = 0
        GFL_ERROR_FILE_OPEN
        GFL_ERROR_FILE_READ
        GFL_ERROR_FILE_CREATE
        GFL_ERROR_FILE_WRITE
        GFL_ERROR_NO_MEMORY
        GFL_ERROR_UNKNOWN_FORMAT
        GFL_ERROR_BAD_BITMAP ' 7
        GFL_ERROR_BAD_FORMAT_INDEX = 10
        GFL_ERROR_BAD_PARAMETERS = 50
        GFL_UNKNOWN_ERROR = 255
    End Enum

    <StructLayout(LayoutKind.Sequential, Size:=&HDC)> _
    Structure GFL_FORMAT_INFORMATION
        Dim Index As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=8)> Dim name As String 'max 7 character on 8 byte (7 letters + character 0 )
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=&H40)> Dim description As String
        Dim Status As Integer
        Dim NumberOfExtension As Integer
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=&H80)> Dim _extension() As Byte 'each extension is 8 byte
        'so 128 byte divide to 8 extension ex .jpg + char0 (7 padding byte)
        Public Function extension(ByVal idx As Integer) As String
            ' Each extension occupies a fixed 8-byte slot, so the 128-byte field holds 16 slots
            ' and idx must be 0 to 15. GetString does not stop at a zero byte, so a 4-byte entry
            ' comes back followed by four NUL characters. Slots at or above NumberOfExtension are
            ' returned as stored.
            Return Encoding.ASCII.GetString(_extension, idx * 8, 8)
        End Function
    End Structure

    Structure GFL_EXIF_DATA
        Dim NumberOfItems As UInteger
        Dim ItemsList As IntPtr
    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Structure GFL_EXIF_ENTRY
        Dim Flag As UInteger
        Dim Tag As UInteger
        <MarshalAs(UnmanagedType.LPStr)> Dim Name As String
        <MarshalAs(UnmanagedType.LPStr)> Dim Value As String
    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Structure LOAD_CALLBACK_STRUCT
        Dim Read As IntPtr
        Dim Tell As IntPtr
        Dim Seek As IntPtr
        Dim AllocateBitmap As IntPtr
        Dim AllocateBitmapParams As IntPtr
        Dim Progress As IntPtr
        Dim ProgressParams As IntPtr
        Dim WantCancel As IntPtr
        Dim WantCancelParams As IntPtr
    End Structure

    ''' <summary>
    ''' Pack:=1 inserts no alignment padding, so the width and order of every field set the offsets
    ''' the library reads. Changing one field's type shifts all later fields.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Structure GFL_LOAD_PARAMS
        Dim Flags As GFL_LOAD_PARAMS_FLAGS 'Load Options Flags
        Dim FormatIndex As Int32 'Index of format to load '(-1 = auto format) 
        Dim ImageWanted As Int32 '(0 is the first subimage)
        Dim Origin As GFL_ORIGIN 'Top-Left or Bottom-Left
        Dim ColorModel As GFL_BITMAP_TYPE
        Dim LinePadding As Int32
        ' Default Alpha channel value (default 255) (256 grey/color loaded into 32 bits image will have an alpha channel, which default 255 value is not usually what you expect if you know the image has no transparency...)
        Dim DefaultAlpha As Byte
        ' PSD only : Force loading with no alpha channel for non layer zero (default is false) 
        Dim PsdNoAlphaForNonLayer As Byte
        ' Png only : Compose with alpha flag (default is false) 
        Dim PngComposeWithAlpha As Byte
        ' WMF only : Load in hight resolution ? (takes more time and memory ans is not always necessary) 
        Dim WMFHighResolution As Byte

        'FOR Resize
        Dim Width As Int32 'Desired loaded image width or 0 if desired size is not relevant.
        Dim Height As Int32 'Desired loaded image height (only used for resize, preview or thumbnail)
        ' =========================================================================================
        '  Format specific load options
        '  NOTE : Offset, EpsDpi and EpsWidth are not zero only if user has specified the EPS
        '         options before loading an EPS file. The "DisplayOptionsEps" in the file 
        '         information structure contains information about the availability of these
        '         options.
        ' =========================================================================================
        Dim Offset As UInt32 'Adobe PhotoShop "PSD" file load offset
        Dim ChannelOrder As Short 'PSD only : Channel Order 
        Dim ChannelType As Short 'PSD only : Channel Type
        Dim PcdBase As UInt16 'PhotoCD only : to decode
        Dim EpsDpi As UInt16 'EPS only : Wanted Render DPI
        Dim EpsWidth As Int32 'EPS only Wanted Width
        Dim EpsHeight As Int32 'EPS only : Wanted Height
        ' LUT only : Loading LUT type (See gflLut.h) 
        Dim LutType As Short
        ' LUT only : Load a compressed LUT (One point every compressRation points) 
        Dim CompressRation As Short
        ' Desired Maximum loaded file size 
        Dim MaxFileSize As Int32
        ' LUT only : Pointer on data or File name if lutdata is NULL 
        Dim LutData As Int32
        Dim LutFilename As Int32
        ' CameraRaw Options 
        Dim CameraRawUseAutomaticBalance As Byte
        Dim CameraRawUseCameraBalance As Byte
        Dim Reserved4 As Short
        Dim CameraRawGamma As Int32
        Dim CameraRawBrightness As Int32
        Dim CameraRawRedScaling As Int32
        Dim CameraRawBlueScaling As Int32
        Dim CameraRawFilterDomain As Int32
        Dim CameraRawFilterRange As Int32

        ' Callbacks
        Dim Callbacks As LOAD_CALLBACK_STRUCT
        ' Programmers can load keep their data in load params.
        Dim UserParams As Int32

    End Structure

    ' This type specify a GFL image (a gflGetFileInformation structure does have
    ' exactly the same fields but image loading information must be readed from files
    ' without specifying width/height/bits per component...)
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)> _
    Structure GFL_FILE_INFORMATION
        Dim Type As Short ' File is an image, a vector file...
        Dim Origin As GFL_ORIGIN
        Dim Width As Int32 ' Size of bitmap.
        Dim Height As Int32
        Dim FormatIndex As Int32 ' Index of format (-1 if unknown)
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=&H8)> Dim FormatName As String ' Name of format (empty if unknown)
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=&H40)> Dim Description As String ' Description of format (empty if unknown)
        Dim Xdpi As Short ' Physical resolution (0 if unknown)
        Dim Ydpi As Short
        Dim BitsPerComponent As Short ' Bits per component (8 in most case,
        ' but can be 1, 2, 4, 12, 16, ... for fax/medical/multi-spectral images)
        Dim ComponentsPerPixel As Short ' Components per pixel
        Dim NumberOfImages As Int32 ' Number of images in the file (1 for mono-image) used in TIFF, AVI, MOV...
        Dim FileSize As Int32
        Dim ColorModel As GFL_BITMAP_TYPE ' Color model
        Dim Compression As Short ' Compression ratio (0 if unknown)
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=&H40)> Dim CompressionDescription As String ' Name of compression (may be empty)
        Dim XOffset As Int32 ' Image origin on the desktop
        Dim YOffset As Int32
        Dim ExtraInfos As Int32 ' Flags according to format
    End Structure

    Public Enum GFL_LOAD_PARAMS_FLAGS As UInteger
        GFL_LOAD_SKIP_ALPHA = &H1 'Don't load alpha channel
        GFL_LOAD_IGNORE_READ_ERROR = &H2
        GFL_LOAD_BY_EXTENSION_ONLY = &H4 'Force Format index on filename extension
        GFL_LOAD_READ_ALL_COMMENT = &H8 'Load many comment lines
        GFL_LOAD_FORCE_COLOR_MODEL = &H10 'Load in colormodel specified in structure
        GFL_LOAD_PREVIEW_NO_CANVAS_RESIZE = &H20 'Preview with no canvas resize
        ''' <summary>
        ''' GFL_LOAD_BINARY_AS_GREY and GFL_LOAD_ORIGINAL_COLORMODEL share &amp;H40, so the two
        ''' cannot be told apart in a flags value.
        ''' </summary>
        GFL_LOAD_BINARY_AS_GREY = &H40
        GFL_LOAD_ORIGINAL_COLORMODEL = &H40
        GFL_LOAD_ONLY_FIRST_FRAME = &H100 'Load only first frame (animation files only) 
        GFL_LOAD_ORIGINAL_DEPTH = &H200 'Decode on original pixel/component depth
        GFL_LOAD_METADATA = &H400 'Load meta-data
        GFL_LOAD_COMMENT = &H800 'Load comments
        GFL_LOAD_HIGH_QUALITY_THUMBNAIL = &H1000 'Load thumbnail (Jpeg only?)
    End Enum
#End Region

#Region "gflLoadEXIF"
    Delegate Function gflLoadEXIF(ByVal filename As String, ByVal Flags As Int32) As IntPtr
#End Region

#Region "free_EXIF"
    Delegate Sub gflFreeEXIF(ByVal EXIFSTRUCTPTR As IntPtr)
#End Region

#Region "bitmap_get_EXIF"
    Delegate Function gflBitmapGetEXIF(ByRef gflbitmap As GFL_BITMAP, ByVal Flags As UInt32) As IntPtr
#End Region

#Region "gflGetDefaultLoadParams"
    ''' <summary>
    ''' Default packing with IntPtr fields means this structure's size differs between 32- and
    ''' 64-bit processes.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Structure GFL_BITMAP
        Dim Type As GFL_BITMAP_TYPE ' Type of bitmap (see above)
        Dim Origin As GFL_ORIGIN ' Origin of image (see above)
        Dim Width As Int32 ' Size of bitmap.
        Dim Height As Int32
        Dim BytesPerLine As UInt32
        Dim LinePadding As Short 'padding byte in each line
        Dim BitsPerComponent As UShort
        Dim ComponentsPerPixel As UShort
        Dim BytesPerPixel As UShort
        Dim Xdpi As UShort ' X resolution
        Dim Ydpi As UShort ' Y resolution
        Dim TransparentIndex As Short ' Transparent color index.
        Dim Reserved As Short ' Reserved.
        Dim ColorUsed As Int32 ' Number of colors used.
        Dim ColorMap As IntPtr ' Colormap.(*DATA8)
        Dim Data As IntPtr ' Data.(*DATA8)
        Dim Comment As IntPtr ' Comment.(*gfl_char_t)
        Dim MetaData As IntPtr ' Meta-Data
        Dim XOffset As Int32
        Dim YOffset As Int32
        Dim Name As IntPtr ' Name of thumbnails ("Large", "Small,Pcd 16*24", etc ...)

        ReadOnly Property Length As UInt32
            Get
                Return Me.BytesPerLine * Me.Height
            End Get
        End Property

        ''' <summary>
        ''' When PtrToStructure gives Nothing, as it does for IntPtr.Zero, a zeroed bitmap is
        ''' returned. Its Width of 0 makes extract_bgra return Nothing.
        ''' </summary>
        Shared Function from_ptr(ByVal bitmap As IntPtr) As GFL_BITMAP
            Dim bmp = Marshal.PtrToStructure(bitmap, GetType(GFL_BITMAP))
            If (bmp Is Nothing) Then
                Return New GFL_BITMAP()
            Else
                Return CType(bmp, GFL_BITMAP)
            End If
        End Function
    End Structure


    Delegate Sub gflGetDefaultLoadParams(ByRef params As GFL_LOAD_PARAMS)
#End Region

#Region "gflChangeColorDepth"
    Delegate Function gflChangeColorDepth(ByRef src_bitmap As GFL_BITMAP, ByRef dst_bitmap As IntPtr, ByVal Mode As GFL_MODE, ByVal params As GFL_MODE_PARAMS) As GFL_ERROR
#End Region

#Region "gflGetNumberOfFormat"
    Delegate Function gflGetNumberOfFormat() As Int32
#End Region

#Region "gflGetFormatInformationByIndex"
    Delegate Function gflGetFormatInformationByIndex(ByVal format_index As Int32, <Out()> ByRef format_info As GFL_FORMAT_INFORMATION) As GFL_ERROR
#End Region

#Region "free_file_information"
    ' This function free memory associated with a file information structure.
    Delegate Sub gflFreeFileInformation(ByRef info As GFL_FILE_INFORMATION)
#End Region


#Region "_library_init"
    Delegate Function gflLibraryInit() As Short
#End Region

#Region "library_exit"
    Delegate Sub gflLibraryExit()
#End Region

#Region "load_bitmap"
    Delegate Function gflLoadBitmap(ByVal filename As String, ByRef bitmap As IntPtr, ByRef params As GFL_LOAD_PARAMS, ByRef info As GFL_FILE_INFORMATION) As GFL_ERROR
#End Region

#Region "load_thumbnail"
    Delegate Function gflLoadThumbnail(ByVal filename As String, ByVal Width As Int32, ByVal Height As Int32, ByRef ptr_bitmap As IntPtr, ByRef params As GFL_LOAD_PARAMS, ByRef info As GFL_FILE_INFORMATION) As GFL_ERROR
#End Region

#Region "memory_free"
    Delegate Sub gflMemoryFree(ByVal Ptr As IntPtr)
#End Region

#Region "free_bitmap"
    Delegate Sub gflFreeBitmap(ByVal Ptr As IntPtr)
#End Region

#Region "free_bitmap_data"
    Delegate Sub gflFreeBitmapData(ByRef bitmap As GFL_BITMAP)
#End Region

End Module
