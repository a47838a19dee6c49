' Keeps one file's metadata as a thread-safe string dictionary, plus its meta images, and keeps
' the parent file's width, height and orientation in step with it. check fills the dictionary from
' cache and, for images, from the file's metadata, stopping once is_size_updated is set by
' call_size_updated. The properties and images can be packed into a counted, length-prefixed UTF-8
' block, and update_from_byte_array reads such a block back. Option Compare Text makes the = and
' <> string comparisons here ignore case.
Option Compare Text
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Text
Imports core.IOF.common.path
Imports core.extensions._array
Imports core.extensions._string
Imports viewer_core.properties.common
Public Class file_properties
    Public ReadOnly parent As [file]
    Public ReadOnly meta_images As meta_images
    Public Event size_updated As EventHandler
    Public Event saved As EventHandler
    Public Event filled As EventHandler
    Private is_size_updated As Boolean = False
    Private old_h As Integer = 0
    Private old_w As Integer = 0
    Private old_o As Integer = 0
    ''' <summary>
    ''' Raises size_updated only when width, height or orientation differ from the values last
    ''' raised. The last values are kept in instance fields, so each file tracks its own last
    ''' values, and clear resets them.
    ''' </summary>
    Friend Sub call_size_updated()
        Dim new_w, new_h As Integer
        If try_get_int_value("viewer_general.image_width", new_w) AndAlso
            try_get_int_value("viewer_general.image_height", new_h) Then
            Dim new_o As Integer
            ' Orientation is optional; when its key is missing, new_o stays 0.
            try_get_int_value("viewer_general.orientation", new_o)
            If (new_w <> old_w OrElse new_h <> old_h OrElse new_o <> old_o) Then
                old_h = new_h
                old_w = new_w
                old_o = new_o
                parent.orientation = new_o
                parent.originalWidth = new_w
                parent.originalHeight = new_h
                is_size_updated = True
                RaiseEvent size_updated(Me, New EventArgs())
            End If
        End If
    End Sub
    Friend Sub call_saved()
        RaiseEvent saved(Me, New EventArgs())
    End Sub
    Friend Sub call_filled()
        RaiseEvent filled(Me, New EventArgs())
    End Sub
    Sub New(file_over As [file])
        parent = file_over
        meta_images = New meta_images(file_over)
    End Sub
    ''' <summary>
    ''' Every member reads and writes this dictionary; rewrite_properties_silent can put the
    ''' caller's own instance in its place.
    ''' </summary>
    Dim props As New ConcurrentDictionary(Of String, String)

    ''' <summary>
    ''' Returns False and changes nothing unless width and height parse. Orientations 5 to 8 swap
    ''' the two, so 4000 by 3000 with orientation 6 becomes 3000 wide and 4000 high. The swapped
    ''' values are written back to props, so a second call swaps them again.
    ''' </summary>
    Friend Function apply_orientation() As Boolean
        Dim ori, w, h As Integer
        If Not try_get_int_value("viewer_general.image_width", w) OrElse
           Not try_get_int_value("viewer_general.image_height", h) Then _
               Return False
        try_get_int_value("viewer_general.orientation", ori)
        With parent
            If ori > 0 AndAlso
               h > 0 AndAlso
               w > 0 AndAlso
               ori >= 5 AndAlso ori <= 8 Then
                core.extensions._integer.swap(w, h)
            End If
            .originalWidth = w
            .originalHeight = h
            .orientation = ori
            props("viewer_general.image_width") = .originalWidth
            props("viewer_general.image_height") = .originalHeight
            props("viewer_general.orientation") = .orientation
        End With
        Return True
    End Function

    ''' <summary>
    ''' Without load, it only reports the flag. With load, it tries sources in order: important
    ''' cached properties, then all cached properties, both under the lock, then metadata reading
    ''' outside the lock for image extensions only. It returns True as soon as the flag is set after
    ''' a step.
    ''' </summary>
    Public Function check(Optional load As Boolean = False) As Boolean
        If load AndAlso Not is_size_updated Then
            SyncLock Me
                ' Checked again inside the lock because another thread may have set the size while
                ' this one waited.
                If Not is_size_updated Then
                    cache.common.load_important_properties(parent)
                    If Not is_size_updated Then
                        cache.common.load_properties(parent)
                    Else
                        Return True
                    End If
                Else
                    Return True
                End If
            End SyncLock

            If Not is_size_updated AndAlso globals.is_image(parent.file_info.extension) Then

                properties.exif_internal.read_metadata(parent)

                If Not is_size_updated Then Return False
            End If
            Return True
        End If
        Return is_size_updated
    End Function

    Private Shared string_encoder As Encoding = Encoding.UTF8
    ''' <summary>
    ''' Marks a record as a meta image; update_from_byte_array strips it to get the image key.
    ''' </summary>
    Private Const byte_conversion_meta_image_pre_key = "<meta image>"
    ''' <summary>
    ''' Writes only those IMPOTRTANT_TAGS keys that are present, plus every meta image.
    ''' </summary>
    Public Function convert_important_data_to_bytes() As Byte()
        Return convert_to_stream(IMPOTRTANT_TAGS).ToArray
    End Function
    Public Function convert_data_to_bytes() As Byte()
        Return convert_to_stream({}).ToArray
    End Function
    Private Function convert_to_stream(key As String()) As MemoryStream
        Dim stream = New MemoryStream
        Dim props_writed As UInt32 = 0
        ' Two marker bytes and four placeholder bytes; the placeholders later receive the record
        ' count.
        stream.Write(string_encoder.GetBytes("MDXXXX"), 0, 6)
        Dim value As String
        If key.Count > 0 Then
            For Each k In key
                If props.TryGetValue(k, value) Then
                    write_property_to_stream(stream, k, value)
                    props_writed += 1
                End If
            Next
        Else
            For Each kvp In props
                write_property_to_stream(stream, kvp.Key, kvp.Value)
                props_writed += 1
            Next
        End If

        ' Meta images are appended whatever key list was given, and they count toward the same
        ' total.
        For Each kvp In meta_images.all()
            write_property_to_stream(stream,
                                     byte_conversion_meta_image_pre_key & kvp.Key,
                                     kvp.Value.get_data())
            props_writed += 1
        Next

        ' This leaves Position at 6, which is harmless because ToArray copies the whole buffer.
        stream.Seek(2, SeekOrigin.Begin)
        stream.write_uinteger32(props_writed)

        Return stream
    End Function
    ''' <summary>
    ''' A record is a UInt32 length and the UTF-8 key bytes, then the same for the value.
    ''' </summary>
    Private Sub write_property_to_stream(write_to As MemoryStream, key As String, value As String)
        Dim encode_key = string_encoder.GetBytes(key)
        With write_to
            .write_uinteger32(encode_key.Length)
            .Write(encode_key, 0, encode_key.Length)
            ' A Nothing value is stored as length 0. The reader reads a zero-length value back as an
            ' empty string.
            If value Is Nothing Then .write_uinteger32(0) : Exit Sub
            Dim encode_value = string_encoder.GetBytes(value)
            .write_uinteger32(encode_value.Length)
            .Write(encode_value, 0, encode_value.Length)
        End With
    End Sub
    ''' <summary>
    ''' position is the block's offset in data. Records are read until count is reached or one
    ''' fails, and those already imported are kept. Prefixed keys become meta images, and other keys
    ''' overwrite the property of the same name.
    ''' </summary>
    Public Sub update_from_byte_array(data As Byte(), position As Integer)
        If string_encoder.GetString(data, position, 2) <> "MD" Then Exit Sub

        Dim count = data.get_uint32(position + 2)
        Const step_position = 6

        Dim key, value As String
        key = Nothing
        value = Nothing

        position += step_position
        For i As UInteger = 1 To count
            If read_property_from_byte_array(data, position, key, value) Then
                If key.StartsWith(byte_conversion_meta_image_pre_key) Then
                    Dim img = meta_images.create_image
                    img.set_data(value)
                    meta_images(key.Substring(byte_conversion_meta_image_pre_key.Length)) = img
                Else
                    props(key) = value
                End If
            Else
                Exit For
            End If
        Next

    End Sub
    Private Shared Function read_property_from_byte_array(data As Byte(), ByRef position As Integer, ByRef key As String, ByRef value As String) As Boolean
        Dim byteCount = data.read_uint32(position)

        ' A key length of zero, or a length running past the end of data, ends the import. An
        ' empty key therefore drops that record and every record after it.
        If data.Length < position + byteCount OrElse byteCount <= 0 Then Return False
        key = string_encoder.GetString(data, position, byteCount)

        position += byteCount

        byteCount = data.read_uint32(position)

        If data.Length < position + byteCount Then Return False
        value = string_encoder.GetString(data, position, byteCount)

        position += byteCount

        Return True
    End Function
    ''' <summary>
    ''' An absent key yields Nothing, because TryGetValue resets ret when the key is not found.
    ''' </summary>
    Default Public Property item(key As String) As String
        Get
            Dim ret = ""
            props.TryGetValue(key, ret)
            Return ret
        End Get
        Set(value As String)
            props(key) = value
        End Set
    End Property
    Public Function contains_key(key As String) As Boolean
        Return props.ContainsKey(key)
    End Function
    Public Function contains_key(ParamArray key As String()) As Boolean
        For Each k In key
            If Not props.ContainsKey(k) Then Return False
        Next
        Return True
    End Function
    <Flags>
    Public Enum push_answer
        no_update = 0
        add = 1
        update = 2
        add_and_update = 3
    End Enum
    ''' <summary>
    ''' The results are combined with Or, so one new key plus one changed key gives add_and_update
    ''' (1 Or 2 = 3).
    ''' </summary>
    Public Function append_item(keys As String(), values As String()) As push_answer
        Dim ans = push_answer.no_update
        For i = 0 To Math.Max(keys.Count, values.Count) - 1
            ans = ans Or append_item(keys(i), values(i))
        Next
        Return ans
    End Function
    ''' <summary>
    ''' The factories set ans to add for a new key and to update for a differing value. An equal
    ''' value leaves no_update. Under Option Compare Text, a value differing only in case counts as
    ''' equal, yet the new value is still stored.
    ''' </summary>
    Public Function append_item(key As String, value As String) As push_answer
        Dim ans = push_answer.no_update
        props.AddOrUpdate(key,
                          Function(key_inside As String)
                              ans = push_answer.add
                              Return value
                          End Function,
                          Function(key_inside As String, old_value As String)
                              If value <> old_value Then ans = push_answer.update
                              Return value
                          End Function)
        Return ans
    End Function
    Sub append_items(keys As String(), values As String())
        For i = 0 To Math.Max(keys.Count, values.Count) - 1
            props(keys(i)) = values(i)
        Next
    End Sub
    Sub append_items(props_to_write As Dictionary(Of String, String))
        If props_to_write Is Nothing Then Exit Sub
        For Each kvp In props_to_write
            props(kvp.Key) = kvp.Value
        Next
    End Sub
    ''' <summary>
    ''' With no keys, it returns the empty string. When none of the keys is present, the last failed
    ''' TryGetValue leaves Nothing.
    ''' </summary>
    Public Function first_existing_item(ParamArray key As String()) As String
        Dim ans As String = ""
        For Each k In key
            If props.TryGetValue(k, ans) Then Exit For
        Next
        Return ans
    End Function
    Public Function try_get_value(key As String, ByRef value As String) As Boolean
        Return props.TryGetValue(key, value)
    End Function
    ''' <summary>
    ''' A missing key leaves value untouched, while a failed parse sets it to 0.
    ''' </summary>
    Public Function try_get_int_value(key As String, ByRef value As Integer) As Boolean
        Dim strVal As String
        If props.TryGetValue(key, strVal) Then
            Return Integer.TryParse(strVal, value)
        End If
        Return False
    End Function
    ''' <summary>
    ''' Raises no event and leaves the size fields and meta images as they are.
    ''' </summary>
    Public Sub rewrite_properties_silent(props_to_write As ConcurrentDictionary(Of String, String))
        props = props_to_write
    End Sub
    ''' <summary>
    ''' Zeroing the old_ fields makes the next call_size_updated raise even for unchanged values.
    ''' The directory entry is written back, so a cleared set still holds it.
    ''' </summary>
    Public Sub clear()
        props.Clear()
        meta_images.clear()
        is_size_updated = False
        old_h = 0
        old_w = 0
        old_o = 0
        With parent
            .originalWidth = 0
            .originalHeight = 0
            .orientation = 0
            props("directory") = .path
        End With
    End Sub
    Public ReadOnly Property count As Integer
        Get
            Return props.Count
        End Get
    End Property
    Public Function remove(key As String) As Boolean
        Dim dump As String = Nothing
        Return props.TryRemove(key, dump)
    End Function


    Public Function get_sort_by_key() As KeyValuePair(Of String, String)()
        Dim ret = props.ToArray
        ' String.CompareTo is culture-sensitive and is not affected by Option Compare Text.
        Array.Sort(ret, Function(x, y) x.Key.CompareTo(y.Key))
        Return ret
    End Function

    ''' <summary>
    ''' Needs all four GPS keys. Then it stores a fixed label and a Google Maps place address,
    ''' latitude first, for example 55°45'20.8"N+37°37'03.1"E.
    ''' </summary>
    Public Sub extract_GPS_link()
        Dim gps_lon As String = ""
        Dim gps_lan As String = ""
        Dim gps_lan_ref As String = ""
        Dim gps_lon_ref As String = ""

        If Not props.TryGetValue("GPS.GPSLongitude", gps_lon) OrElse
           Not props.TryGetValue("GPS.GPSLatitude", gps_lan) OrElse
           Not props.TryGetValue("GPS.GPSLatitudeRef", gps_lan_ref) OrElse
           Not props.TryGetValue("GPS.GPSLongitudeRef", gps_lon_ref) Then Exit Sub
        props("GPS.Coordinates") = "Показать на google.com/maps https://www.google.com/maps/place/" &
                                   PrepareForGoogleCoordinates(gps_lan) &
                                   GetUniDirectionChar(gps_lan_ref) &
                                   "+" &
                                   PrepareForGoogleCoordinates(gps_lon) &
                                   GetUniDirectionChar(gps_lon_ref)
    End Sub
    ''' <summary>
    ''' Four parts keep one fraction digit, so 37°37′3.12″ gives 37°37'03.1". Three parts add .0.
    ''' Any other count returns Nothing, which the concatenation treats as empty.
    ''' </summary>
    Private Function PrepareForGoogleCoordinates(coor As String) As String
        Dim separators = {"°", "′", "″", ".", "'", """", ","}

        Dim degGPS = coor.Split(separators, StringSplitOptions.RemoveEmptyEntries)
        trim_array(degGPS)
        If degGPS.Length = 4 Then
            Return Format(CInt(degGPS(0)), "0") & "°" & Format(CInt(degGPS(1)), "00") & "'" & Format(CInt(degGPS(2)), "00") & "." & CInt(Mid(degGPS(3), 1, 1)) & """"
        End If
        If degGPS.Length = 3 Then
            Return Format(CInt(degGPS(0)), "0") & "°" & Format(CInt(degGPS(1)), "00") & "'" & Format(CInt(degGPS(2)), "00") & ".0" & """"
        End If

        Return Nothing
    End Function
    ''' <summary>
    ''' The first non-blank character, upper-cased, decides: E or B and Cyrillic В give E; W and З
    ''' give W; N and С give N; S and Ю give S. Anything else gives an empty string.
    ''' </summary>
    Private Function GetUniDirectionChar(d As String) As String
        Dim CurrentRegion = UCase(Mid(Trim(d), 1, 1))

        If CurrentRegion = "B" OrElse CurrentRegion = "E" OrElse CurrentRegion = "В" Then
            GetUniDirectionChar = "E"
        ElseIf CurrentRegion = "W" OrElse CurrentRegion = "З" Then
            GetUniDirectionChar = "W"
        ElseIf CurrentRegion = "N" OrElse CurrentRegion = "С" Then
            GetUniDirectionChar = "N"
        ElseIf CurrentRegion = "S" OrElse CurrentRegion = "Ю" Then
            GetUniDirectionChar = "S"
        Else
            GetUniDirectionChar = ""
        End If
    End Function
End Class
