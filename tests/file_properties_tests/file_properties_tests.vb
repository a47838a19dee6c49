Imports viewer_controls

''' <summary>
''' The properties window as MainForm opens it (Alt+Enter) for a JPEG with known EXIF tags.
''' Needs an X display (DISPLAY).
''' </summary>
Public Class file_properties_tests

    Friend Class window_host : Implements IDisposable
        Public ReadOnly form As New form_file_properties
        Public ReadOnly list As list_view_checks_file_properties
        Public ReadOnly path As String

        Public Sub New(Optional name As String = "tagged.jpg")
            ' A copy in its own folder, so nothing else is read beside it.
            Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), "file_properties_tests_" & Guid.NewGuid.ToString("N"))
            Directory.CreateDirectory(folder)
            path = IO.Path.Combine(folder, name)
            File.Copy(IO.Path.Combine(AppContext.BaseDirectory, name), path)
            form.open(viewer_core.file.from_file(path), False)
            Application.DoEvents()
            list = form.Controls.OfType(Of list_view_checks_file_properties).Single
        End Sub

        Public Function item(key As String) As list_view_checks.item
            Return list.items.Single(Function(i) i.key = key)
        End Function

        ''' <summary>
        ''' Keys of the rows the list shows now (a group holds only its shown rows).
        ''' </summary>
        Public Function shown() As List(Of String)
            Return list.items.Where(Function(i) i.group.items.Contains(i)).Select(Function(i) i.key).ToList
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            form.Close()
            Directory.Delete(IO.Path.GetDirectoryName(path), True)
        End Sub
    End Class

    <Fact>
    Public Sub tags_of_the_jpeg_land_under_their_groups()
        Using host As New window_host
            Dim model = host.item("ExifIFD.Model")
            Assert.Equal("ExifIFD", model.group.name)
            Assert.Equal("TC-100", model.value)
            Assert.Equal("400", host.item("ExifIFD.ISO").value)
            Assert.Equal("0.004", host.item("ExifIFD.ExposureTime").value)
            Assert.Equal("ISO 400", host.item("viewer_general.ISO").value)
            Assert.Equal("f/5.6", host.item("viewer_general.f_number").value)
            Assert.Equal("image/jpeg", host.item("File.MIMEType").value)
            ' The embedded thumbnail is listed as a meta-image that opens on click.
            Dim preview = host.list.items.Single(Function(i) i.group.name = "MetaImage")
            Assert.NotNull(preview.click_action)
            ' Groups named first come first: viewer_general, then File, then ExifIFD.
            Dim groups = host.list.items.OrderBy(Function(i) i.filtred_index).Select(Function(i) i.group.name).Distinct.ToList
            Assert.True(groups.IndexOf("viewer_general") < groups.IndexOf("File") AndAlso groups.IndexOf("File") < groups.IndexOf("ExifIFD"))
        End Using
    End Sub

    <Fact>
    Public Sub a_maker_other_than_nikon_or_canon_is_named_from_the_full_list()
        Using host As New window_host("fujifilm.jpg")
            Assert.Equal("FujiFilm", host.item("ExifIFD.Make").value)
        End Using
    End Sub

    <Fact>
    Public Sub filter_words_become_wildcards_and_tilde_shows_only_checked_rows()
        Using host As New window_host
            ' "image w" is filtered as "*image*w*".
            host.form.Controls.Find("filter", True).Single.Text = "image w"
            Dim shown = host.shown
            Assert.Contains("viewer_general.image_width", shown)
            Assert.Contains("ExifIFD.ImageWidth", shown)
            Assert.DoesNotContain("viewer_general.image_height", shown)
            ' Other characters are matched as typed: "[" opens no character list.
            host.form.Controls.Find("filter", True).Single.Text = "TC-1[0"
            Assert.Empty(host.shown)
            host.form.Controls.Find("filter", True).Single.Text = ""

            ' A check is kept by key in the saved settings, shared by every window.
            Dim iso = host.item("ExifIFD.ISO")
            iso.checked = True
            Try
                Assert.Contains("ExifIFD.ISO", viewer_controls_globals.settings.property_selected_checks.Cast(Of String))
                host.form.actions("show_only_checked").invoke(host.form)
                Assert.Equal({"ExifIFD.ISO"}, host.shown)
                ' The first Escape leaves the checked-only view instead of closing.
                host.form.actions("escape").invoke(host.form)
                Assert.True(host.form.Visible)
                Assert.Contains("ExifIFD.Model", host.shown)
            Finally
                iso.checked = False
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub clicking_the_embedded_thumbnail_opens_it_in_its_own_view()
        Using host As New window_host
            Dim preview = host.list.items.Single(Function(i) i.group.name = "MetaImage")
            preview.click_action.DynamicInvoke(preview)
            Dim viewer = Application.OpenForms.OfType(Of form_bitmap_view).Single
            Try
                Assert.EndsWith("tagged.jpg/" & preview.key, viewer.Text)
                Dim sw = Stopwatch.StartNew
                Do Until viewer.Controls.OfType(Of bitmap_view).Single.display_image IsNot Nothing OrElse sw.ElapsedMilliseconds > 20000
                    Application.DoEvents()
                Loop
                Assert.Equal(New Size(8, 6), viewer.Controls.OfType(Of bitmap_view).Single.display_image.size)
            Finally
                viewer.Close()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub copy_puts_group_name_and_value_lines_on_the_clipboard()
        Using host As New window_host
            host.list.selection = {host.item("ExifIFD.Model"), host.item("ExifIFD.ISO")}
            host.form.actions("copy_item").invoke(host.form)
            Assert.Equal("ExifIFD.Model = TC-100" & vbCrLf & "ExifIFD.ISO = 400" & vbCrLf, Clipboard.GetText.Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf))
        End Using
    End Sub

End Class
