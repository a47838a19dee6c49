' Abstract base for file queues; every instance registers itself in a shared weak collection, so
' the shared helpers can ask all live queues whether a path is in use, reuse an existing file
' object, report whether any queue is busy, or refresh them all after sort or extension settings
' change. Derived classes supply navigation, refresh and lookup, while this class filters file
' names by extension, builds grouping keys and gathers elements around a current one. Each queue
' owns stores, each store groups files into elements by the queue's key function, and each element
' keeps its files ordered by decoder priority. Option Compare Text makes the plain string
' comparisons here case-insensitive.
Option Compare Text

Imports viewer_core.formats
Imports System.Threading

Public MustInherit Class queue
    Implements queue.test_file_name_interface

#Region "static queue"
    ''' <summary>
    ''' Weak bag holding every constructed queue; each shared helper below iterates a to_array
    ''' snapshot rather than the bag itself.
    ''' </summary>
    Friend Shared instances As New core.background.concurrent_weak_bag(Of queue)

#Region "queue events"
    Public Event current_item_changed As EventHandler
    Public Event queue_refreshed As EventHandler
    Public Event process_state_change As EventHandler

    Protected Overridable Sub on_refresh(ByVal e As EventArgs)
        RaiseEvent queue_refreshed(Me, e)
    End Sub
    Protected Overridable Sub on_current_item_changed(ByVal e As EventArgs)
        RaiseEvent current_item_changed(Me, e)
    End Sub
#End Region

    ''' <summary>
    ''' Kept as Int32 so Interlocked can flip it: 0 idle, 1 busy. process_state converts it to
    ''' Boolean, nonzero giving True.
    ''' </summary>
    Private state_busy As Int32 = 0
    Public ReadOnly Property process_state() As Boolean
        Get
            Return state_busy
        End Get
    End Property
    ''' <summary>
    ''' CompareExchange makes the 0 to 1 change atomic, so process_state_change is raised only by
    ''' the call that actually changes the state; repeated im_busy calls raise nothing.
    ''' </summary>
    Protected Sub im_busy()
        If Interlocked.CompareExchange(state_busy, 1, 0) = 0 Then
            RaiseEvent process_state_change(Me, Nothing)
        End If
    End Sub
    ''' <summary>
    ''' Mirror of im_busy: only the 1 to 0 transition raises the event.
    ''' </summary>
    Protected Sub im_not_busy()
        If Interlocked.CompareExchange(state_busy, 0, 1) = 1 Then
            RaiseEvent process_state_change(Me, Nothing)
        End If
    End Sub
    ''' <summary>
    ''' True as soon as any registered queue has its flag set; with no queues registered it returns
    ''' False.
    ''' </summary>
    Public Shared Function is_process() As Boolean
        For Each q In instances.to_array
            If q.state_busy = 1 Then
                Return True
            End If
        Next

        Return False
    End Function

#Region "path"
    ''' <summary>
    ''' True if any live queue reports the path through its own is_path_use.
    ''' </summary>
    Friend Shared Function is_path_valid(ByVal path As String) As Boolean
        For Each q In instances.to_array
            If q.is_path_use(path) Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Searching every queue first lets an existing file object be reused; only when no queue has
    ''' the path does it fall back to append_global_file.
    ''' </summary>
    Public Shared Function get_file(ByVal path As String) As file
        Dim f As file = Nothing
        If Not try_get_file(path, f) Then
            f = com_extended.common.append_global_file(path)
        End If
        Return f

    End Function

    ''' <summary>
    ''' Stops at the first queue in the snapshot whose try_find_file succeeds.
    ''' </summary>
    Protected Friend Shared Function try_get_file(ByVal path As String, ByRef file As file) As Boolean
        For Each q In instances.to_array
            If q.try_find_file(path, file) Then
                Return True
            End If
        Next
        Return False
    End Function
#End Region

#Region "sorting"
    ''' <summary>
    ''' Direction is normalised: any value other than -1, including 0, is saved as 1. Unless told
    ''' not to, every queue then re-runs refresh so its lists follow the new order.
    ''' </summary>
    Public Shared Sub set_sort(ByVal criteria As String, ByVal direction As SByte, Optional ByVal refresh_all_file_lists As Boolean = True)
        globals.settings.files_sort_criteria = criteria

        If direction = -1 Then
            globals.settings.files_sort_direction = -1
        Else
            globals.settings.files_sort_direction = 1
        End If

        If refresh_all_file_lists Then
            For Each q In instances.to_array
                q.refresh()
            Next
        End If
    End Sub

    ''' <summary>
    ''' Applies the same normalisation on reading, so a stored value other than -1 comes back as 1.
    ''' </summary>
    Public Shared Sub get_sort(ByRef criteria As String, ByRef direction As SByte)
        direction = If(globals.settings.files_sort_direction = -1, CSByte(-1), CSByte(1))
        criteria = globals.settings.files_sort_criteria
    End Sub
#End Region

#End Region

#Region "groupping key maker"
    ''' <summary>
    ''' Cached copy of the grouping setting; True only for the with_files_names mode.
    ''' </summary>
    Private Shared grouping_key As Boolean = globals.settings.grouping = globals.settings.grouping_mode.with_files_names
    Public Shared Property grouping() As Boolean
        Get
            Return grouping_key
        End Get
        Set(ByVal value As Boolean)
            ' Writes through to the settings only on a real change, with False mapping to the
            ' unique mode. No queue is refreshed here; default_key_maker reads the flag at call
            ' time, so new keys apply when stores are next filled.
            If value <> grouping_key Then
                grouping_key = value

                If value Then
                    globals.settings.grouping = globals.settings.grouping_mode.with_files_names
                Else
                    globals.settings.grouping = globals.settings.grouping_mode.unique
                End If
            End If
        End Set
    End Property
#End Region

#Region "allowed_extensions"
    Public Shared Property allowed_extensions() As String()
        Get
            ' A missing or empty setting is first reset to images_extensions through the setter,
            ' which also refreshes every queue.
            If globals.settings.queue_showd_extensions Is Nothing _
                OrElse globals.settings.queue_showd_extensions.Count = 0 Then
                update_allowed_extensions_with_avalible()
            End If

            Return core.extensions._string.to_array(globals.settings.queue_showd_extensions)
        End Get
        Set(ByVal value As String())
            ' Dropping the shared hash makes base_test_file_name rebuild it from the new setting
            ' on its next call.
            base_extensions_hash = Nothing
            globals.settings.queue_showd_extensions = New Specialized.StringCollection()
            globals.settings.queue_showd_extensions.AddRange(value)
            For Each q In instances.to_array
                q.refresh()
            Next
        End Set
    End Property

    ''' <summary>
    ''' Resets the shared list to everything in images_extensions and, through the setter, refreshes
    ''' all queues.
    ''' </summary>
    Public Shared Sub update_allowed_extensions_with_avalible()
        allowed_extensions = formats.common.images_extensions.ToArray
    End Sub
#End Region

    ''' <summary>
    ''' Maps a file to the string under which a store groups it; files with equal keys share one
    ''' element.
    ''' </summary>
    Protected Friend Delegate Function key_maker_function(ByVal file As file) As String
    Protected Friend Shared ReadOnly default_key_maker As key_maker_function = Function(file As file)
                                                                                    ' With grouping on, the key is the directory with a
                                                                                    ' trailing slash plus crop_name, so files in one
                                                                                    ' folder with the same crop_name collapse into one
                                                                                    ' element; with it off the full path keeps every
                                                                                    ' file separate.
                                                                                    If grouping_key Then
                                                                                        Return core.extensions._string.with_slash(core.IOF.common.path.get_directory_name(file.path)) & file.file_info.crop_name
                                                                                    Else
                                                                                        Return file.path
                                                                                    End If
                                                                                End Function

    ''' <summary>
    ''' Ignores the grouping flag and always keys by full path.
    ''' </summary>
    Protected Friend Shared ReadOnly all_unique_key_maker As key_maker_function = Function(file) file.path

    ''' <summary>
    ''' Per-instance key function, readonly after construction, so only a constructor can replace
    ''' the default.
    ''' </summary>
    Protected Friend ReadOnly key_maker As key_maker_function = default_key_maker

#Region "constructor"

    ''' <summary>
    ''' Runs once before the type is first used, loading the globals that the shared members read.
    ''' </summary>
    Shared Sub New()
        globals.ensure_loaded()
    End Sub

    Protected Sub New()
        ' Every constructor chains here, so each queue is registered in instances.
        instances.add(Me)
    End Sub

    Protected Sub New(ByVal key_factory As key_maker_function)
        Me.New()
        ' Replaces the default key maker after registration.
        key_maker = key_factory
    End Sub

    Protected Sub New(ByVal key_factory As key_maker_function, ByVal sort_function As Func(Of file, file, Int32))
        Me.New()
        key_maker = key_factory
        sort_function = sort_function
    End Sub

#End Region

    Public MustOverride Function first_item(ByVal ofItem As store.element) As store.element
    Public MustOverride Function last_item(ByVal ofItem As store.element) As store.element
    Public MustOverride Function next_items(ByVal ofItem As store.element, ByVal Count As Int32, Optional ByVal ring_mode As Boolean = False) As Generic.List(Of store.element)
    Public MustOverride Function previous_items(ByVal ofItem As store.element, ByVal Count As Int32, Optional ByVal ring_mode As Boolean = False) As Generic.List(Of store.element)
    Public MustOverride Function is_path_use(ByVal path As String) As Boolean
    Public MustOverride Sub refresh()
    Public MustOverride ReadOnly Property stores() As store()
    Protected MustOverride Function try_find_file(ByVal path As String, ByRef file As file) As Boolean

    ''' <summary>
    ''' Shared extension set built lazily from settings; Nothing means either not built yet or that
    ''' every extension is allowed.
    ''' </summary>
    Protected Shared base_extensions_hash As Generic.HashSet(Of String)
    ''' <summary>
    ''' Per-queue filter; Nothing means this queue follows the shared list.
    ''' </summary>
    Protected local_allowed_extensions_hash As Generic.HashSet(Of String)
#Region "string table with expected extentions"
    Public Property local_allowed_extensions() As String()
        Get
            ' No local filter is reported as a single "*".
            If local_allowed_extensions_hash Is Nothing Then
                Return New String() {"*"}
            Else
                Return local_allowed_extensions_hash.ToArray
            End If
        End Get
        Set(ByVal ext_s As String())
            ' Nothing, an empty array or a lone "*" clears the local filter. Any other array is
            ' added to the existing set, so earlier entries stay; to replace them, clear with "*"
            ' first.
            If (ext_s Is Nothing OrElse ext_s.Count = 0 OrElse (ext_s.Count = 1 AndAlso ext_s(0) = "*")) Then
                local_allowed_extensions_hash = Nothing
                Return
            End If

            If local_allowed_extensions_hash Is Nothing Then
                local_allowed_extensions_hash = New Generic.HashSet(Of String)
            End If

            For Each ext In ext_s
                local_allowed_extensions_hash.Add(ext)
            Next

        End Set
    End Property

    ''' <summary>
    ''' Extension is taken without its dot and do_not_load is checked first. The hash uses the
    ''' default string comparer, so this lookup is case-sensitive despite Option Compare Text: with
    ''' local set {jpg}, "a.jpg" passes and "a.JPG" does not.
    ''' </summary>
    Public Function test_file_name(ByVal file_name As String) As Boolean Implements test_file_name_interface.test_file_name
        If local_allowed_extensions_hash Is Nothing Then
            Return base_test_file_name(file_name)
        Else
            Dim ext = core.extensions._string.without_dot(core.IOF.common.path.get_extension(file_name))
            If formats.common.do_not_load.Contains(ext) Then
                Return False
            Else
                Return local_allowed_extensions_hash.Contains(ext)
            End If
        End If
    End Function

    Protected Shared Function base_test_file_name(ByVal file_name As String) As Boolean
        ' An empty setting is filled from images_extensions, and the shared hash becomes that same
        ' set.
        If globals.settings.queue_showd_extensions Is Nothing OrElse globals.settings.queue_showd_extensions.Count = 0 Then
            base_extensions_hash = formats.common.images_extensions
            globals.settings.queue_showd_extensions = New Specialized.StringCollection()
            globals.settings.queue_showd_extensions.AddRange(base_extensions_hash.ToArray)
        ElseIf base_extensions_hash Is Nothing Then
            If ((globals.settings.queue_showd_extensions.Count <> 1) OrElse (globals.settings.queue_showd_extensions(0) <> "*")) Then
                base_extensions_hash = New Generic.HashSet(Of String)(core.extensions._string.to_array(globals.settings.queue_showd_extensions))
            End If
        End If

        Dim ext = core.extensions._string.without_dot(core.IOF.common.path.get_extension(file_name))
        ' Example: with the setting {"*"}, "x.abc" returns True unless abc is listed in
        ' do_not_load.
        If formats.common.do_not_load.Contains(ext) Then
            Return False
        ElseIf base_extensions_hash Is Nothing Then
            Return True
        Else
            Return base_extensions_hash.Contains(ext)
        End If
    End Function
#End Region

    Public MustOverride Property current_item() As store.element

#Region "rountup"
    Public Enum user_input_programm
        standart
        only_forward
        only_backward
    End Enum

    ''' <summary>
    ''' Gathers up to count elements around around_element, or around current_item when none is
    ''' given.
    ''' </summary>
    Public Overridable Function roundup(ByVal uip As user_input_programm, ByVal count As Int32, Optional ByVal around_element As store.element = Nothing) As Generic.IEnumerable(Of store.element)
        Dim e As store.element
        If around_element Is Nothing Then
            e = current_item
        Else
            e = around_element
        End If

        Select Case uip
            Case user_input_programm.only_forward
                Return next_items(e, count)
            Case user_input_programm.only_backward
                Return previous_items(e, count)
            Case Else
                ' Backward gets count \ 2 and forward the rest, so a short backward run hands its
                ' shortfall forward. Example: count 5 asks for 2 previous; if only 1 exists, 4
                ' next are requested.
                Dim pre = previous_items(e, count \ 2)
                Dim nex = next_items(e, count - pre.Count)

                Dim ox As New Generic.List(Of store.element)

                Dim e1 = nex.GetEnumerator
                Dim e2 = pre.GetEnumerator
                Dim r1 As Boolean = (nex.Count > 0)
                Dim r2 As Boolean = (pre.Count > 0)

                ' Alternates sides one element at a time, next first: n1, p1, n2, p2; once a side
                ' runs out the other continues alone. With both lists empty the first pass ends
                ' the loop and an empty list is returned.
                Do
                    r1 = e1.MoveNext
                    r2 = e2.MoveNext

                    If r1 Then
                        ox.Add(e1.Current)
                    End If
                    If r2 Then
                        ox.Add(e2.Current)
                    End If
                Loop While r1 OrElse r2

                Return ox

        End Select
    End Function
#End Region

    Public Interface test_file_name_interface
        Function test_file_name(ByVal file_name As String) As Boolean
    End Interface

#Region "changing current"
    ''' <summary>
    ''' Named group of elements owned by one queue; the cache maps each key to the first file that
    ''' created its element.
    ''' </summary>
    Public Class store
        Inherits link_object

        Public ReadOnly parent As queue
        Public ReadOnly name As String
        Private _elements As New Generic.List(Of store.element)
        ''' <summary>
        ''' ключ - путь
        ''' значение - файл
        ''' </summary>
        ''' <remarks></remarks>
        Private _files_cache As New Generic.Dictionary(Of String, file)

        Public ReadOnly Property elements() As Generic.List(Of store.element)
            Get
                ' The lock covers only fetching the reference; callers get the live list, not a
                ' copy.
                SyncLock _elements
                    Return _elements
                End SyncLock
            End Get
        End Property

#Region "fill"
        Public Sub New(ByVal files As Generic.IEnumerable(Of file), ByVal name As String, ByVal queue As queue)
            parent = queue
            Me.name = name
            refresh_elements(files)
        End Sub

        ''' <summary>
        ''' Rebuilds from scratch under the lock and returns the element count, which is below the
        ''' file count when keys collide. add skips a file it already holds by identity, so the add
        ''' here only matters for files joining an existing element.
        ''' </summary>
        Friend Function refresh_elements(ByVal files As Generic.IEnumerable(Of file)) As Int32
            SyncLock _elements
                _files_cache.Clear()
                _elements.Clear()
                For Each f In files
                    union(f).add(f)
                Next
                Return _elements.Count
            End SyncLock
        End Function

        Friend Function union(ByVal file As file) As element
            Dim f As file = Nothing
            Dim p As element = Nothing

            ' Key comes from parent.key_maker, or the path when none is set, so the cache key is
            ' the path only in those cases.
            Dim f_k As String
            If parent.key_maker Is Nothing Then
                f_k = file.path
            Else
                f_k = parent.key_maker(file)
            End If

            ' Cache hit returns the element of the first file stored under this key; the caller
            ' adds the new file to it.
            If _files_cache.TryGetValue(f_k, f) Then
                Return f.parent
            Else
                ' A file whose old element belongs to this store but is no longer listed, as after
                ' refresh_elements emptied the list, gets that same element object reused and
                ' refilled with just this file.
                If (Not (file.parent Is Nothing)) AndAlso file.parent.parent Is Me AndAlso Not elements.Contains(file.parent) Then
                    p = file.parent
                    p.clear()
                    p.add(file)

                    _files_cache(f_k) = file
                    elements.Add(p)

                    Return p
                Else
                    ' Otherwise a fresh element is created holding only this file.
                    p = New element(file, Me)
                    file.parent = p

                    _files_cache(f_k) = file
                    elements.Add(p)

                    Return p
                End If
            End If
        End Function
#End Region

        ''' <summary>
        ''' Empties every element's items before dropping them, so elements still referenced
        ''' elsewhere end up empty.
        ''' </summary>
        Public Sub clear()
            SyncLock _elements
                For Each e In _elements
                    e.clear()
                Next
                _elements.Clear()
                _files_cache.Clear()
            End SyncLock
        End Sub

        ''' <summary>
        ''' One group of files sharing a key; name and directory are taken from the first file and
        ''' stay fixed even when the element is reused.
        ''' </summary>
        Public Class element
            Inherits link_object

            Public ReadOnly parent As store
            Public ReadOnly name As String
            Public ReadOnly directory As String
            Public ReadOnly items As Generic.List(Of file)

            Protected Friend Sub New(ByVal first_file As file, ByVal store As store)
                directory = core.IOF.common.path.get_directory_name(first_file.path)
                name = first_file.file_info.crop_name

                items = New Generic.List(Of file)
                items.Add(first_file)
                first_file.parent = Me
                parent = store
            End Sub

            ''' <summary>
            ''' Linear search; the = comparison is case-insensitive under Option Compare Text.
            ''' </summary>
            Public Function try_get_file(ByVal path As String, ByRef file As file) As Boolean
                For Each f In items
                    If f.path = path Then
                        file = f
                        Return True
                    End If
                Next
                Return False
            End Function

            ''' <summary>
            ''' Highest-priority file; an empty element, as after clear, raises an out-of-range
            ''' error here.
            ''' </summary>
            Public ReadOnly Property top() As file
                Get
                    Return items(0)
                End Get
            End Property

            Private Shared Sub sort_list(ByVal items As Generic.List(Of file))
                items.Sort(Function(x As file, y As file) get_priority_level(x).CompareTo(get_priority_level(y)))
            End Sub

            ''' <summary>
            ''' Level is the extension's index in embeded_decoders, lower ranking first; an unlisted
            ''' extension gets the array length, after every listed one.
            ''' </summary>
            Private Shared Function get_priority_level(ByVal file As file) As Int32
                Dim pt = Array.IndexOf(formats.common.embeded_decoders, file.file_info.extension)
                If pt >= 0 Then
                    Return pt
                Else
                    Return formats.common.embeded_decoders.Length
                End If
            End Function

            Private Shared Function get_priority_file(ByVal list As Generic.IEnumerable(Of file)) As file
                Select Case list.Count
                    Case 0
                        Return Nothing
                    Case 1
                        Return list.First
                    Case Else
                        Dim top_length As Int32 = formats.common.embeded_decoders.Count
                        Dim current_length As Int32 = 0
                        Dim top_index As file = Nothing
                        For Each f In list
                            current_length = core.extensions._string.index_of(formats.common.embeded_decoders, f.file_info.extension)
                            If current_length >= 0 AndAlso current_length < top_length Then
                                top_length = current_length
                                top_index = f
                            End If
                        Next

                        If top_index Is Nothing Then
                            top_index = list.First
                        End If
                        Return top_index
                End Select
            End Function

            ''' <summary>
            ''' Sets parent even when the file is already present. Inserts before the first item
            ''' with a strictly higher level, so equal levels keep arrival order. Example: levels
            ''' [0, 3, 3] and a new level-3 file lands at index 3; a new level-1 file lands at index
            ''' 1.
            ''' </summary>
            Public Sub add(ByVal file As file)
                file.parent = Me
                If items.Count = 0 Then
                    items.Add(file)
                Else

                    Dim target_index = items.Count
                    Dim target_level As Int32 = get_priority_level(file)

                    For I = 0 To items.Count - 1
                        If file Is items(I) Then
                            Return
                        ElseIf get_priority_level(items(I)) > target_level Then
                            target_index = I
                            Exit For
                        End If
                    Next

                    items.Insert(target_index, file)
                End If
            End Sub

            Public Sub clear()
                items.Clear()
            End Sub
        End Class
    End Class
#End Region

End Class
