Imports Xunit

Public Class settings_tests

    Public Class sample_settings : Inherits core.settings.base
        Public last_file As String = Nothing
        Public slide_show_interval As Integer = 3000
        ''' <summary>
        ''' Both instances use this name, so r reads back the file that s writes.
        ''' </summary>
        Protected Overrides Function file_name() As String
            Return "core_tests.settings"
        End Function
    End Class

    <Fact>
    Public Sub saved_fields_are_loaded_back()
        Dim s As New sample_settings With {.last_file = "/tmp/a b.jpg", .slide_show_interval = 500}
        s.save()
        ' r starts from the defaults, Nothing and 3000, so equal values after load can only come
        ' from the saved file.
        Dim r As New sample_settings
        r.load()
        Assert.Equal("/tmp/a b.jpg", r.last_file)
        Assert.Equal(500, r.slide_show_interval)
    End Sub

End Class
