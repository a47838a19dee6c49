''' <summary>
''' The Plugins settings page as the settings form holds it, over plug_in.common's plug-ins.
''' </summary>
Public Class plugins_page_tests

    ''' <summary>
    ''' A metadata plug-in found in this assembly once it is copied into the plugins folder.
    ''' </summary>
    Public Class sample_metadata_plugin : Implements viewer_core.plug_in.load_metadata
        ''' <summary>
        ''' Found only because its assembly is copied into the plugins folder; the name and an empty
        ''' load_metadata are all the page needs to list it.
        ''' </summary>
        Public ReadOnly Property name As String Implements viewer_core.plug_in.load_metadata.name
            Get
                Return "sample metadata"
            End Get
        End Property
        Public Function load_metadata(file_name As String) As Object Implements viewer_core.plug_in.load_metadata.load_metadata
            Return Nothing
        End Function
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    <Fact>
    Public Sub listed_plugin_is_blocked_and_unblocked_in_the_settings()
        Dim folder = viewer_core.plug_in.common.path
        Dim own = GetType(sample_metadata_plugin).Assembly.Location
        Directory.CreateDirectory(folder)
        ' The test assembly is copied into the plugins folder, overwriting any earlier copy, so
        ' refresh discovers sample_metadata_plugin.
        File.Copy(own, Path.Combine(folder, Path.GetFileName(own)), True)
        Try
            ' Clearing the block list makes the plug-in start unblocked, so its row starts
            ' checked.
            viewer_core.globals.settings.plug_in_block = Nothing
            viewer_core.plug_in.common.refresh()
            Using form As New Form, page As New viewer_controls._plugins With {.Dock = DockStyle.Fill}
                form.Controls.Add(page)
                form.Show()
                Application.DoEvents()

                Dim row = page.plugins_list_view.items.Single(Function(i) TypeOf i.content Is sample_metadata_plugin)
                Assert.True(row.checked)
                ' object_name gives the key that the block list stores for this plug-in.
                Dim key = viewer_core.plug_in.common.object_name(row.content)

                ' Setting a row to False through the list's indexer blocks the plug-in: its key
                ' joins plug_in_block and it leaves ond.load_metadata.
                page.plugins_list_view(row.index) = False
                Assert.Contains(key, viewer_core.globals.settings.plug_in_block.Cast(Of String))
                Assert.DoesNotContain(DirectCast(row.content, viewer_core.plug_in.load_metadata), viewer_core.plug_in.common.ond.load_metadata)
                viewer_core.globals.settings.save()
                ' A separate settings object loaded after save shows that the block reached the
                ' stored settings, not just memory.
                Dim stored As New viewer_core.viewer_core_settings
                stored.load()
                Assert.Contains(key, stored.plug_in_block.Cast(Of String))

                ' Setting the row back to True unblocks the plug-in and returns it to
                ' ond.load_metadata.
                page.plugins_list_view(row.index) = True
                Assert.False(viewer_core.plug_in.common.is_block(row.content))
                Assert.Contains(DirectCast(row.content, viewer_core.plug_in.load_metadata), viewer_core.plug_in.common.ond.load_metadata)
                ' Saving again writes the unblocked state to the stored settings.
                viewer_core.globals.settings.save()
            End Using
        Finally
            ' After the copied assembly is gone, refresh rebuilds the plug-in lists without it.
            Directory.Delete(folder, True)
            viewer_core.plug_in.common.refresh()
        End Try
    End Sub

End Class
