Public Class gfl_plugin_tests

    Private Shared ReadOnly folder As String = IO.Path.GetDirectoryName(GetType(gfl_plugin_tests).Assembly.Location)

    Private Shared Function gfl() As viewer_core.plug_in.load_image
        Return viewer_core.plug_in.common.all.load_image.Single(Function(p) p.name = "GFL")
    End Function

    <Fact>
    Public Sub plugins_folder_gives_gfl_with_the_library_formats()
        Dim plugin = gfl()
        Assert.Equal(IO.Path.Combine(folder, "plugins", "plugingfl.dll"), plugin.GetType.Assembly.Location)
        Assert.Subset(New HashSet(Of String)(plugin.file_extensions), New HashSet(Of String) From {"jpg", "jfif", "png", "tif", "emf", "wmf"})
        Assert.Equal("Built-in WMF Codec", plugin.file_extensions_names()("wmf"))
        Assert.Contains(plugin, viewer_core.plug_in.common.get_load_images("wmf"))
    End Sub

    <Fact>
    Public Sub a_metafile_is_decoded_up_to_the_wpf_step()
        ' The library renders the metafile; building the WPF BitmapSource from it is what fails here.
        Dim ex = Assert.Throws(Of NotSupportedException)(Function() gfl().load_image(IO.Path.Combine(folder, "red_square.wmf")))
        Assert.Equal("WPF imaging is not available.", ex.Message)
    End Sub

    <Fact>
    Public Sub a_file_the_library_cannot_read_gives_nothing()
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "plugin_gfl_tests_text.wmf")
        IO.File.WriteAllText(path, "not a picture")
        Assert.Null(gfl().load_image(path))
    End Sub

    <Fact>
    Public Sub a_file_only_the_plugin_lists_opens_through_the_fallback()
        ' A PNG under .emf: the viewer has no decoder of its own for .emf, so the plug-in goes first,
        ' refuses at the WPF step, and System.Drawing (GDI+) opens it.
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "plugin_gfl_tests_png.emf")
        Using b As New Bitmap(3, 2)
            b.Save(path, Imaging.ImageFormat.Png)
        End Using
        Assert.DoesNotContain("emf", viewer_core.formats.common.images_extensions_without_plugin)
        Dim f = viewer_core.file.from_file(path)
        Assert.True(f.load(viewer_core.file.load_options.without_hd))
        Assert.StartsWith("GDI+", f.properties("viewer_load.method"))
    End Sub

End Class
