Imports core.extensions._string
Imports core.extensions._array
Imports core.extensions._integer
Imports core.IOF.common

Namespace properties.exif

    ''' <summary>
    ''' Reads image metadata. open_read walks either a TIFF file or the marker segments of a JPEG
    ''' file, and hands the TIFF-structured block it finds to exif_encoder. exif_encoder keeps a
    ''' growing copy of the file's bytes and a cursor that it reads through byte-order-aware
    ''' delegates. Its read_tags follows IFD offsets recursively into groups of tagged entries, and
    ''' each exif_field_data decodes its value on demand through its parent reader.
    ''' default_tiff_header works the other way: it writes a ten-entry image directory around raw
    ''' sample data and round-trips its settings as a slash-separated string. Once created, an
    ''' encoder owns the file stream and closes it on Dispose.
    ''' </summary>
    Module common

        ''' <summary>
        ''' Filled once, the first time the module is used, by deserializing an embedded resource; a
        ''' failure there surfaces at that first use.
        ''' </summary>
        Friend mime_type As Dictionary(Of String, String) = load_mime_type()

        Private Function load_mime_type() As Dictionary(Of String, String)
            ' The cast fails at runtime if the resource does not deserialize to a string-to-string
            ' dictionary.
            Return CType(core.serialization.helper.get_object(My.Resources.mime_types), Dictionary(Of String, String))
        End Function

        ''' <summary>
        ''' Maps a group to the entry tags in it whose values are offsets of child IFDs.
        ''' process_read turns each tag number straight into the child's group code, so tag and
        ''' group values must stay equal: ExifOffset &amp;H8769 is Exif, GPSInfo &amp;H8825 is GPS,
        ''' ExifInteroperabilityOffset &amp;HA005 is InteroperabilityIFD and SubIFDs &amp;H14A is
        ''' SubIFD.
        ''' </summary>
        Private Function get_subgroups() As Dictionary(Of exif_data_group, exif_tag_enum())
            Dim result As New Dictionary(Of exif_data_group, exif_tag_enum())
            'http://www.exiv2.org/tags.html
            result(exif_data_group.IFD) = {exif_tag_enum.SubIFDs, exif_tag_enum.ExifOffset, exif_tag_enum.GPSInfo, exif_tag_enum.ExifInteroperabilityOffset}
            result(exif_data_group.Exif) = {exif_tag_enum.ExifInteroperabilityOffset}
            ' MakerNote groups follow tag &H11, whose number equals the NikonPreviewIFD group
            ' code, so a child found this way gets that group.
            result(exif_data_group.MakerNote) = {CType(exif_data_group.NikonPreviewIFD, exif_tag_enum)}
            Return result
        End Function

        Private Declare Sub copy_memory_from_intptr_to_intptr Lib "Kernel32.dll" Alias "RtlMoveMemory" (dest As IntPtr, source As IntPtr, numBytes As Int32)

        Private Declare Sub copy_memory_from_var_to_intptr Lib "Kernel32.dll" Alias "RtlMoveMemory" (dest As IntPtr, ByRef source As UInt32, numBytes As Int32)

        ''' <summary>
        ''' Reads a 16-bit value stored in the opposite byte order to the host's: the two bytes are
        ''' swapped before conversion, so on a little-endian host the bytes 01 02 give &amp;H0102.
        ''' offset is advanced past the value so that calls can be chained.
        ''' </summary>
        Public Function invert_read_uint_16(data As Byte(), ByRef offset As Int32) As UInt16
            Dim result As UInt16 = BitConverter.ToUInt16(New Byte() {data(offset + 1), data(offset + 0)}, 0)
            offset += 2
            Return result
        End Function

        ''' <summary>
        ''' Same as the 16-bit version with four bytes reversed; on a little-endian host the bytes
        ''' 00 00 01 00 give 256.
        ''' </summary>
        Public Function invert_read_uint_32(data As Byte(), ByRef offset As Int32) As UInt32
            Dim result As UInt32 = BitConverter.ToUInt32(New Byte() {data(offset + 3), data(offset + 2), data(offset + 1), data(offset + 0)}, 0)
            offset += 4
            Return result
        End Function

        ''' <summary>
        ''' Reads in host byte order without swapping. Like the inverted readers it advances offset,
        ''' and BitConverter throws when fewer bytes remain than it needs.
        ''' </summary>
        Public Function direct_read_uint_16(data As Byte(), ByRef offset As Int32) As UInt16
            Dim result As UInt16 = BitConverter.ToUInt16(data, offset)
            offset += 2
            Return result
        End Function

        Public Function direct_read_uint_32(data As Byte(), ByRef offset As Int32) As UInt32
            Dim result As UInt32 = BitConverter.ToUInt32(data, offset)
            offset += 4
            Return result
        End Function

        ''' <summary>
        ''' Returns a valid exif_encoder positioned on the file's TIFF data, or Nothing. A file that
        ''' starts with a TIFF byte-order mark goes whole to the encoder, while a JPEG is walked
        ''' segment by segment. Image size taken from a JPEG frame header is written into
        ''' file.properties as a side effect, even when no encoder is returned. When an encoder is
        ''' returned it owns the opened stream; otherwise the stream is closed before returning.
        ''' </summary>
        Public Function open_read(file As file) As exif_encoder
            Dim result As exif_encoder = Nothing
            Dim stream As System.IO.FileStream = Nothing

            'FF C4 0134 Huffman Table (DHT)
            'FF DB 0084 Quantization Table (DQT)
            'FF D0 NULL RST

            'FF D8 NULL SOI
            'FF D9 NULL EOI(file end)
            'FF DA 0C Start Of Scan (SOS) table
            'FF C0 0011 Start Of Frame (SOF) table

            Try
            ' try_open_read_with_write_wait fills stream. When it fails, control drops past End
            ' Try to no_exif_end with result Nothing, so Nothing is returned.
            If core.IOF.common.file.try_open_read_with_write_wait(file.path, stream) Then

                Dim _file_sign As New file_sign
                ' The first two bytes decide the container. sign() reads them in host order, so on
                ' a little-endian host the JPEG start-of-image bytes FF D8 give &HD8FF.
                stream.Read(_file_sign.bytes, 0, 2)

                Select Case _file_sign.sign
                    ' These are the two TIFF byte-order marks that try_get_encoder also accepts.
                    ' The stream is rewound because try_get_encoder reads the mark itself and
                    ' records where the header starts.
                    Case 18761, 19789
                        stream.Seek(-2, IO.SeekOrigin.Current)
                        If exif_encoder.try_get_encoder(stream, result) = False Then
                            GoTo no_exif
                        End If
                        ' A TIFF file never enters the marker loop; an encoder that fails jumps to
                        ' no_exif so that the stream is closed.
                        GoTo no_exif_end

                    Case &HD8FF
                        'jpg
                    Case Else
                        ' Any other signature skips the loop. result is still Nothing, so
                        ' execution falls from no_exif_end into no_exif and closes the stream.
                        GoTo no_exif_end
                End Select

                ' Each pass reads a two-byte marker. A segment length is big-endian and counts its
                ' own two bytes, which is why cur_pos points back at the length field: for a
                ' length of &H0E0E read at position 4, cur_pos is 4 and the next marker starts at
                ' 4 + 3598 = 3602. Pairs whose first byte is not &HFF, or that leave four bytes or
                ' fewer, are passed over two bytes at a time.
                While stream.Position < stream.Length
                    stream.Read(_file_sign.bytes, 0, 2)
                    If _file_sign.bytes(0) = &HFF AndAlso stream.Length - stream.Position > 4 Then

                        'FF E1 00 00 Exif
                        'FF E1 0E 0E Exif
                        'FF E1 0B FA Exif

                        Dim data_length As UInt16 = invert_read_uint16(stream)
                        Dim cur_pos As Int64 = stream.Position - 2   'entry point

                        Select Case _file_sign.bytes(1)
                            Case &HE1
                                'EXIF:
                                '  10 (2 или 4) байта: tag
                                '  00H v6=0
                                '  TIFF structure

                                Dim tag As String = read_null_terminated_string(stream)
                                If tag = "Exif" Then
                                    stream.ReadByte() 'XXX 00 
                                    ' The outcome is not checked here; it is judged at no_exif_end
                                    ' after the walk.
                                    exif_encoder.try_get_encoder(stream, result)
                                End If
                                ' Seeking from cur_pos rather than carrying on from the current
                                ' position keeps the walk on segment boundaries, however much the
                                ' encoder read.
                                stream.Seek(cur_pos + data_length, IO.SeekOrigin.Begin)

                            Case &HE2
                                'MPF 
                                '  4D 50 46 00 00 49 49 2A 00
                                '  mp_index=4
                                '  total_value=3
                                '      Tag XXXX = 000B
                                '      Data FMT XXXX = 0007
                                '      Number of Components XXXX XXXX = 00000001
                                '      Value or Offset XXXX XXXX = 00000032
                                '    Tag XXXX = 0E00
                                '    Data FMT XXXX = 0007
                                '    Number of Components XXXX XXXX = 00000001
                                '    Value or Offset XXXX XXXX = 00000808
                                '  Xretrn Offset from the End of the TIFF Header XXXX = 01268200

                                Dim tag As String = read_null_terminated_string(stream)
                                ' An MPF block is recorded only when an encoder already exists,
                                ' because the point is stored on that encoder. Its TIFF header
                                ' starts right after the identifier and its zero byte, which is
                                ' the current stream position. read_tags reads these points after
                                ' the main IFD chain.
                                If tag = "MPF" Then
                                    If result IsNot Nothing Then
                                        result.add_tiff_table_point(CInt(stream.Position), data_length - 4, exif_data_group.MPF, "MPF")
                                    End If
                                End If

                                ' Once an encoder exists and the size keys are already present,
                                ' the walk stops early.
                                If result IsNot Nothing Then
                                    If file.properties.contains_key({"ExifIFD.ImageWidth", "ExifIFD.ImageHeight"}) Then
                                        Exit While
                                    End If
                                End If

                                stream.Seek(cur_pos + data_length, IO.SeekOrigin.Begin)

                            ' Application segments other than &HE1 and &HE2, tables and comments
                            ' are skipped whole by their length.
                            Case &HE0, &HE3 To &HEF, &HDB, &HC4, &HFE 'APPs, tables, comments
                                stream.Seek(cur_pos + data_length, IO.SeekOrigin.Begin)


                            ' Frame headers: after the length come one precision byte, then height
                            ' and width, both big-endian. For example, the bytes 08 01 E0 02 80
                            ' give height 480 and width 640. Reaching a frame header ends the
                            ' walk, so no later segment is inspected.
                            Case &HC2, &HC0, &HC1, &HC3, &HC5, &HC6, &HC7, &HC9, &HCA, &HCB, &HCD, &HCE, &HCF
                                'SOF2 SOF0 SOF1 SOF3 SOF5 SOF6 SOF7 SOF9 SOF10 SOF11 SOF13 SOF14 SOF15
                                If stream.Position < stream.Length - 5 Then
                                    stream.ReadByte()
                                    Dim Height As UInt16 = invert_read_uint16(stream)
                                    Dim Width As UInt16 = invert_read_uint16(stream)

                                    file.properties("ExifIFD.ImageWidth") = CStr(Width)
                                    file.properties("ExifIFD.ImageHeight") = CStr(Height)
                                    Exit While
                                End If

                            ' &HDD carries a two-byte value after its length; it is skipped by a
                            ' relative seek rather than by the length.
                            Case &HDD
                                stream.Seek(2, IO.SeekOrigin.Current)

                            ' Any other marker, including start of scan, stops the walk; the
                            ' compressed data after it is not parsed.
                            Case Else
                                Exit While
                        End Select

                    End If
                End While


            End If
            Catch
                ' The encoder owns the stream, so disposing it closes the stream as well; the
                ' stream is disposed directly only when there is no encoder. The exception is
                ' rethrown after this cleanup.
                If result IsNot Nothing Then
                    result.Dispose()
                ElseIf stream IsNot Nothing Then
                    stream.Dispose()
                End If
                Throw
            End Try

no_exif_end:
            ' Only a valid encoder is returned. try_get_encoder already clears invalid ones, so
            ' any non-Nothing result passes here.
            If result IsNot Nothing AndAlso result.valid Then
                GoTo exit_read
            End If

no_exif:
            If result IsNot Nothing Then
                result.Dispose()
            ElseIf stream IsNot Nothing Then
                stream.Close()
                stream.Dispose()
            End If
            result = Nothing

exit_read:
            Return result
        End Function

        ''' <summary>
        ''' Collects bytes until a zero byte or the end of the stream, where ReadByte gives -1. Each
        ''' byte becomes one character through Chr, so "Exif" followed by 00 returns "Exif" with the
        ''' stream just past the zero.
        ''' </summary>
        Private Function read_null_terminated_string(stream As IO.FileStream) As String
            Dim result As String = ""
            Dim b As Int32
            Do '00 = null terminator
                b = stream.ReadByte
                If b <= 0 Then Exit Do
                result &= Chr(b)
            Loop
            Return result
        End Function

        ''' <summary>
        ''' Big-endian read used for JPEG segment lengths and frame sizes: the bytes 01 E0 give (1
        ''' &lt;&lt; 8) + 224 = 480.
        ''' </summary>
        Private Function invert_read_uint16(stream As IO.FileStream) As UInt16
            Dim int1 As Int32 = stream.ReadByte
            Dim int2 As Int32 = stream.ReadByte
            Return CUShort((int1 << 8) + int2)
        End Function

        ''' <summary>
        ''' Little-endian counterpart, in which the second byte is the high one.
        ''' </summary>
        Private Function direct_read_uint16(stream As IO.FileStream) As UInt16
            Dim int1 As Int32 = stream.ReadByte
            Dim int2 As Int32 = stream.ReadByte
            Return CUShort((int2 << 8) + int1)
        End Function

        ''' <summary>
        ''' Only these exact strings are replaced by single fraction characters; anything else, such
        ''' as "1/8" or " 1/2", comes back unchanged.
        ''' </summary>
        Public Function replace_unicode_fraction(value As String) As String
            Select Case value
                Case "1/4"
                    Return "¼"
                Case "1/3"
                    Return "⅓"
                Case "1/2"
                    Return "½"
                Case "2/3"
                    Return "⅔"
                Case "3/4"
                    Return "¾"
                Case Else
                    Return value
            End Select
        End Function

        ''' <summary>
        ''' Holds the fields of a single-strip image directory and writes a header followed by the
        ''' data. Values are written with BitConverter in host byte order, and the byte-order mark
        ''' is chosen from the host to match, so the output is self-consistent on either kind of
        ''' host.
        ''' </summary>
        Public Class default_tiff_header
            Private Const TIFF_INTEL As UInt16 = &H4949
            Private Const TIFF_MOTOROLA As UInt16 = &H4D4D

            ''' <summary>
            ''' Written as SHORT entries, so sizes above 65535 cannot be stored.
            ''' </summary>
            Public width, height As UInt16
            ''' <summary>
            ''' Defaults to three 8-bit samples. write_to stores more than two sample sizes outside
            ''' their entry.
            ''' </summary>
            Public BitsPerSample() As UInt16 = {8, 8, 8}
            Public Compression As UInt16 = 1
            Public Enum PhotometricInterpretation_type As UInt16
                WhiteIsZero = 0
                BlackIsZero = 1
                RGB = 2
                RGB_Palette = 3
                Transparency_Mask = 4
                CMYK = 5
                YCbCr = 6
                CIELab = 8
                ICCLab = 9
                ITULab = 10
            End Enum  'Color space of the image data
            Public PhotometricInterpretation As PhotometricInterpretation_type = PhotometricInterpretation_type.RGB
            Public SamplesPerPixel As UInt16
            ''' <summary>
            ''' try_create_from sets this to the image height when the source group has no
            ''' RowsPerStrip entry.
            ''' </summary>
            Public RowsPerStrip As UInt16  '65535
            Public Enum PlanarConfiguration_type As UInt16
                Chunky = 1  'RGBRGBRGB...
                Planar = 2  'R..RG..GB..B
            End Enum  'Format of the image data
            Public PlanarConfiguration As PlanarConfiguration_type = PlanarConfiguration_type.Chunky

            ''' <summary>
            ''' Field separator shared by ToString and the string overload of try_create_from; the
            ''' two must agree.
            ''' </summary>
            Private Const separator As String = "/"

            ''' <summary>
            ''' Writes an 8-byte header, a ten-entry IFD, any extra sample sizes, and then the data.
            ''' Each entry is 12 bytes: tag, type, count, then a four-byte value or pointer, with
            ''' SHORT values padded by two zero bytes.
            ''' </summary>
            Public Sub write_to(stream As IO.Stream, data As Byte())
                ' Data starts after 8 header bytes, 2 bytes of entry count, 10 entries of 12 bytes
                ' and a 4-byte next-IFD pointer: 8 + 2 + 120 + 4 = 134.
                Dim pos As UInt32 = 134  'data pointer

                If BitConverter.IsLittleEndian Then
                    stream.Write(BitConverter.GetBytes(default_tiff_header.TIFF_INTEL), 0, 2)
                Else
                    stream.Write(BitConverter.GetBytes(default_tiff_header.TIFF_MOTOROLA), 0, 2)
                End If

                stream.Write(BitConverter.GetBytes(CUShort(42)), 0, 2)
                ' 42 is the identifier the encoder constructors check, and 8 is the offset of the
                ' first IFD, right after this header.
                stream.Write(BitConverter.GetBytes(CUInt(8)), 0, 4)
                ' Entry count. It must equal the number of entries written below, or the data
                ' offset of 134 no longer holds.
                stream.Write(BitConverter.GetBytes(CUShort(10)), 0, 2)

                'IFD - start

                stream.Write(BitConverter.GetBytes(exif_tag_enum.ImageWidth), 0, 2)
                stream.Write(BitConverter.GetBytes(exif_format_enum.efSHORT), 0, 2)
                stream.Write(BitConverter.GetBytes(CUInt(1)), 0, 4) 'counter
                stream.Write(BitConverter.GetBytes(width), 0, 2) 'value
                stream.Write(BitConverter.GetBytes(CUShort(0)), 0, 2)

                stream.Write(BitConverter.GetBytes(exif_tag_enum.ImageHeight), 0, 2)
                stream.Write(BitConverter.GetBytes(exif_format_enum.efSHORT), 0, 2)
                stream.Write(BitConverter.GetBytes(CUInt(1)), 0, 4) 'counter
                stream.Write(BitConverter.GetBytes(height), 0, 2) 'value
                stream.Write(BitConverter.GetBytes(CUShort(0)), 0, 2)

                ' More than two 16-bit sizes do not fit in the four-byte value field, so the entry
                ' points to them at pos and pos moves past them. With three samples they occupy
                ' bytes 134 to 139 and the strip starts at 140.
                If BitsPerSample.Length > 2 Then

                    stream.Write(BitConverter.GetBytes(exif_tag_enum.BitsPerSample), 0, 2)
                    stream.Write(BitConverter.GetBytes(exif_format_enum.efSHORT), 0, 2)
                    stream.Write(BitConverter.GetBytes(CUInt(BitsPerSample.Length)), 0, 4) 'counter
                    stream.Write(BitConverter.GetBytes(pos), 0, 4) 'pointer
                    pos += CUInt(BitsPerSample.Length * 2)

                Else
                    stream.Write(BitConverter.GetBytes(exif_tag_enum.BitsPerSample), 0, 2)
                    stream.Write(BitConverter.GetBytes(exif_format_enum.efSHORT), 0, 2)
                    stream.Write(BitConverter.GetBytes(CUInt(BitsPerSample.Length)), 0, 4) 'counter
                    ' One or two sizes are stored in place; a single size is padded with zeros.
                    If BitsPerSample.Length = 1 Then
                        stream.Write(BitConverter.GetBytes(BitsPerSample(0)), 0, 2) 'value
                        stream.Write(BitConverter.GetBytes(CUShort(0)), 0, 2)
                    Else
                        stream.Write(BitConverter.GetBytes(BitsPerSample(0)), 0, 2) 'value
                        stream.Write(BitConverter.GetBytes(BitsPerSample(1)), 0, 2)
                    End If
                End If

                stream.Write(BitConverter.GetBytes(exif_tag_enum.Compression), 0, 2)
                stream.Write(BitConverter.GetBytes(exif_format_enum.efSHORT), 0, 2)
                stream.Write(BitConverter.GetBytes(CUInt(1)), 0, 4) 'counter
                stream.Write(BitConverter.GetBytes(Compression), 0, 2) 'value
                stream.Write(BitConverter.GetBytes(CUShort(0)), 0, 2)

                stream.Write(BitConverter.GetBytes(exif_tag_enum.PhotometricInterpretation), 0, 2)
                stream.Write(BitConverter.GetBytes(exif_format_enum.efSHORT), 0, 2)
                stream.Write(BitConverter.GetBytes(CUInt(1)), 0, 4) 'counter
                stream.Write(BitConverter.GetBytes(CUShort(PhotometricInterpretation)), 0, 2) 'value
                stream.Write(BitConverter.GetBytes(CUShort(0)), 0, 2)

                stream.Write(BitConverter.GetBytes(exif_tag_enum.StripOffsets), 0, 2)
                stream.Write(BitConverter.GetBytes(exif_format_enum.efLONG), 0, 2)
                stream.Write(BitConverter.GetBytes(CUInt(1)), 0, 4) 'counter
                ' Points at pos, which already accounts for any sample sizes written out of line.
                stream.Write(BitConverter.GetBytes(pos), 0, 4) 'pointer

                stream.Write(BitConverter.GetBytes(exif_tag_enum.SamplePerPixel), 0, 2)
                stream.Write(BitConverter.GetBytes(exif_format_enum.efSHORT), 0, 2)
                stream.Write(BitConverter.GetBytes(CUInt(1)), 0, 4) 'counter
                stream.Write(BitConverter.GetBytes(SamplesPerPixel), 0, 2) 'value
                stream.Write(BitConverter.GetBytes(CUShort(0)), 0, 2)

                stream.Write(BitConverter.GetBytes(exif_tag_enum.RowsPerStrip), 0, 2)
                stream.Write(BitConverter.GetBytes(exif_format_enum.efSHORT), 0, 2)
                stream.Write(BitConverter.GetBytes(CUInt(1)), 0, 4) 'counter
                stream.Write(BitConverter.GetBytes(RowsPerStrip), 0, 2) 'value
                stream.Write(BitConverter.GetBytes(CUShort(0)), 0, 2)

                stream.Write(BitConverter.GetBytes(exif_tag_enum.StripByteCounts), 0, 2)
                stream.Write(BitConverter.GetBytes(exif_format_enum.efLONG), 0, 2)
                stream.Write(BitConverter.GetBytes(CUInt(1)), 0, 4) 'counter
                ' The whole data array forms one strip.
                stream.Write(BitConverter.GetBytes(CUInt(data.Length)), 0, 4) 'value

                stream.Write(BitConverter.GetBytes(exif_tag_enum.PlanarConfiguration), 0, 2)
                stream.Write(BitConverter.GetBytes(exif_format_enum.efSHORT), 0, 2)
                stream.Write(BitConverter.GetBytes(CUInt(1)), 0, 4) 'counter
                stream.Write(BitConverter.GetBytes(CUShort(PlanarConfiguration)), 0, 2) 'value
                stream.Write(BitConverter.GetBytes(CUShort(0)), 0, 2)

                ' A zero next-IFD pointer means the file has one directory only.
                stream.Write(BitConverter.GetBytes(CUInt(0)), 0, 4) 'NextIFD

                'IFD - end

                If BitsPerSample.Length > 2 Then
                    ' Written in the same order in which pos was advanced, so the sizes land at
                    ' 134 and the data follows them directly.
                    For i As Int32 = 0 To BitsPerSample.Length - 1
                        stream.Write(BitConverter.GetBytes(BitsPerSample(i)), 0, 2)
                    Next
                End If

                stream.Write(data, 0, data.Length)
            End Sub

            ''' <summary>
            ''' Builds a header from a parsed group. ImageWidth, ImageHeight, Compression,
            ''' PhotometricInterpretation and SamplePerPixel must all be present, or False is
            ''' returned and tiff is left untouched. Missing RowsPerStrip and PlanarConfiguration
            ''' default to the height and Chunky. Missing BitsPerSample defaults to 8,8,8 only for
            ''' RGB and YCbCr.
            ''' </summary>
            Friend Shared Function try_create_from(g As exif_encoder.exif_group, ByRef tiff As default_tiff_header) As Boolean
                Dim result As New default_tiff_header
                Dim xd As exif_encoder.exif_field_data = Nothing

                If g.tags.TryGetValue(exif_tag_enum.ImageWidth, xd) Then
                    ' read_value returns an Object, and these assignments rely on late-bound
                    ' conversion to the field's type.
                    result.width = xd.read_value
                    If g.tags.TryGetValue(exif_tag_enum.ImageHeight, xd) Then
                        result.height = xd.read_value
                        If g.tags.TryGetValue(exif_tag_enum.Compression, xd) Then
                            result.Compression = xd.read_value
                            If g.tags.TryGetValue(exif_tag_enum.PhotometricInterpretation, xd) Then
                                result.PhotometricInterpretation = CType(xd.read_value, PhotometricInterpretation_type)


                                If g.tags.TryGetValue(exif_tag_enum.SamplePerPixel, xd) Then
                                    result.SamplesPerPixel = xd.read_value
                                    If g.tags.TryGetValue(exif_tag_enum.RowsPerStrip, xd) Then
                                        result.RowsPerStrip = xd.read_value
                                    Else
                                        result.RowsPerStrip = result.height
                                    End If
                                    If g.tags.TryGetValue(exif_tag_enum.PlanarConfiguration, xd) Then
                                        result.PlanarConfiguration = CType(xd.read_value, PlanarConfiguration_type)
                                    Else
                                        result.PlanarConfiguration = PlanarConfiguration_type.Chunky
                                    End If

                                    If g.tags.TryGetValue(exif_tag_enum.BitsPerSample, xd) Then
                                        ' A single size comes back from read_value as a scalar, so
                                        ' it is wrapped into a one-element array; larger counts
                                        ' already arrive as a UInt16 array.
                                        If xd.counter = 1 Then
                                            ReDim result.BitsPerSample(0)
                                            result.BitsPerSample(0) = CUShort(xd.read_value)
                                        Else
                                            result.BitsPerSample = xd.read_value
                                        End If
                                    Else

                                        Select Case result.PhotometricInterpretation
                                            Case PhotometricInterpretation_type.RGB, PhotometricInterpretation_type.YCbCr
                                                ReDim result.BitsPerSample(2)
                                                result.BitsPerSample(0) = 8
                                                result.BitsPerSample(1) = 8
                                                result.BitsPerSample(2) = 8
                                            Case Else
                                                ' No default exists here for other photometric
                                                ' types, so creation fails.
                                                Return False
                                        End Select

                                    End If

                                    tiff = result
                                    Return True

                                End If
                            End If
                        End If
                    End If
                End If

                Return False
            End Function

            ''' <summary>
            ''' Parses the ToString form: exactly eight slash-separated fields, the third holding
            ''' comma-separated sample sizes. "640/480/8,8,8/1/2/3/480/1" gives a 640 by 480 RGB
            ''' header with three 8-bit samples, 480 rows per strip and Chunky layout. Val yields 0
            ''' for a non-numeric field instead of failing, so only the field count is checked.
            ''' </summary>
            Friend Shared Function try_create_from(s As String, ByRef tiff As default_tiff_header) As Boolean
                Dim a() As String = Split(s, separator)
                If a.Length = 8 Then
                    Dim result As New default_tiff_header
                    result.width = Val(a(0))
                    result.height = Val(a(1))
                    Dim b() As String = Split(a(2), ",")
                    ReDim result.BitsPerSample(b.Length - 1)
                    For i As Int32 = 0 To b.Length - 1
                        result.BitsPerSample(i) = Val(b(i))
                    Next
                    result.Compression = Val(a(3))
                    result.PhotometricInterpretation = CUShort(Val(a(4)))
                    result.SamplesPerPixel = Val(a(5))
                    result.RowsPerStrip = Val(a(6))
                    result.PlanarConfiguration = CUShort(Val(a(7)))

                    tiff = result
                    Return True
                End If
                Return False
            End Function

            ''' <summary>
            ''' Produces the string that try_create_from reads back, with enum fields written as
            ''' numbers. The defaults with a 640 by 480 size give "640/480/8,8,8/1/2/0/0/1".
            ''' </summary>
            Public Overrides Function ToString() As String
                Dim a As New List(Of String)
                a.Add(CStr(width))
                a.Add(CStr(height))
                Dim t As String = Nothing
                For Each i As UInt16 In BitsPerSample
                    t &= CStr(i) & ","
                Next
                ' Drops the trailing comma left by the loop.
                If t.Length > 0 Then
                    t = t.Remove(t.Length - 1)
                End If
                a.Add(t)
                a.Add(CStr(Compression))
                a.Add(CStr(PhotometricInterpretation))
                a.Add(CStr(SamplesPerPixel))
                a.Add(CStr(RowsPerStrip))
                a.Add(CStr(PlanarConfiguration))
                Return Join(a.ToArray, separator)
            End Function


        End Class

        ''' <summary>
        ''' Two-byte buffer filled from a stream. sign() interprets it in host byte order, which is
        ''' the form in which the signature constants in open_read and try_get_encoder are written.
        ''' </summary>
        <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Explicit)> _
        Friend Class file_sign
            <System.Runtime.InteropServices.FieldOffset(0)> Public bytes(1) As Byte


            Public Function sign() As UInt16
                Return BitConverter.ToUInt16(bytes, 0)
            End Function

            Public Overrides Function ToString() As String
                ' Prints the bytes in stream order, so FF D8 shows as "0xFFD8".
                Return "0x" & Hex(bytes(0)) & Hex(bytes(1))
            End Function
        End Class

        ''' <summary>
        ''' Parses one TIFF structure held in file_io_buffer. Entry offsets are relative to the TIFF
        ''' header, which sits at buffer_offset in the buffer and at general_offset in the file.
        ''' buffer_position is one shared cursor, advanced by the read_uint_16 and read_uint_32
        ''' delegates that the constructor binds to swapping or non-swapping readers. Most methods
        ''' reposition the cursor, so no caller can count on it surviving a call.
        ''' </summary>
        Public Class exif_encoder
            Implements IDisposable

            ''' <summary>
            ''' Signatures of the cursor readers chosen by the constructor.
            ''' </summary>
            Private Delegate Function _read_uint_16() As UInt16
            Private Delegate Function _read_uint_32() As UInt32

            Public Class exif_group

                ''' <summary>
                ''' Code of the pointer that led to this group, and its ordinal among groups with
                ''' the same code, as computed by get_group_index.
                ''' </summary>
                Public ReadOnly group_code As exif_data_group
                Public ReadOnly group_index As Int32
                ''' <summary>
                ''' Entry count as read from the file. It can exceed tags.Count when inner_read_tags
                ''' rejects a count above 512 or when entries repeat a tag.
                ''' </summary>
                Public count As UInt32
                ''' <summary>
                ''' Keyed by tag number; when a tag repeats, the last entry read is kept.
                ''' </summary>
                Public tags As New Dictionary(Of exif_tag_enum, exif_field_data)
                ''' <summary>
                ''' Offset of the next IFD in the chain, or 0 at the end.
                ''' </summary>
                Public next_offset As UInt32

                Protected Friend Sub New(code As exif_data_group, index As Int32)
                    group_code = code
                    group_index = index
                End Sub

                ''' <summary>
                ''' Debug listing: a header such as "group: IFD1" for the second IFD, then one
                ''' numbered line per entry with its decoded value. Decoding goes through the parent
                ''' reader and so moves that reader's cursor.
                ''' </summary>
                Public Overloads Function ToString() As String
                    Dim result As New Text.StringBuilder
                    Dim k As Int32 = 0
                    If group_index > 0 Then
                        result.AppendLine("group: " & group_code.ToString & group_index)
                    Else
                        result.AppendLine("group: " & group_code.ToString)
                    End If
                    For Each i In tags
                        k += 1
                        result.AppendLine(String.Format("{5}: tag={0} " & vbTab &
                                                        "format={1} " & vbTab &
                                                        "count={2:00000} " & vbTab &
                                                        "offset_or_value={3} " & vbTab &
                                                        "value={4}", "&H" & Hex(i.Key), i.Value.format, i.Value.counter, "&H" & i.Value.offset_or_value.to_hex, i.Value.read_value, k))
                    Next
                    Return result.ToString
                End Function

                ''' <summary>
                ''' Reads a small integer straight from the entry's value field, without touching
                ''' the buffer. A SHORT or BYTE stored in place occupies the first bytes of the
                ''' field, and in an inverted reader those bytes end up in the high bits of
                ''' offset_or_value, hence the shifts. Missing tags and other formats give -1.
                ''' </summary>
                Public Function read_int(tag As exif_tag_enum) As Int32
                    Dim xd As exif_field_data = Nothing
                    If tags.TryGetValue(tag, xd) Then
                        If xd.format = exif_format_enum.efSHORT Then
                            If xd.parent.is_invert Then
                                Return CInt(xd.offset_or_value >> 16)
                            Else
                                Return CInt(xd.offset_or_value And &HFFFF&)
                            End If
                        ElseIf xd.format = exif_format_enum.efLONG Then
                            Return CInt(xd.offset_or_value)
                        ElseIf xd.format = exif_format_enum.efBYTE Then
                            If xd.parent.is_invert Then
                                Return CInt(xd.offset_or_value >> 24)
                            Else
                                Return CInt(xd.offset_or_value And &HFF&)
                            End If
                        End If
                    End If
                    Return -1
                End Function

                ''' <summary>
                ''' The type of the incoming value chooses the conversion: Nothing or a String asks
                ''' for text, an array asks for the raw array, and a numeric value asks for a single
                ''' number. Returns False for a missing tag or an array type mismatch, and throws
                ''' for any other kind of value.
                ''' </summary>
                Public Function read(tag As exif_tag_enum, ByRef value As Object) As Boolean
                    Dim xd As exif_field_data = Nothing
                    If tags.TryGetValue(tag, xd) Then
                        ' Byte data is decoded as UTF-8. Other arrays are joined with spaces, so a
                        ' BitsPerSample of {8,8,8} becomes "8 8 8".
                        If IsNothing(value) OrElse TypeOf value Is String Then
                            Select Case xd.format
                                Case exif_format_enum.efUNDEF, exif_format_enum.efBYTE, exif_format_enum.efSBYTE
                                    Dim t As Object = xd.read_value
                                    If TypeOf t Is Byte() Then
                                        value = Text.Encoding.UTF8.GetString(t)
                                    Else
                                        value = CStr(t)
                                    End If
                                Case Else
                                    Dim t As Object = xd.read_value
                                    If IsArray(t) Then
                                        If TypeOf t Is Byte() Then
                                            value = Text.Encoding.UTF8.GetString(t)
                                        Else
                                            Dim parts As New List(Of String)
                                            For Each o As Object In CType(t, Array)
                                                parts.Add(CStr(o))
                                            Next
                                            value = Join(parts.ToArray, " ")
                                        End If
                                    Else
                                        value = CStr(t)
                                    End If
                            End Select
                            Return True
                        End If

                        If IsArray(value) Then
                            ' A single value is wrapped in an Object array, whatever array type
                            ' the caller passed.
                            If xd.counter = 1 Then
                                value = New Object() {xd.read_value}
                                Return True
                            End If

                            Dim t As Object = xd.read_value
                            ' For several values the caller's array type must match exactly, such
                            ' as UInt16() for SHORT data; otherwise value is left as it was and
                            ' False is returned.
                            If t.GetType IsNot value.GetType Then
                                Return False
                            Else
                                value = t
                                Return True
                            End If

                        End If

                        If IsNumeric(value) Then
                            Dim t As Object = xd.read_value
                            ' For multi-valued entries the first element is returned. An empty
                            ' array, which read_value gives for out-of-range data, yields False.
                            If xd.counter > 1 AndAlso IsArray(t) Then
                                If CType(t, Array).Length = 0 Then Return False
                                value = CType(t, Array).GetValue(0)
                            Else
                                value = t
                            End If
                            Return True
                        End If

                        ' Reached only for a value that is neither Nothing, a String, an array nor
                        ' numeric.
                        Throw New Exception("Что за формат такой та?? о_О")
                    End If
                    Return False
                End Function
            End Class

            ''' <summary>
            ''' One 12-byte directory entry. offset_or_value is the entry's last four bytes taken as
            ''' one 32-bit number through the reader's byte order. It holds the value itself when
            ''' the value fits, and otherwise an offset from the TIFF header; read_value decides
            ''' which by format and count.
            ''' </summary>
            Public Class exif_field_data
                Public format As exif_format_enum
                Public counter As UInt32
                Public offset_or_value As UInt32
                Public ReadOnly parent As exif_encoder
                Protected Friend Sub New(format As exif_format_enum, counter As UInt32, offset_or_value As UInt32, reader As exif_encoder)
                    Me.format = format
                    Me.counter = counter
                    Me.offset_or_value = offset_or_value
                    Me.parent = reader
                End Sub

                ''' <summary>
                ''' Decoding happens in the parent reader and can move its cursor and grow its
                ''' buffer. Values stored out of line cannot be read once Dispose has dropped that
                ''' buffer.
                ''' </summary>
                Public Function read_value() As Object
                    Return parent.read_value(Me)
                End Function
            End Class

            ''' <summary>
            ''' Minimum size the buffer is grown to, and the look-ahead kept past each IFD that is
            ''' read.
            ''' </summary>
            Private Const default_buffer_length As Int32 = 4096
            ''' <summary>
            ''' Bytes read at construction, enough for the byte-order mark and the identifier before
            ''' the buffer is grown.
            ''' </summary>
            Private Const type_detect_length As Int32 = 16

            ''' <summary>
            ''' A TIFF structure found elsewhere in the file. start is an absolute stream position,
            ''' and length is the number of bytes expected there.
            ''' </summary>
            Private Class sub_table_points_struct
                Public start, length As Int32
                Public group As exif_data_group = exif_data_group.IFD
                Public tag As String = Nothing
            End Class

            ''' <summary>
            ''' True when the two bytes after the byte-order mark decode to 42 (&amp;H2A).
            ''' </summary>
            Public ReadOnly valid As Boolean
            ''' <summary>
            ''' Label set by read_sub_tiff_table on nested readers.
            ''' </summary>
            Public tag As String
            ''' <summary>
            ''' Nothing for nested readers, which share their parent's buffer and so cannot grow it.
            ''' </summary>
            Public ReadOnly stream As IO.FileStream
            ''' <summary>
            ''' general_offset is the file position of this reader's TIFF header. buffer_offset is
            ''' where that header sits inside file_io_buffer, which is 0 for a reader built from a
            ''' stream.
            ''' </summary>
            Public ReadOnly general_offset, buffer_offset As Int32
            Public file_io_buffer() As Byte
            Public buffer_position As Int32
            ''' <summary>
            ''' These flags describe the data's byte order rather than the host's: with inversion on
            ''' a little-endian host, is_big_endian is True.
            ''' </summary>
            Public ReadOnly is_little_endian As Boolean
            Public ReadOnly is_big_endian As Boolean
            ''' <summary>
            ''' True when the data's byte order differs from the host's, so every multi-byte cursor
            ''' read swaps bytes.
            ''' </summary>
            Public ReadOnly is_invert As Boolean
            Public ReadOnly groups As New List(Of exif_group)
            ''' <summary>
            ''' Filled by add_tiff_table_point and read by read_tags once the main chain is done.
            ''' </summary>
            Private sub_table_points As New List(Of sub_table_points_struct)
            ''' <summary>
            ''' IFD offsets already parsed in the current read_tags call; they stop chains and
            ''' pointers that loop back.
            ''' </summary>
            Private visited_offsets As New HashSet(Of UInt32)

            Private read_uint_32 As _read_uint_32
            Private read_uint_16 As _read_uint_16

            ''' <summary>
            ''' Reads the first 16 bytes at the header start and checks the identifier right after
            ''' the byte-order mark. Only a valid reader grows its buffer, to 4096 bytes or to
            ''' observed_length if that is larger. The stream position is left wherever these reads
            ''' end.
            ''' </summary>
            Private Sub New(stream As IO.FileStream, offset_file_start As Int32, is_invert As Boolean, Optional observed_length As Int32 = 0)
                If is_invert Then
                    read_uint_16 = AddressOf invert_read_uint_16
                    read_uint_32 = AddressOf invert_read_uint_32
                    is_little_endian = System.BitConverter.IsLittleEndian = False
                    is_big_endian = Not is_little_endian
                Else
                    read_uint_16 = AddressOf direct_read_uint_16
                    read_uint_32 = AddressOf direct_read_uint_32
                    is_little_endian = System.BitConverter.IsLittleEndian
                    is_big_endian = Not is_little_endian
                End If
                Me.is_invert = is_invert
                Me.stream = stream
                Me.general_offset = offset_file_start
                Me.buffer_offset = 0
                Me.file_io_buffer = New Byte(type_detect_length - 1) {}
                stream.Seek(general_offset, IO.SeekOrigin.Begin)
                stream.Read(file_io_buffer, 0, file_io_buffer.Length)
                Me.buffer_position = 2

                valid = read_uint_16.Invoke = &H2A

                If valid Then
                    test_buffer_to(Math.Max(default_buffer_length, observed_length))
                End If
            End Sub

            ''' <summary>
            ''' Nested reader over a TIFF structure already held in the parent's buffer at
            ''' in_buffer_offset. It only checks the identifier and never reads the file.
            ''' </summary>
            Private Sub New(byte_buffer As Byte(), in_buffer_offset As Int32, offset_file_start As Int32, is_invert As Boolean)
                If is_invert Then
                    read_uint_16 = AddressOf invert_read_uint_16
                    read_uint_32 = AddressOf invert_read_uint_32
                    is_little_endian = System.BitConverter.IsLittleEndian = False
                    is_big_endian = Not is_little_endian
                Else
                    read_uint_16 = AddressOf direct_read_uint_16
                    read_uint_32 = AddressOf direct_read_uint_32
                    is_little_endian = System.BitConverter.IsLittleEndian
                    is_big_endian = Not is_little_endian
                End If
                Me.is_invert = is_invert
                Me.general_offset = offset_file_start
                Me.buffer_offset = in_buffer_offset
                Me.file_io_buffer = byte_buffer
                ' The cursor starts after the two-byte mark, so the next 16-bit read is the
                ' identifier.
                Me.buffer_position = buffer_offset + 2

                valid = read_uint_16.Invoke = &H2A
            End Sub

            ''' <summary>
            ''' Must be called before read_tags, which reads the recorded points only at the end of
            ''' its run. offset_of_file_start is an absolute stream position.
            ''' </summary>
            Public Sub add_tiff_table_point(offset_of_file_start As Int32, observed_length As Int32, group As exif_data_group, tag As String)
                Dim ftpi As New sub_table_points_struct
                ftpi.start = offset_of_file_start
                ftpi.length = observed_length
                ftpi.group = group
                ftpi.tag = tag
                sub_table_points.Add(ftpi)
            End Sub

            ''' <summary>
            ''' Extends the buffer to length bytes by reading the file region that follows what is
            ''' already held. With 16 bytes held and a length of 4096, file bytes from
            ''' general_offset + 16 onward go into index 16. Does nothing when the buffer is already
            ''' long enough or there is no stream, and a short read at the end of the file leaves
            ''' zeros.
            ''' </summary>
            Private Sub test_buffer_to(length As Int32)
                If length <= file_io_buffer.Length Then
                    Exit Sub
                End If

                If stream Is Nothing Then
                    Exit Sub
                End If

                'following memory reallocation is unnecessarily
                'for such priliminary data
                Dim last_length As Int32 = file_io_buffer.Length
                ReDim Preserve file_io_buffer(length - 1)
                stream.Seek(general_offset + last_length, IO.SeekOrigin.Begin)
                stream.Read(file_io_buffer, last_length, length - last_length)
            End Sub


            ''' <summary>
            ''' Rebuilds groups from scratch. The first IFD offset sits 4 bytes after the header
            ''' start, past the mark and the identifier, and group gives the code for that first
            ''' IFD. limit_load_groups is passed ByRef down the recursion, so it counts groups
            ''' across the whole tree and the caller sees what is left; nested readers started from
            ''' here get a copy instead.
            ''' </summary>
            Public Sub read_tags(Optional ByRef limit_load_groups As Int32 = Int32.MaxValue, Optional group As exif_data_group = exif_data_group.IFD)
                groups.Clear()
                visited_offsets.Clear()
                buffer_position = buffer_offset + 4
                process_read(read_uint_32.Invoke, group, limit_load_groups)

                For Each s In sub_table_points
                    ' Sub-table starts are absolute file positions, turned into buffer indexes by
                    ' subtracting general_offset. The buffer is grown first so that the nested
                    ' reader, which cannot read the file, sees the whole block.
                    test_buffer_to(s.start - general_offset + s.length)
                    Me.buffer_position = s.start - general_offset
                    Me.read_sub_tiff_table(s.tag, s.group, limit_load_groups)
                Next
            End Sub

            ''' <summary>
            ''' Counts the groups already holding this code, so the first IFD gets 0, the next 1,
            ''' and so on; the index is used only for naming.
            ''' </summary>
            Private Function get_group_index(g As exif_data_group) As Int32
                If groups.Count = 0 Then
                    Return 0
                End If
                Dim cnt As Int32 = 0
                For Each i As exif_group In groups
                    If i.group_code = g Then
                        cnt += 1
                    End If
                Next
                Return cnt
            End Function

            'GPS (Global Positioning System) 9 sub-IFD *
            'Exif 8 sub-IFD *

            'Interoperability 5 sub-IFD # NikonProfile/NikonIdt/Olympus2/Olympus0001/OlympusFE/OlympusRD/Sony/Padjfw //usless
            '* Minolta0x2001 -  *
            '* Minolta0x0001 -  * // Minolta 0x0001
            'Nikon1 3 sub-IFD *
            'Canon 2 sub-IFD * //  1
            'Casio 2 sub-IFD *
            'Casio2 2 sub-IFD *
            'Nikon2/Nikon3/Nikon4/Casio/Casio2 -  * // *
            'Nikon2 2 sub-IFD + Nikon,Nikon1,Nikon5
            'Nikon5 1 sub-IFD +
            'Panasonic 1 sub-IFD #
            'Pentax 1 sub-IFD # // FaceInfo*
            'SubIFD 1 sub-IFD *
            'Canon3 1 sub-IFD *
            'Canon 1 sub-IFD *
            'CanonCs 1 sub-IFD *
            'CanonCf 1 sub-IFD *

            'Exif, MakerNote, GPS, InteroperabilityIFD, Casio, Casio2, Minolta, Nikon1, Nikon2, Nikon3, Nikon4, Nikon5, Olympus, Olympus2, Olympus0001, OlympusFE, OlympusRD, Sony, Pentax, PentaxDng,
            Private Shared subgroups As Dictionary(Of exif_data_group, exif_tag_enum()) = get_subgroups()

            ''' <summary>
            ''' Parses the IFD at next_offset and adds it to groups. It then follows, in order, the
            ''' IFD's child pointers, the maker note of an Exif group, and its next_offset. An
            ''' offset of 0, an offset already visited, an exhausted limit or an unreadable IFD ends
            ''' the branch. process_next_offset is False for children listed in a multi-valued
            ''' pointer, so only a lone child follows its own chain.
            ''' </summary>
            Private Sub process_read(next_offset As UInt32, group_code As exif_data_group, ByRef limit_load_groups As Int32, Optional process_next_offset As Boolean = True)
                If next_offset = 0 Then Exit Sub
                If Not visited_offsets.Add(next_offset) Then Exit Sub

                If limit_load_groups <= 0 Then
                    Exit Sub
                End If

                Dim cg As exif_group = inner_read_tags(next_offset, group_code)

                If cg Is Nothing Then
                    Exit Sub
                End If

                groups.Add(cg)

                ' The count drops before children are followed, so a limit of 1 loads just the
                ' first IFD.
                limit_load_groups -= 1
                If limit_load_groups <= 0 Then
                    Exit Sub
                End If

                Dim xd As exif_field_data = Nothing

                Dim subgroup_tags() As exif_tag_enum = Nothing
                If subgroups.TryGetValue(group_code, subgroup_tags) Then
                    For Each tag In subgroup_tags
                        ' Only LONG-typed pointers are followed, and the tag number becomes the
                        ' child's group code.
                        If cg.tags.TryGetValue(tag, xd) AndAlso xd.format = exif_format_enum.efLONG Then
                            Dim next_offsets() As UInt32
                            If xd.counter = 1 Then
                                ReDim next_offsets(0)
                                next_offsets(0) = xd.offset_or_value
                            Else
                                ' read_value returns UInt32() for a LONG with a count above 1, or
                                ' an empty array when the offsets lie outside the file.
                                next_offsets = read_value(xd)
                            End If

                            For Each sub_offset In next_offsets
                                process_read(sub_offset, CType(tag, exif_data_group), limit_load_groups, next_offsets.Length <= 1)
                            Next

                        End If

                        If limit_load_groups <= 0 Then
                            Exit For
                        End If
                    Next
                End If

                If group_code = exif_data_group.Exif Then
                    ' A maker note longer than 8 bytes that lies within the file is parsed. The
                    ' buffer is grown to cover it plus 4096 bytes, and the zero-terminated string
                    ' at its start picks the layout.
                    If cg.tags.TryGetValue(exif_tag_enum.MakerNote, xd) AndAlso xd.counter > 8 AndAlso in_range(xd.offset_or_value, xd.counter) Then
                        test_buffer_to(xd.offset_or_value + xd.counter + default_buffer_length)
                        buffer_position = buffer_offset + xd.offset_or_value

                        Dim s As String = read_string()

                        ' This maker layout carries its own TIFF header. The cursor stops on the
                        ' string's zero byte, so it skips that byte and four more to land on the
                        ' embedded byte-order mark. A nested reader then takes over, with offsets
                        ' relative to that header.
                        If s = "Nikon" Then
                            buffer_position += 1 '0x0x01 (Version ???)
                            read_uint_32.Invoke() '0x0x00 0x0x00 (Version ???)
                            Me.read_sub_tiff_table("internal: " & s, exif_data_group.MakerNote, limit_load_groups)

                        Else

                            ' Otherwise the maker note is treated as a plain IFD, with offsets
                            ' relative to the main header.
                            process_read(xd.offset_or_value, exif_data_group.MakerNote, limit_load_groups)

                        End If

                    End If
                End If

                ' Following next_offset with the same group code gives successive IFDs ordinals 0,
                ' 1 and so on.
                If process_next_offset Then
                    process_read(cg.next_offset, group_code, limit_load_groups)
                End If

            End Sub

            ''' <summary>
            ''' Opens a nested reader at the current cursor and appends its groups after this
            ''' reader's own. The limit is a copy, so nested groups do not reduce the caller's
            ''' count.
            ''' </summary>
            Private Sub read_sub_tiff_table(tag As String, group As exif_data_group, limit_load_groups As Int32)
                Dim reader As exif_encoder = open_sub_reader()
                If reader IsNot Nothing AndAlso reader.valid Then
                    reader.tag = tag
                    reader.read_tags(limit_load_groups, group)
                    groups.AddRange(reader.groups)
                End If
            End Sub

            ''' <summary>
            ''' Reads a byte-order mark at the cursor and builds a reader that shares this buffer,
            ''' choosing inversion against the host as try_get_encoder does. An unknown mark
            ''' restores the cursor and returns Nothing. A known mark not followed by the identifier
            ''' also returns Nothing, with the cursor left past the mark.
            ''' </summary>
            Private Function open_sub_reader() As exif_encoder
                Dim offset As Int32 = buffer_position

                Dim is_invert As Boolean
                Select Case read_uint_16.Invoke
                    ' The mark is read through this reader's own byte order, but both marks are
                    ' two equal bytes, so a swap does not change them.
                    Case &H4949US 'TIFF_INTEL
                        is_invert = Not System.BitConverter.IsLittleEndian
                    Case &H4D4DUS 'TIFF_MOTOROLA
                        is_invert = System.BitConverter.IsLittleEndian
                    Case Else
                        'EXIF Format Version 2.2 — November, 2002
                        '8.4 OtherDataUnits(1) or (2)
                        'TIFF（TIFF 6.0形式）ではない場合

                        'The storage formats of the Exif tags may differ depending on the tag.
                        'However, for unique other tag formats, such as Makernote tag and
                        'SPIFF tag, there is a possibility that the TIFF format (TIFF 6.0 type) is not employed.

                        buffer_position = offset
                        Return Nothing
                End Select

                Dim reader As New exif_encoder(file_io_buffer, offset, offset + general_offset, is_invert)
                If reader.valid Then
                    Return reader
                End If

                Return Nothing
            End Function

            ''' <summary>
            ''' Reads the directory at offset from the TIFF header into a new group. Returns Nothing
            ''' when the offset lies past both the buffer and the file, or when the entries would
            ''' run past the available data.
            ''' </summary>
            Private Function inner_read_tags(offset As UInt32, group_code As exif_data_group) As exif_group
                Dim offset_value As Int64 = buffer_offset + offset

                If offset_value >= file_io_buffer.Length Then
                    If stream Is Nothing OrElse offset_value >= stream.Length Then
                        Return Nothing
                    End If
                End If

                buffer_position = offset_value

                test_buffer_to(buffer_position + default_buffer_length)

                Dim result As New exif_group(group_code, get_group_index(group_code))
                result.count = read_uint_16.Invoke

                ' Counts above 512 are rejected: the group comes back with no entries and a
                ' next_offset of 0, so its chain stops there.
                If result.count > 512 Then Return result

                ' Each entry is 12 bytes and a 4-byte next pointer follows them; a count of 10
                ' read at buffer position 10 ends at 10 + 120 + 4 = 134.
                Dim table_end As Int64 = CLng(buffer_position) + CLng(result.count) * 12 + 4
                test_buffer_to(CInt(table_end))
                If table_end > file_io_buffer.Length Then
                    Return Nothing
                End If

                ' Fields are read in entry order: tag, format, count, then the value or offset. A
                ' repeated tag overwrites the earlier entry.
                For i As Int64 = 0 To result.count - 1
                    result.tags(CType(read_uint_16.Invoke, exif_tag_enum)) = New exif_field_data(CType(read_uint_16.Invoke, exif_format_enum), read_uint_32.Invoke, read_uint_32.Invoke, Me)
                Next
                result.next_offset = read_uint_32.Invoke

                Return result
            End Function

            ''' <summary>
            ''' Checks that length bytes at offset, measured from the TIFF header, lie within what
            ''' the buffer holds or the file could supply, and within Int32 indexing. For example, a
            ''' 9000-byte file with the header at 12 allows up to 8988 bytes from the header.
            ''' </summary>
            Private Function in_range(offset As UInt32, length As Int64) As Boolean
                Dim start As Int64 = CLng(buffer_offset) + offset
                Dim available As Int64 = file_io_buffer.Length
                If stream IsNot Nothing Then
                    available = Math.Max(available, stream.Length - general_offset)
                End If
                Return start >= 0 AndAlso length >= 0 AndAlso start + length <= available AndAlso start + length <= Int32.MaxValue
            End Function

            ''' <summary>
            ''' Decodes an entry by format. Values that fit the four-byte field (up to 4 bytes, 2
            ''' shorts or 1 long) come from offset_or_value. Larger ones are read at buffer_offset +
            ''' offset after a range check, and a failed check returns an empty array, an empty
            ''' string or zero instead of throwing. Formats not listed here give Nothing.
            ''' </summary>
            Private Function read_value(xd As exif_field_data) As Object
                Select Case xd.format
                    ' For a LONG the buffer is grown only when the values are stored out of line.
                    Case exif_format_enum.efLONG, exif_format_enum.efSLONG 'read long
                        If xd.counter > 1 Then
                            If Not in_range(xd.offset_or_value, CLng(xd.counter) * 4) Then
                                Return New UInt32() {}
                            End If
                            Me.test_buffer_to(buffer_offset + xd.offset_or_value + xd.counter * 4)
                        End If
                        If xd.counter = 1 Then
                            Return xd.offset_or_value
                        Else
                            Me.buffer_position = buffer_offset + xd.offset_or_value
                            Dim aa(xd.counter - 1) As UInt32
                            For i As Int32 = 0 To xd.counter - 1
                                aa(i) = read_uint_32.Invoke
                            Next
                            Return aa
                        End If

                    Case exif_format_enum.efBYTE, exif_format_enum.efSBYTE, exif_format_enum.efUNDEF  '(byte = uint8), (sbyte = int8)
                        If xd.counter > 4 Then
                            If Not in_range(xd.offset_or_value, xd.counter) Then
                                Return New Byte() {}
                            End If
                            Me.test_buffer_to(buffer_offset + xd.offset_or_value + xd.counter)
                        End If
                        ' For a byte stored in place, the first stored byte is the high byte of
                        ' offset_or_value when the data is big-endian and the low byte otherwise,
                        ' because the field went through the reader's 32-bit conversion.
                        If xd.counter = 1 Then
                            Dim t As Byte
                            If is_big_endian Then
                                t = CByte(xd.offset_or_value >> 24)
                            Else
                                t = CByte(xd.offset_or_value And &HFF&)
                            End If
                            Return t
                        Else
                            Dim aa(xd.counter - 1) As Byte
                            ' Up to four bytes are rebuilt from offset_or_value in the order in
                            ' which they were stored.
                            If xd.counter <= 4 Then
                                If is_big_endian Then
                                    Dim t() As Byte = xd.offset_or_value.get_bytes
                                    Array.Reverse(t)
                                    For i As Int32 = 0 To xd.counter - 1
                                        aa(i) = t(i)
                                    Next
                                Else
                                    Array.Copy(BitConverter.GetBytes(xd.offset_or_value), aa, xd.counter)
                                End If
                            Else
                                ' Longer byte runs are copied straight from the buffer.
                                Array.Copy(Me.file_io_buffer, buffer_offset + xd.offset_or_value, aa, 0, xd.counter)
                            End If
                            Return aa
                        End If


                    Case exif_format_enum.efSTRING
                        If xd.counter > 4 Then
                            If Not in_range(xd.offset_or_value, xd.counter) Then
                                Return ""
                            End If
                            Me.test_buffer_to(buffer_offset + xd.offset_or_value + xd.counter)
                        End If
                        Dim str As String
                        ' Strings of up to four bytes sit in the value field. UTF-8 decoding reads
                        ' counter bytes, and either result is passed through crop_first_null.
                        If xd.counter <= 4 Then
                            Dim t() As Byte = xd.offset_or_value.get_bytes
                            'AFAA0B0B lol
                            If is_invert Then Array.Reverse(t)
                            str = Text.Encoding.UTF8.GetString(t, 0, xd.counter)
                        Else
                            str = Text.Encoding.UTF8.GetString(Me.file_io_buffer, buffer_offset + xd.offset_or_value, xd.counter)
                        End If
                        Return crop_first_null(str)


                    Case exif_format_enum.efSHORT, exif_format_enum.efSSHORT '(UInt16 = 2 bytes)
                        If xd.counter > 2 Then
                            If Not in_range(xd.offset_or_value, CLng(xd.counter) * 2) Then
                                Return New UInt16() {}
                            End If
                            Me.test_buffer_to(buffer_offset + xd.offset_or_value + xd.counter * 2)
                        End If
                        ' A single SHORT occupies the first two stored bytes: the high half of
                        ' offset_or_value for big-endian data, the low half otherwise.
                        If xd.counter = 1 Then
                            Dim t As UInt16
                            If is_big_endian Then
                                t = CUShort(xd.offset_or_value >> 16)
                            Else
                                t = CUShort(xd.offset_or_value And &HFFFF&)
                            End If
                            Return t
                        Else
                            Dim aa(xd.counter - 1) As UInt16
                            ' Two SHORTs fill the value field; for big-endian data the halves are
                            ' swapped back into stored order.
                            If xd.counter <= 2 Then
                                If is_big_endian Then
                                    Dim t1(1) As UInt16
                                    System.Buffer.BlockCopy(BitConverter.GetBytes(xd.offset_or_value), 0, t1, 0, 4)
                                    Array.Reverse(t1)
                                    aa = t1
                                Else
                                    System.Buffer.BlockCopy(BitConverter.GetBytes(xd.offset_or_value), 0, aa, 0, xd.counter * 2)
                                End If
                            Else
                                ' Out-of-line SHORTs are copied, and for an inverted reader each
                                ' byte pair is swapped. On a little-endian host the stored bytes
                                ' 01 E0 therefore become 480.
                                If is_invert Then
                                    Dim t(xd.counter * 2 - 1) As Byte
                                    Array.Copy(Me.file_io_buffer, buffer_offset + xd.offset_or_value, t, 0, xd.counter * 2)
                                    For i As Int32 = 0 To xd.counter * 2 - 2 Step 2
                                        Dim tbb As Byte = t(i)
                                        t(i) = t(i + 1)
                                        t(i + 1) = tbb
                                    Next
                                    System.Buffer.BlockCopy(t, 0, aa, 0, xd.counter * 2)
                                Else
                                    System.Buffer.BlockCopy(Me.file_io_buffer, buffer_offset + xd.offset_or_value, aa, 0, xd.counter * 2)
                                End If
                            End If

                            Return aa
                        End If


                    ' Rationals are two LONGs, 8 bytes, and are always stored out of line. Each
                    ' pair gives the numerator divided by the denominator, so 1/250 gives 0.004,
                    ' and the result is 0.0 when either part is zero. A single rational returns a
                    ' Double, several return a Double array.
                    Case exif_format_enum.efRTNL
                        If Not in_range(xd.offset_or_value, CLng(xd.counter) * 8) Then
                            If xd.counter = 1 Then
                                Return 0.0
                            End If
                            Return New Double() {}
                        End If
                        Me.test_buffer_to(buffer_offset + xd.offset_or_value + xd.counter * 8)
                        If xd.counter = 1 Then
                            Me.buffer_position = buffer_offset + xd.offset_or_value
                            Dim nom As UInteger = read_uint_32.Invoke
                            ' A zero numerator returns before the denominator is read; the cursor
                            ' position does not matter here because the single value ends the
                            ' call.
                            If nom = 0 Then
                                Return 0.0
                            Else
                                Dim denom As UInteger = read_uint_32.Invoke
                                If denom = 0 Then
                                    Return 0.0
                                Else
                                    Return CDbl(nom / denom)
                                End If
                            End If
                        Else
                            Me.buffer_position = buffer_offset + xd.offset_or_value
                            Dim result(xd.counter - 1) As Double
                            For i As Int64 = 0 To xd.counter - 1
                                Dim nom As UInteger = read_uint_32.Invoke
                                Dim denom As UInteger = read_uint_32.Invoke
                                If nom = 0 Then
                                    result(i) = 0.0
                                Else
                                    If denom = 0 Then
                                        result(i) = 0.0
                                    Else
                                        result(i) = CDbl(nom / denom)
                                    End If
                                End If
                            Next
                            Return result
                        End If


                    ' Signed rationals differ only in the numerator, which is taken as a signed
                    ' 32-bit number, so the result can be negative.
                    Case exif_format_enum.efSRTNL
                        If Not in_range(xd.offset_or_value, CLng(xd.counter) * 8) Then
                            If xd.counter = 1 Then
                                Return 0.0
                            End If
                            Return New Double() {}
                        End If
                        Me.test_buffer_to(buffer_offset + xd.offset_or_value + xd.counter * 8)
                        If xd.counter = 1 Then
                            Me.buffer_position = buffer_offset + xd.offset_or_value
                            Dim nom As Int32 = BitConverter.ToInt32(read_uint_32.Invoke.get_bytes, 0)
                            If nom = 0 Then
                                Return 0.0
                            Else
                                Dim denom As UInteger = read_uint_32.Invoke
                                If denom = 0 Then
                                    Return 0.0
                                Else
                                    Return CDbl(nom / denom)
                                End If
                            End If
                        Else
                            Me.buffer_position = buffer_offset + xd.offset_or_value
                            Dim result(xd.counter - 1) As Double
                            For i As Int64 = 0 To xd.counter - 1
                                Dim nom As Int32 = BitConverter.ToInt32(read_uint_32.Invoke.get_bytes, 0)
                                Dim denom As UInteger = read_uint_32.Invoke
                                If nom = 0 Then
                                    result(i) = 0.0
                                Else
                                    If denom = 0 Then
                                        result(i) = 0.0
                                    Else
                                        result(i) = CDbl(nom / denom)
                                    End If
                                End If
                            Next
                            Return result
                        End If


                    ' Returns the raw numerator and denominator of the first rational as a
                    ' two-element UInt32 array, or {0, 1} when it is out of range.
                    Case exif_format_enum.efRTNL_a
                        If Not in_range(xd.offset_or_value, Math.Max(CLng(xd.counter), 1L) * 8) Then
                            Return New UInt32() {0UI, 1UI}
                        End If
                        Me.test_buffer_to(buffer_offset + xd.offset_or_value + Math.Max(CLng(xd.counter), 1L) * 8)
                        Me.buffer_position = buffer_offset + xd.offset_or_value
                        Return {read_uint_32.Invoke, read_uint_32.Invoke}


                    Case exif_format_enum.efSRTNL_a
                        If Not in_range(xd.offset_or_value, Math.Max(CLng(xd.counter), 1L) * 8) Then
                            Return New Int32() {0, 1}
                        End If
                        Me.test_buffer_to(buffer_offset + xd.offset_or_value + Math.Max(CLng(xd.counter), 1L) * 8)
                        Me.buffer_position = buffer_offset + xd.offset_or_value
                        Dim result(1) As Int32
                        result(0) = BitConverter.ToInt32(read_uint_32.Invoke.get_bytes, 0)
                        Dim denom As UInt32 = read_uint_32.Invoke
                        ' A denominator that is not below Int32.MaxValue replaces the whole pair
                        ' with 0/1.
                        If denom < Int32.MaxValue Then
                            result(1) = CInt(denom)
                        Else
                            result(0) = 0
                            result(1) = 1
                        End If
                        Return result


                    Case Else
                        Return Nothing
                End Select
            End Function

            ''' <summary>
            ''' Reads bytes from the cursor up to a zero byte or the end of the buffer and decodes
            ''' them as UTF-8. The cursor is left on the zero byte, not past it.
            ''' </summary>
            Private Function read_string() As String
                Dim l As New List(Of Byte)
                Do While buffer_position >= 0 AndAlso buffer_position < file_io_buffer.Length AndAlso file_io_buffer(buffer_position) > 0
                    l.Add(file_io_buffer(buffer_position))
                    buffer_position += 1
                Loop
                Return Text.Encoding.UTF8.GetString(l.ToArray)
            End Function


            ''' <summary>
            ''' Takes the current stream position as the TIFF header start and reads the byte-order
            ''' mark there; inversion is needed when the mark's byte order differs from the host's.
            ''' On success out owns the stream and closes it on Dispose. On failure out is set to
            ''' Nothing for a wrong identifier but left untouched for an unknown mark, and the
            ''' stream stays open in both cases.
            ''' </summary>
            Public Shared Function try_get_encoder(stream As System.IO.FileStream, ByRef [out] As exif_encoder, Optional observed_length As Int32 = 0) As Boolean

                Dim _file_sign As New file_sign
                Dim offset As Int64 = stream.Position
                stream.Read(_file_sign.bytes, 0, 2)

                Dim is_invert As Boolean
                Select Case _file_sign.sign
                    Case 18761 '&H4949US
                        is_invert = System.BitConverter.IsLittleEndian = False
                    Case 19789 '&H4D4DUS
                        is_invert = System.BitConverter.IsLittleEndian
                    Case Else
                        Return False
                End Select

                [out] = New exif_encoder(stream, offset, is_invert, observed_length)
                If [out].valid Then
                    Return True
                Else
                    [out] = Nothing
                    Return False
                End If
            End Function

            ''' <summary>
            ''' Cursor readers behind the delegates. The inverted ones assemble bytes in reverse
            ''' before conversion, all of them advance buffer_position, and reading past the end of
            ''' the buffer throws.
            ''' </summary>
            Private Function invert_read_uint_16() As UInt16
                Dim result As UInt16 = BitConverter.ToUInt16(New Byte() {file_io_buffer(buffer_position + 1), file_io_buffer(buffer_position + 0)}, 0)
                buffer_position += 2
                Return result
            End Function

            Private Function invert_read_uint_32() As UInt32
                Dim result As UInt32 = BitConverter.ToUInt32(New Byte() {file_io_buffer(buffer_position + 3), file_io_buffer(buffer_position + 2), file_io_buffer(buffer_position + 1), file_io_buffer(buffer_position + 0)}, 0)
                buffer_position += 4
                Return result
            End Function

            Private Function direct_read_uint_16() As UInt16
                Dim result As UInt16 = BitConverter.ToUInt16(file_io_buffer, buffer_position)
                buffer_position += 2
                Return result
            End Function

            Private Function direct_read_uint_32() As UInt32
                Dim result As UInt32 = BitConverter.ToUInt32(file_io_buffer, buffer_position)
                buffer_position += 4
                Return result
            End Function

#Region "IDisposable Support"
            Private disposedValue As Boolean ' To detect redundant calls

            ' IDisposable
            Protected Overridable Sub Dispose(disposing As Boolean)
                ' Nested readers have no stream, so disposing them only drops their buffer
                ' reference and groups; disposing a top reader also closes the file.
                If Not Me.disposedValue Then
                    If disposing Then
                        If stream IsNot Nothing Then
                            stream.Close()
                            stream.Dispose()
                        End If
                        Me.file_io_buffer = Nothing
                        Me.groups.Clear()
                    End If
                End If
                ' Set even when disposing is False, so a later Dispose(True) does nothing.
                Me.disposedValue = True
            End Sub

            ' This code added by Visual Basic to correctly implement the disposable pattern.
            Public Sub Dispose() Implements IDisposable.Dispose
                ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
                Dispose(True)
            End Sub
#End Region
        End Class

        ''' <summary>
        ''' Group codes for parsed IFDs. Apart from IFD, used for the main chain, and MPF, used for
        ''' blocks added through add_tiff_table_point, each value equals the tag number of a pointer
        ''' entry, because process_read converts the pointer tag straight into the group code.
        ''' </summary>
        Public Enum exif_data_group As UInt16
            'EXIF 2.2 Specification:
            '8.5 Exif-TIFF structural considerations

            IFD = 0
            ''' <summary>
            ''' Equals the SubIFDs tag, so children of that pointer are grouped under this code.
            ''' </summary>
            SubIFD = &H14A 'TAG 330

            '2 – 8.5.3 Profile-specific-use IFDs
            Exif = &H8769
            ''' <summary>
            ''' Equals the GPSInfo tag, so the GPS pointer in the main IFD yields this group.
            ''' </summary>
            GPS = &H8825
            'an “InteroperabilityIFD” must be recorded
            InteroperabilityIFD = &HA005


            ''' <summary>
            ''' Equals the MakerNote tag; process_read also uses it directly for maker notes parsed
            ''' as plain IFDs or nested readers.
            ''' </summary>
            MakerNote = &H927C 'Makernote Tag 0x927C
            '4.6.2 Access to MakerNote tag

            NikonPreviewIFD = &H11
            '=17

            MPF = &HB000

        End Enum

        '"Semantics: Minimal Various Descriptions"
        Friend Enum exif_format_enum As UInt16
            ''' <summary>
            ''' Entry type codes, read from the second field of each directory entry. read_value
            ''' handles every code here except efSINGLE and efDOUBLE, for which it returns Nothing.
            ''' </summary>
            efBYTE = 1 'uint8
            efSTRING = 2 'String
            efSHORT = 3 'uint16
            efLONG = 4 'uint32
            efRTNL = 5 'RATIONAL
            efSBYTE = 6 'SByte = int8
            efUNDEF = 7 '2.2: "MakerNote special"; "based on the specification of each manufacturer"
            efSSHORT = 8 'SShort = int16
            efSLONG = 9 'SLong = int32
            efSRTNL = 10 'SRational
            efSINGLE = 11 'Single Float = single
            efDOUBLE = 12 'Double Float = double
            ''' <summary>
            ''' Two further type codes for which read_value returns the first rational as a raw
            ''' numerator and denominator pair.
            ''' </summary>
            efRTNL_a = &H69
            efSRTNL_a = &H6E
        End Enum

        '@toExcel
        '@toXSL
        '@toResX
        Public Enum exif_tag_enum As UInt16

            'EXIF 2.2 Complete Tag Description (TIFF 6.0 Format)

            'Primary Image Data Structure (Other tags used by Exif) Vol. 2 / p. 1

            '4.6.4 Tag Support Levels

            '4.6.8 Other Tags
            '  3.4.13 Interoperability Structure
            '  4.6.7 Manufacturers’ notes

            ImageDescription = &H10E   '=270 -- //
            Make = &H10F   '=271 -- //
            Model = &H110  '=272 -- //
            Orientation = &H112 '=274
            XResolution = &H11A  '=282 -- // Num of pixels per unit
            YResolution = &H11B  '=283 -- // Num of pixels per unit
            ResolutionUnit = &H128 '=296 -- //inch/centimeter
            Software = &H131   '=305 -- // Software / Version
            DateTime = &H132   '=306 -- // "YYYY:MM:DD HH:MM:SS"
            WhitePoint = &H13E '=318 -- // White point x and y chromaticity value
            PrimaryChromaticities = &H13F '=319 -- // Primary chromaticity of color space
            YCbCrCoefficients = &H211 '=529 -- // Color space transformation matrix
            YCbCrPositioning = &H213 '=531 -- // Position of chrominance and luminance components in relation to each other
            ReferenceBlackWhite = &H214 '=532 -- // Pair of black and white reference values
            Copyright = &H8298 '=33432 -- //Rights information / Photographer/Editor
            ''' <summary>
            ''' Shares its value with exif_data_group.Exif, which the subgroup table relies on when
            ''' it turns this pointer into a group.
            ''' </summary>
            ExifOffset = &H8769 '=34665 -- Exif IFD  Pointer

            ExposureTime = &H829A 'Exposure time
            FNumber = &H829D    'F number
            ExposureProgram = &H8822 'Exposure program
            ISOSpeedRatings = &H8827 'ISO speed rating
            ExifVersion = &H9000  'Exif version
            DateTimeOriginal = &H9003 'Date and time of original image generation
            DateTimeDigitized = &H9004 'Date and time of original image generation
            ComponentsConfiguration = &H9101 'Meaning of each component
            CompressedBitsPerPixel = &H9102 'Image compression mode
            ShutterSpeedValue = &H9201 'Shutter speed
            ApertureValue = &H9202 'Aperture value
            BrightnessValue = &H9203 'Brightness value
            ExposureBiasValue = &H9204 'Exposure bias value
            MaxApertureValue = &H9205 'Maximum land aperture
            SubjectDistance = &H9206 'Subject distance
            MeteringMode = &H9207 'Metering mode
            LightSource = &H9208 'Light source
            Flash = &H9209 'Flash
            FocalLength = &H920A 'Lens focal length
            ''' <summary>
            ''' process_read looks this entry up in Exif groups; its value field is an offset from
            ''' the TIFF header.
            ''' </summary>
            MakerNote = &H927C 'Manufacturer notes '=37500
            UserComment = &H9286 'User comments
            SubsecTime = &H9290  'DateTime subseconds
            SubsecTimeOriginal = &H9291 'DateTimeOriginal subseconds
            SubsecTimeDigitized = &H9292 'DateTimeDigitized subseconds
            'Nikon 2.01

            FlashPixVersion = &HA000 'Supported Flashpix version
            ColorSpace = &HA001 'Color space information
            ExifImageWidth = &HA002
            ExifImageHeight = &HA003

            RelatedSoundFile = &HA004 'Related audio file
            ''' <summary>
            ''' Listed as a child pointer in both the IFD and Exif groups, and equal to
            ''' exif_data_group.InteroperabilityIFD.
            ''' </summary>
            ExifInteroperabilityOffset = &HA005 '=40965 -- Interoperability IFD Pointer
            FocalPlaneXResolution = &HA20E 'Focal plane X resolution
            FocalPlaneYResolution = &HA20F 'Focal plane Y resolution
            FocalPlaneResolutionUnit = &HA210 'Focal plane resolution unit
            ExposureIndex = &HA215 'Exposure index
            SensingMethod = &HA217 'Sensing method
            FileSource = &HA300 'File source
            SceneType = &HA301 'Scene type
            CFAPattern = &HA302 'CFA pattern


            'Stage vol. 2 / p. 1

            InteroperabilityIndex = &H1 '=1
            InteroperabilityVersion = &H2 '=2
            RelatedImageFileFormat = &H1000
            RelatedImageWidth = &H1001
            RelatedImageLength = &H1002

            '2 / 8

            'Primary = 4.6.8
            ImageWidth = &H100  '= 256
            ''' <summary>
            ''' Required by try_create_from; open_read stores JPEG frame sizes under property keys
            ''' rather than under this number.
            ''' </summary>
            ImageHeight = &H101  '257
            BitsPerSample = &H102 '258
            Compression = &H103  '259
            PhotometricInterpretation = &H106 '262
            StripOffsets = &H111 '273
            ''' <summary>
            ''' Required by try_create_from, unlike RowsPerStrip and PlanarConfiguration, which have
            ''' defaults there.
            ''' </summary>
            SamplePerPixel = &H115 '277
            RowsPerStrip = &H116  '278
            StripByteCounts = &H117 '279
            ''' <summary>
            ''' Tags are dictionary keys by number, so members that share a value, such as
            ''' XResolution and XResolution2, name the same entry, and converting such a value to
            ''' text may yield either name.
            ''' </summary>
            XResolution2 = &H11A 'Image resolution in width direction'282
            YResolution2 = &H11B 'Image resolution in height direction'283
            PlanarConfiguration = &H11C  '284
            ResolutionUnit2 = &H128 'Unit of X and Y resolution'296
            JPEGInterchangeFormat = &H201
            JPEGInterchangeFormatLength = &H202
            YCbCrCoeffecients = &H211
            YCbCrSubSampling = &H212
            YCbCrPositioning2 = &H213
            ReferenceBlackWhite2 = &H214

            'Changed = 4.6.8

            'Changed / Primary
            NewSubfileType = &HFE   '=254
            SubfileType = &HFF  '=255
            TransferFunction = &H12D  '=301
            Artist = &H13B
            Predictor = &H13D
            TileWidth = &H142
            TileLength = &H143
            TileOffsets = &H144
            TileByteCounts = &H145

            'New / 4.6.8
            SubIFDs = &H14A  '=330
            JPEGTables = &H15B '=347

            CFARepeatPatternDim = &H828D '=33421
            CFAPattern2 = &H828E '=33422
            BatteryLevel = &H828F '=33423
            IPTC_NAA = &H83BB '=33723
            InterColorProfile = &H8773 '=34675

            SpectralSensitivity = &H8824 '=34852
            ''' <summary>
            ''' Equals exif_data_group.GPS and is followed as a child pointer from the main IFD.
            ''' </summary>
            GPSInfo = &H8825
            OECF = &H8828 '=34856
            Interlace = &H8829 '=34857
            TimeZoneOffset = &H882A '=34858
            SelfTimerMode = &H882B '=34859

            FlashEnergy = &H920B '=37387
            SpatialFrequencyResponse = &H920C '=37388
            Noise = &H920D '=37389
            ImageNumber = &H9211  '=37393
            SecurityClassification = &H9212 '=37394
            ImageHistory = &H9213 '=37395
            SubjectLocation = &H9214 '=37396
            ExposureIndex2 = &H9215 '=37397
            TIFFEPStandardID = &H9216 '=37398

            FlashEnergy2 = &HA20B '=41483
            SpatialFrequencyResponse2 = &HA20C '=41484
            SubjectLocation2 = &HA214 '=41492

             ' Names the readers use for tags listed above under other names, and maker-note tags.
             ImageLength = &H101 '=257, ImageHeight
             SubIFDOffset = &HFE '=254, NewSubfileType: 0 for the full-resolution picture
             SubIFDSecondOffset = &HFF '=255, SubfileType
             ''' <summary>
             ''' ImageCroppingWidth and ImageCroppingHeight share one value, so as dictionary keys
             ''' they refer to the same entry.
             ''' </summary>
             ImageCroppingWidth = &HC620 '=50720, DefaultCropSize (DNG)
             ImageCroppingHeight = &HC620 '=50720, DefaultCropSize (DNG)
             SerialNumber = &H1D '=29, Nikon maker note: serial number as text
             LensType = &H83 '=131, Nikon maker note
             lens = &H98 '=152, Nikon maker note: LensData, starting with its 4-character version
             serial_number = &HA7 '=167, Nikon maker note: ShutterCount, the second decryption key
        End Enum

    End Module

End Namespace
