''' <summary>
''' The Core settings page as the settings form holds it, over viewer_core's custom recycle bin.
''' </summary>
Public Class core_page_tests
    <Fact>
    Public Sub unchecking_the_custom_bin_turns_it_off_and_checking_turns_it_back_on()
        ' A fresh, empty folder; the non-recursive Directory.Delete in Finally needs it to stay
        ' empty.
        Dim bin = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "viewer_controls_tests_" & Guid.NewGuid.ToString("N"))).FullName
        Dim was = viewer_core.globals.settings.recycle_bin
        Dim found As String = Nothing
        Try
            ' The setting is set before the page is built, so the page opens with the box checked.
            viewer_core.globals.settings.recycle_bin = bin
            Using form As New Form, page As New viewer_controls._core With {.Dock = DockStyle.Fill}
                form.Controls.Add(page)
                form.Show()
                Application.DoEvents()
                Assert.True(page.use_custom_recycle_bin.checked)
                page.use_custom_recycle_bin.checked = False
                ' Unchecking the box alone is enough for the shell to report no custom bin.
                Assert.False(viewer_core.IOS.shell.try_get_custom_recycle_bin(found))
                page.use_custom_recycle_bin.checked = True
                Assert.True(viewer_core.IOS.shell.try_get_custom_recycle_bin(found))
                Assert.Equal(bin, found)
            End Using
        Finally
            ' The global setting is shared with other tests, so the earlier value is put back.
            viewer_core.globals.settings.recycle_bin = was
            Directory.Delete(bin)
        End Try
    End Sub
End Class
