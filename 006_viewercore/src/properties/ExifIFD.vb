Namespace properties
    ''' <summary>
    ''' Keys are the group name, a dot and the tag, e.g. ExifIFD.ISO. Lookups must match these
    ''' strings exactly.
    ''' </summary>
    Public Structure ExifIFD
        ''' <summary>
        ''' Holds only string constants naming metadata keys, each built from the group prefix
        ''' below, a dot and a tag name, so callers share one spelling for every lookup.
        ''' </summary>
        Public Const group_exif As String = "ExifIFD"
        Public Const image_width As String = "ExifIFD.ImageWidth"
        Public Const image_height As String = "ExifIFD.ImageHeight"
        Public Const orientation As String = "ExifIFD.Orientation"
        ''' <summary>
        ''' Lookups use the value ExifIFD.ExposureProgram, whose spelling differs from this member's
        ''' name.
        ''' </summary>
        Public Const exposure_programm As String = "ExifIFD.ExposureProgram"
        Public Const focal_length As String = "ExifIFD.FocalLength"
        Public Const f_number As String = "ExifIFD.FNumber"
        Public Const exposure_time As String = "ExifIFD.ExposureTime"
        Public Const iso As String = "ExifIFD.ISO"
        Public Const create_date As String = "ExifIFD.CreateDate"
        Public Const lens_make As String = "ExifIFD.LensMake"
        Public Const lens_model As String = "ExifIFD.LensModel"
        ''' <summary>
        ''' Make and Model also carry the ExifIFD prefix, like the lens and exposure keys.
        ''' </summary>
        Public Const make As String = "ExifIFD.Make"
        Public Const exposure_compensation As String = "ExifIFD.ExposureCompensation"
        Public Const model As String = "ExifIFD.Model"

    End Structure
End Namespace
