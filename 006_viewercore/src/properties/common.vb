' Holds lists of property keys for the viewer and helpers that write values into a property
' dictionary while reporting whether anything actually changed.
Namespace properties
Public Module common
    ''' <summary>
    ''' These keys are also appended to the end of IMPOTRTANT_TAGS.
    ''' </summary>
    Public VIEWER_SHOWD_EXIF() As String =
        {"viewer_general.create_date",
         "viewer_general.model",
         "viewer_general.lens",
         "viewer_general.exposure_program",
         "viewer_general.focal_length",
         "viewer_general.shutter_speed",
         "viewer_general.f_number",
         "viewer_general.ISO"}
    '重要項目
    Public IMPOTRTANT_TAGS() As String = New String() {
        "viewer_general.image_width", "viewer_general.image_height", "viewer_general.orientation", "$viewer_general.review_code",
        "viewer_general.embeded_images", "File.MIMEType", "ExifIFD.Model"}.Concat(VIEWER_SHOWD_EXIF).ToArray

    ''' <summary>
    ''' Returns False only when the key already holds an equal value, leaving the dictionary
    ''' untouched; otherwise it inserts or overwrites and returns True.
    ''' </summary>
    Public Function add_item(ByVal props As Dictionary(Of String, String), ByVal key As String, ByVal value As String) As Boolean
        Dim old_value As String = Nothing
        If props.TryGetValue(key, old_value) AndAlso old_value = value Then
            Return False
        Else
            props(key) = value
            Return True
        End If
    End Function

    ''' <summary>
    ''' Pairs are matched by index, and the result is True if any pair changed. For example, A
    ''' unchanged then B new gives True.
    ''' </summary>
    Public Function add_item(ByVal props As Dictionary(Of String, String), ByVal key() As String, ByVal value() As String) As Boolean
        Dim ret As Boolean = False
        For i As Integer = 0 To key.Count - 1
            If Not ret Then
                ret = add_item(props, key(i), value(i))
            Else
                ' Once a change is found, later pairs are assigned without comparing.
                props(key(i)) = value(i)
            End If
        Next
        Return ret
    End Function
End Module
End Namespace
