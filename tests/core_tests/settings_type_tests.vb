Imports Xunit

Public Class settings_type_tests

    Public Class viewer_settings : Inherits core.settings.base
        Public last_file As String = Nothing
        Public slide_show_interval As Integer = 3000
        Protected Overrides Function file_name() As String
            ' This file name differs from the one settings_tests uses, so the two tests never read
            ' each other's file.
            Return "core_tests_changed_type.settings"
        End Function
        Public Function path() As String
            ' This exposes the protected file path, so the test can write a file exactly where
            ' load reads it.
            Return settings_file_path()
        End Function
    End Class

    ''' <summary>
    ''' A file written by a version where slide_show_interval was a String.
    ''' </summary>
    <Fact>
    Public Sub a_field_whose_type_changed_keeps_its_default_and_the_rest_loads()
        Dim s As New viewer_settings
        ' The interval is stored as the String "500". Load does not convert it: the field keeps
        ' 3000 while last_file still loads.
        Dim old_file As New Dictionary(Of String, Object) From {{"last_file", "/tmp/a.jpg"}, {"slide_show_interval", "500"}}
        Assert.True(core.serialization.helper.save(old_file, s.path()))
        s.load()
        Assert.Equal("/tmp/a.jpg", s.last_file)
        Assert.Equal(3000, s.slide_show_interval)
    End Sub

End Class
