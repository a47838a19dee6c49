' Picks JPEG or RAW input, with JPEG as the zero default.
Namespace properties
    Public Enum file_type
        JPEG
        RAW
    End Enum
End Namespace
