' Keeps one cache_file per directory in a process-wide concurrent dictionary, keyed by the path of
' that directory's viewer.speed_cache. try_get opens only a cache that exists on disk or is known
' to cache_mnemo, while get always creates one. remove and clear close the instances they drop.
Imports core.extensions
Imports System.Collections.Concurrent
Imports core.IOF

Namespace cache
Friend NotInheritable Class holders

	Public Const common_cache_file_name As String = "viewer.speed_cache"


	Private Shared cache_lock As New ConcurrentDictionary(Of String, cache_file)

	Public Sub New()


	End Sub

	Private Shared Function create_cache(file_name As String) As cache_file
		Return New cache_file(file_name)
	End Function

	Public Shared Function try_get(for_file_name As String, ByRef out As cache_file) As Boolean
		Dim cache_file As String = cache_file_from_file_name(for_file_name)
		If cache_lock.TryGetValue(cache_file, out) Then Return True
		If Not core.IOF.common.file.exists(cache_file) AndAlso Not cache_mnemo.is_has_mnemo(cache_file) Then
			out = Nothing
			Return False
		End If
		' Under a race, GetOrAdd may construct more than one cache_file, but only one is stored
		' and returned to every caller.
		out = cache_lock.GetOrAdd(cache_file, AddressOf create_cache)
		Return True
	End Function

	Public Shared Function [get](for_file_name As String) As cache_file
		Return cache_lock.GetOrAdd(cache_file_from_file_name(for_file_name), AddressOf create_cache)
	End Function

	Public Shared Function cache_file_from_file_name(from_file_name As String) As String
		' E.g. a file in C:\pics maps to C:\pics\viewer.speed_cache, so all files of one directory
		' share a cache.
		Return _string.with_slash(core.IOF.common.path.get_directory_name(from_file_name)) & common_cache_file_name
	End Function

	Public Shared Function keys() As IEnumerable(Of String)
		Return cache_lock.Keys
	End Function

	Public Shared Function [remove](key As String) As Boolean
		Dim c As cache_file = Nothing
		If cache_lock.TryRemove(key, c) Then
			c.close()
			Return True
		End If
		Return False
	End Function

	Public Shared Sub clear()
		' Values is a snapshot taken before Clear, so each instance registered at that moment gets
		' closed.
		Dim cache_files As ICollection(Of cache_file) = cache_lock.Values
		cache_lock.Clear()
		For Each cf As cache_file In cache_files
			cf.close()
		Next
	End Sub

End Class
End Namespace
