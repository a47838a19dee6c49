' Keeps the images embedded in one parent file, each known only by byte offset, length, type,
' compression and size, under keys such as "MetaImage.Thumbnail". extract_from_properties rebuilds
' the set by walking the parent's properties sorted by key. It starts a new image whenever the
' prefix before the first dot changes, fills it by matching tag names, and passes it to add. add
' accepts only ranges inside the file and picks a key that does not collide with a different
' image. The nested image class serializes one entry to a delimited string and copies its bytes
' into a new file.
Imports System.Drawing
Imports core.extensions._string
Imports IOF = core.IOF.common

Public Class meta_images

    ''' <summary>
    ''' Keys are "MetaImage." plus the name from get_name. add appends " [1]", " [2]" and so on when
    ''' another image at a different offset already holds the name.
    ''' </summary>
    Dim inner_images As New Concurrent.ConcurrentDictionary(Of String, image)

    Public ReadOnly parent As file

    ''' <summary>
    ''' check_inner matches each tag list as a case-insensitive substring of the property key, so
    ''' "ThumbnailOffset" also matches a key such as "Exif.ThumbnailOffset".
    ''' </summary>
    Public Shared tags_start As String() = New String() {"ImageStart", "ThumbnailOffset", "JpgFromRawStart"}
    Public Shared tags_length As String() = New String() {"ImageLength", "ThumbnailLength", "JpgFromRawLength"}
    Public Shared tags_image_format As String() = New String() {"Compression", "ImageFormat"}
    Public Shared tags_image_type As String() = New String() {"ImageType"}
    Public Shared tags_image_flags As String() = New String() {"SubfileType", "ImageFlags"}
    Public Shared tags_size As String() = New String() {"ImageSize"}
    Public Shared tags_width As String() = New String() {"ImageWidth"}
    Public Shared tags_height As String() = New String() {"ImageHeight"}

    Public Sub New(file_over As file)
        parent = file_over
    End Sub

    Public Function create_image() As image
        Return New image(Me)
    End Function

    Public Sub clear()
        inner_images.Clear()
    End Sub

    Public ReadOnly Property count As Integer
        Get
            Return inner_images.Count
        End Get
    End Property

    ''' <summary>
    ''' True only when an image is stored under exactly "MetaImage.JpgFromRaw"; a second such image
    ''' saved as "MetaImage.JpgFromRaw [1]" does not count.
    ''' </summary>
    Public Function has_jpgmax() As Boolean
        Return (inner_images.ContainsKey(meta_image_tag.meta_image_full))
    End Function

    Public Function jpgmax() As image
        Dim img As image = Nothing
        Call inner_images.TryGetValue(meta_image_tag.meta_image_full, img)
        Return img
    End Function

    Public Function all() As KeyValuePair(Of String, image)()
        Return inner_images.ToArray
    End Function

    Structure meta_image_tag
        Const jpg_from_raw As String = "JpgFromRaw"
        Const preview_hd As String = "PreviewHD"
        Const preview As String = "Preview"
        Const thumbnail As String = "Thumbnail"
        Const small_thumbnail As String = "SmallThumbnail"
        Const meta_image As String = "MetaImage"
        Const meta_image_full As String = "MetaImage." & jpg_from_raw
        Const meta_image_preview As String = "MetaImage." & preview
        Const meta_image_thumbnail As String = "MetaImage." & thumbnail
    End Structure

    ''' <summary>
    ''' A String key looks an image up by name and yields Nothing when it is missing. Any other key
    ''' is converted to Integer and used as a position in the dictionary's value order, which is not
    ''' the order of adding, and a position outside 0 to count-1 throws. Only String keys can be
    ''' assigned.
    ''' </summary>
    Public Default Property item(key) As image
        Get
            If TypeOf key Is String Then
                Dim out_image As image = Nothing
                Call inner_images.TryGetValue(CType(key, String), out_image)
                Return out_image
            Else
                Dim index As Integer = CType(key, Integer)
                If (count > index AndAlso index >= 0) Then
                    Return inner_images.Values.ElementAtOrDefault(index)
                Else
                    Throw New Exception("Такого индекса не существует")
                End If
            End If
        End Get
        Set(value As image)
            If TypeOf key Is String Then
                inner_images(CType(key, String)) = value
            Else
                Throw New Exception("В качестве ключа необходимо значение типа String")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Возвращает массив объектов упорядоченный по длине в порядке возрастания.
    ''' </summary>
    Public Function get_sort_by_length() As KeyValuePair(Of String, image)()
        ' Works on a copy, so the stored dictionary is untouched; images of equal length may come
        ' out in any order.
        Dim sorted_array As KeyValuePair(Of String, image)() = inner_images.ToArray
        Array.Sort(sorted_array, Function(x As KeyValuePair(Of String, image), y As KeyValuePair(Of String, image)) x.Value.length.CompareTo(y.Value.length))
        Return sorted_array
    End Function

    ''' <summary>
    ''' Находим изображение данного типа.
    ''' </summary>
    Public Function try_get_by_type(type As image._type, ByRef out_meta_image As image) As Boolean
        ' Returns the first image in dictionary enumeration order whose type matches and whose
        ' can_use_to_preview is True; when none matches, out_meta_image keeps the value the caller
        ' passed.
        For Each i In inner_images
            If (i.Value.type = type) AndAlso (i.Value.can_use_to_preview) Then
                out_meta_image = i.Value
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Проверяет поля объекта и пытается его добавить, возвращает результат добавления (factual_language).
    ''' </summary>
    Public Function add(ByRef m_img As image) As Boolean
        ' The range must start after offset 0, be non-empty and end inside the file: with a
        ' 1000-byte file, start 900 and length 100 is accepted, while length 101 is rejected and
        ' nothing is stored.
        If (m_img.start > 0) AndAlso (m_img.length > 0) AndAlso (m_img.start + m_img.length <= parent.file_info.length) Then
            Dim some_name As String = meta_image_tag.meta_image & "." & get_name(m_img)
            Dim suff As String = ""
            Dim index As Integer = 1
            Dim mimg_chk As image = Nothing
            ' Probes keys until one is free or holds an image with the same start, which is then
            ' overwritten. For example, if "MetaImage.Thumbnail" holds start 500 and a new
            ' thumbnail has start 800, "MetaImage.Thumbnail [1]" is tried next.
            Do While (inner_images.TryGetValue(some_name & suff, mimg_chk))
                If (mimg_chk.start = m_img.start) Then
                    Exit Do
                Else
                    suff = " [" & index & "]"
                    index += 1
                End If
            Loop
            some_name += suff
            inner_images.Item(some_name) = m_img
            Return True
        End If
        Return False
    End Function

    Private Function get_name(mimage As image) As String
        ' A type of 0 or below gives "image"; a positive value without a named case gives "type"
        ' plus the number, so 7 gives "type7".
        If mimage.type <= 0 Then
            Return "image"
        End If
        Select Case mimage.type
            Case image._type.jpeg_from_raw : Return meta_image_tag.jpg_from_raw
            Case image._type.preview : Return meta_image_tag.preview
            Case image._type.preview_hd : Return meta_image_tag.preview_hd
            Case image._type.small_thumbnail : Return meta_image_tag.small_thumbnail
            Case image._type.thumbnail : Return meta_image_tag.thumbnail
        End Select
        Return "type" & CInt(mimage.type)
    End Function

    ''' <summary>
    ''' Создаем данные из свойств, по стандарту exif.
    ''' </summary>
    Public Sub extract_from_properties()
        ' The previous contents are discarded first, so images stored earlier through add or item
        ' are lost.
        inner_images.Clear()
        Dim mimg As image = Nothing
        Dim current_group_name As String = "no group"
        ' Sorting by key keeps properties with the same prefix together, so "Exif.ThumbnailOffset"
        ' and "Exif.ThumbnailLength" fill one image; a key without a dot uses the whole key as its
        ' prefix.
        For Each i In parent.properties.get_sort_by_key
            Dim name_family() As String = Split(i.Key, ".", 2) 'Exif.EXIF...
            If (current_group_name <> name_family(0)) Then
                ' A finished group is offered to add; one whose offset or length was never found
                ' fails the range check and is dropped.
                If Not (mimg Is Nothing) Then Call add(mimg)
                mimg = New image(Me)
                current_group_name = name_family(0)
            End If
            Call try_detect_meta_image_data(mimg, i.Key, i.Value)
        Next
        If Not (mimg Is Nothing) Then Call add(mimg)
    End Sub
    ''' <summary>
    ''' The checks run in a fixed order and the first matching tag list wins, so each key sets one
    ''' field. Values pass through Val, so a non-numeric start or length becomes 0, which add
    ''' rejects.
    ''' </summary>
    Private Sub try_detect_meta_image_data(ByRef mimage As image, NameTag As String, Value As String)
        If (check_inner(NameTag, tags_start)) Then
            Dim name = LCase(NameTag)
            ' For cr2 files a start key containing "preview" marks jpeg_from_raw instead of
            ' preview; a start key containing none of the listed words leaves the type unchanged.
            Select Case mimage.parent.parent.file_info.extension
                Case "cr2" 'preview - jpgfromraw, thumbnail - thumbnail
                    If (name.Contains("preview")) Then
                        mimage.type = image._type.jpeg_from_raw
                    ElseIf (name.Contains("thumbnail")) Then
                        mimage.type = image._type.thumbnail
                    End If
                Case Else
                    If (name.Contains("preview")) Then
                        mimage.type = image._type.preview
                    ElseIf (name.Contains("thumbnail")) Then
                        mimage.type = image._type.thumbnail
                    ElseIf (name.Contains("jpgfromraw")) Then
                        mimage.type = image._type.jpeg_from_raw
                    End If
            End Select
            mimage.start = Val(Value)
            Exit Sub
        End If

        If (check_inner(NameTag, tags_length)) Then mimage.length = Val(Value) : Exit Sub
        If (check_inner(NameTag, tags_image_flags)) Then mimage.description = Value : Exit Sub
        ' Any compression or format key sets OJPEG whatever its value.
        If (check_inner(NameTag, tags_image_format)) Then mimage.compression = image._compression.OJPEG : Exit Sub 'Perhaps only jpgfromraw
        ' Any ImageType key sets thumbnail whatever its value, replacing a type set from a start
        ' key earlier in the group.
        If (check_inner(NameTag, tags_image_type)) Then mimage.type = image._type.thumbnail : Exit Sub
        If (check_inner(NameTag, tags_width)) Then mimage.size.Width = Val(Value) : Exit Sub
        If (check_inner(NameTag, tags_height)) Then mimage.size.Height = Val(Value) : Exit Sub
        ' ImageSize replaces both dimensions set so far in the group.
        If (check_inner(NameTag, tags_size)) Then mimage.size = Value.string_to_size : Exit Sub
    End Sub

    Private Function check_inner(tag_name As String, check_array As String()) As Boolean
        For Each s In check_array
            If (InStr(tag_name, s, CompareMethod.Text) > 0) Then Return True
        Next
        Return False
    End Function

    Public Class image

        Public ReadOnly parent As meta_images

        Public can_use_to_preview As Boolean = True
        Public start, length As Integer
        Public compression As _compression
        Public Enum _compression
            not_set = 0
            uncompressed = 1
            CCITT_1D = 2
            T4 = 3
            T6 = 4
            LZW = 5
            OJPEG = 6 'OJPEG: a compression scheme used in the original version of TIFF 6.0
            JPEG_0 = 7 'JPEG: a new style JPEG format for TIFF 6.0 (pp 578-579 of TIFF6)
            Adobe_Deflat = 8 'PROBABLY NOT. Adobe Deflate -- PROBABLY NOT
            JBIG_bw = 9
            JBIG_color = 10
            JPEG_1 = 99
            Kodak_262 = &H106
            NeXT_2_Bit = &H7FFE
            Sony_ARW_Compressed = &H7FFF
            Packed_RAW = &H8001
            Samsung_SRW_Compressed = &H8002
            CCIRLEW = &H8003
            Samsung_SRW_Compressed_2 = &H8004
            PackBits = &H8005
            Thunderscan = &H8029
            Kodak_KDC_Compressed = &H8063
            Kodak_DCR_Compressed = &HFDE8
            IT8CTPAD = &H807F
            IT8LW = &H8080
            IT8MP = &H8081
            IT8BL = &H8082
            PixarFilm = &H808C
            PixarLog = &H808D
            Deflate = &H80B2
            DCS = &H80B3
            JBIG = &H8765
            SGILog = &H8774
            SGILog24 = &H8775
            JPEG_2000 = &H8798
            Nikon_NEF_Compressed = &H8799
            JBIG2_TIFF_FX = &H879B
            MDI_Binary = &H879E
            MDI_Progressive_Transform = &H879F
            MDI_Vector = &H87A0
            Lossy_JPEG = &H884C
            Pentax_PEF_Compressed = &HFFFF
        End Enum

        Public type As _type
        ''' <summary>
        ''' Numbering starts at 1, so 0 means no type was found, which get_name relies on.
        ''' </summary>
        Public Enum _type
            small_thumbnail = 1
            thumbnail
            preview
            preview_hd
            jpeg_from_raw
        End Enum

        Public description As String
        Public size As Size

        Friend tiff_helper As viewer_core.properties.exif.common.default_tiff_header

        Private Const separator As String = "<[x]>"

        Public Function get_data() As String
            Dim data() As String = New String() {
                CStr(can_use_to_preview),
                CStr(start),
                CStr(length),
                CStr(compression),
                CStr(type),
                description,
                size.size_to_string
            }
            ' The tiff header, when present, becomes an eighth field after the seven fixed ones
            ' that set_data reads by position.
            If Not (tiff_helper Is Nothing) Then Call data.push(tiff_helper.ToString)
            Return Join(data, separator)
        End Function

        Public Function set_data(data As String) As Boolean
            Dim array() As String = Split(data, separator)
            ' Fewer than seven fields returns False before any field is changed.
            If (array.GetUpperBound(0) < 6) Then Return False
            can_use_to_preview = CBool(array(0))
            start = Val(array(1))
            length = Val(array(2))
            compression = Val(array(3))
            type = Val(array(4))
            description = array(5)
            size = array(6).string_to_size
            ' Without an eighth field tiff_helper keeps whatever value it already had.
            If (array.GetUpperBound(0) >= 7) Then Call properties.exif.common.default_tiff_header.try_create_from(array(7), tiff_helper)
            Return True
        End Function

        Protected Friend Sub New(over_metaimages As meta_images)
            parent = over_metaimages
        End Sub

        Public Overrides Function ToString() As String
            ' A zero size means no size key was found, so the entry is described as binary data
            ' instead of an image.
            If (size <> Drawing.Size.Empty) Then
                Return "(Изображение " & size.size_to_string & " " & format_bytes(length) & " " & compression.ToString.Replace("_", " ") & ")"
            Else
                Return "(Двоичные данные " & format_bytes(length) & " " & compression.ToString.Replace("_", " ") & ")"
            End If
        End Function

        ''' <summary>
        ''' Извлекаем в файл.
        ''' </summary>
        Public Function extract_to(ByRef file_name As String) As Boolean
            ' Returns False only when the parent file cannot be opened; otherwise it reads length
            ' bytes from start, writes a new file and returns True.
            Dim br As IO.FileStream = Nothing
            If (IOF.file.try_open_read(parent.parent.path, br)) Then
                Dim array_of_data(length - 1) As Byte
                br.Seek(start, IO.SeekOrigin.Begin)
                br.Read(array_of_data, 0, length)
                br.Close()

                ' file_name is ByRef and gets an extension for JPEG, JBIG and uncompressed data;
                ' for any other compression the name is used as passed.
                Select Case compression
                    Case _compression.Lossy_JPEG, _compression.JPEG_0, _compression.JPEG_2000, _compression.OJPEG, _compression.JPEG_1
                        file_name = file_name.without_dot & ".jpg"

                    Case _compression.JBIG, _compression.JBIG_bw, _compression.JBIG_color, _compression.JBIG2_TIFF_FX
                        file_name = file_name.without_dot & ".jbig"

                    Case _compression.uncompressed
                        file_name = file_name.without_dot & ".tif"
                End Select

                If (IOF.file.exists(file_name)) Then IO.File.Delete(file_name)
                Dim br2 As IO.FileStream = IO.File.Open(file_name, IO.FileMode.CreateNew)
                ' With a tiff header the writing is delegated to it along with the raw bytes;
                ' otherwise the bytes are written unchanged.
                If Not (tiff_helper Is Nothing) Then
                    Call tiff_helper.write_to(br2, array_of_data)
                Else
                    br2.Write(array_of_data, 0, length)
                End If
                br2.Close()
                Return True
            Else
                Return False
            End If
        End Function

    End Class

End Class
