' Watches a set of directories with one FileSystemWatcher each and reports which directories had
' file activity that passed a filter. Watcher events arrive on watcher threads. The handler
' records the watcher's directory in a concurrent set and starts a delay object. When the delay
' calls delay_out, the set is exported and path_changed is raised with those directories. Setting
' watch_paths compares the new paths with the current keys, then creates and wires watchers for
' added paths and unwires removed ones.
Imports core.extensions._string
Imports core.background

Namespace path_watcher
    Public Class path_watcher

        Public Class change_event
            Inherits EventArgs
            ''' <summary>
            ''' Directory paths exported from paths_changed for one batch; these are watcher
            ''' directories, not the individual file paths.
            ''' </summary>
            Public elements As String()
            Public Sub New(elements As String())
                Me.elements = elements
            End Sub
        End Class

        Public Event path_changed As EventHandler(Of change_event)
        ''' <summary>
        ''' Keys are the paths exactly as given to watch_paths, and the getter returns them.
        ''' </summary>
        Private file_watchers As Dictionary(Of String, IO.FileSystemWatcher) = New Dictionary(Of String, IO.FileSystemWatcher)
        Private wait_changes_delay As delay
        ''' <summary>
        ''' Filled by watcher threads in file_watchers_happens and drained by export in delay_out.
        ''' </summary>
        Private paths_changed As concurrent_hashset(Of String) = New concurrent_hashset(Of String)
        Public ReadOnly test_file_name_object As queue.test_file_name_interface

        Public Sub New(file_test As queue.test_file_name_interface, ms_time_out As Integer)
            test_file_name_object = file_test
            ' delay_out is the callback handed to the delay; file_watchers_happens calls start on
            ' every accepted event.
            wait_changes_delay = New delay(ms_time_out, AddressOf delay_out)
        End Sub

        Public Property watch_paths As String()
            Get
                Return file_watchers.Keys.ToArray
            End Get
            Set(value As String())
                Dim current_paths As String() = file_watchers.Keys.ToArray
                ' Except is set-based: current {A,B} and value {B,C} give add {C} and remove {A},
                ' and duplicates in value collapse.
                Dim add_elements = value.Except(current_paths)
                Dim remove_elements = current_paths.Except(value)
                ' When every current path is removed, the pending delay is stopped; with nothing
                ' watched yet, 0 = 0 and stop also runs.
                If remove_elements.Count = current_paths.Length Then wait_changes_delay.stop()
                For Each pach In add_elements
                    ' The constructor throws for a directory that does not exist, which ends the
                    ' loop with earlier additions already in place.
                    Dim fs As New IO.FileSystemWatcher(pach)
                    file_watchers(pach) = fs
                    AddHandler fs.Changed, AddressOf file_watchers_happens
                    AddHandler fs.Created, AddressOf file_watchers_happens
                    AddHandler fs.Deleted, AddressOf file_watchers_happens
                    AddHandler fs.Renamed, AddressOf file_watchers_happens
                    fs.EnableRaisingEvents = True
                Next
                For Each key In remove_elements
                    Dim fs As IO.FileSystemWatcher = Nothing
                    If file_watchers.TryGetValue(key, fs) Then
                        file_watchers.Remove(key)
                        With fs
                            ' Raising is switched off before the handlers are detached, so no new
                            ' events start for this path.
                            .EnableRaisingEvents = False
                            RemoveHandler .Changed, AddressOf file_watchers_happens
                            RemoveHandler .Created, AddressOf file_watchers_happens
                            RemoveHandler .Deleted, AddressOf file_watchers_happens
                            RemoveHandler .Renamed, AddressOf file_watchers_happens
                        End With
                    End If
                    ' Drops a pending change for the removed path so the next batch does not
                    ' report it.
                    paths_changed.try_remove(key)
                Next
            End Set
        End Property

        Private Sub file_watchers_happens(sender As Object, e As IO.FileSystemEventArgs)
            ' sender is the watcher, so the recorded path is the watched directory, while
            ' e.FullPath is the file that is tested.
            Dim path As String = DirectCast(sender, IO.FileSystemWatcher).Path.without_slash
            If test_file_name_object.test_file_name(e.FullPath) Then
                paths_changed.add(path)
                wait_changes_delay.start()
            End If
        End Sub

        Private Sub delay_out()
            Dim changed_list As List(Of String) = paths_changed.export
            ' A Nothing or empty export raises no event.
            If Not changed_list Is Nothing Then
                If changed_list.Count > 0 Then
                    RaiseEvent path_changed(Me, New change_event(changed_list.ToArray))
                End If
            End If
        End Sub


    End Class
End Namespace
