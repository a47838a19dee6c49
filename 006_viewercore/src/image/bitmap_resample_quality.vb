' Lists bitmap resampling quality choices, with Standart as the zero default.
Namespace image
    Public Enum bitmap_resample_quality
        Standart
        HighSpeed
        HighQuality
        NearestNeighbor
    End Enum
End Namespace
