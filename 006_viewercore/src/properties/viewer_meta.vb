' Defines the string keys for viewer properties in two groups: general view data and load details.
' Each key is a group name, a dot and a field name, joined by constant concatenation at compile
' time. Renaming a group constant therefore changes every key built from it. Some member names
' differ from the text of their keys, so callers should rely on the constant rather than retype
' the string.
Namespace properties
    Public Structure viewer_meta
        Public Const group_view As String = "viewer_general"
        ''' <summary>
        ''' For example, model resolves to "viewer_general.model".
        ''' </summary>
        Public Const model As String = group_view & ".model"
        Public Const lens As String = group_view & ".lens"
        Public Const focal_length As String = group_view & ".focal_length"
        Public Const exposure_program As String = group_view & ".exposure_program"
        Public Const f_number As String = group_view & ".f_number"
        Public Const shutter_speed As String = group_view & ".shutter_speed"
        Public Const ISO As String = group_view & ".ISO"
        ''' <summary>
        ''' The key text is "image_width", not the member name width. The same holds for height.
        ''' </summary>
        Public Const width As String = group_view & ".image_width"
        Public Const height As String = group_view & ".image_height"
        ''' <summary>
        ''' The key text ends in ".orientation", unlike the member name.
        ''' </summary>
        Public Const orintaton As String = group_view & ".orientation"
        Public Const jpg_max_width As String = group_view & ".jpg_max_width"
        Public Const jpg_max_height As String = group_view & ".jpg_max_height"
        Public Const embeded_images As String = group_view & ".embeded_images"
        Public Const refresh_metadata As String = group_view & ".refresh_metadata"
        Public Const modify_date As String = group_view & ".modify_date"
        Public Const create_date As String = group_view & ".create_date"
        Public Const thumbnail As String = group_view & ".thumbnail"
        Public Const cached As String = group_view & ".cached"


        Public Const group_load As String = "viewer_load"
        ''' <summary>
        ''' This resolves to "viewer_load.method"; the "_max" exists only in the member name.
        ''' </summary>
        Public Const load_method_max As String = group_load & ".method"
        Public Const load_method_preview_hd As String = group_load & ".method_preview"
        Public Const load_method_thumbnail As String = group_load & ".method_thumbnail"
        Public Const load_method_meta As String = group_load & ".method_metadata"
        ''' <summary>
        ''' Casing is kept exactly, e.g. "viewer_load.codec_Author".
        ''' </summary>
        Public Const codec_author As String = group_load & ".codec_Author"
        Public Const codec_ContainerFormat As String = group_load & ".codec_ContainerFormat"
        Public Const codec_DeviceManufacturer As String = group_load & ".codec_DeviceManufacturer"
        Public Const codec_DeviceModels As String = group_load & ".codec_DeviceModels"
        Public Const codec_FileExtensions As String = group_load & ".codec_FileExtensions"
        Public Const codec_FriendlyName As String = group_load & ".codec_FriendlyName"
        Public Const codec_MimeTypes As String = group_load & ".codec_MimeTypes"
        Public Const codec_SpecificationVersion As String = group_load & ".codec_SpecificationVersion"

        ''' <summary>
        ''' The leading "$" gives "$viewer_general.review_code", so unlike the other view keys it
        ''' does not begin with "viewer_general.". A prefix match on that text will not include it.
        ''' </summary>
        Public Const review_code As String = "$" & group_view & ".review_code"

    End Structure
End Namespace
