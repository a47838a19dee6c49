' Gives callers outside the manager a way to trim or clear one file's images at once.
Namespace buffer
Public Module common

	Public Sub check(file As [file])
		manager.clear_file(file)
	End Sub

End Module
End Namespace
