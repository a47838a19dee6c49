' Queues exactly one file. Open wraps the file in a single-element store, reads its metadata on
' the calling thread and selects it. Navigation gives the caret for first and last and nothing for
' next and previous, and refresh does nothing. File lookups only see the files of the caret's
' element.
Option Compare Text
Imports viewer_core.properties

Public Class queue_one_file
    Inherits queue

    Private holder As store
    ''' <summary>
    ''' A file this queue already holds is reused. Otherwise a new file object is made, so a second
    ''' Open of the same path keeps one instance.
    ''' </summary>
    Public Sub Open(File_Name As String)
        Dim f As [file] = Nothing
        If Not try_get_file(File_Name, f) Then
            f = New [file](File_Name)
        End If

        holder = New store({f}, File_Name, Me)
        If Not exif_internal.is_metadata_readed(f) Then exif_internal.read_metadata(f)

        ' Selection and the refresh event happen only when the file ended up with a parent element
        ' after the store was built. MyClass calls this class's own property even if a subclass
        ' overrides it.
        Dim selected_queue_file = f.parent
        If selected_queue_file IsNot Nothing Then
            MyClass.current_item = selected_queue_file
            on_refresh(New EventArgs)
        End If
    End Sub

    ''' <summary>
    ''' The argument is ignored; a single file is both the first and the last item.
    ''' </summary>
    Public Overrides Function first_item(ofItem As store.element) As store.element
        Return caret
    End Function

    Public Overrides Function last_item(ofItem As store.element) As store.element
        Return caret
    End Function

    Public Overrides Function next_items(ofItem As store.element, Count As Integer, Optional ring_mode As Boolean = False) As List(Of store.element)
        Return New List(Of store.element)
    End Function

    Public Overrides Function previous_items(ofItem As store.element, Count As Integer, Optional ring_mode As Boolean = False) As List(Of store.element)
        Return New List(Of store.element)
    End Function

    Protected Overrides Function try_find_file(path As String, ByRef file As [file]) As Boolean
        ' Before Open there is no caret and nothing is found.
        If caret Is Nothing Then Return False
        For Each itm In caret.items
            If itm.path = path Then
                file = itm
                Return True
            End If
        Next
        Return False
    End Function

    Public Overrides Function is_path_use(path As String) As Boolean
        If caret Is Nothing Then Return False
        ' The comparison is case-insensitive because of Option Compare Text.
        Return path = caret.directory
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
    ''' Unlike queue_some_files, the event also fires when the caret becomes Nothing.
    ''' </summary>
    Private Sub update_caret(value As store.element)
        If caret IsNot value Then
            caret = value
            on_current_item_changed(New EventArgs)
        End If
    End Sub

    ''' <summary>
    ''' Returns an empty array before Open, so callers never receive Nothing.
    ''' </summary>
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
