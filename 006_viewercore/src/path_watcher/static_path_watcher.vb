' Keeps one module-wide FileSystemWatcher per distinct directory and shares it among any number of
' callers. Callers implement path_watcher_call to filter files and receive batches. Callers are
' held only through weak references. base maps each caller to its watch_element for watch and
' unwatch, and base_list is the snapshot source that the event handler and cleanup walk. Each
' event adds the watcher's directory to the changed_list of every live caller whose watch_list
' contains it and whose filter accepts the file. The list is delivered at once or after that
' caller's delay. A watcher is torn down only when no live caller in base_list still lists its
' path, and dead callers are pruned along the way.
Imports core.background
Imports core.extensions._string

Namespace path_watcher
    Module static_path_watcher

        ''' <summary>
        ''' Combines the file-name filter used per event with the callback that receives a batch of
        ''' directory paths.
        ''' </summary>
        Public Interface path_watcher_call
            Inherits queue.test_file_name_interface
            Sub path_changed(path_list As String())
        End Interface

        Private Class watch_element
            ''' <summary>
            ''' Weak, so registering does not keep the caller alive; Target becoming Nothing marks
            ''' the entry as dead.
            ''' </summary>
            Public caller_object As WeakReference
            Public delay As delay
            ''' <summary>
            ''' Stays 0 unless watch receives a non-negative wait_time, and 0 or less means delivery
            ''' on the watcher thread.
            ''' </summary>
            Public wait_time As Integer
            ''' <summary>
            ''' Replaced as a whole by watch, never edited in place.
            ''' </summary>
            Public watch_list As String()
            Public changed_list As List(Of String) = New List(Of String)
        End Class

        ''' <summary>
        ''' An entry disappears when its caller is collected, so a fresh GetOrCreateValue then
        ''' yields a blank element.
        ''' </summary>
        Private base As Runtime.CompilerServices.ConditionalWeakTable(Of path_watcher_call, watch_element) = New Runtime.CompilerServices.ConditionalWeakTable(Of path_watcher_call, watch_element)
        Private base_list As List(Of watch_element) = New List(Of watch_element)

        Private file_watchers As Concurrent.ConcurrentDictionary(Of String, IO.FileSystemWatcher) = New Concurrent.ConcurrentDictionary(Of String, IO.FileSystemWatcher)

        Private Function generate_watcher(path As String) As IO.FileSystemWatcher
            Dim fs As New IO.FileSystemWatcher(path)
            AddHandler fs.Changed, AddressOf file_watchers_call
            AddHandler fs.Created, AddressOf file_watchers_call
            AddHandler fs.Deleted, AddressOf file_watchers_call
            AddHandler fs.Renamed, AddressOf file_watchers_call
            fs.EnableRaisingEvents = True
            Return fs
        End Function

        Private Sub degenerate_watcher(fsw As IO.FileSystemWatcher)
            fsw.EnableRaisingEvents = False
            RemoveHandler fsw.Changed, AddressOf file_watchers_call
            RemoveHandler fsw.Created, AddressOf file_watchers_call
            RemoveHandler fsw.Deleted, AddressOf file_watchers_call
            RemoveHandler fsw.Renamed, AddressOf file_watchers_call
        End Sub

        Private Sub append_watcher(path As String)
            ' An existing watcher for the same path string is reused, so callers sharing a path
            ' share one watcher.
            file_watchers.GetOrAdd(path, AddressOf generate_watcher)
        End Sub

        Private Sub remove_watcher(path As String)
            Dim old_fsw As IO.FileSystemWatcher = Nothing
            ' Only the thread whose TryRemove succeeds detaches the watcher.
            If file_watchers.TryRemove(path, old_fsw) Then
                degenerate_watcher(old_fsw)
            End If
        End Sub

        Private Sub check_remove_watcher(path As String)
            Dim wall As watch_element()
            SyncLock base_list
                ' Snapshot under the lock so removals by other threads do not disturb the loop
                ' below.
                wall = base_list.ToArray
            End SyncLock
            For Each list In wall
                With list
                    If Not .caller_object.Target Is Nothing AndAlso .caller_object.IsAlive Then
                        If .watch_list.Contains(path) Then
                            ' A live caller still lists the path, so the watcher stays and nothing
                            ' further is checked.
                            Exit Sub
                        End If
                    Else
                        Dim removed As Boolean
                        SyncLock base_list
                            ' The removed flag lets only one thread cascade the cleanup for a
                            ' given dead entry.
                            removed = base_list.Remove(list)
                        End SyncLock
                        If removed Then
                            For Each watched_path In .watch_list
                                ' Each other path of the dead caller is checked too; the recursion
                                ' ends because the entry has already left base_list.
                                If watched_path <> path Then check_remove_watcher(watched_path)
                            Next
                        End If
                    End If
                End With
            Next
            ' Reached only when no live entry in the snapshot lists the path.
            remove_watcher(path)
        End Sub

        Private Sub file_watchers_call(sender As Object, e As IO.FileSystemEventArgs)
            ' Compared with watch_list entries by exact string, so registered paths must match
            ' this form to receive events.
            Dim path As String = DirectCast(sender, IO.FileSystemWatcher).Path.without_slash
            Dim wall As watch_element()
            SyncLock base_list
                wall = base_list.ToArray
            End SyncLock
            For Each list In wall
                With list
                    Dim [object] As path_watcher_call = .caller_object.Target
                    If Not [object] Is Nothing AndAlso .caller_object.IsAlive Then
                        If .watch_list.Contains(path) Then
                            If [object].test_file_name(e.FullPath) Then
                                If .changed_list Is Nothing Then
                                    .changed_list = New List(Of String)
                                End If
                                ' Locked because _inner_call may read and clear the same list from
                                ' a delay thread.
                                SyncLock .changed_list
                                    If Not .changed_list.Contains(path) Then
                                        .changed_list.Add(path)
                                    End If
                                End SyncLock
                                If .wait_time <= 0 Then
                                    ' For example, wait_time 0 delivers at once, on the watcher's
                                    ' thread, inside this loop.
                                    _inner_call(list)
                                Else
                                    If Not .delay Is Nothing Then
                                        .delay.start()
                                    Else
                                        ' Created lazily with the current wait_time; watch sets it
                                        ' to Nothing when the time changes, so the next event
                                        ' builds a new one.
                                        .delay = New delay(.wait_time, Sub() _inner_call(list))
                                        .delay.start()
                                    End If
                                End If
                            End If
                        End If
                    Else
                        SyncLock base_list
                            ' A dead caller found here is pruned, and each of its paths is checked
                            ' for teardown.
                            base_list.Remove(list)
                        End SyncLock
                        For Each watched_path In .watch_list
                            check_remove_watcher(watched_path)
                        Next
                    End If
                End With
            Next
        End Sub

        Private Sub _inner_call(element As watch_element)
            Dim current_object As path_watcher_call = element.caller_object.Target
            With element
                If Not .changed_list Is Nothing AndAlso Not current_object Is Nothing AndAlso .caller_object.IsAlive Then
                    SyncLock .changed_list
                        If .changed_list.Count > 0 Then
                            ' Runs under the lock, so events adding paths wait for the callback.
                            ' If it throws, Clear is skipped and the batch stays for the next
                            ' call.
                            current_object.path_changed(.changed_list.ToArray)
                            .changed_list.Clear()
                        End If
                    End SyncLock
                End If
            End With
        End Sub

        Public Sub watch(call_back As path_watcher_call, paths As String(), Optional wait_time As Integer = -1)
            ' GetOrCreateValue returns a blank element for an unknown caller; caller_object
            ' Nothing marks first registration.
            With base.GetOrCreateValue(call_back)
                If .caller_object Is Nothing Then
                    .caller_object = New WeakReference(call_back)
                    .watch_list = paths
                    ' A negative value, the default, keeps the current wait_time.
                    If wait_time >= 0 Then
                        .wait_time = wait_time
                    End If
                    For Each path In paths
                        append_watcher(path)
                    Next
                    SyncLock base_list
                        ' Returns the same element as the With target, now published for the event
                        ' handler.
                        base_list.Add(base.GetOrCreateValue(call_back))
                    End SyncLock
                Else
                    Dim remove_elements = .watch_list.Except(paths)
                    Dim add_elements = paths.Except(.watch_list)
                    ' Assigned before check_remove_watcher runs, so this caller no longer counts
                    ' as holding paths it dropped: old {A,B} and new {B,C} keep A's watcher only
                    ' if another live caller lists A.
                    .watch_list = paths
                    For Each path In add_elements
                        append_watcher(path)
                    Next
                    For Each path In remove_elements
                        check_remove_watcher(path)
                    Next
                    If wait_time >= 0 Then
                        If wait_time <> .wait_time Then
                            If Not .delay Is Nothing Then
                                ' The old delay was built with the old time and is discarded, so
                                ' the next event creates one with the new value.
                                .delay.stop()
                                .delay = Nothing
                            End If
                            .wait_time = wait_time
                        End If
                    End If
                End If
            End With
        End Sub

        Public Sub unwatch(call_back As path_watcher_call)
            Dim wait_element As watch_element = Nothing
            If base.TryGetValue(call_back, wait_element) Then
                If Not wait_element.caller_object Is Nothing Then
                    ' Remove succeeds only once, so concurrent unwatch calls clean up a single
                    ' time.
                    If base.Remove(call_back) Then
                        SyncLock base_list
                            base_list.Remove(wait_element)
                        End SyncLock
                        With wait_element
                            If Not .delay Is Nothing Then
                                .delay.stop()
                            End If
                            For Each path In .watch_list
                                ' The caller has already left base_list, so it no longer keeps any
                                ' of these watchers alive.
                                check_remove_watcher(path)
                            Next
                        End With
                    End If
                End If
            End If
        End Sub


    End Module
End Namespace
