Imports Xunit

Public Class resources_tests

    <Fact>
    Public Sub missing_text_falls_back_to_its_key_which_works_as_a_format()
        ' No resource holds this key, so get_text returns the key unchanged, and its placeholders
        ' still work with String.Format.
        Dim key As String = "core_tests {0} of {1}"
        Assert.Equal(key, core.globals.resources.get_text(key))
        Assert.Equal("core_tests 1 of 10", String.Format(core.globals.resources.get_text(key), 1, 10))
    End Sub

End Class
