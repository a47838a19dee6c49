Option Compare Text

''' <summary>
''' Caches, per directory, the accepted and sorted file list and the naturally sorted subdirectory
''' list, plus a map from file path to file object, and uses them to walk directories in depth-first
''' order to the next or previous one that holds accepted files.
''' </summary>
Friend Class queue_cache
    Public parent As queue
    ''' <summary>
    ''' Keyed by the directory string exactly as passed to get_directories, with no slash stripping,
    ''' unlike _cache_files.
    ''' </summary>
    Private _cache_directory As New Dictionary(Of String, String())
    ''' <summary>
    ''' Keyed by the directory with its trailing slash removed; each value is the same list instance
    ''' handed out by get_files.
    ''' </summary>
    Private _cache_files As New Dictionary(Of String, List(Of file))

    ''' <summary>
    ''' Maps a full file path to its file object, rebuilt per directory by recache_files and pruned
    ''' by uncache_files.
    ''' </summary>
    Friend _files As New Dictionary(Of String, file)

    ''' <summary>
    ''' Compared against path.without_root of a directory through LINQ Contains, which uses exact
    ''' string equality rather than Option Compare Text.
    ''' </summary>
    Private Shared skip_path_names As String() = New String() {"wview"}

    Public Sub New(ByVal queue As queue)
        Me.parent = queue
    End Sub

    ''' <summary>
    ''' Returns the file object that queue.try_get_file already holds for this path; otherwise it
    ''' builds a new one and records it in _files. A reused object reaches _files later, through
    ''' recache_files.
    ''' </summary>
    Private Function create_file(ByVal WFD As core.IOF.common.WIN32_FIND_DATA) As file
        Dim file_path As String = WFD.file_name_with_path
        Dim return_file As file = Nothing
        If queue.try_get_file(file_path, return_file) Then
            Return return_file
        Else
            return_file = New file(WFD)
            Me._files(file_path) = return_file
            Return return_file
        End If
    End Function

#Region "one directory"
    Friend Shared Function directory_filter_func(ByVal directory As String) As Boolean
        ' GetAttributes reads the attributes of an existing path, so the directory must exist when
        ' this runs.
        Dim attr As IO.FileAttributes = IO.File.GetAttributes(directory)
        Dim isHidden As Boolean = (attr And IO.FileAttributes.Hidden) > 0
        If isHidden Then Return False
        Dim without_root_path As String = core.IOF.common.path.without_root(directory)
        Return Not skip_path_names.Contains(without_root_path)
    End Function

#Region "Cache Files"


    Private Sub uncache_files(ByVal directory As String)
        Dim uncach_list As New List(Of String)
        ' Keys are copied to an array first because entries are removed later, and the directory
        ' test uses = under Option Compare Text, so it ignores case.
        For Each cache_file_path In _files.Keys.ToArray
            If directory = core.IOF.common.path.get_directory_name(cache_file_path) Then
                uncach_list.Add(cache_file_path)
            End If
        Next
        For Each file_path In uncach_list
            _files.Remove(file_path)
        Next
    End Sub

    Private Sub recache_files(ByVal directory As String, ByVal files As List(Of file))
        Dim uncache_list As New List(Of file)
        ' Drops cached files in this directory that are absent from the fresh list, found with
        ' List.Contains, then writes every fresh file under its path. Stale entries go and current
        ' ones are added or replaced.
        For Each pc_file In _files.Values.ToArray
            If directory = core.IOF.common.path.get_directory_name(pc_file.path) Then
                If Not files.Contains(pc_file) Then uncache_list.Add(pc_file)
            End If
        Next
        For Each u_file In uncache_list
            _files.Remove(u_file.path)
        Next
        For Each new_file In files
            _files(new_file.path) = new_file
        Next
    End Sub

    Private Function _get_files(ByVal directory As String) As List(Of file)
        ' Lists the directory once; only entries accepted by parent.test_file_name become file
        ' objects.
        Dim raw_WFDs As List(Of core.IOF.common.WIN32_FIND_DATA) = core.IOF.common.file.get_list(directory, "*.*", False)
        Dim return_files As List(Of file) = New List(Of file)
        If raw_WFDs.Count > 0 Then
            For Each raw_WFD In raw_WFDs
                If parent.test_file_name(raw_WFD.file_name_with_path) Then
                    return_files.Add(create_file(raw_WFD))
                End If
            Next
        End If
        ' Sorting happens before recache_files, so the returned list and the cached map reflect
        ' the same listing.
        sort_file_list(return_files, directory)
        recache_files(directory, return_files)
        Return return_files
    End Function

    Private Shared Function sort_file_list(ByVal files As List(Of file), ByVal directory As String) As Boolean
        Dim file_sort_by As String = globals.settings.files_sort_criteria
        Dim direction As Integer = globals.settings.files_sort_direction
        ' Any direction other than -1 becomes 1. For example, with direction -1, sizes 10 and 20
        ' compare as -1 * -1 = 1, so the 20-byte file sorts first.
        If direction <> -1 Then direction = 1
        ' Option Compare Text makes these cases ignore case, so "Date" selects the date sort.
        ' Unknown or empty criteria fall back to a natural sort by name. The function returns True
        ' on every path.
        Select Case file_sort_by
            Case "date"
                Dim compare_last_write_time = Function(x As file, y As file)
                                                  Return x.file_info.last_write_time.CompareTo(y.file_info.last_write_time) * direction
                                              End Function
                files.Sort(compare_last_write_time)
                Return True
            Case "size"
                Dim compare_length = Function(x As file, y As file)
                                         Return x.file_info.length.CompareTo(y.file_info.length) * direction
                                     End Function

                files.Sort(compare_length)
                Return True
            Case "type"
                Dim compare_extension = Function(x As file, y As file)
                                            Return x.file_info.extension.CompareTo(y.file_info.extension) * direction
                                        End Function
                files.Sort(compare_extension)
                Return True
            Case Else
                Dim compare_name = Function(x As file, y As file)
                                       Return core.extensions._string.nat_compare(x.file_info.name, y.file_info.name) * direction
                                   End Function
                files.Sort(compare_name)
                Return True
        End Select
    End Function

    Public Function get_files(ByVal directory As String) As List(Of file)
        ' The first call for a directory lists and caches it; later calls return the same list
        ' object until a reset or smart_free removes it.
        directory = core.extensions._string.without_slash(directory)
        Dim result As List(Of file) = Nothing
        If Not _cache_files.TryGetValue(directory, result) Then
            result = _get_files(directory)
            _cache_files(directory) = result
        End If
        Return result
    End Function

#End Region

#Region "Cache Dirs"

    Private Shared Function directory_generator(ByVal directory As String) As String()
        Dim result As List(Of String) = Nothing
        Try
            result = core.IOF.common.to_string_list(core.IOF.common.directory.get_list(directory, "*.*", False))
        Catch ex As Exception
            ' A failed listing yields an empty array, which get_directories then caches like a
            ' real result.
            Return New String() {}
        End Try
        result.Sort(AddressOf core.extensions._string.nat_compare)
        Return result.ToArray
    End Function

    Public Function get_directories(ByVal directory As String) As String()
        ' Null or blank input returns an empty array and is not cached.
        If String.IsNullOrWhiteSpace(directory) Then Return New String() {}
        Dim result As String() = Nothing
        Dim idx As String = directory
        If Not _cache_directory.TryGetValue(idx, result) Then
            result = directory_generator(idx)
            _cache_directory(idx) = result
        End If
        Return result
    End Function

#End Region
#End Region

#Region "Free"


    Public Sub reset_cache_files()
        _cache_files.Clear()
    End Sub

    Public Sub reset_cache_directory()
        _cache_directory.Clear()
    End Sub

    Public Sub reset_cache_for(ByVal directory As String)
        Dim w_slash As String = core.extensions._string.without_slash(directory)
        ' Both caches are cleared for the slash-stripped key only; _files entries for that
        ' directory are left in place.
        _cache_directory.Remove(w_slash)
        _cache_files.Remove(w_slash)
    End Sub

    Public Sub smart_free(ByVal valid_paths As List(Of String))
        For Each cache_file_path In _cache_files.Keys.ToArray
            ' List.Contains compares paths with exact string equality, so a path that differs only
            ' in case counts as not valid and is freed. Its per-file entries are dropped through
            ' uncache_files.
            If Not valid_paths.Contains(cache_file_path) Then
                _cache_files.Remove(cache_file_path)
                uncache_files(cache_file_path)
            End If
        Next
        For Each cache_dir In _cache_directory.Keys.ToArray
            If Not valid_paths.Contains(cache_dir) Then
                _cache_directory.Remove(cache_dir)
            End If
        Next
    End Sub
#End Region

#Region "Find Alternative Dirs"

#Region "Find Next"

    ''' <summary>
    ''' Folders are listed with '\'; a path given with '/' names the same folder.
    ''' </summary>
    Private Shared Function index_of_path(paths As String(), path As String) As Integer
        ' Returns -1 when no entry matches, and the = here ignores case under Option Compare Text.
        Return Array.FindIndex(paths, Function(p) p.Replace("/"c, "\"c) = path.Replace("/"c, "\"c))
    End Function

    ''' <summary>
    ''' Depth-first successor. It returns the first non-skipped subdirectory after after, or climbs
    ''' to the parent with the current path as after. For example, with C:\a holding b and c, C:\a
    ''' gives C:\a\b; an empty C:\a\b recurses as (C:\a, C:\a\b), where idx = 1 gives C:\a\c.
    ''' </summary>
    Private Function _next_path(ByVal path As String, Optional ByVal after As String = Nothing) As String
        If String.IsNullOrEmpty(path) Then Return Nothing
        Dim sub_paths As String() = Me.get_directories(path)
        If sub_paths.Length > 0 Then
            Dim idx As Integer = 0
            ' If after is not found, idx = -1 + 1 = 0, so the scan starts again from the first
            ' subdirectory.
            If after IsNot Nothing AndAlso after.Length > 0 Then idx = index_of_path(sub_paths, after) + 1
            For i = idx To sub_paths.GetUpperBound(0)
                If Not skip_path_names.Contains(core.IOF.common.path.without_root(sub_paths(i))) Then
                    Return sub_paths(i)
                End If
            Next
        End If
        ' Recursion ends when get_parent yields an empty path, and Nothing is returned.
        Return _next_path(core.IOF.common.path.get_parent(path), path)
    End Function

    Public Function get_next_path(ByVal path As String) As String
        ' The starting folder must hold accepted files; each loop step skips folders that hold
        ' none. Every check fills the file cache.
        If Not valid_directory(path) Then Return Nothing
        Dim temp = path
        Do
            temp = _next_path(temp)
        Loop While Not String.IsNullOrEmpty(temp) AndAlso Not valid_directory(temp)
        Return temp
    End Function

#End Region
#Region "Find Prew"

    ''' <summary>
    ''' Depth-first predecessor. It returns the deepest last descendant of the previous non-skipped
    ''' sibling, or the parent when no earlier sibling remains. For example, with C:\a holding b and
    ''' c, C:\a\c gives _last_sub_dir(C:\a\b).
    ''' </summary>
    Private Function _prew_path(ByVal path As String) As String
        If String.IsNullOrEmpty(path) Then Return Nothing
        Dim parent_path As String = core.IOF.common.path.get_parent(path)
        If parent_path.Length = 0 Then Return Nothing
        Dim sub_paths As String() = Me.get_directories(parent_path)
        If sub_paths.Length > 0 Then
            Dim idx As Integer = index_of_path(sub_paths, path) - 1
            Do While idx >= 0 AndAlso skip_path_names.Contains(core.IOF.common.path.without_root(sub_paths(idx)))
                idx -= 1
            Loop
            If idx = -1 Then Return parent_path
            ' When path is not among its siblings, idx starts at -2, neither return fires, and the
            ' search repeats from the parent.
            If idx >= 0 Then Return _last_sub_dir(sub_paths(idx))
        End If
        Return _prew_path(parent_path)
    End Function

    ''' <summary>
    ''' Follows the last subdirectory at every level until one has none; skip_path_names is not
    ''' applied here.
    ''' </summary>
    Private Function _last_sub_dir(ByVal path As String) As String
        Dim sub_paths As String() = Me.get_directories(path)
        If sub_paths Is Nothing OrElse sub_paths.Count = 0 Then Return path
        Return _last_sub_dir(sub_paths.Last)
    End Function

    Public Function get_prew_path(ByVal path As String) As String
        If Not valid_directory(path) Then Return Nothing
        Dim temp = path
        Do
            temp = _prew_path(temp)
        Loop While Not String.IsNullOrEmpty(temp) AndAlso Not valid_directory(temp)
        Return temp
    End Function

#End Region

    Private Function valid_directory(ByVal path As String) As Boolean
        ' This lists and caches the directory as a side effect; true only when at least one
        ' accepted file exists.
        Dim files As List(Of file) = get_files(path)
        If files IsNot Nothing AndAlso files.Count > 0 Then Return True
        Return False
    End Function

#End Region

End Class
