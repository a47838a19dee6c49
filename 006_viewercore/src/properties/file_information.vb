' Holds key names for file-level properties under the "File" group.
Namespace properties
    Public Structure file_information
        Public Const group_name As String = "File"
        Public Const mime As String = "File.MIMEType"
    End Structure
End Namespace
