' Maps an original file path to a random substitute name under the temp path. The map lives in a
' concurrent dictionary that is loaded lazily from a serialized file in the common application
' data folder and saved back after each new entry. Every public function calls load_mnemo first,
' so the dictionary is never Nothing when it is used. A mapping counts only while its substitute
' file exists on disk; otherwise lookups return the original name, and make_mnemo issues a fresh
' name.
Imports core
Imports core.IOF
Imports core.extensions._string
Namespace cache
Friend Class cache_mnemo
	Shared mnemos As Concurrent.ConcurrentDictionary(Of String, String)
	Shared mnemo_file As String = with_slash(Application.CommonAppDataPath) & "temp_caches1.dict"
	Private Shared ReadOnly load_lock As New Object
	Private Shared Sub load_mnemo()
		SyncLock load_lock
		If mnemos Is Nothing Then
			Try
				mnemos = serialization.helper.load(mnemo_file)
			Catch ex As Exception
			End Try
			' A missing or unreadable map file is swallowed by the empty Catch, and an empty map
			' is started instead.
			If mnemos Is Nothing Then mnemos = New Concurrent.ConcurrentDictionary(Of String, String)
		End If
		End SyncLock
	End Sub
	Public Shared Function make_mnemo(original_file_name As String) As String
		load_mnemo()
		Dim mnemoned_file_name As String
		If mnemos.TryGetValue(original_file_name, mnemoned_file_name) AndAlso core.IOF.common.file.exists(mnemoned_file_name) Then
			Return mnemoned_file_name
		Else
			Dim new_mnemo = with_slash(globals.TEMP_PATH) & core.IOF.common.path.get_random_file_name
			core.IOF.common.path.check_create_directory(globals.TEMP_PATH)
			' The lock keeps the update and the save together, so two make_mnemo callers do not
			' serialize the map at the same time.
			SyncLock mnemos
				mnemos(original_file_name) = new_mnemo
				serialization.helper.save(mnemos, mnemo_file)
			End SyncLock
			Return new_mnemo
		End If
	End Function
	Public Shared Function get_mnemoned(original_file_name As String) As String
		load_mnemo()
		Dim mnemoned_file_name As String
		If mnemos.TryGetValue(original_file_name, mnemoned_file_name) AndAlso core.IOF.common.file.exists(mnemoned_file_name) Then
			Return mnemoned_file_name
		Else
			Return original_file_name
		End If
	End Function
	Public Shared Function is_has_mnemo(original_file_name As String) As Boolean
		load_mnemo()
		Dim mnemoned_file_name As String
		Return mnemos.TryGetValue(original_file_name, mnemoned_file_name) AndAlso core.IOF.common.file.exists(mnemoned_file_name)
	End Function
End Class
End Namespace
