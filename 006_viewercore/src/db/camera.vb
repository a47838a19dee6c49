' Keeps per-camera property profiles in a nested dictionary keyed by MIME type, then camera model,
' then entry key, built from an embedded resource. An entry key of the form "property<=>value" is
' a conditional rule. When a file's property has that value, the entry's value, a CrLf-separated
' list of "name<=>value" pairs, is written into the file's properties. Any other entry is copied
' to the properties as is. The set_corrections overloads build such rules for a file's MIME type
' and ExifIFD.Model, creating missing levels along the way.
Imports core.serialization
Imports viewer_core.contract

Namespace db
Friend Module camera
	Friend Const corrector_separator As String = "<=>"
	Friend Const corrector_tag_separator As String = vbCrLf
	''' <summary>
	''' A shared in-memory map. print_value and the set_corrections overloads change it in place.
	''' </summary>
	Friend camera_profiles As Dictionary(Of String, Dictionary(Of String, Dictionary(Of String, String))) = init()
	Private Function init() As Dictionary(Of String, Dictionary(Of String, Dictionary(Of String, String)))
		Return helper.get_object(My.Resources.Resources.camera_db)
	End Function

	Friend Sub print_value(mime_type As String, camera_name As String, property_name As String, value As String)
		' Creates the MIME and camera levels if they are missing, then overwrites the property.
		get_or_set_camera(get_or_set_mime(mime_type), camera_name)(property_name) = value
	End Sub
	Private Function get_or_set_mime(mime_type As String) As Dictionary(Of String, Dictionary(Of String, String))
		Dim result As Dictionary(Of String, Dictionary(Of String, String))
		If Not camera_profiles.TryGetValue(mime_type, result) Then
			result = New Dictionary(Of String, Dictionary(Of String, String))
			camera_profiles(mime_type) = result
		End If
		Return result
	End Function
	Private Function get_or_set_camera(mime_type As Dictionary(Of String, Dictionary(Of String, String)), camera As String) As Dictionary(Of String, String)
		Dim result As Dictionary(Of String, String)
		If Not mime_type.TryGetValue(camera, result) Then
			result = New Dictionary(Of String, String)
			mime_type(camera) = result
		End If
		Return result
	End Function

	''' <summary>
	''' Unlike get_camera, this never adds entries; it returns False if either level is missing.
	''' </summary>
	Public Function try_get_camera(mime_type As String, camera_name As String, ByRef output As Dictionary(Of String, String)) As Boolean
		Dim cams As Dictionary(Of String, Dictionary(Of String, String))
		If camera_profiles.TryGetValue(mime_type, cams) Then
			Return cams.TryGetValue(camera_name, output)
		End If
		Return False
	End Function
	Public Function get_camera(mime_type As String, camera_name As String) As Dictionary(Of String, String)
		Return get_or_set_camera(get_or_set_mime(mime_type), camera_name)
	End Function
	Public Function set_corrections(camera_data As Dictionary(Of String, String), propery_name As String, value As String, correction_property_name As String, correction_value As String) As Boolean
		' All four parts must be non-blank. A property "A" with value "1" and a correction "B"/"2"
		' store the key "A<=>1" with the value "B<=>2".
		If Not String.IsNullOrWhiteSpace(propery_name) AndAlso Not String.IsNullOrWhiteSpace(value) AndAlso Not String.IsNullOrWhiteSpace(correction_property_name) AndAlso Not String.IsNullOrWhiteSpace(correction_value) Then
			camera_data(propery_name & corrector_separator & value) = correction_property_name & corrector_separator & correction_value
			Return True
		End If
		Return False
	End Function
	Public Function set_corrections(file As file, propery_name As String, value As String, correction_property_name As String, correction_value As String) As Boolean
		Dim mime = file.properties("File.MIMEType")
		Dim cam = file.properties("ExifIFD.Model")
		If Not String.IsNullOrWhiteSpace(mime) AndAlso Not String.IsNullOrWhiteSpace(cam) Then
			Return set_corrections(get_camera(mime, cam), propery_name, value, correction_property_name, correction_value)
		End If
		Return False
	End Function
	Public Sub set_corrections(file As file, propery_name As String, value As String, correction_property_name As String(), correction_value As String())
		Dim mime = file.properties("File.MIMEType")
		Dim cam = file.properties("ExifIFD.Model")
		If Not String.IsNullOrWhiteSpace(mime) AndAlso Not String.IsNullOrWhiteSpace(cam) AndAlso Not String.IsNullOrWhiteSpace(propery_name) AndAlso Not String.IsNullOrWhiteSpace(value) Then
			Dim cam_data = get_camera(mime, cam)
			Dim correct_name As String, correct_v As String
			' The array follows the longer list, and the shorter list repeats its last element.
			' Names {"B","C","D"} with values {"2"} give "B<=>2", "C<=>2" and "D<=>2", joined by
			' CrLf.
			Dim corrects(Math.Max(correction_property_name.GetUpperBound(0), correction_value.GetUpperBound(0))) As String
			For i = 0 To corrects.GetUpperBound(0)
				If i > correction_property_name.GetUpperBound(0) Then
					correct_name = correction_property_name.Last
				Else
					correct_name = correction_property_name(i)
				End If
				If i > correction_value.GetUpperBound(0) Then
					correct_v = correction_value.Last
				Else
					correct_v = correction_value(i)
				End If
				corrects(i) = correct_name & corrector_separator & correct_v
			Next
			' Replaces any earlier rule for the same trigger property and value.
			cam_data(propery_name & corrector_separator & value) = Join(corrects, corrector_tag_separator)
		End If
	End Sub
	Public Function apply_camera_profile(properties As file_properties) As Boolean
		Dim file_mime_type = properties("File.MIMEType")
		Dim file_camera_name = properties("ExifIFD.Model")
		If String.IsNullOrWhiteSpace(file_mime_type) OrElse String.IsNullOrWhiteSpace(file_camera_name) Then
			Return False
		Else
			Dim camera_profile As Dictionary(Of String, String)
			If try_get_camera(file_mime_type, file_camera_name, camera_profile) Then
				For Each p In camera_profile.ToArray
					' The limit of 2 splits only at the first "<=>". A key such as "A<=>" leaves
					' one part after empty entries are removed, so it falls to the plain copy.
					Dim match_property = p.Key.Split({corrector_separator}, 2, StringSplitOptions.RemoveEmptyEntries)
					If match_property.Count = 2 Then
						Dim property_value As String = Nothing
						' The rule applies only when the file has the trigger property and its
						' value equals the rule's value.
						If properties.try_get_value(match_property(0), property_value) AndAlso property_value = match_property(1) Then
							' At most 100 pieces are taken, and pairs missing a name or a value
							' are skipped.
							Dim corrects = p.Value.Split({corrector_tag_separator}, 100, StringSplitOptions.RemoveEmptyEntries)
							For a = 0 To corrects.Length - 1
								Dim correct = corrects(a).Split({corrector_separator}, 2, StringSplitOptions.RemoveEmptyEntries)

								If correct.Count = 2 Then
									properties(correct(0)) = correct(1)
								End If
							Next
						End If
					Else
						properties(p.Key) = p.Value
					End If
				Next
				' Returns True whenever a profile exists for the file, even if no rule matched.
				Return True
			End If
			Return False
		End If
	End Function
End Module
End Namespace
