''' <summary>
''' viewer_thumbnail_provider as Explorer drives it: a path through IInitializeWithFile, then
''' IThumbnailProvider.GetThumbnail, and the HBITMAP read back as Image.FromHbitmap does.
''' </summary>
Public Class thumbnail_tests

    Private Shared Function thumbnail(path As String, size As UInteger) As Bitmap
        Dim provider As New viewer_core.explorer.viewer_thumbnail_provider()
        provider.Initialize(path, 0)
        Dim hbmp As IntPtr
        provider.GetThumbnail(size, hbmp, Nothing)
        Return Image.FromHbitmap(hbmp)
    End Function

    ''' <summary>
    ''' A JPEG of one color with a yellow 10x10 block in its top-left corner.
    ''' </summary>
    Private Shared Function write_jpeg(width As Integer, height As Integer, color As Color) As String
        Dim folder = Path.Combine(Path.GetTempPath(), "thumbnail_tests_" & Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        Dim file_name = Path.Combine(folder, "picture.jpg")
        Using bmp As New Bitmap(width, height, Imaging.PixelFormat.Format24bppRgb)
            Using g = Graphics.FromImage(bmp)
                g.Clear(color)
                g.FillRectangle(Brushes.Yellow, 0, 0, 10, 10)
            End Using
            bmp.Save(file_name, Imaging.ImageFormat.Jpeg)
        End Using
        Return file_name
    End Function

    Private Shared Function near(a As Color, b As Color) As Boolean
        Return Math.Abs(CInt(a.R) - b.R) < 40 AndAlso Math.Abs(CInt(a.G) - b.G) < 40 AndAlso Math.Abs(CInt(a.B) - b.B) < 40
    End Function

    <Fact>
    Public Sub portrait_jpeg_is_enlarged_by_a_whole_factor_and_centred_on_a_square()
        ' 30x50 in a 100 box: twice (60x100), on a 100x100 square from x = 20; no caption below 128.
        Using bmp = thumbnail(write_jpeg(30, 50, Color.Green), 100)
            Assert.Equal(New Size(100, 100), bmp.Size)
            Assert.True(near(bmp.GetPixel(25, 5), Color.Yellow))
            Assert.True(near(bmp.GetPixel(50, 60), Color.Green))
            Assert.False(near(bmp.GetPixel(10, 60), Color.Green))
            Assert.False(near(bmp.GetPixel(90, 60), Color.Green))
        End Using
    End Sub

    <Fact>
    Public Sub caption_strip_is_drawn_below_the_picture()
        Dim settings = viewer_core.globals.settings
        Dim was = {settings.info_image_overlay, settings.type_image_overlay}
        settings.info_image_overlay = True
        settings.type_image_overlay = True
        Try
            ' 60x40 in a 256 box: four times (240x160), the caption strip added below it.
            Using bmp = thumbnail(write_jpeg(60, 40, Color.Blue), 256)
                Assert.Equal(240, bmp.Width)
                Assert.InRange(bmp.Height, 165, 200)
                Assert.True(near(bmp.GetPixel(120, 158), Color.Blue))
                Assert.True(near(bmp.GetPixel(200, bmp.Height - 2), Color.FromArgb(33, 33, 33)))
                Assert.True(Enumerable.Range(0, 100).Any(Function(x) bmp.GetPixel(x, 160 + (bmp.Height - 160) \ 2).GetBrightness > 0.8))
            End Using
        Finally
            settings.info_image_overlay = was(0)
            settings.type_image_overlay = was(1)
        End Try
    End Sub

    <Fact>
    Public Sub missing_file_fails_the_call()
        Dim provider As New viewer_core.explorer.viewer_thumbnail_provider()
        provider.Initialize(Path.Combine(Path.GetTempPath(), "thumbnail_tests_missing.jpg"), 0)
        Assert.ThrowsAny(Of Exception)(Sub() provider.GetThumbnail(256, IntPtr.Zero, Nothing))
    End Sub

    ''' <summary>
    ''' /embedding: the class factory is registered and the message loop ends when GetMessage
    ''' reports WM_QUIT, and the server is then stopped.
    ''' </summary>
    <Fact>
    Public Sub com_server_returns_when_the_message_loop_ends()
        viewer_core.COM.common.start_exe_com_server(True)
        Assert.False(viewer_core.COM.common.is_server_run)
    End Sub
End Class
