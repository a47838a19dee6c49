Imports Xunit

''' <summary>
''' viewer_core classes that hold WPF types (PresentationCore stand-in) and call the shell's file
''' operation (shell32 SHFileOperation through the Win32 stand-in).
''' </summary>
Public Class viewer_core_tests

    <Fact>
    Public Sub universal_with_a_wpf_field_takes_a_gdi_bitmap()
        ' The 4 by 3 GDI bitmap's dimensions must come back unchanged through universal's size.
        Using bmp As New Bitmap(4, 3)
            Dim picture As New viewer_core.image.universal(bmp)
            Assert.Equal(New Size(4, 3), picture.size)
        End Using
    End Sub

    <Fact>
    Public Sub shell_copy_then_move_then_delete_listed_files()
        ' A unique temp folder per run, removed in the Finally block even when an assertion fails.
        Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "windows_tests " & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(folder)
        Try
            Dim source As String = IO.Path.Combine(folder, "a picture.jpg")
            IO.File.WriteAllText(source, "12345")
            Dim copied As String = IO.Path.Combine(folder, "copy of it.jpg")
            Dim moved As String = IO.Path.Combine(folder, "moved.jpg")
            ' Sources and targets are passed as parallel arrays, one target per source; each call
            ' returns True on success.
            Assert.True(viewer_core.IOS.shell.copy({source}, {copied}, False))
            Assert.Equal("12345", IO.File.ReadAllText(copied))
            Assert.True(viewer_core.IOS.shell.move({copied}, {moved}, False))
            ' The copy is gone after the move, so move removed its source rather than copying it.
            Assert.False(IO.File.Exists(copied))
            ' Both remaining files are deleted in one call; an empty folder afterwards shows each
            ' was removed.
            Assert.True(viewer_core.IOS.shell.delete({moved, source}))
            Assert.Empty(IO.Directory.GetFiles(folder))
        Finally
            IO.Directory.Delete(folder, True)
        End Try
    End Sub

End Class
