' Fills rectangles of a bitmap's raw pixel memory with precomputed random noise, either plain
' grain or grain laid out as a checkerboard of brighter squares. Each constructor builds its pixel
' buffers once from one shared Random, in a 3-byte layout, a 4-byte layout with alpha 255, or
' both. Drawing only block-copies slices of those buffers into the pixel rows returned by
' common.get_native_data, wrapping at the buffer end. noise.fill covers a rectangle and
' print_exclude_rect covers everything except a rectangle. square_noise overrides fill so that its
' buffer slices line up with output coordinates and the squares meet from row to row.
Imports viewer_core.image

Public Class noise
    ''' <summary>
    ''' Shared default: mono gray levels 13 to 26, because Random.Next excludes the upper bound. It
    ''' uses 1,000,000 bytes, which gives 250,000 pixels, and builds both buffers so that either
    ''' bitmap depth can be filled.
    ''' </summary>
    Public Shared ReadOnly default_noise As New noise(13, 27, True, 1000000, noise_surface_type.bits_24 Or noise_surface_type.bits_32)
    Private Const default_noise_ratio As Integer = 15
    ''' <summary>
    ''' Noise pixels in 4-byte order with the fourth byte 255; allocated only when bits_32 is
    ''' requested, otherwise Nothing.
    ''' </summary>
    Protected noise_buffer_4() As Byte
    ''' <summary>
    ''' Noise pixels in 3-byte order; allocated only when bits_24 is requested, otherwise Nothing.
    ''' </summary>
    Protected noise_buffer_3() As Byte
    ''' <summary>
    ''' Count of noise pixels, not bytes: buffer_bytes_length \ 4, so the 3-byte buffer holds three
    ''' times and the 4-byte buffer four times this many bytes.
    ''' </summary>
    Protected buffer_length As Integer
    ''' <summary>
    ''' One generator shared by every instance and subclass, created by the first constructor that
    ''' finds it missing; the fill methods also draw their random start offsets from it.
    ''' </summary>
    Protected Shared gen As Random

    ''' <summary>
    ''' Leaves every buffer unallocated; square_noise's constructor calls this one implicitly and
    ''' then sets buffer_length and the buffers itself.
    ''' </summary>
    Friend Sub New()

    End Sub

    ''' <summary>
    ''' Values come from gen.Next(low, high), so they run from low to high-1, and high must not be
    ''' below low. With mono, one draw goes into all three color bytes, so each pixel is gray;
    ''' otherwise each channel gets its own draw. Example: 1,000,000 bytes gives 250,000 pixels,
    ''' that is 750,000 bytes for bits_24 and 1,000,000 for bits_32.
    ''' </summary>
    Public Sub New(ByVal low As Byte, ByVal high As Byte, ByVal mono As Boolean, ByVal buffer_bytes_length As Integer, ByVal surface_type As noise_surface_type)
        Dim pos_byte As Byte
        buffer_length = buffer_bytes_length \ 4
        If (surface_type And noise_surface_type.bits_24) <> 0 Then
            ReDim noise_buffer_3(buffer_length * 3 - 1)
        End If
        If (surface_type And noise_surface_type.bits_32) <> 0 Then
            ReDim noise_buffer_4(buffer_length * 4 - 1)
        End If
        If gen Is Nothing Then gen = New Random
        If mono Then
            If (surface_type And noise_surface_type.bits_24) <> 0 Then
                Dim offset_3 = 0
                For pixel As Integer = 0 To buffer_length - 1
                    pos_byte = gen.Next(low, high)
                    noise_buffer_3(offset_3) = pos_byte
                    noise_buffer_3(offset_3 + 1) = pos_byte
                    noise_buffer_3(offset_3 + 2) = pos_byte
                    offset_3 += 3
                Next
            End If
            If (surface_type And noise_surface_type.bits_32) <> 0 Then
                Dim offset_4 = 0
                For pixel As Integer = 0 To buffer_length - 1
                    pos_byte = gen.Next(low, high)
                    noise_buffer_4(offset_4) = pos_byte
                    noise_buffer_4(offset_4 + 1) = pos_byte
                    noise_buffer_4(offset_4 + 2) = pos_byte
                    ' The fourth byte of every pixel is alpha, set opaque.
                    noise_buffer_4(offset_4 + 3) = 255
                    offset_4 += 4
                Next
            End If
        Else
            If (surface_type And noise_surface_type.bits_24) <> 0 Then
                Dim offset_3 = 0
                For pixel As Integer = 0 To buffer_length - 1
                    noise_buffer_3(offset_3) = gen.Next(low, high)
                    noise_buffer_3(offset_3 + 1) = gen.Next(low, high)
                    noise_buffer_3(offset_3 + 2) = gen.Next(low, high)
                    offset_3 += 3
                Next
            End If
            If (surface_type And noise_surface_type.bits_32) <> 0 Then
                Dim offset_4 = 0
                For pixel As Integer = 0 To buffer_length - 1
                    noise_buffer_4(offset_4) = gen.Next(low, high)
                    noise_buffer_4(offset_4 + 1) = gen.Next(low, high)
                    noise_buffer_4(offset_4 + 2) = gen.Next(low, high)
                    noise_buffer_4(offset_4 + 3) = 255
                    offset_4 += 4
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns False if the rect misses the image, if the bitmap has no pixel pointer, or if its
    ''' pixel size is neither 3 nor 4 bytes. The buffer for that depth must have been allocated by
    ''' the constructor.
    ''' </summary>
    Public Overridable Function fill(ByVal image As Bitmap, fill_rect As Rectangle) As Boolean
        Dim raw_data = common.get_native_data(image)
        Dim img_rect As New Rectangle(Point.Empty, image.Size)

        If Not fill_rect.IntersectsWith(img_rect) Then
            Return False
        Else
            ' Clipping first keeps every row's start and copy length inside the image's pixel
            ' rows.
            fill_rect.Intersect(img_rect)
        End If

        If raw_data.Scan0 = IntPtr.Zero Then Return False

        Select Case raw_data.byte_per_pixel
            Case 3
                ' Byte address of the rect's top-left pixel: row Y times Stride, plus X pixels of
                ' 3 bytes each.
                Dim line_start As IntPtr = raw_data.Scan0 + fill_rect.Y * raw_data.Stride + fill_rect.X * 3
                Dim pix_row_length As Integer = fill_rect.Width * 3
                Dim line_end As IntPtr = line_start + pix_row_length
                ' Starts at a random whole pixel so that repeated fills don't show the same grain.
                ' The pointer carries across rows, so each row continues the buffer rather than
                ' repeating the previous row.
                Dim noise_pointer As Integer = gen.Next(0, buffer_length) * 3
                Dim r_symbol_length As Integer
                Dim part_src As IntPtr

                For n As Integer = 1 To fill_rect.Height
                    part_src = line_start
                    Do While part_src.ToInt64 < line_end.ToInt64
                        ' Each copy is the smaller of what is left in the buffer and what is left
                        ' of the row. Example: with 30 bytes left in the buffer and 90 in the row,
                        ' 30 are copied, the pointer wraps, and the next pass copies the other 60.
                        r_symbol_length = Math.Min(noise_buffer_3.Count - noise_pointer,
                                                   line_end.ToInt64 - part_src.ToInt64)
                        Runtime.InteropServices.Marshal.Copy(noise_buffer_3, noise_pointer, part_src, r_symbol_length)
                        part_src += r_symbol_length
                        noise_pointer += r_symbol_length

                        ' Goes back to the buffer start once the pointer reaches the last index.
                        If noise_pointer >= noise_buffer_3.GetUpperBound(0) Then noise_pointer = 0
                    Loop

                    ' Both row bounds move down by Stride, which may include padding beyond Width
                    ' * 3.
                    line_start += raw_data.Stride
                    line_end += raw_data.Stride
                Next

                Return True
            Case 4
                Dim line_start As IntPtr = raw_data.Scan0 + fill_rect.Y * raw_data.Stride + fill_rect.X * 4
                Dim pix_row_length As Integer = fill_rect.Width * 4
                Dim line_end As IntPtr = line_start + pix_row_length
                ' As in the 3-byte case, a random whole-pixel start that then runs on across rows.
                Dim noise_pointer As Integer = gen.Next(0, buffer_length) * 4
                Dim r_symbol_length As Integer
                Dim part_src As IntPtr

                For n As Integer = 1 To fill_rect.Height
                    part_src = line_start
                    Do While part_src.ToInt64 < line_end.ToInt64
                        r_symbol_length = Math.Min(noise_buffer_4.Count - noise_pointer,
                                                   line_end.ToInt64 - part_src.ToInt64)
                        Runtime.InteropServices.Marshal.Copy(noise_buffer_4, noise_pointer, part_src, r_symbol_length)
                        part_src += r_symbol_length
                        noise_pointer += r_symbol_length

                        If noise_pointer >= noise_buffer_4.GetUpperBound(0) Then noise_pointer = 0
                    Loop

                    line_start += raw_data.Stride
                    line_end += raw_data.Stride
                Next

                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Treats the pixel memory as one byte range: it copies noise up to the start of the next clip
    ''' row, jumps over that row's clip bytes, and after the last clip row copies on to
    ''' header.length. Returns False when the clip covers the whole image, when there is no pixel
    ''' pointer, or for a pixel size other than 3 or 4.
    ''' </summary>
    Public Overridable Function print_exclude_rect(ByVal image As Bitmap, ByVal clip_rect As Rectangle) As Boolean
        Dim header As raw_bitmap = common.get_native_data(image)
        ' Only the part of the clip inside the image is kept clear, so the copies stay within the
        ' pixel data. A clip wholly outside leaves nothing clear.
        clip_rect.Intersect(New Rectangle(Point.Empty, image.Size))
        If image.Size = clip_rect.Size AndAlso clip_rect.Location = Point.Empty Then Return False

        If header.Scan0 <> IntPtr.Zero Then
            Select Case header.byte_per_pixel
                Case 3

                    Dim n As Integer = 0
                    Dim n_max_length As Integer = header.length

                    Dim noise_pointer As Integer = gen.Next(0, buffer_length) * 3

                    ' Example with 3 bytes per pixel, Stride 300 and clip (10, 2, 20, 3):
                    ' start_offset is 630, end_offset 1230 and line_size 60. Noise then goes to
                    ' bytes 0–629, 690–929, 990–1229 and from 1290 onward, because after the third
                    ' skip start_offset 1530 passes end_offset.
                    Dim start_offset As Long = clip_rect.Y * header.Stride + clip_rect.X * 3
                    Dim end_offset As Integer = (clip_rect.Bottom - 1) * header.Stride + clip_rect.X * 3
                    Dim line_size As Integer = clip_rect.Width * 3

                    Dim r_symbol_length As Integer

                    Do While n < n_max_length
                        ' The remaining buffer also caps the length, so one gap may take several
                        ' copies. n reaches start_offset only on the last of them, and that
                        ' triggers the skip.
                        r_symbol_length = Math.Min(noise_buffer_3.Count - noise_pointer, start_offset - n)
                        Runtime.InteropServices.Marshal.Copy(noise_buffer_3, noise_pointer, header.Scan0 + n, r_symbol_length)

                        n += r_symbol_length
                        noise_pointer += r_symbol_length

                        If noise_pointer >= noise_buffer_3.GetUpperBound(0) Then noise_pointer = 0

                        'skip exclude rect
                        If n >= start_offset Then
                            start_offset += header.Stride
                            n += line_size
                            ' After the last clip row, the next target becomes the end of the
                            ' data, so the rest is filled in one run, or in several if the buffer
                            ' wraps.
                            If start_offset > end_offset Then start_offset = n_max_length
                        End If
                    Loop

                    Return True
                Case 4
                    Dim n As Integer = 0
                    Dim n_max_length As Integer = header.length

                    Dim noise_pointer As Integer = gen.Next(0, buffer_length) * 4

                    Dim start_offset As Long = clip_rect.Y * header.Stride + clip_rect.X * 4
                    Dim end_offset As Integer = (clip_rect.Bottom - 1) * header.Stride + clip_rect.X * 4
                    Dim line_size As Integer = clip_rect.Width * 4

                    Dim r_symbol_length As Integer

                    Do While n < n_max_length
                        r_symbol_length = Math.Min(noise_buffer_4.Count - noise_pointer, start_offset - n)
                        Runtime.InteropServices.Marshal.Copy(noise_buffer_4, noise_pointer, header.Scan0 + n, r_symbol_length)
                        n += r_symbol_length
                        ' Here the pointer moves past the copied bytes plus a further 4 -
                        ' (r_symbol_length Mod 4); for example, 10 copied bytes move it by 12.
                        noise_pointer += r_symbol_length + (4 - r_symbol_length Mod 4)

                        If noise_pointer >= noise_buffer_4.GetUpperBound(0) Then noise_pointer = 0

                        'skip exclude rect
                        If n >= start_offset Then
                            start_offset += header.Stride
                            n += line_size
                            If start_offset > end_offset Then start_offset = n_max_length
                        End If
                    Loop


                    Return True
                Case Else
                    Return False
            End Select
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Flags that can be combined with Or; each one makes a constructor allocate and fill the
    ''' matching buffer.
    ''' </summary>
    Public Enum noise_surface_type
        bits_24 = 1
        bits_32 = 2
    End Enum
End Class

''' <summary>
''' Noise whose buffer alternates runs of plain and brightened pixels. Rows in alternating bands are
''' shifted by half a period when drawn, which gives a checkerboard of squares whose side is square.
''' </summary>
Public Class square_noise
    Inherits noise
    Private Const default_noise_ratio As Integer = 12
    ''' <summary>
    ''' Default: gray levels 14 to 25, squares 50 pixels wide scaled by the system DPI factor,
    ''' brightened by 7. It uses 100,000 bytes, which gives 25,000 pixels, and builds both depths.
    ''' </summary>
    Public Shared ReadOnly default_square_noise As New square_noise(14, 26, 50 * core.extensions._gfx.scale_to_system_dpi, 7,
                                                                    True, 100000,
                                                                    noise_surface_type.bits_24 Or
                                                                    noise_surface_type.bits_32)
    ''' <summary>
    ''' Square side in pixels; double_square is the period of the plain and bright pattern along the
    ''' buffer and the height of one row band pair.
    ''' </summary>
    Private square As Integer
    Private double_square As Integer

    ''' <summary>
    ''' No arguments go to the base, so the base's empty constructor runs and this one fills the
    ''' fields itself. sq_count counts pixels within the period. With square 3, pixels 0–3 are plain
    ''' and 4–6 bright; the count then resets to 1, and the pattern repeats as 3 plain and 3 bright.
    ''' </summary>
    Public Sub New(ByVal low As Byte, ByVal high As Byte, ByVal square_side As Integer, ByVal square_light_add As Integer,
                   Optional ByVal mono As Boolean = True, Optional ByVal buffer_bytes_length As Integer = 100000,
                   Optional ByVal surface_type As noise_surface_type = noise_surface_type.bits_24 Or
                                                                       noise_surface_type.bits_32)
        Dim pos_byte As Byte
        buffer_length = buffer_bytes_length \ 4
        square = square_side
        double_square = square * 2
        If (surface_type And noise_surface_type.bits_24) <> 0 Then
            ReDim noise_buffer_3(buffer_length * 3 - 1)
        End If
        If (surface_type And noise_surface_type.bits_32) <> 0 Then
            ReDim noise_buffer_4(buffer_length * 4 - 1)
        End If
        If gen Is Nothing Then gen = New Random
        If mono Then
            If (surface_type And noise_surface_type.bits_24) <> 0 Then
                Dim offset_3 = 0
                Dim sq_count = 0
                For pixel As Integer = 0 To buffer_length - 1
                    pos_byte = gen.Next(low, high)
                    If sq_count > double_square Then
                        sq_count = 1
                    ElseIf sq_count > square Then
                        ' The result is stored as a Byte, so high-1 plus square_light_add must fit
                        ' in 0–255; with the defaults the maximum is 32.
                        pos_byte += square_light_add
                    End If
                    noise_buffer_3(offset_3) = pos_byte
                    noise_buffer_3(offset_3 + 1) = pos_byte
                    noise_buffer_3(offset_3 + 2) = pos_byte
                    offset_3 += 3
                    sq_count += 1
                Next
            End If
            If (surface_type And noise_surface_type.bits_32) <> 0 Then
                Dim offset_4 = 0
                Dim sq_count = 0
                For pixel As Integer = 0 To buffer_length - 1
                    pos_byte = gen.Next(low, high)
                    If sq_count > double_square Then
                        sq_count = 1
                    ElseIf sq_count > square Then
                        pos_byte += square_light_add
                    End If
                    noise_buffer_4(offset_4) = pos_byte
                    noise_buffer_4(offset_4 + 1) = pos_byte
                    noise_buffer_4(offset_4 + 2) = pos_byte
                    noise_buffer_4(offset_4 + 3) = 255
                    offset_4 += 4
                    sq_count += 1
                Next
            End If
        Else
            If (surface_type And noise_surface_type.bits_24) <> 0 Then
                Dim offset_3 = 0
                Dim sq_count = 0
                ' light_add switches on after square pixels and stays on until the reset clears
                ' it, which reproduces the mono pattern with a separate draw for each channel.
                Dim light_add = 0
                For pixel As Integer = 0 To buffer_length - 1
                    If sq_count > double_square Then
                        light_add = 0
                        sq_count = 1
                    ElseIf sq_count > square Then
                        light_add = square_light_add
                    End If
                    noise_buffer_3(offset_3) = gen.Next(low, high) + light_add
                    noise_buffer_3(offset_3 + 1) = gen.Next(low, high) + light_add
                    noise_buffer_3(offset_3 + 2) = gen.Next(low, high) + light_add
                    offset_3 += 3
                    sq_count += 1
                Next
            End If
            If (surface_type And noise_surface_type.bits_32) <> 0 Then
                Dim offset_4 = 0
                Dim sq_count = 0
                Dim light_add = 0
                For pixel As Integer = 0 To buffer_length - 1
                    If sq_count > double_square Then
                        light_add = 0
                        sq_count = 1
                    ElseIf sq_count > square Then
                        light_add = square_light_add
                    End If
                    noise_buffer_4(offset_4) = gen.Next(low, high) + light_add
                    noise_buffer_4(offset_4 + 1) = gen.Next(low, high) + light_add
                    noise_buffer_4(offset_4 + 2) = gen.Next(low, high) + light_add
                    noise_buffer_4(offset_4 + 3) = 255
                    offset_4 += 4
                    sq_count += 1
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clips and copies like the base, but each row restarts at a buffer position from
    ''' get_new_start. That position matches the buffer's pattern phase to the output column and row
    ''' band, so rows don't continue from one another.
    ''' </summary>
    Public Overrides Function fill(ByVal image As Bitmap, fill_rect As Rectangle) As Boolean
        Dim raw_data = common.get_native_data(image)
        Dim img_rect As New Rectangle(Point.Empty, image.Size)

        If Not fill_rect.IntersectsWith(img_rect) Then
            Return False
        Else
            fill_rect.Intersect(img_rect)
        End If

        If raw_data.Scan0 = IntPtr.Zero Then Return False

        Select Case raw_data.byte_per_pixel
            Case 3
                Dim line_start As IntPtr = raw_data.Scan0 + fill_rect.Y * raw_data.Stride + fill_rect.X * 3
                Dim pix_row_length As Integer = fill_rect.Width * 3
                Dim line_end As IntPtr = line_start + pix_row_length
                Dim noise_pointer As Integer = 0
                Dim r_symbol_length As Integer
                Dim part_src As IntPtr
                Dim to_r_pos, to_r_n, to_r_start As Integer
                ' Column phase that centers the pattern on the rect. \ binds tighter than Mod, so
                ' this is X + 2s - ((Width \ 2) Mod 2s). Example with s=50, X=0 and Width=250: 125
                ' Mod 100 = 25, so to_r_pos is 75, and the middle column 125 maps to phase
                ' (75+125) Mod 100 = 0.
                to_r_pos = fill_rect.X + double_square - fill_rect.Width \ 2 Mod double_square
                ' Row phase built the same way from Y and Height, so the band boundaries are
                ' centered vertically too.
                to_r_n = fill_rect.Y + double_square - fill_rect.Height \ 2 Mod double_square

                For n As Integer = 1 To fill_rect.Height
                    part_src = line_start
                    to_r_start = to_r_pos
                    ' The row number passed on is n + to_r_n, with n counted from 1 in this
                    ' branch.
                    noise_pointer = get_new_start(to_r_start, n + to_r_n, 3)
                    Do While part_src.ToInt64 < line_end.ToInt64
                        r_symbol_length = Math.Min(noise_buffer_3.Count - noise_pointer,
                                                   line_end.ToInt64 - part_src.ToInt64)
                        Runtime.InteropServices.Marshal.Copy(noise_buffer_3, noise_pointer, part_src, r_symbol_length)
                        part_src += r_symbol_length
                        noise_pointer += r_symbol_length

                        ' When the buffer end is reached in the middle of a row, the column
                        ' advances by the pixels just copied and a fresh aligned start is picked.
                        ' This keeps the pattern continuous across the seam.
                        If noise_pointer >= noise_buffer_3.GetUpperBound(0) Then
                            to_r_start += r_symbol_length \ 3
                            noise_pointer = get_new_start(to_r_start, n + to_r_n, 3)
                        End If
                    Loop

                    line_start += raw_data.Stride
                    line_end += raw_data.Stride
                Next

                Return True
            Case 4
                Dim line_start As IntPtr = raw_data.Scan0 + fill_rect.Y * raw_data.Stride + fill_rect.X * 4
                Dim pix_row_length As Integer = fill_rect.Width * 4
                Dim line_end As IntPtr = line_start + pix_row_length
                Dim noise_pointer As Integer = 0
                Dim r_symbol_length As Integer
                Dim part_src As IntPtr
                Dim to_r_pos, to_r_n, to_r_start As Integer
                to_r_pos = fill_rect.X + double_square - fill_rect.Width \ 2 Mod double_square
                to_r_n = fill_rect.Y + double_square - fill_rect.Height \ 2 Mod double_square

                For n As Integer = 0 To fill_rect.Height - 1
                    part_src = line_start
                    to_r_start = to_r_pos
                    ' Here n counts from 0, and pixel_size defaults to 4.
                    noise_pointer = get_new_start(to_r_start, n + to_r_n)
                    Do While part_src.ToInt64 < line_end.ToInt64
                        r_symbol_length = Math.Min(noise_buffer_4.Count - noise_pointer,
                                                   line_end.ToInt64 - part_src.ToInt64)
                        Runtime.InteropServices.Marshal.Copy(noise_buffer_4, noise_pointer, part_src, r_symbol_length)
                        part_src += r_symbol_length
                        noise_pointer += r_symbol_length

                        If noise_pointer >= noise_buffer_4.GetUpperBound(0) Then
                            to_r_start += r_symbol_length \ 4
                            noise_pointer = get_new_start(to_r_start, n + to_r_n)
                        End If
                    Loop

                    line_start += raw_data.Stride
                    line_end += raw_data.Stride
                Next

                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Picks a random buffer pixel below buffer_length - double_square and aligns it with
    ''' quant_for. It then converts the result to a byte offset by multiplying by pixel_size, which
    ''' is 4 by default and passed as 3 for 24-bit rows.
    ''' </summary>
    Private Function get_new_start(ByVal x As Integer, ByVal y As Integer, Optional ByVal pixel_size As Integer = 4) As _
        Integer
        Dim r_pos = gen.Next(0, buffer_length - double_square)

        Return quant_for(r_pos, x, y) * pixel_size
    End Function

    ''' <summary>
    ''' Rounds r_pos down to a period start, then adds the column phase out_x Mod double_square. For
    ''' rows in the second half of each double_square band it also adds square, which swaps the
    ''' plain and bright runs. Example with s=50: r_pos 1234, out_x 130 and out_y 70 give 1200 + 50
    ''' + 30 = 1280.
    ''' </summary>
    Private Function quant_for(ByVal r_pos As Integer, ByVal out_x As Integer, ByVal out_y As Integer) As Integer
        Dim fix As Integer = 0
        If out_y Mod double_square >= square Then fix += square
        fix += out_x Mod double_square

        Return (r_pos \ double_square) * double_square + fix
    End Function
End Class
