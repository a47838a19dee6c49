''' <summary>
''' Quality of extensions._gfx.resample.
''' </summary>
Public Enum bitmap_resample_quality
    HighQuality
End Enum
