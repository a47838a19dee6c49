' Decodes bytes in place with an XOR keystream seeded from a shutter count and serial number, and
' looks up lens names in a dictionary loaded from an embedded resource.
Namespace properties.exif
Friend Module nikon
    Public Sub ncrypt(ByRef pData() As Byte, ByVal start_index As Integer, ByVal shutter_count As UInt32, ByVal serial_number As UInt32)

        ' Key tables: 2 rows of 256 bytes each.
        Static keys(,) As Byte = New Byte(1, 255) {}
        Dim ci As Byte, cj As Byte, ck As Byte, cl As Byte
        ci = 0
        For i As Integer = 0 To 3
            ' Folds the count's four bytes together by XOR; for example, 0x01020304 gives 4.
            ci = CByte(ci Xor ((shutter_count >> (i * 8)) And 255UL))
        Next
        cj = keys(0, CInt(serial_number And 255UL))
        ck = keys(1, ci)
        cl = &H60
        For o As Integer = start_index To pData.Length - 1
            ' Each step adds cj times cl to ck modulo 256, so applying the same stream twice
            ' restores the data.
            ck = CByte((CLng(ck) + CInt(cj) * cl) And 255L)
            cl = CByte((cl + 1UL) And 255UL)
            pData(o) = pData(o) Xor ck
        Next
    End Sub

    Public Function try_get_lens_by_code(ByVal code As String, ByRef result As String) As Boolean
        If String.IsNullOrEmpty(code) Then Return False
        ' Static, so the resource is deserialized only on the first call with a non-empty code.
        Static dic As Dictionary(Of String, String) = CType(core.serialization.helper.get_object(My.Resources.nikon_lens), Dictionary(Of String, String))

        Return dic.TryGetValue(code, result)
    End Function

End Module
End Namespace
