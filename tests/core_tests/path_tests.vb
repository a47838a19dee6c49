Imports Xunit
Imports core.IOF.common

Public Class path_tests

    <Fact>
    Public Sub settings_go_to_the_parent_of_the_version_folder()
        ' Both forms are checked in one run, so get_parent has to split at backslash and at slash
        ' alike, whatever system the tests run on.
        Assert.Equal("C:\Users\u\AppData\Roaming\vendor\viewer", path.get_parent("C:\Users\u\AppData\Roaming\vendor\viewer\1.0.0.0"))
        Assert.Equal("/root/.local/share/vendor/viewer", path.get_parent("/root/.local/share/vendor/viewer/1.0.0.0"))
    End Sub

    <Fact>
    Public Sub parent_of_a_drive_folder_is_the_drive_root_and_the_root_has_none()
        Assert.Equal("C:\", path.get_parent("C:\photos"))
        ' A drive root has no parent, and the result is the empty string, not Nothing.
        Assert.Equal("", path.get_parent("C:\"))
    End Sub

    <Fact>
    Public Sub extension_is_lowercased_and_ignores_dots_in_folder_names()
        ' The dot in my.photos must not count, so only the last segment is searched. The result
        ' keeps its dot and is lowercased.
        Assert.Equal(".jpg", path.get_extension("C:\my.photos\IMG_1.JPG"))
        Assert.Equal("", path.get_extension("C:\my.photos\IMG_1"))
    End Sub

    <Fact>
    Public Sub network_root_keeps_server_and_share()
        Assert.Equal("\\srv\share", path.get_root("\\srv\share\photos\a.jpg"))
        ' With empty second and third parts, only the share root is left, and here it ends with a
        ' backslash, unlike get_root above.
        Assert.Equal("\\srv\share\", path.combine_file_name("\\srv\share\photos\a.jpg", "", ""))
    End Sub

End Class
