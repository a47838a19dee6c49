Namespace background
''' <summary>
''' Background workers over lists of files: each takes the files from the front of its list, one by
''' one, on its own threads.
''' </summary>
Public Module common

    ''' <summary>
    ''' Files whose metadata (EXIF) is read, nearest to the current file first.
    ''' </summary>
    Public ReadOnly file_read_properties As New file_conveyor(AddressOf read_properties)
    ''' <summary>
    ''' Files loaded at full size, such as the next picture of a slide show.
    ''' </summary>
    Public ReadOnly file_full_load_conveyor As New file_conveyor(AddressOf full_load)
    ''' <summary>
    ''' Files around the current one whose previews are loaded; runs when run is called.
    ''' </summary>
    Public ReadOnly file_preview_hd_conveyor As New file_conveyor(AddressOf preview_hd_load, False)

    Private ReadOnly preview_sizes As New List(Of KeyValuePair(Of WeakReference, Size))

    ''' <summary>
    ''' The size each owner (a window) shows pictures at. Previews are made to fit the largest.
    ''' </summary>
    Public Property file_preview_hd_sizes(owner As Object) As Size
        Get
            SyncLock preview_sizes
                For Each kv In preview_sizes
                    If ReferenceEquals(kv.Key.Target, owner) Then Return kv.Value
                Next
            End SyncLock
            Return Size.Empty
        End Get
        Set(value As Size)
            SyncLock preview_sizes
                preview_sizes.RemoveAll(Function(kv) Not kv.Key.IsAlive OrElse ReferenceEquals(kv.Key.Target, owner))
                preview_sizes.Add(New KeyValuePair(Of WeakReference, Size)(New WeakReference(owner), value))
            End SyncLock
        End Set
    End Property

    Private Function max_preview_size() As Size
        Dim result As Size = Size.Empty
        SyncLock preview_sizes
            For Each kv In preview_sizes
                If kv.Key.IsAlive Then result = New Size(Math.Max(result.Width, kv.Value.Width), Math.Max(result.Height, kv.Value.Height))
            Next
        End SyncLock
        Return result
    End Function

    Private Sub read_properties(f As [file])
        If Not properties.exif_internal.is_metadata_readed(f) Then properties.exif_internal.read_metadata(f)
    End Sub

    Private Sub full_load(f As [file])
        f.load([file].load_options.default_options)
    End Sub

    Private Sub preview_hd_load(f As [file])
        If f.load_preview([file].load_options.default_options Or [file].load_options.want_preview) Then
            ' A copy fitting the largest view is made, so showing the file needs no resampling.
            Dim view As Size = max_preview_size()
            If view.Width > 0 AndAlso view.Height > 0 Then f.images.make_image_in_dimension(view.Width, view.Height, image.bitmap_resample_quality.HighQuality)
        End If
    End Sub

    ''' <summary>
    ''' Works through a list of files with a given number of threads. A pass that is running keeps
    ''' going over the new list when the list changes.
    ''' </summary>
    Public NotInheritable Class file_conveyor
        Private ReadOnly work As Action(Of [file])
        Private ReadOnly run_on_change As Boolean
        Private ReadOnly pending As New List(Of [file])
        Private threads As Integer = 1
        Private ReadOnly worker As core.background.mono_function

        Friend Sub New(work As Action(Of [file]), Optional run_on_change As Boolean = True)
            Me.work = work
            Me.run_on_change = run_on_change
            worker = New core.background.mono_function(AddressOf pass, Threading.ThreadPriority.BelowNormal)
        End Sub

        ''' <summary>
        ''' The files still waiting, in order. Adding a file to it puts that file first:
        ''' to_top += file.
        ''' </summary>
        Public Property to_top As file_order
            Get
                SyncLock pending
                    Return New file_order(pending.ToArray)
                End SyncLock
            End Get
            Set(value As file_order)
                SyncLock pending
                    pending.Clear()
                    pending.AddRange(value.files)
                End SyncLock
                worker.run()
            End Set
        End Property

        ''' <summary>
        ''' The waiting files become files, in their order.
        ''' </summary>
        Public Sub replace(files As IEnumerable(Of [file]))
            SyncLock pending
                pending.Clear()
                If files IsNot Nothing Then pending.AddRange(files.Where(Function(f) f IsNot Nothing).Distinct)
            End SyncLock
            If run_on_change Then worker.run()
        End Sub

        ''' <summary>
        ''' Works through the waiting files with this many threads.
        ''' </summary>
        Public Sub run(thread_count As Integer)
            threads = Math.Max(1, thread_count)
            worker.run()
        End Sub

        Private Function take_next(ByRef f As [file]) As Boolean
            SyncLock pending
                If pending.Count = 0 Then Return False
                f = pending(0)
                pending.RemoveAt(0)
                Return True
            End SyncLock
        End Function

        Private Sub pass(token As core.background.cancel_token)
            Threading.Tasks.Parallel.For(0, threads, Sub(i)
                                                         Dim f As [file] = Nothing
                                                         Do While Not token.cancel_request AndAlso take_next(f)
                                                             If f.is_disposed Then Continue Do
                                                             ' A file that cannot be read is skipped.
                                                             Try
                                                                 work(f)
                                                             Catch ex As Exception
                                                             End Try
                                                         Loop
                                                     End Sub)
        End Sub
    End Class

    ''' <summary>
    ''' An order of files; file_order + file puts the file first and drops it further down.
    ''' </summary>
    Public NotInheritable Class file_order
        Public ReadOnly files As [file]()
        Public Sub New(files As [file]())
            Me.files = files
        End Sub
        Public Shared Operator +(order As file_order, f As [file]) As file_order
            If f Is Nothing Then Return order
            Return New file_order({f}.Concat(order.files.Where(Function(x) x IsNot f)).ToArray)
        End Operator
    End Class
End Module
End Namespace
