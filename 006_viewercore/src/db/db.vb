' Opens the camera profile editor for a file's camera model and MIME type.
Imports viewer_core.contract

Namespace db
Public Module db
	Public Sub open_camera_profile_editor(file_x As file)
		camera_profile_editor.open(file_x.properties("ExifIFD.Model"), file_x.properties("File.MIMEType"))
	End Sub

End Module
End Namespace
