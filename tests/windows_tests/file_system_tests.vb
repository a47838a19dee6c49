Imports Xunit
Imports core.IOF

''' <summary>
''' The file calls of core (kernel32 FindFirstFile / GetFileAttributesEx under Mono, through the
''' Win32 stand-in) on files and folders made here.
''' </summary>
Public Class file_system_tests : Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own folder under the temp path, named with a hyphen-free GUID so
    ''' runs do not share files; the space in the name means every path tested here contains a
    ''' space.
    ''' </summary>
    Private ReadOnly folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "windows_tests " & Guid.NewGuid().ToString("N"))

    ''' <summary>
    ''' xUnit builds a new instance for each Fact, so this fixture is recreated per test: two
    ''' folders and three files, where the names starting with a dot are the ones the listing tests
    ''' expect to be left out.
    ''' </summary>
    Public Sub New()
        IO.Directory.CreateDirectory(IO.Path.Combine(folder, "sub folder"))
        IO.Directory.CreateDirectory(IO.Path.Combine(folder, ".hidden folder"))
        IO.File.WriteAllText(IO.Path.Combine(folder, "a picture.jpg"), "12345")
        IO.File.WriteAllText(IO.Path.Combine(folder, "notes.txt"), "")
        IO.File.WriteAllText(IO.Path.Combine(folder, ".hidden.jpg"), "")
    End Sub

    ''' <summary>
    ''' Runs after each test; the recursive delete removes the fixture folder with everything still
    ''' in it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        IO.Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub exists_tells_files_from_folders_and_missing_names()
        Assert.True(common.file.exists(IO.Path.Combine(folder, "a picture.jpg")))
        Assert.False(common.file.exists(IO.Path.Combine(folder, "sub folder")))
        Assert.False(common.file.exists(IO.Path.Combine(folder, "missing.jpg")))
        Assert.True(common.directory.exists(IO.Path.Combine(folder, "sub folder")))
    End Sub

    <Fact>
    Public Sub attributes_give_size_and_write_time_of_the_file()
        Dim name As String = IO.Path.Combine(folder, "a picture.jpg")
        Dim data As common.WIN32_FILE_ATTRIBUTE_DATA
        Assert.True(common.file.try_get_attributes(name, data))
        ' "12345" is five bytes, so the 64-bit size splits into a high word of 0 and a low word of
        ' 5.
        Assert.Equal(0, data.fileSizeHigh)
        Assert.Equal(5, data.fileSizeLow)
        ' Masking the attributes with the directory flag must give zero for a plain file.
        Assert.Equal(0UI, data.fileAttributes And common.FILE_ATTRIBUTE.FILE_ATTRIBUTE_DIRECTORY)
        ' The converted write time must agree with the framework's own value to within one second.
        Assert.Equal(IO.File.GetLastWriteTime(name), data.LastWriteTime.to_date(), TimeSpan.FromSeconds(1))
    End Sub

    <Fact>
    Public Sub listing_splits_files_and_folders_and_skips_hidden_ones()
        Dim files = common.to_string_list(common.file.get_list(folder))
        ' Backslashes become slashes before the name is taken, so the check holds whichever
        ' separator the returned paths use; sorting makes the listing order irrelevant.
        Assert.Equal({"a picture.jpg", "notes.txt"}, files.Select(Function(f) IO.Path.GetFileName(f.Replace("\", "/"))).OrderBy(Function(f) f).ToArray())
        Dim folders = common.directory.get_list(folder)
        ' file_name may carry trailing NUL characters, so they are trimmed before comparing.
        Assert.Equal({"sub folder"}, folders.Select(Function(f) f.file_name.TrimEnd(ChrW(0))).ToArray())
        ' With True as the third argument the count is 3, meaning ".hidden.jpg" is listed along
        ' with the two plain files.
        Assert.Equal(3, common.file.get_list(folder, "*.*", True).Count)
    End Sub

    <Fact>
    Public Sub listing_matches_the_pattern()
        ' The upper-case pattern still matches "a picture.jpg" while ".hidden.jpg" stays out, so
        ' matching ignores case and hidden files are still skipped.
        Dim jpegs = common.file.get_list(folder, "*.JPG")
        Assert.Equal({"a picture.jpg"}, jpegs.Select(Function(f) f.file_name.TrimEnd(ChrW(0))).ToArray())
    End Sub

End Class
