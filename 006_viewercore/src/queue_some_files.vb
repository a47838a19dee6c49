' Queues a fixed list of files in one store (holder). Navigation stays inside that store and can
' wrap around at either end. The nested directory class builds holder from one directory's files
' through queue_cache and re-reads it when the path watcher reports changes. Each reload finds the
' caret again by file name and queues unread metadata outward from it. The module at the end turns
' elements into their top files.
Option Compare Text
Imports viewer_core.properties

Public Class queue_some_files
    Inherits queue

    ''' <summary>
    ''' Rebuilds holder from the cache on every reload. Old elements are therefore replaced, and the
    ''' caret is found again by file name.
    ''' </summary>
    Public Class directory
        Inherits queue_some_files
        Implements path_watcher.static_path_watcher.path_watcher_call

        Private Protected cache As New queue_cache(Me)
        Private directory_path As String
        Sub New()
            MyBase.New(default_key_maker)
        End Sub
        ''' <summary>
        ''' Only the directory of file_name is kept; the file itself is used just to place the
        ''' caret.
        ''' </summary>
        Public Overloads Sub open(file_name As String)
            directory_path = core.IOF.common.path.get_directory_name(file_name)
            refresh_data(file_name)
        End Sub

        ''' <summary>
        ''' Each call builds a new store from the cache's listing of directory_path, picks the caret
        ''' in it, and queues unread files outward from the caret. For example, with caret index 2
        ''' of 5 files the order is 2,1,3,0,4. Math.Max turns a caret whose file is missing, index
        ''' -1, into index 0, giving plain front-to-back order.
        ''' </summary>
        Private Sub refresh_data(sync_over_file_name As String)
            Dim files = cache.get_files(directory_path)
            holder = New store(New [file](-1) {}, directory_path, Me)
            holder.refresh_elements(files)

            Dim new_caret As store.element = try_search_current_item(sync_over_file_name)

            If files.Count > 0 Then
                Dim temp_list As New List(Of [file])
                Dim caret_item_index As Integer = 0
                Dim offset As Integer = 0
                If new_caret IsNot Nothing Then caret_item_index = Math.Max(files.IndexOf(new_caret.top), 0)
                Do While caret_item_index - offset >= 0 OrElse caret_item_index + offset < files.Count
                    If caret_item_index - offset >= 0 Then
                        Dim f = files(caret_item_index - offset)
                        If Not exif_internal.is_metadata_readed(f) Then temp_list.Add(f)
                    End If
                    If offset > 0 Then
                        If caret_item_index + offset < files.Count Then
                            Dim f = files(caret_item_index + offset)
                            If Not exif_internal.is_metadata_readed(f) Then temp_list.Add(f)
                        End If
                    End If
                    offset += 1
                Loop
                background.common.file_read_properties.replace(temp_list)
            End If
            path_watcher.static_path_watcher.watch(Me, New String() {directory_path}, 499)

            ' The refresh event comes before the caret change. When no caret is found,
            ' update_caret clears the caret without an event.
            If Not new_caret Is Nothing Then MyBase.on_refresh(New EventArgs)
            update_caret(new_caret)
        End Sub
        ''' <summary>
        ''' Reloads around the caret's file. Without a caret the cache is reset but holder is not
        ''' rebuilt.
        ''' </summary>
        Public Sub path_changed(path_list As String()) Implements path_watcher.static_path_watcher.path_watcher_call.path_changed
            For Each path In path_list
                cache.reset_cache_for(path)
            Next
            If Not caret Is Nothing AndAlso Not caret.top Is Nothing Then
                refresh_data(caret.top.path)
            End If
        End Sub
        ''' <summary>
        ''' Without a caret the directory path itself is used as the name to search near, so open
        ''' must have run before this.
        ''' </summary>
        Public Overrides Sub refresh()
            Dim sync_over_file_name As String
            If caret IsNot Nothing Then
                sync_over_file_name = caret.top.path
            Else
                sync_over_file_name = holder.name
            End If

            cache.reset_cache_files()

            refresh_data(sync_over_file_name)
        End Sub

        Protected Overrides Function try_find_file(path As String, ByRef file As [file]) As Boolean
            Return cache._files.TryGetValue(path, file)
        End Function
        Public Overrides Function is_path_use(path As String) As Boolean
            If holder Is Nothing Then Return False
            Return holder.name = path
        End Function
        ''' <summary>
        ''' Returns the file's element when it belongs to the current holder; an element from an
        ''' older store fails the Contains test. Otherwise it returns the element at or just after
        ''' the name in natural order. With a1,a3,a5, a4 gives a5. A name past the end, such as a9,
        ''' gives the last element, and one before the start, such as a0, gives the first.
        ''' </summary>
        Private Function try_search_current_item(file_name As String) As store.element
            Dim file As [file] = Nothing
            Dim file_queue_item As store.element = Nothing
            If try_get_file(file_name, file) AndAlso Not (file.parent Is Nothing) Then file_queue_item = file.parent
            Dim queue_item As List(Of store.element) = holder.elements
            If queue_item IsNot Nothing AndAlso queue_item.Count > 0 Then
                If file_queue_item IsNot Nothing AndAlso queue_item.Contains(file_queue_item) Then
                    Return file_queue_item
                Else
                    For i = 0 To queue_item.Count - 2
                        Dim a_ = core.extensions._string.nat_compare(queue_item(i).top.path, file_name)
                        Dim b_ = core.extensions._string.nat_compare(queue_item(i + 1).top.path, file_name)
                        If a_ <> b_ Then
                            Select Case a_
                                Case 0
                                    Return queue_item(i)
                                Case Else
                                    Return queue_item(i + 1)
                            End Select
                        End If
                    Next

                    If core.extensions._string.nat_compare(queue_item.Last.top.path, file_name) = -1 Then
                        Return queue_item.Last
                    Else
                        Return queue_item.First
                    End If


                End If
            Else
                Return Nothing
            End If
        End Function

    End Class

    Private holder As store
    ''' <summary>
    ''' Lets subclasses choose the key maker; the public constructors use all_unique_key_maker.
    ''' </summary>
    Protected Sub New(key_maker As key_maker_function)
        MyBase.New(key_maker)
    End Sub
    Public Sub New(files As IEnumerable(Of String))
        MyBase.New(all_unique_key_maker)
        Me.open(files)
    End Sub
    Public Sub New()
        MyBase.New(all_unique_key_maker)
    End Sub
    ''' <summary>
    ''' The sequence is enumerated twice, once by Count and once by the loop, so it must give the
    ''' same files each time. Metadata for every file is read on the calling thread before the first
    ''' file is selected.
    ''' </summary>
    Public Sub open(files As IEnumerable(Of String))
        Dim f_name = String.Format(core.globals.localize("list of files"), files.Count)
        Dim l As New List(Of [file])
        For Each fx In files : l.Add(get_file(fx)) : Next
        holder = New store(l, f_name, Me)

        For Each itm In l
            If Not exif_internal.is_metadata_readed(itm) Then exif_internal.read_metadata(itm)
        Next

        Dim selected_queue_file = If(l.Count > 0, l.First.parent, Nothing)
        If selected_queue_file IsNot Nothing Then
            MyClass.current_item = selected_queue_file
            MyBase.on_refresh(New EventArgs)
        End If
    End Sub

    ''' <summary>
    ''' The argument is ignored; the whole queue is the one holder store.
    ''' </summary>
    Public Overrides Function first_item(ofItem As store.element) As store.element
        Return holder.elements.First
    End Function

    Public Overrides Function last_item(ofItem As store.element) As store.element
        Return holder.elements.Last
    End Function

    ''' <summary>
    ''' With e0..e4 and ofItem e3, Count 3 gives only e4, or e4,e0,e1 in ring mode. An item not in
    ''' holder gives an empty list.
    ''' </summary>
    Public Overrides Function next_items(ofItem As store.element, Count As Integer, Optional ring_mode As Boolean = False) As List(Of store.element)
        Dim itm_idx = holder.elements.IndexOf(ofItem)
        If itm_idx < 0 Then Return New List(Of store.element)
        itm_idx += 1
        Dim left = Count
        Dim itms As New List(Of store.element)
        Do While left > 0
            If itm_idx = holder.elements.Count Then
                If Not ring_mode Then Exit Do
                itm_idx = 0
            End If
            itms.Add(holder.elements(itm_idx))
            itm_idx += 1
            left -= 1
        Loop
        Return itms
    End Function

    ''' <summary>
    ''' With ofItem e1 and Count 3, the walk gives e0, or e0,e4,e3 in ring mode.
    ''' </summary>
    Public Overrides Function previous_items(ofItem As store.element, Count As Integer, Optional ring_mode As Boolean = False) As List(Of store.element)
        Dim itm_idx = holder.elements.IndexOf(ofItem)
        If itm_idx < 0 Then Return New List(Of store.element)
        itm_idx -= 1
        Dim left = Count
        Dim itms As New List(Of store.element)
        Do While left > 0
            If itm_idx < 0 Then
                If Not ring_mode Then Exit Do
                itm_idx = holder.elements.Count - 1
            End If
            itms.Add(holder.elements(itm_idx))
            itm_idx -= 1
            left -= 1
        Loop
        Return itms
    End Function

    ''' <summary>
    ''' A linear search over every file of every element.
    ''' </summary>
    Protected Overrides Function try_find_file(path As String, ByRef file As [file]) As Boolean
        If holder Is Nothing Then Return False
        For Each itm In holder.elements
            For Each itm_file In itm.items
                If itm_file.path = path Then
                    file = itm_file
                    Return True
                End If
            Next
        Next
        Return False
    End Function

    ''' <summary>
    ''' True when any element's directory matches; the match is case-insensitive through Option
    ''' Compare Text.
    ''' </summary>
    Public Overrides Function is_path_use(path As String) As Boolean
        If holder Is Nothing Then Return False
        For Each itm In holder.elements
            If itm.directory = path Then
                Return True
            End If
        Next
        Return False
    End Function

    Public Overrides Sub refresh()

    End Sub

    Private caret As store.element
    Public Overrides Property current_item As store.element
        Get
            Return caret
        End Get
        Set(value As store.element)
            update_caret(value)
        End Set
    End Property
    ''' <summary>
    ''' Overridable so subclasses can react to the caret changing. Clearing the caret raises no
    ''' event.
    ''' </summary>
    Protected Overridable Sub update_caret(value As store.element)
        If caret IsNot value Then
            caret = value
            If caret IsNot Nothing Then
                on_current_item_changed(New EventArgs)
            End If
        End If
    End Sub

    Public Overrides ReadOnly Property stores As store()
        Get
            If holder IsNot Nothing Then
                Return New store() {holder}
            Else
                Return New store(-1) {}
            End If
        End Get
    End Property
End Class

Public Module queue_common
    ''' <summary>
    ''' Keeps the input order and takes only each element's top file.
    ''' </summary>
    Public Function to_files_list(x As IEnumerable(Of queue.store.element)) As List(Of [file])
        Dim r As New List(Of [file])
        For Each itm In x
            r.Add(itm.top)
        Next
        Return r
    End Function
End Module
