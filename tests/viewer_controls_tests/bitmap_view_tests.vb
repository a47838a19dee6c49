' The two classes share one display and viewer_core's settings: they run one after the other.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The view as MainForm holds it: docked in a shown form, opening a file it loads itself.
''' </summary>
Public Class bitmap_view_tests

    ''' <summary>
    ''' Hosts the view the way a main window would: a 300x200 form with the view docked to fill it,
    ''' and the test bitmap written to a temporary PNG that the view opens itself.
    ''' </summary>
    Friend Class view_host : Implements IDisposable
        Public ReadOnly form As New Form With {.ClientSize = New Size(300, 200)}
        Public ReadOnly view As New viewer_controls.bitmap_view With {.Dock = DockStyle.Fill}
        Public ReadOnly path As String

        Public Sub New(image As Bitmap)
            ' The GUID in the name gives every host its own file, so hosts never overwrite each
            ' other's picture.
            path = IO.Path.Combine(IO.Path.GetTempPath(), "viewer_controls_tests_" & Guid.NewGuid.ToString("N") & ".png")
            image.Save(path, Imaging.ImageFormat.Png)
            form.Controls.Add(view)
            ' The form is shown before open, so the docked view has been laid out at its final
            ' size when the file arrives.
            form.Show()
            view.open(viewer_core.file.from_file(path), True, False)
        End Sub

        ''' <summary>
        ''' Polls the condition, calling DoEvents so the form's queued messages run while the file
        ''' loads, and sleeping 10 ms between polls. After 20 s it returns False instead of
        ''' throwing, so callers wrap it in Assert.True.
        ''' </summary>
        Public Function wait(condition As Func(Of Boolean)) As Boolean
            Dim sw = Stopwatch.StartNew
            Do Until condition()
                If sw.ElapsedMilliseconds > 20000 Then Return False
                Application.DoEvents()
                Threading.Thread.Sleep(10)
            Loop
            Return True
        End Function

        ''' <summary>
        ''' Disposing the form also disposes the docked view; only then is the temporary PNG
        ''' deleted.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            form.Dispose()
            File.Delete(path)
        End Sub
    End Class

    ''' <summary>
    ''' Copies the image into an array indexed (x, y), so two images can be compared pixel by pixel
    ''' with a single Assert.Equal.
    ''' </summary>
    Private Shared Function pixels(img As viewer_core.image.universal) As Color(,)
        Dim bmp = img.Bitmap()
        Dim r(bmp.Width - 1, bmp.Height - 1) As Color
        For x = 0 To bmp.Width - 1
            For y = 0 To bmp.Height - 1
                r(x, y) = bmp.GetPixel(x, y)
            Next
        Next
        Return r
    End Function

    <Fact>
    Public Sub opened_file_is_fitted_then_shown_at_its_scale_and_zoomed()
        Using bmp As New Bitmap(400, 300)
            Using g = Graphics.FromImage(bmp) : g.Clear(Color.SteelBlue) : End Using
            Using host As New view_host(bmp)
                Dim v = host.view
                ' Waiting for width 400 means the full picture has been decoded, not just any
                ' first image.
                Assert.True(host.wait(Function() v.display_image IsNot Nothing AndAlso v.display_image.width = 400))

                ' Fitted: the picture at that scale fills its place along one side and fits the other.
                Dim fitted = v.image_scale
                ' A 400x300 picture cannot fit a 300x200 form at 1:1, so the fitted scale must be
                ' below 1.
                Assert.True(fitted < 1)
                Dim need = v.get_min_control_size_with_scale(fitted), box = v.image_box.Size
                ' A one-pixel tolerance absorbs rounding: the picture may not overflow either
                ' side, and it must fill at least one of them.
                Assert.True(need.Width <= box.Width + 1 AndAlso need.Height <= box.Height + 1)
                Assert.True(Math.Abs(need.Width - box.Width) <= 1 OrElse Math.Abs(need.Height - box.Height) <= 1)

                ' Turning auto_scale off puts the scale back at exactly 1.0.
                v.auto_scale = False
                Assert.Equal(1.0F, v.image_scale)
                v.zoom_up()
                ' The zoom steps multiply and divide by 1.25: 1.0 up gives 1.25, and two steps
                ' down give 1.25 / 1.25 / 1.25 = 0.8.
                Assert.Equal(1.25, CDbl(v.image_scale), 3)
                v.zoom_down()
                v.zoom_down()
                Assert.Equal(0.8, CDbl(v.image_scale), 3)
                ' Zooming by hand leaves auto_scale off.
                Assert.False(v.auto_scale)

                v.auto_scale = True
                ' The form size has not changed, so turning auto_scale back on gives exactly the
                ' earlier fitted scale.
                Assert.Equal(fitted, v.image_scale)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub turning_right_twice_and_left_twice_gives_the_first_pixels()
        Using bmp As New Bitmap(40, 20)
            Using g = Graphics.FromImage(bmp)
                g.Clear(Color.White)
                ' A red block in the top-left corner and a green one in the bottom-right, so any
                ' wrong turn or flip moves them.
                g.FillRectangle(Brushes.Red, 0, 0, 10, 5)
                g.FillRectangle(Brushes.Green, 30, 15, 10, 5)
            End Using
            Using host As New view_host(bmp)
                Dim v = host.view
                Assert.True(host.wait(Function() v.display_image IsNot Nothing AndAlso v.display_image.width = 40))
                Dim first = pixels(v.display_image)

                v.rotate_right()
                ' A right turn of 40x20 gives 20x40, and the red top-left corner lands at the
                ' top-right pixel (19, 0).
                Assert.Equal(New Size(20, 40), v.display_image.size)
                Assert.Equal(Color.Red.ToArgb, v.display_image.Bitmap.GetPixel(19, 0).ToArgb)
                v.rotate_right()
                v.rotate_left()
                v.rotate_left()

                ' Two right turns and two left turns cancel out, and every pixel must match the
                ' first decode exactly.
                Assert.Equal(first, pixels(v.display_image))
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Noise fills the target around the picture's place; only the part of that place inside the
    ''' target stays clear.
    ''' </summary>
    <Fact>
    Public Sub noise_fills_around_a_place_that_reaches_past_the_target()
        Using bmp As New Bitmap(20, 20, Imaging.PixelFormat.Format32bppRgb)
            Using g = Graphics.FromImage(bmp) : g.Clear(Color.Magenta) : End Using
            ' The place (-5, -5, 10, 10) covers only pixels 0 to 4 of the 20x20 target. Pixel (2,
            ' 2) lies inside it and keeps its magenta; pixel (10, 10) lies outside and must have
            ' been painted.
            Assert.True(viewer_controls.noise.default_noise.print_exclude_rect(bmp, New Rectangle(-5, -5, 10, 10)))
            Assert.Equal(Color.Magenta.ToArgb, bmp.GetPixel(2, 2).ToArgb)
            Assert.NotEqual(Color.Magenta.ToArgb, bmp.GetPixel(10, 10).ToArgb)
        End Using
    End Sub

End Class
