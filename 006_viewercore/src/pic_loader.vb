' Decodes image files, byte ranges inside container files, and streams into a pic holder, which
' carries a GDI+ bitmap or a WPF BitmapSource plus a string property dictionary, and later hands
' the pixels over as image.universal values through extract. load picks one decoder by
' pic_load_method: the WPF system codec, GDI+, or a plug-in. multi_load tries an ordered list of
' methods until can_use accepts a result. Animated decoders yield a multi_pic of composited
' full-canvas frames, several independent frames yield a pics holding one frame per pixel size,
' and a single frame yields a plain pic. Usable results are stamped with the method name and
' elapsed time, and unusable ones are disposed before Nothing is returned.
Imports core.extensions
Imports core.IOF
Imports viewer_core.formats.common

Imports System.Diagnostics
Imports System.IO
Imports System.Windows.Media.Imaging
Imports System.Windows.Media
Imports System.Collections.Generic

Imports WIC=viewer_core.image.WIC

Public Module pic_loader
    ''' <summary>
    ''' Holds one decoded image in one of two slots, plus optional properties. extract hands the
    ''' image over and then sets the slots to Nothing, so a later dispose does not release an image
    ''' that a returned universal now uses. When extract fails, the slots stay set so the caller's
    ''' dispose still frees them.
    ''' </summary>
    Public Class pic
        Public system_bitmap  As System.Drawing.Bitmap
        Public bitmap_source As Windows.Media.Imaging.BitmapSource
        Public method As String
        Public properties As Generic.Dictionary(Of String, String)
        ''' <summary>
        ''' Subclasses empty their own lists first and then call this. This method releases the two
        ''' slot objects through the try_dispose helpers and drops the dictionary reference.
        ''' </summary>
        Public Overridable Sub dispose()
            _control.try_dispose(system_bitmap)
            image.extension.try_dispose(bitmap_source)
            properties = Nothing
        End Sub
        ''' <summary>
        ''' When both slots are set, the BitmapSource slot wins. The GDI+ bitmap is wrapped only
        ''' when the source slot is empty and _gfx.can_use accepts it. If ui is still Nothing or
        ''' image.extension.can_use rejects it, the result is Nothing and the slots are kept.
        ''' </summary>
        Public Overridable Function extract() As image.universal()
            Dim ui As image.universal
            If bitmap_source Is Nothing Then
                If _gfx.can_use(system_bitmap) Then ui = New image.universal(system_bitmap)
            Else
                ui = New image.universal(bitmap_source)
            End If
            If image.extension.can_use(ui) Then
                system_bitmap = Nothing : bitmap_source = Nothing
                Return {ui}
            Else
                Return Nothing
            End If
        End Function
        ''' <summary>
        ''' Each dimension is resolved on its own: first the stored property string (implicitly
        ''' converted, so a non-numeric value throws), then the BitmapSource pixel size, then the
        ''' GDI+ size, otherwise 0. For example, an image_width property of "640" with no height
        ''' property and an 800x600 bitmap_source gives 640x600.
        ''' </summary>
        Public Overridable Function size() As Size
            Dim R As New Size
            Dim x As String
            If Not properties Is Nothing AndAlso properties.TryGetValue("viewer_general.image_width", x) Then
                R.Width = x
            ElseIf Not bitmap_source Is Nothing Then
                R.Width = bitmap_source.PixelWidth
            ElseIf Not system_bitmap Is Nothing Then
                R.Width = system_bitmap.Width
            End If
            If Not properties Is Nothing AndAlso properties.TryGetValue("viewer_general.image_height", x) Then
                R.Height = x
            ElseIf Not bitmap_source Is Nothing Then
                R.Height = bitmap_source.PixelHeight
            ElseIf Not system_bitmap Is Nothing Then
                R.Height = system_bitmap.Height
            End If
            Return R
        End Function
        ''' <summary>
        ''' Animation with one logical canvas size for every frame. frames runs parallel to
        ''' whichever of bitmaps or bitmap_sources is filled, so entry i describes image i. The
        ''' first added image also goes into the base slot so that can_use and the single-frame
        ''' fallback of extract see it.
        ''' </summary>
        Public Class multi_pic : Inherits pic
            Friend frames As New List(Of image.universal.frame_info_structure)
            Friend bitmaps As New List(Of System.Drawing.Bitmap)
            Friend bitmap_sources As New List(Of BitmapSource)

            ''' <summary>
            ''' Canvas size returned by size. Because of this override, the width and height
            ''' properties are ignored for this type.
            ''' </summary>
            Dim w, h As Integer

            Public Overrides Function size() As Size
                Return New Size(w, h)
            End Function

            ''' <summary>
            ''' The lists are cleared before the base call. Frame 0 is still referenced by a base
            ''' slot, so it is released there.
            ''' </summary>
            Public Overrides Sub dispose()
                bitmaps.Clear()
                bitmap_sources.Clear()
                frames.Clear()
                MyBase.dispose()
            End Sub

            ''' <summary>
            ''' Reads the GIF logical screen descriptor width and height from container metadata.
            ''' The query results are converted implicitly to Integer.
            ''' </summary>
            Sub New(ByVal DBMD As BitmapMetadata)
                w = DBMD.GetQuery("/logscrdesc/Width")
                h = DBMD.GetQuery("/logscrdesc/Height")
            End Sub

            Public Sub New(ByVal width As Integer, ByVal height As Integer)
                w = width : h = height
            End Sub

            ''' <summary>
            ''' Each image must be added together with its frame info so that index i stays aligned
            ''' across bitmaps and frames.
            ''' </summary>
            Friend Sub add(ByVal frame As System.Drawing.Bitmap, ByVal frame_data As image.universal.frame_info_structure)
                If bitmaps.Count = 0 Then system_bitmap = frame
                bitmaps.Add(frame)
                frames.Add(frame_data)
            End Sub

            Friend Sub add(ByVal frame As BitmapSource, ByVal frame_data As image.universal.frame_info_structure)
                If bitmap_sources.Count = 0 Then bitmap_source = frame
                bitmap_sources.Add(frame)
                frames.Add(frame_data)
            End Sub


            ''' <summary>
            ''' When there is more than one GDI+ frame, builds an animated universal from frame 0
            ''' and puts it first in its own frames list, followed by one universal per later frame.
            ''' Each entry gets frame info i and the canvas size. For example, 3 bitmaps give
            ''' UI.frames = {UI, universal(bitmaps(1)), universal(bitmaps(2))}. The bitmaps list is
            ''' checked before bitmap_sources, and a single frame falls through to the base extract.
            ''' </summary>
            Public Overrides Function extract() As image.universal()
                If bitmaps.Count > 1 Then
                    Dim UI As New image.universal.animated(system_bitmap, w, h)
                    For i = 0 To bitmaps.Count - 1
                        Dim new_ui As image.universal
                        If i = 0 Then
                            new_ui = UI
                        Else
                            new_ui = New image.universal(bitmaps.Item(i))
                        End If
                        new_ui.frame = frames.Item(i) : new_ui.width = w : new_ui.height = h
                        UI.frames.Add(new_ui)
                    Next
                    ' Frame 0 is handed over as in the base extract, so dispose leaves it alone.
                    system_bitmap = Nothing
                    Return {UI}
                ElseIf bitmap_sources.Count > 1 Then
                    Dim UI As New image.universal.animated(bitmap_source, w, h)
                    For i = 0 To bitmap_sources.Count - 1
                        Dim new_ui As image.universal
                        If i = 0 Then
                            new_ui = UI
                        Else
                            new_ui = New image.universal(bitmap_sources.Item(i))
                        End If
                        new_ui.frame = frames.Item(i) : new_ui.width = w : new_ui.height = h
                        UI.frames.Add(new_ui)
                    Next
                    bitmap_source = Nothing
                    Return {UI}
                Else
                    Return MyBase.extract
                End If
            End Function
        End Class

        ''' <summary>
        ''' Independent images of one file, built by wpf_load for multi-frame decoders that are not
        ''' animated, with one image per pixel size. The first image of each kind also fills the
        ''' matching base slot so can_use accepts the pic.
        ''' </summary>
        Public Class pics : Inherits pic
            Friend bitmaps As New List(Of System.Drawing.Bitmap)
            Friend bitmap_sources As New List(Of BitmapSource)

            Friend Sub add(ByVal frame As System.Drawing.Bitmap)
                If bitmaps.Count = 0 Then system_bitmap = frame
                bitmaps.Add(frame)
            End Sub

            Friend Sub add(ByVal frame As BitmapSource)
                If bitmap_sources.Count = 0 Then bitmap_source = frame
                bitmap_sources.Add(frame)
            End Sub

            ''' <summary>
            ''' The largest frame, taken from size(), is the reference. Every returned universal
            ''' whose max_side is smaller is flagged as resampled from that side. For example,
            ''' frames of 256x256, 48x48 and 16x16 give old_max_side 256, so the 48 and 16 entries
            ''' get resampled_from 256. Sources come before bitmaps in the array, and images
            ''' rejected by can_use are left out.
            ''' </summary>
            Public Overrides Function extract() As image.universal()
                Dim old_size As Size = size()
                Dim old_max_side As Integer = Math.Max(old_size.Width, old_size.Height)

                Dim result As New List(Of image.universal)

                For Each item In bitmap_sources
                    If image.extension.can_use(item) Then result.Add(New image.universal(item))
                Next
                For Each item In bitmaps
                    If _gfx.can_use(item) Then result.Add(New image.universal(item))
                Next

                For Each item In result
                    If item.max_side < old_max_side Then
                        item.info.is_resampled = True
                        item.info.resampled_from = old_max_side
                    End If
                Next
                ' Lists and slots are emptied because their images now belong to the returned
                ' universals, so a following dispose must not touch them.
                bitmap_sources.Clear() : bitmaps.Clear()
                system_bitmap = Nothing : bitmap_source = Nothing
                Return result.ToArray
            End Function

            ''' <summary>
            ''' Picks the image with the greatest width and takes that image's height with it. Only
            ''' widths are compared, and ties keep the first one seen. For example, 32x64 followed
            ''' by 32x16 gives 32x64.
            ''' </summary>
            Public Overrides Function size() As System.Drawing.Size
                Dim result As New Size
                For Each item In bitmap_sources
                    If result.Width < item.PixelWidth Then result = New Size(item.PixelWidth, item.PixelHeight)
                Next
                For Each item In bitmaps
                    If result.Width < item.Width Then result = New Size(item.Width, item.Height)
                Next
                Return result
            End Function

            Public Overrides Sub dispose()
                bitmaps.Clear() : bitmap_sources.Clear()
                MyBase.dispose()
            End Sub
        End Class

    End Class
#Region "загрузка"
    ''' <summary>
    ''' Any non-Nothing BitmapSource counts as usable without further checks. Without one, the GDI+
    ''' bitmap must pass _gfx.can_use. A Nothing pic gives False.
    ''' </summary>
    Public Function can_use(ByVal pk As pic_loader.pic) As Boolean
        If pk Is Nothing Then Return False
        If pk.bitmap_source Is Nothing Then
            If Not _gfx.can_use(pk.system_bitmap) Then Return False
        End If
        Return True
    End Function
#End Region
#Region "methods"
    ''' <summary>
    ''' no_load has no branch in load, so loading with it leaves the result Nothing and returns
    ''' Nothing.
    ''' </summary>
    Public Enum pic_load_method
        no_load
        system_codec
        gdi
        plugin
    End Enum
    ''' <summary>
    ''' Display text for the method, also used as the prefix of pic.method. Values outside the enum
    ''' fall to Case Else.
    ''' </summary>
    Public Function method_name(ByVal method As pic_load_method) As String
        Select Case method
            Case pic_load_method.system_codec : Return "System codec"
            Case pic_load_method.gdi : Return "GDI+"
            Case pic_load_method.plugin : Return "plug in"

            Case pic_load_method.no_load : Return "Не загружено"
            Case Else : Return "Не распознан"
        End Select
    End Function
#End Region
#Region "load"
    ''' <summary>
    ''' Tries the methods in array order and returns the first result that can_use accepts,
    ''' disposing rejected ones. With an empty array, GetUpperBound(0) is -1, so the loop does not
    ''' run and the result is Nothing.
    ''' </summary>
    Public Function multi_load(file_name As String, method As pic_load_method()) As pic
        Dim new_pic As pic
        For i = 0 To method.GetUpperBound(0)
            new_pic = load(file_name, method(i))
            If new_pic Is Nothing Then Continue For
            If can_use(new_pic) Then
                Return new_pic
            Else
                new_pic.dispose()
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The stopwatch covers only the decode, and the timing goes into method, for example
    ''' "GDI+[12]". In the gdi branch, R.properties starts as Nothing and is passed ByRef, so the
    ''' dictionary that load_GDI creates lands in the pic's field.
    ''' </summary>
    Public Function load(ByVal file_name As String, ByVal method As pic_load_method) As pic
        Dim sw As Stopwatch = Stopwatch.StartNew
        Dim R As pic
        Select Case method
            Case pic_load_method.system_codec : R = over_wpf_load(file_name)
            Case pic_load_method.gdi : R = New pic : R.system_bitmap = load_GDI(file_name, R.properties)
            Case pic_load_method.plugin : R = load_plugin(file_name)
        End Select
        If can_use(R) Then
            R.method = method_name(method) & "[" & sw.ElapsedMilliseconds & "]"
            Return R
        Else
            If Not R Is Nothing Then R.dispose()
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Decodes one embedded image. It reads length bytes from offset start of the container file at
    ''' mi.parent.parent.path. When tiff_helper is set, the helper writes into a fresh MemoryStream
    ''' using those bytes; otherwise the bytes are wrapped directly. The stream is then decoded
    ''' through load(stream). A missing file or a failed read leaves RP as Nothing, which can_use
    ''' rejects.
    ''' </summary>
    Public Function load(mi As meta_images.image) As pic
        Dim st As Date = Date.Now
        Dim file_name As String = mi.parent.parent.path

        Dim RP As pic
        If Not IO.File.Exists(file_name) Then Return Nothing
        Dim bytes As Byte()
        If core.IOF.common.file.try_read_bytes(file_name, mi.start, mi.length, bytes) Then
            Dim ms As IO.MemoryStream
            If Not mi.tiff_helper Is Nothing Then
                ms = New IO.MemoryStream
                mi.tiff_helper.write_to(ms, bytes)
            Else
                ms = New IO.MemoryStream(bytes)
            End If
            RP = load(ms)
            ms.Close() : ms.Dispose()
            ' Replaces the buffer with a one-element array so the large byte array is no longer
            ' referenced after decoding.
            ReDim bytes(0)
        End If
        If can_use(RP) Then
            ' Both decode paths in load(stream) fill properties before a usable pic is returned,
            ' so ph is not Nothing here. Removing the stored width and height makes size report
            ' the decoded pixel size.
            Dim ph As Generic.Dictionary(Of String, String) = RP.properties
            ph.Remove("viewer_general.image_width")
            ph.Remove("viewer_general.image_height")
            Return RP
        Else
            If Not RP Is Nothing Then RP.dispose()
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Tries the WPF system codec first and GDI+ second on the same stream, returning the first
    ''' usable pic with method text such as "System codec [15]". sw is the pic and RP only holds the
    ''' method value. The stream must be seekable, because it is rewound to 0 before the GDI+
    ''' attempt.
    ''' </summary>
    Public Function load(stream As Stream) As pic
        Dim RP As New pic_load_method
        RP = pic_load_method.system_codec
        Dim sw As New pic : Dim st As Date = Date.Now
        If True Then
            sw.bitmap_source = load_system_codec(stream, sw.properties)
            If can_use(sw) Then
                sw.method = method_name(RP) & " [" & Date.Now.Subtract(st).TotalMilliseconds & "]"
                Return sw
            End If
        End If
        ' Without WPF imaging (Mono) the system codec gives nothing, and GDI+ decodes the stream.
        stream.Position = 0 : sw.system_bitmap = load_GDI(stream, sw.properties)
        If can_use(sw) Then sw.method = method_name(pic_load_method.gdi) & " [" & Date.Now.Subtract(st).TotalMilliseconds & "]" : Return sw
        sw.dispose() : Return Nothing
    End Function
#End Region
#Region "plugins"
    ''' <summary>
    ''' Gets the plug-in loaders registered for the file extension (passed through without_dot). It
    ''' calls them in order, ignores their exceptions, and stops at the first non-Nothing result.
    ''' With no loader list, it returns Nothing. If every loader returns Nothing, result becomes
    ''' {Nothing}, no branch matches, and an empty pic is returned, which load then rejects.
    ''' </summary>
    Private Function load_plugin(file_name As String) As pic

        Dim pp As New pic
        Dim LI As List(Of plug_in.load_image) = plug_in.common.get_load_images(_string.without_dot(core.IOF.common.path.get_extension(file_name)))
        Dim result As Object = Nothing
        If LI IsNot Nothing Then
            For Each item In LI
                Try
                    result = item.load_image(file_name)
                Catch ex As Exception
                End Try
                If result IsNot Nothing Then Exit For
            Next
        Else
            Return Nothing
        End If

        ' A loader returns a single object or an array of parts, which are handled in order.
        ' Offset and delay arrays only apply when pp is already a multi_pic whose frame count
        ' matches, so they must come after the image array. A new multi_pic also replaces pp, so a
        ' properties dictionary is kept only if it comes after the image array.
        If Not IsArray(result) Then result = {result}

        For Each item In result

            If IsArray(item) Then
                ' Two or more ImageSources become a multi_pic sized from the first element's Width
                ' and Height. Every frame gets the same frame info with a 300 delay. One element
                ' goes into the plain bitmap_source slot, and an empty array changes nothing.
                If TypeOf item Is ImageSource() Then
                    Dim ao As ImageSource() = item
                    If ao.Length > 1 Then
                        pp = New pic.multi_pic(ao(0).Width, ao(0).Height)
                        Dim new_frame_data As New image.universal.frame_info_structure With {.show_delay = 300}
                        Dim P As pic.multi_pic = pp
                        For Each ISF As ImageSource In ao
                            P.add(ISF, new_frame_data)
                        Next
                    ElseIf ao.Length = 1 Then
                        pp.bitmap_source = ao(0)
                    End If
                ElseIf TypeOf item Is System.Drawing.Bitmap() Then
                    Dim ao As System.Drawing.Bitmap() = item
                    If ao.Length > 1 Then
                        pp = New pic.multi_pic(ao(0).Width, ao(0).Height)
                        Dim new_frame_data As New image.universal.frame_info_structure With {.offsets = New image.universal.offsets, .show_delay = 300}
                        Dim P As pic.multi_pic = pp
                        For Each ISF In ao
                            P.add(ISF, new_frame_data)
                        Next
                    ElseIf ao.Length = 1 Then
                        pp.system_bitmap = ao(0)
                    End If
                ElseIf TypeOf item Is Int32()() Then
                    Dim ao As Int32()() = item
                    If TypeOf pp Is pic.multi_pic Then
                        Dim P As pic.multi_pic = pp
                        If P.frames.Count = ao.Length Then
                            For i = 0 To ao.Length - 1
                                If ao(i).Length = 2 Then
                                    Dim SF As image.universal.frame_info_structure = P.frames(i)
                                    Dim SFO_size As Size
                                    With SF.offsets
                                        .left = ao(i)(0) : .top = ao(i)(1)
                                        If Not P.bitmap_sources Is Nothing AndAlso P.bitmap_sources.Count >= i + 1 Then
                                            SFO_size = New Size(P.bitmap_sources(i).PixelWidth, P.bitmap_sources(i).PixelHeight)
                                        ElseIf Not P.bitmaps Is Nothing AndAlso P.bitmaps.Count >= i + 1 Then
                                            SFO_size = New Size(P.bitmaps(i).Width, P.bitmaps(i).Height)
                                        End If
                                        SF.offsets.right = P.size.Width - (SFO_size.Width + SF.offsets.left)
                                        SF.offsets.bottom = P.size.Height - (SFO_size.Height + SF.offsets.top)
                                    End With
                                    P.frames(i) = SF
                                ElseIf ao(i).Length = 4 Then
                                    Dim SF As image.universal.frame_info_structure = P.frames(i)
                                    With SF.offsets
                                        .left = ao(i)(0) : .top = ao(i)(1) : .right = ao(i)(2) : .bottom = ao(i)(3)
                                    End With
                                    P.frames(i) = SF
                                End If
                            Next
                        End If
                    End If
                ElseIf TypeOf item Is Int32() Then
                    Dim ao As Int32() = item
                    If TypeOf pp Is pic.multi_pic Then
                        Dim P As pic.multi_pic = pp
                        If ao.Length = P.frames.Count Then
                            For i = 0 To ao.Length - 1
                                Dim new_frame_data As image.universal.frame_info_structure = P.frames(i)
                                new_frame_data.show_delay = ao(i)
                                P.frames(i) = new_frame_data
                            Next
                        End If
                    End If
                End If
            ElseIf TypeOf item Is ImageSource Then
                pp.bitmap_source = item
            ElseIf TypeOf item Is Generic.Dictionary(Of String, String) Then
                pp.properties = item
            ElseIf TypeOf item Is System.Drawing.Image Then
                pp.system_bitmap = item
            End If
        Next

        Return pp
    End Function
#End Region
#Region "WIC"
    ''' <summary>
    ''' Decodes only frame 0 of the stream. BitmapCacheOption.OnLoad reads the pixels during
    ''' creation, so the caller may close the stream afterwards. If the decoder cannot be created, a
    ''' generation-0 collection runs and Nothing is returned. Codec details go into properties, and
    ''' the frame goes through reconvert_frame.
    ''' </summary>
    Private Function load_system_codec(stream As Stream, _
                                       ByRef properties As Generic.Dictionary(Of String, String)) As BitmapSource
        Dim RBD As BitmapDecoder
        Try
            RBD = BitmapDecoder.Create(stream, BitmapCreateOptions.IgnoreImageCache, BitmapCacheOption.OnLoad)
        Catch ex As Exception
            RBD = Nothing : GC.Collect(0)
            Return Nothing
        End Try

        Dim F0 As BitmapSource = RBD.Frames(0)
        SaveCodecData(RBD.CodecInfo, properties)
        F0 = reconvert_frame(F0)
        Dim R As BitmapSource = F0

        RBD = Nothing
        Return R
    End Function
    ''' <summary>
    ''' props is ByRef so that a dictionary created here reaches the caller's variable or field. The
    ''' eight keys and eight codec values are passed as two arrays in matching order.
    ''' </summary>
    Public Sub SaveCodecData(ByVal CI As BitmapCodecInfo, ByRef props As Generic.Dictionary(Of String, String))
        If props Is Nothing Then props = New Generic.Dictionary(Of String, String)
        With CI
            properties.common.add_item(props, {"viewer_load.codec_Author", "viewer_load.codec_ContainerFormat", "viewer_load.codec_DeviceManufacturer", "viewer_load.codec_DeviceModels",
                             "viewer_load.codec_FileExtensions", "viewer_load.codec_FriendlyName", "viewer_load.codec_MimeTypes", "viewer_load.codec_SpecificationVersion"},
                              {.Author, .ContainerFormat.ToString, .DeviceManufacturer, .DeviceModels,
                               .FileExtensions, .FriendlyName, .MimeTypes, .SpecificationVersion.ToString})
        End With
    End Sub
    ''' <summary>
    ''' Splits the codec's comma-separated extension list, then trims each entry and passes it
    ''' through _string.without_dot.
    ''' </summary>
    Private Function get_decoder_extensions(ByVal decoder As BitmapDecoder) As String()
        Dim SPL As String() = Split(decoder.CodecInfo.FileExtensions, ",")
        Dim WL As New List(Of String)
        For Each item In SPL
            WL.Add(_string.without_dot(Trim(item)))
        Next
        Return WL.ToArray
    End Function

#Region "Функции для получения данных"
    ''' <summary>
    ''' TAG must appear in GPS_TAGS, and its index selects two metadata query strings that are tried
    ''' in order. After the per-tag formatting, anything not returned early reaches the final type
    ''' check. For example, a GPSImgDirectionRef of "X" matches neither "T" nor "M", so it is
    ''' returned as "X" because it is a String.
    ''' </summary>
    Private Function FrameGetData(ByVal source As System.Windows.Media.Imaging.BitmapFrame, ByVal TAG As String) As String
        Dim ETag As Integer = GPS_TAGS.ToList.IndexOf(TAG)
        If ETag < 0 Then Return ""
        Dim BMD As System.Windows.Media.Imaging.BitmapMetadata = source.Metadata
        Dim S1_x As String = GPS_System_Extract_Code(ETag, 0), S2_x As String = GPS_System_Extract_Code(ETag, 1)
        Dim rx As Object
        If BMD.ContainsQuery(S1_x) Then
            rx = BMD.GetQuery(S1_x)
        ElseIf BMD.ContainsQuery(S2_x) Then
            rx = BMD.GetQuery(S2_x)
        Else
            Return ""
        End If
        Select Case TAG
            Case "GPS.GPSImgDirectionRef"
                Select Case Trim(rx)
                    Case "T" : Return "True direction"
                    Case "M" : Return "Magnetic direction"
                End Select
            Case "GPS.DestLongitudeRef", "GPS.DestLatitudeRef", "GPS.GPSLatitudeRef", "GPS.GPSLongitudeRef"
                Select Case Trim(rx)
                    Case "E" : Return "Восточная"
                    Case "W" : Return "Западная"
                    Case "N" : Return "Северная"
                    Case "S" : Return "Южная"
                End Select
            Case "GPS.DestBearingRef", "GPS.DestDistanceRef", "GPS.MeasureMode", "GPS.SpeedRef", "GPS.Status", "GPS.TrackRef"
                Return "" & rx
            Case "GPS.GPSMapDatum", "GPS.GPSSatellites", "GPS.GPSDateStamp"
                Return _string.trim_br_tab_space(rx) & ""
            Case "GPS.GPSAltitudeRef"
                ' The altitude reference is compared as a number. Values other than 0 and 1 fall
                ' through to the final type check.
                Select Case rx
                    Case 0 : Return "Above sea level"
                    Case 1 : Return "Below sea level"
                End Select
            Case "GPS.GPSVersionID"
                If Not TypeOf rx Is Byte() Then Exit Select
                Dim BV As Byte() = rx
                If BV.GetUpperBound(0) <> 3 Then Exit Select
                Return BV(0) & "." & BV(1) & "." & BV(2) & "." & BV(3)
            ' The value is a packed rational that SplitLongAndDivide turns into a Double, and
            ' metres are appended.
            Case "GPS.GPSAltitude" : Return SplitLongAndDivide(CULng(rx)) & " m"
            Case "GPS.DestBearing", "GPS.DestDistance", "GPS.DOP", "GPS.GPSImgDirection", "GPS.Speed", "GPS.Track"
                Return SplitLongAndDivide(CULng(rx)) & ""
            ' Three rationals give degrees, minutes and seconds, and the fractional part of the
            ' minutes is carried into the seconds. For example, {50, 30.5, 10} gives VMIN 30 and
            ' VSEC 10+0.5*60=40, so the text is "50° 30′ 40″". rx becomes a String, so the final
            ' check returns it. A length other than three leaves an array, which yields "".
            Case "GPS.GPSLatitude", "GPS.GPSLongitude", "GPS.DestLongitude", "GPS.DestLatitude"

                Dim rx_arr As ULong() = rx
                If Not rx Is Nothing AndAlso rx_arr.GetUpperBound(0) = 2 Then
                    rx = ConvertCoordinate(rx_arr)
                    Dim gr As Object = rx(0)
                    Dim VMIN As Object = Math.Floor(rx(1))
                    Dim VSEC As Object = (rx(2) + ((rx(1) - VMIN) * 60))
                    Dim vv As Double = gr + (VMIN / 60) + (VSEC / 3600)
                    rx = ("" & gr & "° " & Format(VMIN, "00") & "′ " & Format(VSEC, "00.##") & "″")
                End If
                Exit Select
            ' Same split as the coordinates but printed as a clock time, for example {14, 5, 9}
            ' gives "14:05:09".
            Case "GPS.GPSTimeStamp"
                Dim rx_arr As ULong() = rx
                If Not rx Is Nothing AndAlso rx_arr.GetUpperBound(0) = 2 Then
                    rx = ConvertCoordinate(rx_arr)
                    Dim gr As Object = rx(0)
                    Dim VMIN As Object = Math.Floor(rx(1))
                    Dim VSEC As Object = (rx(2) + ((rx(1) - VMIN) * 60))
                    rx = "" & gr & ":" & Format(VMIN, "00") & ":" & Format(VSEC, "00.##") & ""
                End If
                Exit Select
            ' These tags have no handling of their own and fall to the final type check, because
            ' Visual Basic cases do not fall through.
            Case "GPS.AreaInformation"
            Case "GPS.Differential"
                Return "" & rx
            Case "GPS.ProcessingMethod"
        End Select

        ' Only String, Integer and Double values are returned as text. Arrays and other types give
        ' "".
        Select Case TypeName(rx)
            Case "String", "Integer", "Double" : Return "" & rx
        End Select
        Return ""
    End Function

    ''' <summary>
    ''' Converts each packed rational into a Double and keeps the array length. Nothing gives
    ''' Nothing.
    ''' </summary>
    Private Function ConvertCoordinate(values As ULong()) As Double()
        If values Is Nothing Then Return Nothing
        Dim result(values.GetUpperBound(0)) As Double
        For gh As Integer = 0 To values.GetUpperBound(0)
            result(gh) = SplitLongAndDivide(values(gh))
        Next
        Return result
    End Function

    ''' <summary>
    ''' The low four bytes are read as the numerator and the high four bytes as the denominator,
    ''' both as signed Int32 in machine byte order. For example, on a little-endian machine
    ''' 0x0000000200000007 gives 7/2 = 3.5. A zero denominator gives 0.
    ''' </summary>
    Private Function SplitLongAndDivide(number As ULong) As Double
        Dim bytes As Byte() = BitConverter.GetBytes(number)
        Dim num1 As Double = BitConverter.ToInt32(bytes, 0)
        Dim num2 As Double = BitConverter.ToInt32(bytes, 4)
        If num2 = 0 Then Return 0
        Return (num1 / num2)
    End Function
#End Region

    ''' <summary>
    ''' Frames already in one of the four listed BGR formats are returned unchanged. Every other
    ''' format is converted to premultiplied 32bpp BGRA.
    ''' </summary>
    Private Function reconvert_frame(ByRef frame As BitmapSource) As BitmapSource
        Select Case frame.Format
            Case PixelFormats.Pbgra32, _
                PixelFormats.Bgr24, PixelFormats.Bgr32, PixelFormats.Bgra32
                Return frame
            Case Else
                Return WIC.convert(frame, WIC.WICPixelFormat.pf32bppPBGRA)
        End Select
    End Function

    Private Function load_preview_shell(file_name As String, ByRef properties As Generic.Dictionary(Of String, String)) As BitmapSource
        If Not IO.File.Exists(file_name) Then Return Nothing

        Return Nothing
    End Function

#End Region
#Region "GDI+"

    ''' <summary>
    ''' Creates the bitmap with the color-management flag set and returns Nothing if decoding
    ''' throws. A bitmap that _gfx.can_use rejects jumps to cant_use, where it is disposed. Property
    ''' 274 is the EXIF orientation tag, and the first byte of its value is stored.
    ''' </summary>
    Private Function load_GDI(ByVal stream As Stream, _
                              ByRef properties As Generic.Dictionary(Of String, String)) As System.Drawing.Bitmap
        Dim RP As System.Drawing.Bitmap
        Try
            RP = New System.Drawing.Bitmap(stream, True)
        Catch ex As Exception
            Return Nothing
        End Try
        If Not _gfx.can_use(RP) Then GoTo cant_use
        ' properties is ByRef, so a dictionary created here reaches the caller's pic field.
        If properties Is Nothing Then properties = New Generic.Dictionary(Of String, String)
        With RP
            If Array.IndexOf(.PropertyIdList, 274) >= 0 Then
                Dim PI As System.Drawing.Imaging.PropertyItem = .GetPropertyItem(274)
                properties("viewer_general.orientation") = PI.Value(0)
            End If
        End With
        Select Case RP.PixelFormat
            Case System.Drawing.Imaging.PixelFormat.Format32bppPArgb,
                System.Drawing.Imaging.PixelFormat.Format32bppArgb
            ' Any other pixel format is copied to 32bpp RGB, which drops alpha. The original is
            ' disposed. (libgdiplus keeps the pixels of a 24bpp picture in another form, so the
            ' pointer get_native_data reads would not stay valid for it.)
            Case Else
                Dim _RP As System.Drawing.Bitmap = image.common.copy_pixels(RP, System.Drawing.Imaging.PixelFormat.Format32bppRgb)
                RP.Dispose()
                RP = _RP
        End Select
        ' Recorded from the final, possibly converted, bitmap. pic.size reads these keys before
        ' the pixel sizes.
        properties("viewer_general.image_width") = RP.Width
        properties("viewer_general.image_height") = RP.Height
        Return RP

cant_use:
        RP.Dispose()
        Return Nothing
    End Function

    ''' <summary>
    ''' Opens the file through try_open_read, decodes it with the stream overload, and closes the
    ''' stream. Any exception gives Nothing.
    ''' </summary>
    Private Function load_GDI(ByVal file_name As String, ByRef properties As Generic.Dictionary(Of String, String)) As System.Drawing.Bitmap
        Try
            Dim FS As FileStream = Nothing
            If core.IOF.common.file.try_open_read(file_name, FS) Then
                Dim R As System.Drawing.Bitmap = load_GDI(FS, properties)
                FS.Close() : FS.Dispose()
                Return R
            End If
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

#End Region
#Region "wpf"
    ''' <summary>
    ''' Produces one of three shapes. An animated decoder with container metadata gives a multi_pic.
    ''' Several other frames give a pics. A single frame gives a plain pic. Codec info is then saved
    ''' into properties.
    ''' </summary>
    Private Function wpf_load(ByVal decoder As BitmapDecoder) As pic
        If decoder Is Nothing Then Throw New ArgumentNullException("decoder")
        Dim pp As pic
        If decoder.Frames.Count > 1 AndAlso
            decoder.CodecInfo.SupportsAnimation _
            AndAlso Not decoder.Metadata Is Nothing Then 'handle gif's
            pp = New pic.multi_pic(decoder.Metadata)
            ' Composition canvas at the logical screen size. Each frame is drawn at its offsets
            ' and the whole canvas is cloned, so every stored frame is full-size and its offsets
            ' are cleared.
            Dim bmp As New System.Drawing.Bitmap(pp.size.Width, pp.size.Height, System.Drawing.Imaging.PixelFormat.Format32bppPArgb)
            Dim g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(bmp)
            For i = 0 To decoder.Frames.Count - 1
                Dim Frame As BitmapFrame = decoder.Frames(i)
                Dim FI As image.universal.frame_info_structure = image.universal.frame_info_structure.extract_gif_metadata(Frame.Metadata, pp.size)
                Dim PT As New System.Drawing.Point
                PT.X = FI.offsets.left : PT.Y = FI.offsets.top
                g.DrawImageUnscaled(image.extension.get_bitmap(Frame, System.Drawing.Imaging.PixelFormat.Format32bppPArgb), PT)
                FI.offsets = Nothing
                CType(pp, pic.multi_pic).add(CType(bmp.Clone, System.Drawing.Bitmap), FI)
                ' Applied after the snapshot, preparing the canvas for the next frame.
                ' clear_background empties it to transparent. restore_previous_image empties it
                ' and then redraws snapshot i-1, which is the canvas as it was before frame i was
                ' drawn. The other two values leave it as it is.
                Select Case FI.clear
                    Case image.universal.frame_clear_control.as_you_wish
                    Case image.universal.frame_clear_control.do_not_clear
                    Case image.universal.frame_clear_control.clear_background
                        g.Clear(System.Drawing.Color.FromArgb(0))
                    Case image.universal.frame_clear_control.restore_previous_image
                        g.Clear(System.Drawing.Color.FromArgb(0))
                        If i > 0 Then g.DrawImageUnscaled(CType(pp, pic.multi_pic).bitmaps(i - 1), System.Drawing.Point.Empty)
                End Select
            Next
        Else
            ' Keeps one frame per pixel size. Among frames of equal size, the one with the lower
            ' format_priority wins. For example, 32x32 frames in Bgr24 (3) and Bgra32 (0) keep
            ' Bgra32. The comparison is strict, so ties keep the first frame.
            If decoder.Frames.Count > 1 Then
                pp = New pic.pics
                Dim dict_sizes As New Generic.Dictionary(Of Size, BitmapFrame)
                For Each item In decoder.Frames
                    Dim _size As New Size(item.PixelWidth, item.PixelHeight)
                    Dim old_frame As BitmapFrame = Nothing
                    If dict_sizes.TryGetValue(_size, old_frame) Then
                        If format_priority(old_frame.Format) > format_priority(item.Format) Then
                            dict_sizes(_size) = item
                        End If
                    Else
                        dict_sizes(_size) = item
                    End If
                Next
                For Each item In dict_sizes
                    CType(pp, pic.pics).add(reconvert_frame(item.Value))
                Next
            Else
                pp = New pic
                pp.bitmap_source = reconvert_frame(decoder.Frames(0))
            End If
        End If
        If pp IsNot Nothing Then
            SaveCodecData(decoder.CodecInfo, pp.properties)
            Return pp
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Opens the file and decodes it with OnLoad caching, so the stream can be closed right after.
    ''' Any exception from decoder creation or wpf_load leaves R as Nothing after a generation-0
    ''' collection.
    ''' </summary>
    Private Function over_wpf_load(ByVal file_name As String) As pic
        Dim R As pic = Nothing
        Dim FS As FileStream = Nothing
        If core.IOF.common.file.try_open_read(file_name, FS) Then
            Try
                R = wpf_load(BitmapDecoder.Create(FS, BitmapCreateOptions.IgnoreImageCache, BitmapCacheOption.OnLoad))
            Catch ex As Exception
                GC.Collect(0)
            End Try
            FS.Close() : FS.Dispose()
        End If
        Return R
    End Function

    ''' <summary>
    ''' Lower values are preferred. The result is the position in the list, and formats not in the
    ''' list get 1000, which ranks after every listed format.
    ''' </summary>
    Private Function format_priority(ByVal p As PixelFormat) As Integer
        Static priority As PixelFormat() = {PixelFormats.Bgra32, PixelFormats.Pbgra32,
                                            PixelFormats.Bgr32, PixelFormats.Bgr24,
                                            PixelFormats.Rgba64, PixelFormats.Rgb48,
                                            PixelFormats.Rgb24, PixelFormats.Prgba64,
                                            PixelFormats.Prgba128Float, PixelFormats.Pbgra32}
        Dim z As Integer = Array.IndexOf(priority, p)
        Return If(z < 0, 1000, z)
    End Function
#End Region
End Module
