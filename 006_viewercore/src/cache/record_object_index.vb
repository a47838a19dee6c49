' Numbers three slots from 0 to 2. maximum_index is an alias equal to image_thumbnail, the highest
' slot.
Namespace cache
Public Enum record_object_index As UInt16
    important_props
    properties
    image_thumbnail

    maximum_index = image_thumbnail
End Enum
End Namespace
