' Exposes the native GFL imaging library as an image-loading plug-in, using the members of main to
' load the library, decode files and free the native memory. Every public operation brackets its
' native work between library_init and library_free. The supported extensions and their
' descriptions are read once from the library's format table and kept in shared fields for all
' instances. load_image returns one decoded bitmap. load_images decodes every frame, then
' composites the frames onto a canvas the size of the file through render_multipage and
' get_bitmap. Dispose unloads the native DLL.
Imports System.Runtime.InteropServices

Public Class GFL
    Implements viewer_core.plug_in.load_image_2
    ''' <summary>
    ''' Shared across instances and filled lazily by extract_gfl_format_information; Nothing means
    ''' the format table has not been read yet.
    ''' </summary>
    Private Shared extensions() As String = Nothing
    ''' <summary>
    ''' Maps each extension to the description of the first format that listed it.
    ''' </summary>
    Private Shared extension_to_name As Dictionary(Of String, String) = Nothing

    Public ReadOnly Property name As String Implements viewer_core.plug_in.load_image.name
        Get
            Return "GFL"
        End Get
    End Property

    Public ReadOnly Property details_about As String Implements viewer_core.plug_in.load_image.details_about
        Get
            Return "plugin based on GFL SDK 3.40 by XnSoft"
        End Get
    End Property

    Public Function file_extensions() As String() Implements viewer_core.plug_in.load_image.file_extensions
        ' The null check on extensions, not on the dictionary, decides whether to read the table,
        ' because extensions is assigned last in extract_gfl_format_information.
        If extensions Is Nothing Then extract_gfl_format_information()
        Return extensions
    End Function

    Public Function file_extensions_names() As Dictionary(Of String, String) Implements viewer_core.plug_in.load_image.file_extensions_names
        If extensions Is Nothing Then extract_gfl_format_information()
        Return extension_to_name
    End Function

#Region "---   Structures   ---"
    ''' <summary>
    ''' Information KEYs for xnview
    ''' </summary>
    Public Structure ExifIFD
        ''' <summary>
        ''' A Visual Basic structure must declare at least one instance field, so this byte lets a
        ''' structure that otherwise holds only constants compile.
        ''' </summary>
        Private _reserved As Byte
        Const group_exif As String = "ExifIFD"
        ''' <summary> 
        ''' Get/Set Image width in pixel 
        ''' </summary>
        Const image_width As String = "ExifIFD.ImageWidth"
        ''' <summary> 
        ''' Get/Set Image height in pixel 
        ''' </summary>
        Const image_height As String = "ExifIFD.ImageHeight"
        ''' <summary> 
        ''' 1: normal - 2:mirror - 3:rotate by 180° 
        ''' </summary>
        Const orientation As String = "ExifIFD.Orientation"
        Const exposure_programm As String = "ExifIFD.ExposureProgram"
        Const focal_length As String = "ExifIFD.FocalLength"
        Const f_number As String = "ExifIFD.FNumber"
        Const exposure_time As String = "ExifIFD.ExposureTime"
        Const iso As String = "ExifIFD.ISO"
        Const create_date As String = "ExifIFD.CreateDate"
        Const lens_make As String = "ExifIFD.LensMake"
        Const lens_model As String = "ExifIFD.LensModel"
        Const make As String = "ExifIFD.Make"
        Const exposure_compensation As String = "ExifIFD.ExposureCompensation"
        Const model As String = "ExifIFD.Model"
    End Structure

    Private Structure GFL_TAG
        Private _reserved As Byte
        ''' <summary>
        ''' Input: TCHAR[] Output: TCHAR[]
        ''' </summary>
        Const FormatName As String = "GFL.FormatName"
        ''' <summary>
        ''' Input: TCHAR[] Output: TCHAR[]
        ''' </summary>
        Const Description As String = "GFL.Description"
        ''' <summary>
        ''' Input: TCHAR[] Output: TCHAR[]
        ''' </summary>
        Const CompressionDescription As String = "GFL.CompressionDescription"
    End Structure

    ''' <summary>
    ''' Frame disposal modes tested by render_multipage after each frame is drawn onto the shared
    ''' canvas.
    ''' </summary>
    Private Enum frame_clear_control As Byte
        as_you_wish = 0
        do_not_clear = 1
        clear_background = 2
        restore_previous_image = 3
    End Enum
#End Region

#Region "--- plug_in.load_image_2 interface ---"
    Function load_image(ByVal file_name As String) As Object Implements viewer_core.plug_in.load_image.load_image
        '1. Retrieve a pointer to information about the file.
        Dim GFL_FILE_INFO As New main.GFL_FILE_INFORMATION

        '2. If file found Then call gflLoadBitmap function to load data from the file
        library_init()
        Dim load_result As Object = Nothing
        ' main.load_image fills GFL_FILE_INFO and returns IntPtr.Zero when decoding fails, in
        ' which case Nothing is returned.
        Dim gfl_loaded As IntPtr = main.load_image(file_name, GFL_FILE_INFO)

        '3. use returned pointer as a pointer to the GFL_BITMAP structure
        If gfl_loaded <> IntPtr.Zero Then
            Dim gfl_bitmap As main.GFL_BITMAP = main.GFL_BITMAP.from_ptr(gfl_loaded)

            '4. use data from that structure to create you image to place it back for Viewer
            load_result = main.gfl_to_bitmapsource(gfl_loaded)

            '5. free all resource by calling gflFreeBitmap
            main.free_bitmap.Invoke(gfl_loaded)
        End If
        ' Runs on both the success and the failure path, so each library_init call above is
        ' matched by one exit call.
        library_free()
        Return load_result
    End Function

    Function load_images(ByVal file_name As String) As Object Implements viewer_core.plug_in.load_image_2.load_images
        Dim images As New List(Of Windows.Media.Imaging.BitmapSource)
        Dim bitmap_offsets As New List(Of Integer())
        Dim pictures_delays As New List(Of Integer)
        library_init()
        Dim gfl_bitmaps() As IntPtr = Nothing
        Dim GFL_FILE_INFO As New main.GFL_FILE_INFORMATION
        ' Returns one native bitmap pointer per frame; Nothing or an empty array means nothing was
        ' decoded.
        gfl_bitmaps = main.load_images(file_name, GFL_FILE_INFO)
        If Not gfl_bitmaps Is Nothing AndAlso gfl_bitmaps.Length > 0 Then
            For Each gfl_bitmap As IntPtr In gfl_bitmaps
                Dim gfl_bm As main.GFL_BITMAP = main.GFL_BITMAP.from_ptr(gfl_bitmap)
                Dim gbm As Windows.Media.Imaging.BitmapSource
                gbm = main.gfl_to_bitmapsource(gfl_bitmap)
                ' Stores left, top, right and bottom margins of the frame inside the file canvas,
                ' for example a 40x30 frame at (10,20) in a 100x80 file gives {10, 20, 50, 30};
                ' only the first two are read by render_multipage.
                bitmap_offsets.Add({gfl_bm.XOffset, gfl_bm.YOffset,
                                    GFL_FILE_INFO.Width - gfl_bm.XOffset - gfl_bm.Width,
                                    GFL_FILE_INFO.Height - gfl_bm.YOffset - gfl_bm.Height})
                ' Every frame gets the same delay value of 300.
                pictures_delays.Add(300)
                images.Add(gbm)
                main.free_bitmap.Invoke(gfl_bitmap)
            Next
            library_free()
            ' On success the result is {composited Drawing.Bitmap(), delay Integer()}; the failure
            ' branch instead returns {empty BitmapSource(), empty offset arrays}, so callers must
            ' check the element types.
            Return New Object() {
                 Me.render_multipage(New Drawing.Size(GFL_FILE_INFO.Width, GFL_FILE_INFO.Height), images.ToArray, bitmap_offsets.ToArray()),
                    pictures_delays.ToArray
            }
        Else
            library_free()
            Return New Object() {
                 images.ToArray,
                 bitmap_offsets.ToArray()
            }
        End If
    End Function

    ''' <summary>
    ''' Draws each frame at its offset onto one canvas the size of the file and snapshots the canvas
    ''' after every frame, so frame i is the cumulative picture up to that point.
    ''' </summary>
    Private Function render_multipage(ByVal render_size As Drawing.Size, ByVal images() As Windows.Media.Imaging.BitmapSource, ByVal offsets As Integer()()) As Drawing.Bitmap()
        Dim result As New List(Of Drawing.Bitmap)
        ' Premultiplied ARGB starts fully transparent, so areas no frame covers stay transparent.
        Dim buff As New Drawing.Bitmap(render_size.Width, render_size.Height, Drawing.Imaging.PixelFormat.Format32bppPArgb)
        Dim gr As Drawing.Graphics = Drawing.Graphics.FromImage(buff)
        For i = 0 To images.Count - 1
            Dim one_picture As Windows.Media.Imaging.BitmapSource = images(i)
            Using frame_bitmap As Drawing.Bitmap = Me.get_bitmap(one_picture)
                gr.DrawImageUnscaled(frame_bitmap, New Drawing.Point(offsets(i)(0), offsets(i)(1)))
            End Using
            ' Clone makes each snapshot independent of buff, which is disposed at the end while
            ' the clones are returned.
            result.Add(buff.Clone())
            ' The selector is the constant as_you_wish, so the first, empty branch is taken and
            ' later frames are drawn over what earlier frames left.
            Select Case frame_clear_control.as_you_wish
                Case frame_clear_control.as_you_wish
                Case frame_clear_control.do_not_clear

                Case frame_clear_control.clear_background
                    gr.Clear(System.Drawing.Color.FromArgb(0))
                Case frame_clear_control.restore_previous_image
                    gr.Clear(System.Drawing.Color.FromArgb(0))
                    ' Redraws the previous composited snapshot after clearing, which is why
                    ' snapshots are kept in result before this point.
                    If i > 0 Then gr.DrawImageUnscaled(result(i - 1), New Drawing.Point(0, 0))
            End Select
        Next
        gr.Dispose()
        buff.Dispose()
        Return result.ToArray
    End Function

    Private Function get_bitmap(ByVal source As Windows.Media.Imaging.BitmapSource) As Drawing.Bitmap
        ' Conversion to Bgra32 gives the same byte order in memory as the GDI+ 32bpp ARGB bitmap
        ' below, so the pixels can be copied without reordering.
        Dim fcb As New Windows.Media.Imaging.FormatConvertedBitmap
        With fcb
            .BeginInit()
            .Source = source
            .DestinationFormat = Windows.Media.PixelFormats.Bgra32
            .EndInit()
        End With
        Dim buff_width As Integer = source.PixelWidth
        Dim buff_height As Integer = source.PixelHeight
        Dim gr_buffer As New Drawing.Bitmap(buff_width, buff_height, Drawing.Imaging.PixelFormat.Format32bppArgb)
        Dim raw_buff As viewer_core.image.raw_bitmap = viewer_core.image.raw_bitmap.from_bitmap(gr_buffer)
        ' Int32Rect.Empty copies the whole source, and the buffer size is Height times Stride of
        ' the target, which fits because the target has the same pixel size.
        fcb.CopyPixels(System.Windows.Int32Rect.Empty, raw_buff.Scan0, CInt(raw_buff.Height * raw_buff.Stride), CInt(raw_buff.Stride))
        Return gr_buffer
    End Function

    Sub open_settings() Implements viewer_core.plug_in.load_image.open_settings
        Throw New NotImplementedException
    End Sub
#End Region

    Private Sub extract_gfl_format_information()
        library_init()
        Dim temp_extensions As New List(Of String)
        GFL.extension_to_name = New Dictionary(Of String, String)
        ' Walks the library's format table by index; the count is read once when the loop starts.
        For i = 0 To main.get_number_of_format.Invoke - 1
            Dim gfl_format_info As main.GFL_FORMAT_INFORMATION
            ' Only a return of 0 from the lookup is treated as success; other formats are skipped.
            If main.get_format_information_by_index.Invoke(i, gfl_format_info) = 0 Then
                Dim name_ = crop_first_null(gfl_format_info.name)
                For j = 0 To gfl_format_info.NumberOfExtension - 1
                    Dim extension_ = crop_first_null(gfl_format_info.extension(j))
                    ' Duplicates are kept in the array, for example two formats that both list tif
                    ' add tif twice, while the dictionary keeps the first description.
                    temp_extensions.Add(extension_)
                    If Not extension_to_name.ContainsKey(extension_) Then
                        extension_to_name.Item(extension_) = gfl_format_info.description
                    End If
                Next
            End If
        Next
        library_free()
        extensions = temp_extensions.ToArray
    End Sub
    ''' <summary>
    ''' Native fixed-size text buffers come back padded with null characters, for example "jpg"
    ''' followed by nulls gives "jpg"; a string with no null is returned unchanged, and Nothing
    ''' throws.
    ''' </summary>
    Function crop_first_null(ByVal OriginalStr As String) As String
        'return just what's to the left of the first Chr(0)
        Dim InStrResult As Integer = OriginalStr.IndexOf(vbNullChar, StringComparison.Ordinal)
        If InStrResult >= 0 Then _
            Return Left(OriginalStr, InStrResult) _
        Else : Return OriginalStr
    End Function

    Private Sub once_library_init()
        ' Unlike library_init, this calls the init function only when it has just loaded the DLL.
        If main._library_init Is Nothing Then : main.load_dll()
            main._library_init.Invoke()
        End If
    End Sub
    Private Sub library_init()
        ' Loads the DLL on first use, then calls init on every call, which library_free pairs with
        ' one exit call.
        If main._library_init Is Nothing Then main.load_dll()
        main._library_init.Invoke()
    End Sub
    Private Sub library_free()
        If Not main.library_exit Is Nothing Then main.library_exit.Invoke()
    End Sub

    ''' <summary>
    ''' properties is ByRef, so a dictionary created here when the caller passes Nothing is handed
    ''' back to the caller.
    ''' </summary>
    Private Sub extract_data(ByRef gflbitmap As main.GFL_BITMAP, ByRef GflInfo As main.GFL_FILE_INFORMATION, ByRef properties As Dictionary(Of String, String))
        If properties Is Nothing Then properties = New Dictionary(Of String, String)

        Dim metadata = Me.get_metadata(gflbitmap)
        If Not metadata Is Nothing Then
            For Each one_meta In metadata
                Select Case one_meta.Key
                    Case "orientatnion" : properties.Item(ExifIFD.orientation) = CInt(Trim(one_meta.Value))
                End Select
                ' Every metadata entry is also stored under its trimmed name prefixed with "GFL.",
                ' so entries whose names differ only in outer spaces overwrite one another.
                properties.Item("GFL." & Trim(one_meta.Key)) = one_meta.Value
            Next
        End If

        properties.Item(ExifIFD.image_width) = GflInfo.Width
        properties.Item(ExifIFD.image_height) = GflInfo.Height
        properties.Item("GFL.FormatName") = Trim(GflInfo.FormatName)
        properties.Item("GFL.Description") = Trim(GflInfo.Description)
        properties.Item("GFL.CompressionDescription") = Trim(GflInfo.CompressionDescription)
    End Sub
    Private Function get_metadata(ByVal gflbitmap As main.GFL_BITMAP) As Dictionary(Of String, String)
        Dim exif As main.GFL_EXIF_DATA = Nothing
        Dim exif_Adr As IntPtr
        Dim result As New Dictionary(Of String, String)
        exif_Adr = main.bitmap_get_EXIF.Invoke(gflbitmap, 1)
        ' No EXIF block gives Nothing rather than an empty dictionary, which extract_data checks
        ' for.
        If exif_Adr = IntPtr.Zero Then Return Nothing
        exif = CType(Runtime.InteropServices.Marshal.PtrToStructure(exif_Adr, exif.GetType()), main.GFL_EXIF_DATA)

        Dim one_item As New main.GFL_EXIF_ENTRY
        Dim one_size As Integer = Marshal.SizeOf(one_item)
        ' Items form a native array, so the pointer is advanced by the marshalled entry size each
        ' time; with zero items the unsigned loop does not run.
        For i = 1UI To exif.NumberOfItems
            Try
                one_item = Runtime.InteropServices.Marshal.PtrToStructure(exif.ItemsList, GetType(main.GFL_EXIF_ENTRY))
                ' A later entry with a duplicate name replaces the earlier value.
                result.Item(one_item.Name) = one_item.Value
            Catch ex As Exception
                ' A failed unmarshal stops the walk, so entries read up to that point are still
                ' returned.
                Exit For
            End Try
            exif.ItemsList = exif.ItemsList + one_size
        Next
        ' The entries have already been copied into managed strings, so the native EXIF block can
        ' be freed before returning.
        main.free_EXIF.Invoke(exif_Adr)
        Return result
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Unloads the DLL through main, whose state is shared by all instances.
        main.unload_dll()
    End Sub

End Class
