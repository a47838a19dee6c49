' Presents the files of one directory together with its neighbouring directories as one ordered
' sequence of groups, one store per directory, so browsing can run past the end of a folder into
' the next one. The caret is the current element. When it lands in a directory other than the last
' synced one, _recreate_queue rebuilds the group list around it, either on the thread pool or
' synchronously. Rebuilds run one at a time under a binary semaphore. Each rebuild publishes new
' groups and valid_paths by replacing the lists, queues metadata reads outward from the caret, and
' registers the directories with the path watcher. The watcher's callbacks reset the cache and
' rebuild again. Option Compare Text makes the string = and <> tests in this file
' case-insensitive.
Option Compare Text
Imports viewer_core.properties

Partial Public Class queue_directory_slider
    Inherits queue
    Implements path_watcher.static_path_watcher.path_watcher_call


    ''' <summary>
    ''' Each side of the current directory keeps gaining neighbours until their file counts add up
    ''' to at least this many. For example, previous directories holding 12, 10 and 15 files give
    ''' 12, then 22, then 37, so three are taken on that side.
    ''' </summary>
    Private Const min_num_files_after_current_path = 30
    Private cache As New queue_cache(Me)
    ''' <summary>
    ''' Holds the directory list of the last rebuild in queue order. A rebuild replaces the whole
    ''' list rather than editing it.
    ''' </summary>
    Private valid_paths As New List(Of String)

    ''' <summary>
    ''' List.Contains uses ordinal string equality, so this test is case-sensitive even though
    ''' Option Compare Text is on.
    ''' </summary>
    Public Overrides Function is_path_use(path As String) As Boolean
        Return valid_paths.Contains(path)
    End Function


    ''' <summary>
    ''' With an element, returns the first element of that element's own directory group. Without
    ''' one, returns the first element of the whole queue, or Nothing when there are no groups.
    ''' </summary>
    Public Overrides Function first_item(ofItem As store.element) As store.element
        If ofItem IsNot Nothing Then
            Return ofItem.parent.elements.First
        Else
            If groups.Count <= 0 Then
                Return Nothing
            Else
                Return groups.First.elements.First
            End If
        End If
    End Function

    Public Overrides Function last_item(ofItem As store.element) As store.element
        If ofItem IsNot Nothing Then
            Return ofItem.parent.elements.Last
        Else
            If groups.Count <= 0 Then
                Return Nothing
            Else
                Return groups.Last.elements.Last
            End If
        End If
    End Function

    ''' <summary>
    ''' Walks forward from ofItem. At the end of a group, ring_mode wraps inside that same group;
    ''' otherwise the walk continues into the next group and stops when there is none. For example,
    ''' with groups A=[a1,a2,a3] and B=[b1,b2], ofItem a2 and Count 3 give a3,b1,b2, or a3,a1,a2 in
    ''' ring mode. An element missing from its parent's list yields an empty list.
    ''' </summary>
    Public Overrides Function next_items(ofItem As store.element, Count As Integer, Optional ring_mode As Boolean = False) As List(Of store.element)
        Dim itms As New List(Of store.element)
        If groups Is Nothing Then Return itms

        Dim container As store = ofItem.parent
        Dim idx As Integer = container.elements.IndexOf(ofItem)
        If Not idx < 0 Then
            idx += 1
            For i = 1 To Count
                If idx >= container.elements.Count Then
                    If ring_mode Then
                        idx = 0
                    Else
                        container = next_group(container)
                        If container Is Nothing Then
                            Exit For
                        Else
                            idx = 0
                        End If
                    End If
                End If
                itms.Add(container.elements(idx))
                idx += 1
            Next
        End If

        Return itms
    End Function

    ''' <summary>
    ''' Mirrors next_items backwards. With ofItem b1 and Count 2, the walk gives a3,a2; in ring mode
    ''' it stays inside B and gives b2,b1.
    ''' </summary>
    Public Overrides Function previous_items(ofItem As store.element, Count As Integer, Optional ring_mode As Boolean = False) As List(Of store.element)
        Dim itms As New List(Of store.element)
        If groups Is Nothing Then Return itms

        Dim container As store = ofItem.parent
        Dim idx As Integer = container.elements.IndexOf(ofItem)
        If Not idx < 0 Then
            idx -= 1
            For i = 1 To Count
                If idx < 0 Then
                    If ring_mode Then
                        idx = container.elements.Count - 1
                    Else
                        container = prew_group(container)
                        If container Is Nothing Then
                            Exit For
                        Else
                            idx = container.elements.Count - 1
                        End If
                    End If
                End If
                itms.Add(container.elements(idx))
                idx -= 1
            Next
        End If

        Return itms
    End Function
    ''' <summary>
    ''' Returns a snapshot array, so callers are not affected when a rebuild later swaps the list.
    ''' </summary>
    Public Overrides ReadOnly Property stores As store()
        Get
            Return groups.ToArray
        End Get
    End Property

    Private caret As store.element
    ''' <summary>
    ''' A caret set from outside that leaves the synced directory triggers a background rebuild, and
    ''' the change event fires straight away.
    ''' </summary>
    Public Overrides Property current_item As store.element
        Get
            Return caret
        End Get
        Set(value As store.element)
            update_caret(value, True)
        End Set
    End Property
    ''' <summary>
    ''' Rebuilds when the new caret's directory differs from last_sync_directory. In the background
    ''' case the rebuild is only queued. In the foreground case it runs here, and its chosen element
    ''' is fed back in; by then the rebuild has already updated last_sync_directory for that nested
    ''' call. A Nothing caret raises no event.
    ''' </summary>
    Private Sub update_caret(value As store.element, in_background As Boolean)
        If caret IsNot value Then
            caret = value
            If caret IsNot Nothing Then
                If Not caret.directory = last_sync_directory Then
                    If in_background Then
                        do_recreate_queue()
                    Else
                        im_busy()
                        update_caret(_recreate_queue(Nothing, False), False)
                    End If
                End If
                on_current_item_changed(New EventArgs)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only files that queue_cache has registered are found here.
    ''' </summary>
    Protected Overrides Function try_find_file(path As String, ByRef file As [file]) As Boolean
        Return cache._files.TryGetValue(path, file)
    End Function

    ''' <summary>
    ''' Returns Nothing for the last group and for a group not in the list (IndexOf gives -1).
    ''' </summary>
    Private Function next_group(of_group As store) As store
        Dim idx = groups.IndexOf(of_group)
        If idx >= 0 And idx < groups.Count - 1 Then
            Return groups(idx + 1)
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' idx &gt;= 1 excludes the first group, and -1 for an unknown group also fails, so both return
    ''' Nothing.
    ''' </summary>
    Private Function prew_group(of_group As store) As store
        Dim idx = groups.IndexOf(of_group)
        If idx >= 1 And idx < groups.Count Then
            Return groups(idx - 1)
        Else
            Return Nothing
        End If
    End Function

#Region "open"

    Public Sub open(File_Name As String, Optional StayOnThisThread As Boolean = False)
        ' A file already placed in a group only moves the caret; no rebuild is needed.
        Dim file As store.element = get_item(File_Name, False)
        If file Is Nothing Then
            ' Rebuilds synchronously around the file with the refresh event held back. The
            ' branches below either add the file by hand or send that refresh themselves.
            file = _recreate_queue(File_Name, True)
            ' The rebuild returns Nothing when the directory does not exist. It can also pick a
            ' neighbouring element when the cache does not list this exact path. Either way the
            ' file is then added to its directory group on its own and registered in the cache, so
            ' later lookups find it.
            If file Is Nothing OrElse (Not file.items.Any(Function(fx) fx.path = File_Name)) Then
                Dim group As store = get_group(core.IOF.common.path.get_directory_name(File_Name))
                Dim unknow_file = New [file](File_Name)
                file = group.union(unknow_file)
                cache._files.Add(unknow_file.path, unknow_file)
                ' False = StayOnThisThread is simply Not StayOnThisThread, so the default runs any
                ' needed rebuild in the background.
                update_caret(file, False = StayOnThisThread)
            Else
                on_refresh(New EventArgs)
            End If
        Else
            update_caret(file, False = StayOnThisThread)
            Return
        End If
    End Sub
#End Region

    ''' <summary>
    ''' The one-second wait only checks that no rebuild is holding the lock. The semaphore is
    ''' released right after queueing, and the worker takes it again inside _recreate_queue. The
    ''' work item's state is Nothing, so the rebuild centres on the caret's file. If the lock stays
    ''' busy for the whole second, nothing is queued.
    ''' </summary>
    Private Sub do_recreate_queue()
        im_busy()
        If _recreate_queue_list_lock.WaitOne(1000) Then
            Threading.ThreadPool.QueueUserWorkItem(Sub(a) _recreate_queue(a, False))
            _recreate_queue_list_lock.Release()
        End If
    End Sub

    ''' <summary>
    ''' Holds the semaphore for the whole rebuild. Every exit releases it and calls im_not_busy: the
    ''' missing-directory return, the normal end, and the Catch, which rethrows. Finally restores
    ''' the thread priority on every exit. Returns the caret as it stands after the rebuild.
    ''' </summary>
    Private Function _recreate_queue(Optional near_file_name As String = Nothing, Optional no_send_event As Boolean = False) As store.element
        _recreate_queue_list_lock.WaitOne()
        Dim old_priority = Threading.Thread.CurrentThread.Priority
        Dim need_close_unused_caches As Boolean
        Try

        Dim prev_file As store.element = caret
        ' Without a file name the caret supplies the centre, so the caret must be set in that
        ' case.
        If String.IsNullOrEmpty(near_file_name) Then near_file_name = caret.top.path
        ' This parent path without its trailing slash becomes last_sync_directory, the value
        ' update_caret compares against.
        Dim current_path = core.extensions._string.without_slash(core.IOF.common.path.get_parent(near_file_name))
        ' A missing directory leaves groups, valid_paths and last_sync_directory untouched and
        ' returns Nothing.
        If Not core.IOF.common.directory.exists(current_path) Then
            _recreate_queue_list_lock.Release()
            im_not_busy()
            Return Nothing
        End If
        ' Only background threads are slowed. A synchronous rebuild on the caller's thread keeps
        ' its priority.
        If Threading.Thread.CurrentThread.IsBackground Then Threading.Thread.CurrentThread.Priority = Threading.ThreadPriority.BelowNormal

        ' Unused caches are closed only when the centre directory changed. This runs after the
        ' lock is released, at the end of the method.
        need_close_unused_caches = last_sync_directory <> current_path
        last_sync_directory = current_path
        Dim new_dirs As New List(Of String)
        Dim totall_items As Integer = 0
        Dim dirs As New List(Of String) : Dim path As String = Nothing

        ' When the shared directory filter rejects the path, only this directory is queued,
        ' without neighbours.
        If Not queue_cache.directory_filter_func(current_path) Then
            new_dirs.Add(current_path)
        Else

            'try get prew dir
            path = cache.get_prew_path(current_path)
            If Len(path) > 0 Then
                totall_items = cache.get_files(path).Count
                dirs.Add(path)
                Do While totall_items < min_num_files_after_current_path
                    path = cache.get_prew_path(path)
                    If Len(path) <= 0 Then Exit Do
                    dirs.Add(path)
                    totall_items += cache.get_files(path).Count
                Loop
            End If
            For i = dirs.Count - 1 To 0 Step -1
                new_dirs.Add(dirs(i))
            Next

            new_dirs.Add(current_path)

            'try get next dir
            totall_items = 0
            path = cache.get_next_path(current_path)
            If Len(path) > 0 Then
                totall_items = cache.get_files(path).Count
                new_dirs.Add(path)
                Do While totall_items < min_num_files_after_current_path
                    path = cache.get_next_path(path)
                    If Len(path) <= 0 Then Exit Do
                    new_dirs.Add(path)
                    totall_items += cache.get_files(path).Count
                Loop
            End If
        End If

        valid_paths = new_dirs

        Dim new_queue As New List(Of store)
        Dim new_files As New List(Of [file])
        ' Each directory's group is reused if it exists, otherwise get_group creates it, and then
        ' it is refilled from the cache. new_files joins all files in queue order so the caret's
        ' position can be found across directories.
        For Each path In new_dirs
            Dim g = get_group(path)
            If g IsNot Nothing Then
                Dim dir_files = cache.get_files(path).ToArray
                g.refresh_elements(dir_files)
                new_files.AddRange(dir_files)
                new_queue.Add(g)
            End If
        Next

        ' The new list is published first and groups that were dropped are cleared afterwards.
        ' Code still enumerating the old list sees the old groups.
        Dim old_groups = groups : groups = new_queue
        For Each g In old_groups
            If Not new_queue.Contains(g) Then
                g.clear()
            End If
        Next
        cache.smart_free(new_dirs)

        ' The caret is reassigned only when the search finds a different element. The setter then
        ' compares against the updated last_sync_directory, so an element in the centre directory
        ' does not queue another rebuild.
        If current_item IsNot Nothing Then
            Dim itm = try_search_current_item(near_file_name)
            If itm IsNot prev_file Then current_item = itm
        Else
            current_item = try_search_current_item(near_file_name)
        End If

        ' Lists unread files starting at the caret and moving outward alternately. For example,
        ' with indx 5 and 8 files the order is 5,4,6,3,7,2,1,0. If the caret's file is not in
        ' new_files, indx is -1 and the walk becomes plain front-to-back order.
        If current_item IsNot Nothing Then
            Dim files As New List(Of [file])
            Dim indx As Integer = new_files.IndexOf(current_item.top)
            Dim offset As Integer = 0

            Do While indx - offset >= 0 OrElse indx + offset < new_files.Count
                If indx - offset >= 0 Then
                    Dim a = new_files(indx - offset)
                    If Not exif_internal.is_metadata_readed(a) Then files.Add(a)
                End If
                If offset > 0 Then
                    If indx + offset < new_files.Count Then
                        Dim b = new_files(indx + offset)
                        If Not exif_internal.is_metadata_readed(b) Then files.Add(b)
                    End If
                End If
                offset += 1
            Loop

            background.common.file_read_properties.replace(files)
        End If

        ' open passes no_send_event and then raises the refresh itself only in the case where no
        ' file had to be added by hand.
        If Not no_send_event Then on_refresh(New EventArgs)
        ' The watcher is re-registered with exactly the queued directories, so changes elsewhere
        ' no longer trigger rebuilds.
        path_watcher.static_path_watcher.watch(Me, new_dirs.ToArray, 500)
        _recreate_queue_list_lock.Release()
        im_not_busy()
        Catch
            _recreate_queue_list_lock.Release()
            im_not_busy()
            Throw
        Finally
            Threading.Thread.CurrentThread.Priority = old_priority
        End Try

        If need_close_unused_caches Then Global.viewer_core.cache.common.close_unused_caches()

        Return current_item
    End Function

    ''' <summary>
    ''' Returns the exact element when the file is known. Otherwise it searches that file's
    ''' directory group for the first place where the natural comparison against the name changes,
    ''' and returns the element before it. With a1,a3,a5 and a4 that is a3. When the comparison
    ''' never changes, for example a9 or a0, it returns the first element.
    ''' </summary>
    Friend Function try_search_current_item(file_name As String) As store.element
        Dim item = get_item(file_name)
        If item Is Nothing Then
            Dim curent_directory_path = core.extensions._string.without_slash(core.IOF.common.path.get_parent(file_name))
            Dim queue_item As List(Of store.element)

            ' get_group creates and registers an empty group for an unknown directory. For such a
            ' directory the search below sees no elements and returns Nothing.
            If get_group(curent_directory_path) IsNot Nothing Then
                queue_item = get_group(curent_directory_path).elements
            Else
                'calculate first files
                Dim tmp_path As String = valid_paths(valid_paths.Count \ 2)
                queue_item = get_group(tmp_path).elements
            End If

            If queue_item IsNot Nothing AndAlso queue_item.Count > 0 Then
                For i = 0 To queue_item.Count - 2
                    Dim a_ = core.extensions._string.nat_compare(queue_item(i).top.path, file_name)
                    Dim b_ = core.extensions._string.nat_compare(queue_item(i + 1).top.path, file_name)
                    If a_ <> b_ Then
                        Return queue_item(i)
                    End If
                Next
                Return queue_item.First
            Else
                Return Nothing
            End If
        Else
            Return item
        End If
    End Function

    ''' <summary>
    ''' Blocks until any running rebuild finishes, then releases at once so the next rebuild is not
    ''' held up.
    ''' </summary>
    Public Sub Wait()
        _recreate_queue_list_lock.WaitOne()
        _recreate_queue_list_lock.Release()
    End Sub

    ''' <summary>
    ''' Finds the element for a path the queue already knows. If the file's store is missing from
    ''' groups, it is added by copying the list, the same way get_group publishes changes. A file
    ''' with no element is searched for in the group named after its directory. AnyWhere refills
    ''' that group with just this file and tries once more without AnyWhere.
    ''' </summary>
    Public Function get_item(path As String, Optional AnyWhere As Boolean = False) As store.element
        Dim a_file As [file] = Nothing
        Dim parent_directory = core.IOF.common.path.get_directory_name(path)

        If try_get_file(path, a_file) Then
            If a_file.parent IsNot Nothing Then
                If groups IsNot Nothing AndAlso Not groups.Contains(a_file.parent.parent) Then groups = New List(Of store)(groups) From {a_file.parent.parent}
                Return a_file.parent
            Else
                For Each g In groups
                    If g.name = parent_directory Then
                        For Each i In g.elements
                            If (i.items.Contains(a_file)) Then
                                Return i
                            End If
                        Next
                        Exit For
                    End If
                Next
            End If
        End If
        If AnyWhere Then
            get_group(parent_directory).refresh_elements(New [file]() {a_file})
            Return get_item(path, False)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Names are compared with Option Compare Text, so case does not matter. The loop runs over a
    ''' ToArray snapshot because another thread may swap groups at any time.
    ''' </summary>
    Private Function get_group(path As String) As store
        For Each g In groups.ToArray
            If g.name = path Then
                Return g
            End If
        Next
        Dim new_group As New store(New [file](-1) {}, path, Me)
        ' A rebuild runs off the UI thread, so the list is replaced, not changed, and a reader
        ' enumerating the old one is not disturbed.
        groups = New List(Of store)(groups) From {new_group}
        Return new_group
    End Function

    Sub New()
        MyBase.New(default_key_maker)
    End Sub
    ''' <summary>
    ''' This starting value differs from the directories rebuilds compute, so the first caret that
    ''' is set forces a rebuild.
    ''' </summary>
    Private last_sync_directory As String = "** nothing **"
    ''' <summary>
    ''' Works as a one-at-a-time lock across threads. It is not re-entrant, so code running inside a
    ''' rebuild must not call _recreate_queue or Wait.
    ''' </summary>
    Private _recreate_queue_list_lock As New Threading.Semaphore(1, 1)

    ''' <summary>
    ''' Directory stores in browsing order. Writers replace the list instead of changing it in
    ''' place.
    ''' </summary>
    Private groups As New List(Of store)
    ''' <summary>
    ''' Drops the cached listing of each changed directory, then rebuilds in the background so the
    ''' new listing is read.
    ''' </summary>
    Public Sub path_changed(path_list() As String) Implements path_watcher.static_path_watcher.path_watcher_call.path_changed
        For Each path In path_list
            cache.reset_cache_for(path)
        Next
        do_recreate_queue()
    End Sub

    ''' <summary>
    ''' Clears every cached file listing before rebuilding, unlike path_changed, which clears only
    ''' the changed directories.
    ''' </summary>
    Public Overrides Sub refresh()
        cache.reset_cache_files()
        do_recreate_queue()
    End Sub

    ''' <summary>
    ''' Sums over whichever list is current. During a rebuild the count can come from the old list
    ''' or the new one.
    ''' </summary>
    Public ReadOnly Property items_count As Integer
        Get
            Dim c As Integer
            For Each group In groups
                c += group.elements.Count
            Next
            Return c
        End Get
    End Property

End Class
