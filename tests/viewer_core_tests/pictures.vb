''' <summary>
''' Folders of small pictures written for the tests.
''' </summary>
Friend Module pictures
    Friend Function new_folder() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "viewer_core_tests_" & Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' A picture of one color with a black pixel at (0, 0), saved in the format of its extension.
    ''' </summary>
    Friend Function write_picture(folder As String, name As String, width As Integer, height As Integer, color As Color) As String
        Dim file_name = Path.Combine(folder, name)
        Using bmp As New Bitmap(width, height, Imaging.PixelFormat.Format24bppRgb)
            Using g = Graphics.FromImage(bmp)
                g.Clear(color)
            End Using
            bmp.SetPixel(0, 0, Color.Black)
            Dim format As Imaging.ImageFormat = Imaging.ImageFormat.Png
            Select Case Path.GetExtension(name).ToLower
                Case ".jpg" : format = Imaging.ImageFormat.Jpeg
                Case ".bmp" : format = Imaging.ImageFormat.Bmp
            End Select
            bmp.Save(file_name, format)
        End Using
        Return file_name
    End Function

    ''' <summary>
    ''' Puts an EXIF block (APP1) with Make and Orientation right after the JPEG start marker.
    ''' </summary>
    Friend Sub add_exif(jpeg As String, make As String, orientation As UShort)
        Dim make_bytes = Text.Encoding.ASCII.GetBytes(make & ChrW(0))
        Dim tiff As New MemoryStream
        Using w As New BinaryWriter(tiff)
            w.Write(Text.Encoding.ASCII.GetBytes("II")) : w.Write(CUShort(42)) : w.Write(8UI)
            w.Write(CUShort(2))
            ' Make: ASCII, its text after the directory.
            w.Write(CUShort(&H10F)) : w.Write(CUShort(2)) : w.Write(CUInt(make_bytes.Length)) : w.Write(CUInt(8 + 2 + 2 * 12 + 4))
            ' Orientation: SHORT.
            w.Write(CUShort(&H112)) : w.Write(CUShort(3)) : w.Write(1UI) : w.Write(CUInt(orientation))
            w.Write(0UI)
            w.Write(make_bytes)
        End Using
        Dim body = tiff.ToArray()
        Dim header = Text.Encoding.ASCII.GetBytes("Exif" & ChrW(0) & ChrW(0))
        Dim length = 2 + header.Length + body.Length
        Dim data = File.ReadAllBytes(jpeg)
        Using output As New FileStream(jpeg, FileMode.Create)
            output.Write(data, 0, 2)
            output.Write({&HFF, &HE1, CByte(length >> 8), CByte(length And &HFF)}, 0, 4)
            output.Write(header, 0, header.Length)
            output.Write(body, 0, body.Length)
            output.Write(data, 2, data.Length - 2)
        End Using
    End Sub
End Module
