Imports System.Math
Imports core.extensions
Imports core.IOF.common
Imports viewer_core.properties
Imports viewer_core.properties.exif.common

Namespace properties
Public Module exif_internal

    ''' <summary>
    ''' Mixed into every review code by read_hash_code, so changing this number makes every stored
    ''' "$viewer_general.review_code" mismatch, and read_metadata then parses each file again.
    ''' </summary>
    Const exif_module_version As Integer = 2

    Private Function read_hash_code(file As file) As Integer
        ' The review code depends only on this constant and the file's last write time. Both
        ' is_metadata_readed and read_metadata compare it with the stored
        ' "$viewer_general.review_code", so touching the file forces a re-read.
        Return exif_module_version Xor file.file_info.last_write_time.GetHashCode
    End Function

    ''' <summary>
    ''' An exact enum name (or a numeric string) is accepted through TryParse first. Otherwise the
    ''' enum names are scanned in declaration order, and the first one found anywhere inside name,
    ''' ignoring case, wins. For example, a member Abc matches "xABCy". When nothing matches, the
    ''' first declared value comes back.
    ''' </summary>
    Public Function find_value(Of tenum As Structure)(x As tenum, name As String) As tenum
        Dim v As tenum
        If [Enum].TryParse(name, v) Then Return v
        Dim internal_name As String() = [Enum].GetNames(GetType(tenum))
        Dim internal_value As tenum() = [Enum].GetValues(GetType(tenum))
        For i As Integer = 0 To internal_name.Length - 1
            If InStr(name, internal_name(i), CompareMethod.Text) > 0 Then
                Return internal_value(i)
            End If
        Next
        'if the equated string is not found, return the first member of the enumeration as the defaul value
        Return internal_value.First
    End Function

    ''' <summary>
    ''' Extract from common exif groups and make embeded images metadata
    ''' </summary>
    Private Sub try_extract_image(current As file, g As exif_encoder.exif_group, maker As manufacterer_type, type As file_type)

        Dim offset As Integer = 0
        Dim size As Integer = 0
        Dim width As Integer = 0
        Dim height As Integer = 0
        ' OJPEG stays the compression when the group has no Compression tag.
        Dim comression As meta_images.image._compression = meta_images.image._compression.OJPEG
        Dim groupID As UInteger = 0
        Dim helper As exif.common.default_tiff_header
        Dim fieldData As exif_encoder.exif_field_data = Nothing

        'prepare compression
        If g.read(exif_tag_enum.Compression, comression) Then
            ' An uncompressed image can only be described with a TIFF header helper built from
            ' this group. If the helper cannot be created, no embedded image is recorded for the
            ' group.
            If comression = meta_images.image._compression.uncompressed Then
                If Not exif.common.default_tiff_header.try_create_from(g, helper) Then Return
            End If
        End If

        'prepare size
        If g.read(exif_tag_enum.ImageWidth, width) Then
            If g.read(exif_tag_enum.ImageLength, height) Then
                ' For a Nikon SubIFD whose SubIFD offset reads as 0, the dimensions are taken as
                ' the main image size and no embedded image is created.
                If maker = manufacterer_type.Nikon AndAlso g.group_code = exif_data_group.SubIFD Then

                    If g.read(exif_tag_enum.SubIFDOffset, groupID) OrElse g.read(exif_tag_enum.SubIFDSecondOffset, groupID) Then
                        If groupID = 0 Then
                            current.properties("ExifIFD.ImageWidth") = width
                            current.properties("ExifIFD.ImageHeight") = height
                            Return
                        End If
                    End If

                End If
            End If
        End If

        'prepare offset/size
        If g.tags.TryGetValue(exif_tag_enum.JPEGInterchangeFormat, fieldData) Then
            If g.read(exif_tag_enum.JPEGInterchangeFormatLength, size) Then GoTo init
        End If
        If g.tags.TryGetValue(exif_tag_enum.StripOffsets, fieldData) Then
            If g.read(exif_tag_enum.StripByteCounts, size) Then GoTo init
            Return
        End If
        Return

init:
        ' The stored value is relative to the group's parent, so its general_offset is added. For
        ' example, a value of 8000 with general_offset 12 gives a start of 8012.
        offset = fieldData.offset_or_value + fieldData.parent.general_offset

        'process selected data
        Dim currentImage As meta_images.image = current.properties.meta_images.create_image
        Dim DH As UInteger
        currentImage.size = New System.Drawing.Size(width, height)
        currentImage.type = meta_images.image._type.preview
        ' Every image starts as preview; only the maker and group branches below change that.
        ' Other makers keep preview with the size read from the tags.
        Select Case maker
            Case manufacterer_type.Canon
                Select Case g.group_code
                    Case exif_data_group.IFD '0
                        ' Canon IFD images are classified by position. Index 0 is jpeg_from_raw.
                        ' Index 1 is a small thumbnail with a fixed 160x120 size. Index 2 is a
                        ' preview that cannot be used for previewing. Index 3 is skipped, and
                        ' other indexes stay preview.
                        Select Case g.group_index
                            Case 0
                                currentImage.type = meta_images.image._type.jpeg_from_raw
                                'Need to get preview image if it exist
                            Case 1
                                currentImage.type = meta_images.image._type.small_thumbnail
                                currentImage.size = New System.Drawing.Size(160, 120)
                            Case 2
                                currentImage.type = meta_images.image._type.preview
                                currentImage.can_use_to_preview = False
                            Case 3 'last
                                Return
                        End Select
                End Select
            Case manufacterer_type.Nikon
                Select Case g.group_code
                    Case exif_data_group.IFD
                        If g.group_index = 0 Then
                            ' Nikon IFD0 is classified by width. A width of 160 gives
                            ' small_thumbnail and 300 gives thumbnail. A width of 1000 or 640
                            ' gives preview. A width of 1200 is recorded as the main image size,
                            ' and no embedded image is added.
                            If width <= 160 Then
                                currentImage.type = meta_images.image._type.small_thumbnail
                            ElseIf width <= 320 Then
                                currentImage.type = meta_images.image._type.thumbnail
                            ElseIf width > 1000 Then
                                current.properties("ExifIFD.ImageWidth") = width
                                current.properties("ExifIFD.ImageHeight") = height
                                Return
                            Else
                                currentImage.type = meta_images.image._type.preview
                            End If
                        ElseIf type = file_type.JPEG AndAlso g.group_index = 1 Then
                            currentImage.type = meta_images.image._type.small_thumbnail
                        End If
                    Case exif_data_group.NikonPreviewIFD
                        If type = file_type.RAW Then
                            ' In RAW files, a "1" as the seventh character of the stored model
                            ' string marks the Nikon preview as preview_hd.
                            If current.properties("ExifIFD.Model")(6) = "1" Then
                                currentImage.type = meta_images.image._type.preview_hd
                            Else
                                currentImage.type = meta_images.image._type.preview
                            End If
                        Else
                            currentImage.type = meta_images.image._type.preview
                        End If

                    Case exif_data_group.SubIFD
                        ' A SubIFD with a zero sub-offset and a width above 1000 is treated as the
                        ' main image size rather than an embedded one.
                        If g.read(exif_tag_enum.SubIFDOffset, DH) OrElse g.read(exif_tag_enum.SubIFDSecondOffset, DH) Then
                            If DH = 0 AndAlso width > 1000 Then
                                current.properties("ExifIFD.ImageWidth") = width
                                current.properties("ExifIFD.ImageHeight") = height
                                Return
                            End If
                        End If
                        ' Otherwise the first SubIFD holds the full JPEG, and later SubIFDs are HD
                        ' previews.
                        Select Case g.group_index
                            Case 0
                                currentImage.type = meta_images.image._type.jpeg_from_raw
                            Case Else
                                currentImage.type = meta_images.image._type.preview_hd
                        End Select
                End Select
        End Select
        currentImage.start = offset
        currentImage.length = size
        currentImage.compression = comression
        currentImage.tiff_helper = helper
        ' Produces a label such as "in SubIFD[1]" that shows which group supplied the image.
        currentImage.description = "in " & g.group_code.ToString & "[" & g.group_index & "]"
        current.properties.meta_images.add(currentImage)

    End Sub

    Private Sub update_wview_properties(current As file)
        ' The camera profile is applied before the viewer keys are derived, so anything it writes
        ' into the properties is seen by the lookups below.
        db.camera.apply_camera_profile(current.properties)
        With current.properties
            ' The viewer size is only filled from the Exif size when contains_key does not already
            ' report the viewer width and height keys. A value that does not parse as an integer
            ' is skipped.
            If Not .contains_key("viewer_general.image_width", "viewer_general.image_height") Then
                Dim width As Integer
                Dim height As Integer
                If Integer.TryParse(.first_existing_item("ExifIFD.ImageWidth"), width) Then .Item("viewer_general.image_width") = width
                If Integer.TryParse(.first_existing_item("ExifIFD.ImageHeight"), height) Then .Item("viewer_general.image_height") = height
            End If

            Dim property_value As String = Nothing
            Dim orientation As Integer
            If .try_get_int_value("ExifIFD.Orientation", orientation) Then
                .Item("viewer_general.orientation") = orientation
            Else
                ' Zero marks the orientation as unset when no Exif orientation was read.
                .Item("viewer_general.orientation") = 0 'unset
            End If
            ' call_size_updated runs only when apply_orientation reports true, so listeners see
            ' the size only after the orientation has been applied.
            If .apply_orientation Then
                .call_size_updated()
            End If


            Dim l As String
            If .try_get_value("ExifIFD.LensModel", property_value) Then
                If .try_get_value("ExifIFD.LensMake", l) Then
                    ' The make is trimmed and put in front of the model. For example, make "Foo "
                    ' with model "50mm" gives "Foo 50mm". A make without a model is ignored.
                    property_value = Trim(l) & " " & property_value
                End If
                .Item("viewer_general.lens") = property_value
            End If

            If .try_get_value("ExifIFD.Model", property_value) Then
                .Item("viewer_general.model") = property_value
            End If

            ' modify_date follows the file's write time, while refresh_metadata records when this
            ' parse ran. Both use the same text format.
            .Item("viewer_general.modify_date") = properties_date_format(current.file_info.last_write_time)
            .Item("viewer_general.refresh_metadata") = properties_date_format(Date.Now)
            .Item("viewer_general.embeded_images") = .meta_images.count
        End With
    End Sub

    Private Function properties_date_format(date1 As Date) As String
        ' Gives zero-padded, 24-hour text of the form yyyy.MM.dd HH:mm:ss.
        Return Format(date1, "yyyy.MM.dd HH:mm:ss")
    End Function

    ''' <summary>
    ''' Builds a mixed fraction after reduce. An already reduced 7/2 gives "3 1/2". For -7/2,
    ''' integer division truncates to -3 and the remainder 7-6 gives "-3 1/2". Equal magnitudes give
    ''' "1" or "-1", and a zero on either side gives "0".
    ''' </summary>
    Private Function format_fraction(numerator As Integer, denominator As Integer) As String
        If numerator = 0 OrElse denominator = 0 Then Return "0"
        reduce(numerator, denominator)
        If Abs(numerator) > Abs(denominator) Then
            Dim i As Integer = numerator \ denominator
            numerator = Abs(numerator) - Abs(i * denominator)
            Return i & " " & numerator & "/" & Abs(denominator)
        ElseIf Abs(numerator) = Abs(denominator) Then
            If numerator > 0 Then
                Return "1"
            Else
                Return "-1"
            End If
        End If
        Return numerator & "/" & Abs(denominator)
    End Function

    ''' <summary>
    ''' Both values are divided by the absolute NOD result through floating division and converted
    ''' back to Integer, and the results are handed back through ByRef.
    ''' </summary>
    Private Sub reduce(ByRef v1 As Integer, ByRef v2 As Integer)
        Dim n As Integer = Abs(v1.NOD(v2))
        v1 = v1 / n
        v2 = v2 / n
    End Sub

    Private Sub parse_exif_data(current As file, g As exif_encoder.exif_group)
        Dim tag As String = ""
        Dim maker_code As Integer
        Dim it_value As exif_encoder.exif_field_data = Nothing
        ' Tag 37380 is stored as ExposureCompensation. Its text form is also kept in tag as a
        ' suffix for the exposure program label below, so this block must run before the program
        ' block.
        If g.tags.TryGetValue(37380, it_value) Then
            '-2.808
            If it_value.format = exif_format_enum.efSRTNL Then
                ' Switching the format makes read_value return the numerator and denominator as an
                ' Integer pair instead of one value.
                it_value.format = exif_format_enum.efSRTNL_a
                Dim array As Integer() = CType(it_value.read_value(), Integer())
                ' Positive values get an explicit plus sign. For example, 1/3 gives "+1/3" and
                ' -2/3 gives "-2/3".
                If array.First > 0 Then
                    tag = "+" & format_fraction(array.First, array(1))
                Else
                    tag = format_fraction(array.First, array(1))
                End If
                current.properties("ExifIFD.ExposureCompensation") = tag
                ' A zero compensation adds no suffix, and anything else is added after a space.
                ' For example, "A(Av)" with "+1/3" becomes "A(Av) +1/3".
                If tag = "0" Then tag = "" Else If tag.Length > 0 Then tag = " " & tag
            Else
                current.properties("ExifIFD.ExposureCompensation") = CType(it_value.read_value(), Integer)
            End If
        End If
        If g.tags.TryGetValue(34850, it_value) Then
            maker_code = CType(it_value.read_value(), Integer)
            current.properties("ExifIFD.ExposureProgram") = maker_code
            ' Program codes 0 to 5 map to short labels. Any other code is shown as its number,
            ' followed by the compensation suffix.
            Select Case maker_code
                Case 0
                    current.properties("viewer_general.exposure_program") = "N/D" & tag
                Case 1
                    current.properties("viewer_general.exposure_program") = "M" & tag
                Case 2
                    current.properties("viewer_general.exposure_program") = "P" & tag
                Case 3
                    current.properties("viewer_general.exposure_program") = "A(Av)" & tag
                Case 4
                    current.properties("viewer_general.exposure_program") = "S(Tv)" & tag
                Case 5
                    current.properties("viewer_general.exposure_program") = "C" & tag
                Case Else
                    current.properties("viewer_general.exposure_program") = maker_code & tag
            End Select
        End If
        If g.tags.TryGetValue(37386, it_value) Then
            Dim value As Single = CType(it_value.read_value(), Single)
            current.properties("ExifIFD.FocalLength") = value
            ' The focal length is shown with one decimal. For example, 35 gives "35.0 mm".
            current.properties("viewer_general.focal_length") = String.Format("{0:##0.0} mm", value)
        End If
        If g.tags.TryGetValue(33437, it_value) Then
            ' The FNumber is read as a rational pair and reduced. For example, 28/10 becomes 14/5
            ' and is shown as "f/2.8", while 8/1 shows as the whole "f/8".
            it_value.format = exif_format_enum.efRTNL_a
            Dim array As UInteger() = CType(it_value.read_value(), UInteger())
            Dim speed1 As Integer = CType(array.First, Integer)
            Dim speed2 As Integer = CType(array(1), Integer)
            reduce(speed1, speed2)
            array(0) = speed1
            array(1) = speed2

            If array(1) = 1 Then
                current.properties("ExifIFD.FNumber") = array.First
                current.properties("viewer_general.f_number") = String.Format("f/{0}", array.First)
            Else
                Dim value As Double = (array.First / CDbl(array(1)))
                current.properties("ExifIFD.FNumber") = value
                current.properties("viewer_general.f_number") = String.Format("f/{0:##0.0}", value)
            End If
        End If
        If g.tags.TryGetValue(33434, it_value) Then
            it_value.format = exif_format_enum.efRTNL_a
            Dim array As UInteger() = CType(it_value.read_value(), UInteger())
            Dim n As Integer = CType(array.First, Integer)
            Dim d As Integer = CType(array(1), Integer)
            reduce(n, d)
            array(0) = n
            array(1) = d
            ' Exposure time is worked out from the reduced numerator n and denominator d. 2/1
            ' gives 2″. 5/2 or 5/3 stay as written. 3/500 gives "1/167″" because 166.67 is
            ' rounded. 13/10 gives "1.3″". A numerator of 1 gives "1/d″", and 0 gives "b".
            If array.First > 1 Then
                If array(1) = 1 Then
                    current.properties("viewer_general.shutter_speed") = array.First & "″"
                ElseIf array(1) = 2 OrElse array(1) = 3 Then
                    current.properties("viewer_general.shutter_speed") = array.First & "/" & array(1) & "″"
                ElseIf array(1) > array.First Then
                    current.properties("viewer_general.shutter_speed") = "1/" & String.Format("{0:##0}″", array(1) / CDbl(array.First))
                Else
                    current.properties("viewer_general.shutter_speed") = String.Format("{0:##0.0}″", array.First / CDbl(array(1)))
                End If
            Else
                If array.First = CUInt(1) Then
                    current.properties("viewer_general.shutter_speed") = "1/" & array(1) & "″"
                Else
                    current.properties("viewer_general.shutter_speed") = "b"
                End If
            End If
            ' The numeric ExposureTime is always stored as n/d. For example, 1/125 gives 0.008,
            ' and a zero numerator stores 0.
            current.properties("ExifIFD.ExposureTime") = array.First / CDbl(array(1))
        End If
        If g.tags.TryGetValue(34855, it_value) Then
            ' A single ISO value is stored as an integer. Several values are converted to strings
            ' and joined, for example as "ISO 100, 200".
            If it_value.counter = 1 Then
                Dim value As Integer = CType(it_value.read_value(), Integer)
                current.properties("ExifIFD.ISO") = value
                current.properties("viewer_general.ISO") = "ISO " & value
            Else
                Dim values(it_value.counter - 1) As String
                Dim array = it_value.read_value()
                For i As Long = 0 To it_value.counter - 1
                    values(i) = array(i)
                Next
                Dim vallue As String = Join(values, ", ")
                current.properties("ExifIFD.ISO") = vallue
                current.properties("viewer_general.ISO") = "ISO " & vallue
            End If
        End If
        If g.tags.TryGetValue(36868, it_value) Then
            If it_value.format = exif_format_enum.efSTRING Then
                Dim w As String = CType(it_value.read_value, String)
                current.properties("ExifIFD.CreateDate") = w
                Try
                    ' A value shaped "YYYY:MM:DD hh:mm:ss" splits on spaces and colons into six
                    ' fields. Any parse or range error falls back to the file's creation time, as
                    ' do a non-string format and a missing tag.
                    Dim t As String() = w.Split({" ", ":"}, StringSplitOptions.None)
                    Dim d As New Date(t(0), t(1), t(2), t(3), t(4), t(5))
                    current.properties("viewer_general.create_date") = d.ToString
                Catch ex As Exception
                    current.properties("viewer_general.create_date") = current.file_info.create_time
                End Try
            Else
                current.properties("viewer_general.create_date") = current.file_info.create_time
            End If
        Else
            current.properties("viewer_general.create_date") = current.file_info.create_time
        End If
        If g.tags.TryGetValue(&HA434, it_value) Then
            ' The lens model and make are stored only when they are held as strings.
            ' update_wview_properties later combines them.
            If it_value.format = exif_format_enum.efSTRING Then current.properties("ExifIFD.LensModel") = CType(it_value.read_value, String)
        End If
        If g.tags.TryGetValue(&HA433, it_value) Then
            If it_value.format = exif_format_enum.efSTRING Then current.properties("ExifIFD.LensMake") = CType(it_value.read_value, String)
        End If
        Dim x As Integer
        ' The Exif dimensions fill missing keys only, so the first group that supplies them wins.
        ' The ExifImage, plain and cropping tags are tried in that order. try_extract_image
        ' assigns these keys directly and can overwrite them.
        If Not current.properties.contains_key("ExifIFD.ImageWidth") Then If g.read(exif_tag_enum.ExifImageWidth, x) OrElse g.read(exif_tag_enum.ImageWidth, x) OrElse g.read(exif_tag_enum.ImageCroppingWidth, x) Then current.properties("ExifIFD.ImageWidth") = x
        If Not current.properties.contains_key("ExifIFD.ImageHeight") Then If g.read(exif_tag_enum.ExifImageHeight, x) OrElse g.read(exif_tag_enum.ImageLength, x) OrElse g.read(exif_tag_enum.ImageCroppingHeight, x) Then current.properties("ExifIFD.ImageHeight") = x
        ' Orientation is overwritten by each group that carries it, so the last such group wins.
        If g.read(exif_tag_enum.Orientation, x) Then current.properties("ExifIFD.Orientation") = x
    End Sub

    Private Sub parse_maker_note(current As file, g As exif_encoder.exif_group, maker As manufacterer_type)
        Select Case maker
            Case manufacterer_type.Nikon
                ' Only Nikon maker notes are parsed. The first four bytes of the lens tag are an
                ' ASCII version that chooses which bytes form the lookup key.
                Dim nikon_data As Byte() = {}
                If g.read(exif_tag_enum.lens, nikon_data) AndAlso nikon_data IsNot Nothing AndAlso nikon_data.Length >= 4 Then
                    ' The low byte of LensType is added as the last element of every hex lookup
                    ' key.
                    Dim ver_nikon As Byte = g.read_int(exif_tag_enum.LensType) And &HFF
                    Dim ver_sub As String = System.Text.Encoding.ASCII.GetString(nikon_data, 0, 4)
                    Dim value As String = ""
                    Dim name As String = ""
                    Select Case ver_sub
                        Case "0100" 'other lens
                            ' Each version reads seven consecutive bytes. The length checks
                            ' guarantee that the highest index read exists, for example Length >
                            ' 17 for index 17.
                            If nikon_data.Length > 12 Then
                                value = nikon_data(6).to_hex & " " &
                                    nikon_data(7).to_hex & " " &
                                    nikon_data(8).to_hex & " " &
                                    nikon_data(9).to_hex & " " &
                                    nikon_data(10).to_hex & " " &
                                    nikon_data(11).to_hex & " " &
                                    nikon_data(12).to_hex & " " &
                                    ver_nikon.to_hex
                            End If
                        Case "0101" '19-35 Tamon Nikkor
                            If nikon_data.Length > 17 Then
                                value = nikon_data(11).to_hex & " " &
                                    nikon_data(12).to_hex & " " &
                                    nikon_data(13).to_hex & " " &
                                    nikon_data(14).to_hex & " " &
                                    nikon_data(15).to_hex & " " &
                                    nikon_data(16).to_hex & " " &
                                    nikon_data(17).to_hex & " " &
                                    ver_nikon.to_hex
                            End If
                        Case "0201" 'Nikkor-Q.C 85mm * Nikon DJ-1 89 3
                            If nikon_data.Length > 17 Then
                                ' For these versions the bytes are first passed through
                                ' nikon_crypt, which leaves the first four version bytes as they
                                ' are. The key is read afterwards.
                                nikon_crypt(current, nikon_data, g)
                                value = nikon_data(11).to_hex & " " &
                                    nikon_data(12).to_hex & " " &
                                    nikon_data(13).to_hex & " " &
                                    nikon_data(14).to_hex & " " &
                                    nikon_data(15).to_hex & " " &
                                    nikon_data(16).to_hex & " " &
                                    nikon_data(17).to_hex & " " &
                                    ver_nikon.to_hex
                            End If
                        Case "0204" '11 - 55 1 2 8.4-5.6
                            If nikon_data.Length > 18 Then
                                nikon_crypt(current, nikon_data, g)
                                value = nikon_data(12).to_hex & " " &
                                    nikon_data(13).to_hex & " " &
                                    nikon_data(14).to_hex & " " &
                                    nikon_data(15).to_hex & " " &
                                    nikon_data(16).to_hex & " " &
                                    nikon_data(17).to_hex & " " &
                                    nikon_data(18).to_hex & " " &
                                    ver_nikon.to_hex
                            End If
                        Case "0400" 'Nikon ED Zoom 28-105mm
                            ' This version carries the lens name itself as 64 ASCII bytes at
                            ' offset 394, cut at the first null, instead of a lookup key.
                            If nikon_data.Length >= 394 + 64 Then
                                nikon_crypt(current, nikon_data, g)
                                name = System.Text.Encoding.ASCII.GetString(nikon_data, 394, 64).crop_first_null
                            End If
                    End Select
                    ' A direct name wins. Otherwise the hex key is looked up, and an unknown
                    ' version leaves both strings empty. A result replaces any LensModel already
                    ' stored.
                    If Not String.IsNullOrEmpty(name) OrElse exif.nikon.try_get_lens_by_code(value, name) Then current.properties("ExifIFD.LensModel") = name
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Runs ncrypt on data from index 4 with the serial_number value and a key, and callers read
    ''' data afterwards. Without a serial_number tag or with data of 4 bytes or fewer, data is left
    ''' untouched.
    ''' </summary>
    Private Sub nikon_crypt(current As file, ByRef data() As Byte, maker_note As exif_encoder.exif_group)
        Dim l As Integer = data.Length
        If l > 4 Then
            Dim serial As UInteger = 0
            Dim serial_item As String = "" 'ExifIFD.NikonSerialNumber
            If maker_note.read(exif_tag_enum.serial_number, serial) Then
                ' A numeric SerialNumber string is parsed as the key. Without one, the key depends
                ' on the stored model: 34 for "NIKON D50" and 96 otherwise. With neither, nothing
                ' is changed.
                If maker_note.read(exif_tag_enum.SerialNumber, serial_item) AndAlso IsNumeric(serial_item) Then
                    Dim NikonKey As UInteger = UInteger.Parse(serial_item)
                    exif.nikon.ncrypt(data, 4, serial, NikonKey)
                ElseIf current.properties.try_get_value("ExifIFD.Model", serial_item) Then
                    Dim NikonKey As UInteger
                    If serial_item = "NIKON D50" Then NikonKey = 34 Else NikonKey = 96
                    exif.nikon.ncrypt(data, 4, serial, NikonKey)
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Reports whether the stored review code matches the current hash, without taking the lock
    ''' used by read_metadata. If the properties lack a code, the cached important properties are
    ''' loaded once and checked again.
    ''' </summary>
    Public Function is_metadata_readed(file As file) As Boolean
        Dim hash_code As Integer = read_hash_code(file)
        Dim itemHash As Integer = 0
        If Not file.properties.try_get_int_value("$viewer_general.review_code", itemHash) Then
            'Try restore data from cache
            If Not cache.common.load_important_properties(file) Then
                Return False
            Else
                If Not file.properties.try_get_int_value("$viewer_general.review_code", itemHash) Then
                    Return False
                End If
            End If
        End If
        Return itemHash = hash_code
    End Function

    Public Function read_metadata(file As file) As Boolean
        Dim hash_code As Integer = read_hash_code(file)
        Dim itemHash As Integer = 0
        ' The lock on the properties object serialises concurrent parses of one file. A matching
        ' review code means the metadata is current, so the method returns at once.
        SyncLock file.properties
            If file.properties.try_get_int_value("$viewer_general.review_code", itemHash) Then
                If itemHash = hash_code Then Return True
            End If

            Dim raw As file_type
            Dim sw As Stopwatch = Stopwatch.StartNew
            ' RAW versus JPEG is decided only by the lower-cased extension. That choice steers the
            ' Nikon branches in try_extract_image.
            If formats.common.raw.Contains(LCase(core.IOF.common.path.get_extension(file.path).without_dot)) Then
                raw = file_type.RAW
            Else
                raw = file_type.JPEG
            End If
            Dim se As String = LCase(core.IOF.common.path.get_extension(file.path).without_dot)
            file.properties("File.FileTypeExtension") = se
            Dim ss As String = Nothing
            ' An unknown extension, or an empty mapped MIME type, leaves File.MIMEType unset.
            Dim mime_b As String = If(mime_type.TryGetValue(se, ss), ss, "undef")
            If String.IsNullOrEmpty(mime_b) Then
                mime_b = "undef"
            Else
                file.properties("File.MIMEType") = mime_b
            End If

            Using encoder = properties.exif.common.open_read(file)
                ' If no encoder can be opened, the viewer properties are still derived and the
                ' review code is still stamped, so the file is not parsed again until it changes.
                If encoder IsNot Nothing Then

                    ' Reads the groups this loop walks in order. Group 0 sets maker for every
                    ' later group.
                    encoder.read_tags(Integer.MaxValue, exif_data_group.IFD)
                    Dim maker As manufacterer_type
                    Dim type As file_type = raw
                    For i As Integer = 0 To encoder.groups.Count - 1
                        Dim it As exif_encoder.exif_group = encoder.groups(i)

                        If i = 0 Then
                            Dim s_maker As String = ""
                            If it.read(exif_tag_enum.Make, s_maker) Then
                                ' NIKON and Canon are found by case-sensitive substring. Other
                                ' makes go through find_value. Without a Make tag, maker keeps its
                                ' default value.
                                If s_maker.Contains("NIKON") Then
                                    maker = manufacterer_type.Nikon
                                ElseIf s_maker.Contains("Canon") Then
                                    maker = manufacterer_type.Canon
                                Else
                                    maker = find_value(Of manufacterer_type)(manufacterer_type.Microsoft, s_maker)
                                End If
                                file.properties("ExifIFD.Make") = maker.ToString
                            End If

                            If it.read(exif_tag_enum.Model, s_maker) Then
                                file.properties("ExifIFD.Model") = s_maker
                            End If
                            ' Group 0 is handled for both Exif values and embedded images whatever
                            ' its group code. Exif values come first, so its dimensions fill the
                            ' keys before try_extract_image may overwrite them.
                            parse_exif_data(file, it)
                            try_extract_image(file, it, maker, type)
                        Else
                            ' Later groups are dispatched by group code. Exif groups never produce
                            ' images, and MakerNote parsing uses the maker found in group 0.
                            Select Case it.group_code
                                Case exif_data_group.Exif
                                    parse_exif_data(file, it)
                                Case exif_data_group.IFD
                                    try_extract_image(file, it, maker, type)
                                Case exif_data_group.NikonPreviewIFD
                                    try_extract_image(file, it, maker, type)
                                Case exif_data_group.SubIFD
                                    try_extract_image(file, it, maker, type)
                                Case exif_data_group.MPF
                                    parse_MPF(file, it)
                                Case exif_data_group.MakerNote
                                    parse_maker_note(file, it, maker)
                            End Select
                        End If

                    Next
                End If
                update_wview_properties(file)
                file.properties("viewer_load.method_metadata") = "wview internal [" & sw.ElapsedMilliseconds & "]"
                sw.Stop()
                ' The review code is written last, so an exception earlier in the parse leaves it
                ' unset and the next call parses again.
                file.properties("$viewer_general.review_code") = hash_code
            End Using
        End SyncLock
        Return True
    End Function

    Private Sub parse_MPF(current As file, g As exif_encoder.exif_group)
        Dim v As exif_encoder.exif_field_data = Nothing
        If g.tags.TryGetValue(&HB000, v) Then
            ' Only MPF version "0100" is handled. Other versions add no images.
            Dim version = System.Text.Encoding.ASCII.GetString(v.read_value)
            If version <> "0100" Then Return
            If g.tags.TryGetValue(&HB002, v) AndAlso v.format = exif_format_enum.efUNDEF Then
                Dim current_index As Integer = 0
                ' Each MP entry takes 16 bytes: attribute, size and offset of 4 bytes each, then
                ' two 2-byte numbers. For example, 48 bytes give 3 entries, and fewer than 16 give
                ' none.
                Dim counter As Integer = CInt(v.counter \ 16)
                Dim readed = CType(v.read_value, Byte())
                Dim is_invert As Boolean = v.parent.is_invert
                Dim images(counter - 1) As MPFImage
                For i = 0 To images.Length - 1 Step 1
                    ' current_index is passed by reference and moves past each entry, so the
                    ' entries are read one after another. The byte order comes from the parent's
                    ' is_invert.
                    images(i).read_from(readed, current_index, is_invert)
                    ' Entries with a zero offset are skipped. For the others, the start is the MPF
                    ' offset plus the parent's general_offset.
                    If images(i).offset > 0 Then
                        Dim mi As meta_images.image = current.properties.meta_images.create_image
                        mi.start = images(i).offset + v.parent.general_offset
                        mi.length = images(i).size
                        ' The MP type decides the viewer type. The full-HD thumbnail becomes
                        ' preview_hd, VGA becomes preview, and the primary image becomes
                        ' jpeg_from_raw. Any other type becomes a small thumbnail that cannot be
                        ' used for previewing.
                        Select Case images(i).attribute.image_type
                            Case MPFImage_attribute.MPFImage_attribute_type.Large_Thumbnail_Full_HD_equivalent '65538
                                mi.type = meta_images.image._type.preview_hd
                            Case MPFImage_attribute.MPFImage_attribute_type.Large_Thumbnail_VGA_equivalent
                                mi.type = meta_images.image._type.preview
                            Case MPFImage_attribute.MPFImage_attribute_type.Baseline_MP_Primary_Image '196608
                                mi.type = meta_images.image._type.jpeg_from_raw
                            Case Else
                                mi.can_use_to_preview = False
                                mi.type = meta_images.image._type.small_thumbnail
                        End Select
                        If images(i).attribute.image_data_format = 0 Then mi.compression = meta_images.image._compression.JPEG_0
                        ' The label records the entry index, for example "MPF #2".
                        mi.description = "MPF #" & i
                        current.properties.meta_images.add(mi)
                    End If
                Next
            End If
        End If
    End Sub


    ''' <summary>
    ''' Chosen from the file extension in read_metadata, and used only to steer the Nikon image
    ''' classification.
    ''' </summary>
    Private Enum file_type
        JPEG
        RAW
    End Enum

    Private Structure MPFImage_attribute
        Dim dependent_parent_image As Boolean
        Dim dependent_child_image As Boolean
        Dim representative As Boolean
        Dim image_data_format As Integer '0=JPEG, other 128-255
        Dim image_type As MPFImage_attribute_type
        Public Enum MPFImage_attribute_type
            Baseline_MP_Primary_Image = &H30000  '196608
            Large_Thumbnail_VGA_equivalent = &H10001  '65537
            Large_Thumbnail_Full_HD_equivalent = &H10002  '65538
            MultiFrame_Image_Panorama = &H20001  '131073
            MultiFrame_Image_Disparity = &H20002  '131074
            MultiFrame_Image_MultiAngle = &H20003  '131075
            Undefined = &H0
        End Enum
        ''' <summary>
        ''' Splits one 32-bit MP attribute. The low 24 bits give the type, and bits 31, 30 and 29
        ''' give the three flags. For example, &amp;H30000 yields Baseline_MP_Primary_Image with all
        ''' flags false.
        ''' </summary>
        Public Sub read(attribute As UInteger)
            image_type = CType(attribute And &HFFFFFF, MPFImage_attribute_type) 'value 0-2 sended
            dependent_parent_image = (attribute And &H80000000) <> 0 'Set as true if this image is a dependent parent image (i.e. the image forms the basis for a Dependent Child Image), false if not.
            dependent_child_image = (attribute And &H40000000) <> 0 ' Set if true, clear if false
            representative = (attribute And &H20000000) <> 0 'Set if true, clear if false
            ' Keeps bits 25 to 27 and shifts by 24, so this is zero exactly when those bits are
            ' clear. Zero is the only value parse_MPF tests.
            image_data_format = (attribute And &HE000000) >> 24 '0=JPEG, other 128-255
            'MSB     23~~16      15~~08      07~~00     LSB
            '1000 0000  0000 0000   0000 0000   0000 0000
            '          <<     Reserved     >> │
            '            Dependent Reserve for *  Representative
            'Parent Image  Child Image     RFU        Image Flag
            '<<      Reserved      >> <<   Individual Image Type    >>
        End Sub
    End Structure

    Private Structure MPFImage
        Dim attribute As MPFImage_attribute
        Dim size As UInteger
        Dim offset As UInteger
        Dim depedent_image1_num As UInt16
        Dim depedent_image2_num As UInt16
        ''' <summary>
        ''' Reads one 16-byte MP entry in field order. Each helper receives start_index by
        ''' reference, and parse_MPF relies on it advancing to the next entry. is_invert chooses
        ''' between the two byte-order helpers.
        ''' </summary>
        Public Sub read_from(d() As Byte, ByRef start_index As Integer, is_invert As Boolean)
            If is_invert Then
                attribute.read(properties.exif.common.invert_read_uint_32(d, start_index))
                size = properties.exif.common.invert_read_uint_32(d, start_index)
                offset = properties.exif.common.invert_read_uint_32(d, start_index)
                depedent_image1_num = properties.exif.common.invert_read_uint_16(d, start_index)
                depedent_image2_num = properties.exif.common.invert_read_uint_16(d, start_index)
            Else
                attribute.read(properties.exif.common.direct_read_uint_32(d, start_index))
                size = properties.exif.common.direct_read_uint_32(d, start_index)
                offset = properties.exif.common.direct_read_uint_32(d, start_index)
                depedent_image1_num = properties.exif.common.direct_read_uint_16(d, start_index)
                depedent_image2_num = properties.exif.common.direct_read_uint_16(d, start_index)
            End If
        End Sub
    End Structure

End Module
End Namespace
