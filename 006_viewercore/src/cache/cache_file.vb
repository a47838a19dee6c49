' Keeps a keyed byte store in a single file, where each key owns a record of three slots and each
' slot holds a byte block plus eight bytes of extended data. Writes and deletions are only queued
' in memory under a lock on the instance; reads check those queues first and otherwise go through
' the index in master_map and the shared read stream. save applies the queued deletions to the
' index, closes the read stream, writes the pending blocks, the index and the header under a lock
' shared by all instances, and then reopens the stream. Writer references start a delayed save
' once the last one is released, and close saves whatever is still queued.
Imports System.IO
Imports System.Threading
Imports System.Threading.Thread
Imports System.Runtime.InteropServices
Imports core.extensions._array
Imports core.IOF.common.path
Imports core.IOF
Imports viewer_core.contract

Namespace cache

''' <summary>
''' Записывает/читает данные в/из кэша
''' </summary>
''' <remarks></remarks>
Public Class cache_file
    Implements IDisposable


    Private Const write_start_delay_from_references As Integer = 6300
    '^ Задержка таймера при добавлении одной ссылки (добавлении одного объекта, которому нужен этот кэш)

    Public Const extended_data_length As Integer = 8
    Private Const minimum_block_size As Integer = 700
    ''' <summary>
    ''' Key that replaces a null or empty key, so all such calls reach the same record.
    ''' </summary>
    Private Const root_key As String = "*root*key*"

    ''' <summary>
    ''' Shared by all instances, so only one cache file in the process writes at a time.
    ''' </summary>
    Friend Shared write_lock_object As Object = New Object()

    ''' <summary>
    ''' Index of records and free-space map; it is built with this instance as parent, so its loads
    ''' read through data_stream.
    ''' </summary>
    Private master As New master_map(Me) '- собственно данные "индекса"
#Region "Shared (""public"") read stream"

    Private WithEvents data_stream As shared_closed_read_stream
    '^ Публичный поток для чтения. Он сам следит за некорректностью чтения любого свойства (глобально, не только в нашем кэше)	
    ' И вызывает методы объекта, если его объект закрыл.

#End Region
    ''' <summary>
    ''' Queued writes, keyed first by key and then by slot index, each holding the block and
    ''' extended data to write on the next save.
    ''' </summary>
    Private ReadOnly write_data As Dictionary(Of String, Dictionary(Of Integer, write_one_entry))
    ''' <summary>
    ''' Per key, the slots whose stored data is to be freed on the next save.
    ''' </summary>
    Private ReadOnly objects_to_delete As Dictionary(Of String, List(Of Integer))
    ''' <summary>
    ''' Keys whose whole record is to be dropped on the next save; reads treat them as absent at
    ''' once.
    ''' </summary>
    Private ReadOnly keys_to_delete As HashSet(Of String)

    Public ReadOnly file_name As String


    ''' <summary>
    ''' True while anything is queued; try_save uses it to skip an empty save.
    ''' </summary>
    Private Function need_save() As Boolean
        Return write_data.Count > 0 OrElse objects_to_delete.Count > 0 OrElse keys_to_delete.Count > 0
    End Function

    ''' <summary>
    ''' Count of objects that still write through this cache; it is changed only with Interlocked.
    ''' </summary>
    Private references As Integer = 0

    ''' <summary>
    ''' A new writer cancels a delayed save that is already waiting.
    ''' </summary>
    Public Sub add_writer_reference()
        threading.Interlocked.Add(references, 1)
        write_delay.stop()
    End Sub
    ''' <summary>
    ''' When the count drops to zero the delay restarts, so the save runs only after writers have
    ''' been gone for the whole write_start_delay_from_references period.
    ''' </summary>
    Public Sub remove_writer_reference()
        Dim r = threading.Interlocked.Add(references, -1)
        If r = 0 Then
            write_delay.start()
        ElseIf r < 0 Then
            ' A negative count means there were more releases than adds.
            Throw New Exception("Вернули деньги... а не брали о_О")
        End If
    End Sub

    ''' <summary>
    ''' When the delay runs out, timer_out_elasped calls try_save, which saves only if something is
    ''' queued.
    ''' </summary>
    Private ReadOnly write_delay As New core.background.delay(write_start_delay_from_references, AddressOf timer_out_elasped)
    Private Sub timer_out_elasped()
        try_save()
    End Sub

    Private is_closed As Boolean = False
	
    ''' <summary>
    ''' The read stream opens only when check_create_directory reports the directory as usable. The
    ''' queue collections must exist before try_load, because a failed load calls reset, which
    ''' clears them.
    ''' </summary>
    Public Sub New(file_name As String)
        Me.file_name = file_name
        If check_create_directory(get_directory_name(file_name)) Then
            open_data_stream()
        End If

        Me.write_data = New Dictionary(Of String, Dictionary(Of Integer, write_one_entry))
        Me.objects_to_delete = New Dictionary(Of String, List(Of Integer))
        Me.keys_to_delete = New HashSet(Of String)

        '' Короче. Проверим, и если ФОС, то обнуляем его тут
        If Not master.try_load() Then
            ' A failed load can leave a half-read header or index, so the index, the free map and
            ' the queues are all cleared.
            reset()
        End If
    End Sub

    Private Sub reset()
        SyncLock Me
            master.clear()
            write_data.Clear()
            objects_to_delete.Clear()
            keys_to_delete.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Each save closes the stream and calls this again, so reads see the file as it was last
    ''' written.
    ''' </summary>
    Private Sub open_data_stream()
        data_stream = New shared_closed_read_stream(file_name)
        data_stream.hidden = True
    End Sub
	
	Private Sub this_error(ex As Exception)
		
	End Sub

    ''' <summary>
    ''' Looks only at the loaded index, so a key that exists only in the write queue, or that is
    ''' queued for deletion, is reported as it stands on disk.
    ''' </summary>
    Public Function is_key_present(key As String) As Boolean
        make_not_empty(key)
        Return master.indexer.contains_key(key)

    End Function

    Public Function is_object_present(key As String, Optional object_index As record_object_index = record_object_index.important_props) As Boolean

        make_not_empty(key)

        Dim r As record, e As entry
        Dim x As Dictionary(Of Integer, write_one_entry)
        Dim y As write_one_entry

        SyncLock Me
            If write_data.TryGetValue(key, x) AndAlso x.TryGetValue(object_index, y) Then
                ' A queued write counts as present only when its block is longer than four bytes.
                ' The same bound applies to stored entries below, and a slot queued for deletion
                ' is absent even while the index still has it.
                Return (Not y.data Is Nothing) AndAlso y.data.Length > 4
            End If
            Return Not scheduled_to_delete(key, object_index) AndAlso
                master.indexer.try_get_record(key, r) AndAlso
                r.try_get_entry(object_index, e) AndAlso
                e.start_position > 0 AndAlso
                e.length > 4
        End SyncLock

    End Function

    Public Function keys() As List(Of String)
        Return master.indexer.keys()
    End Function

    Public Sub delete_object(key As String, Optional object_index As record_object_index = record_object_index.important_props)
        make_not_empty(key)
        SyncLock Me
            ' Dropping the queued write first means that a set_bytes followed by delete_object
            ' leaves nothing to save for this slot.
            delete_object_from_write(key, object_index)

            ''Если тут ничего нет, то мы это в скоре удалим, но пока-что это ещё живой объект
            Dim d As List(Of Integer)

            If objects_to_delete.TryGetValue(key, d) Then
                If Not d.Contains(object_index) Then '- удаляем, только если это добавилось в лист на удаление впервые. 
                    ' Adds the slot only while some other slot of the key is still not scheduled.
                    ' Example: with {0} scheduled, deleting slot 1 finds slot 2 free and gives
                    ' {0,1}; deleting slot 2 afterwards finds no such slot, so the whole key goes
                    ' to delete_key instead.
                    For i = 0 To 2
                        If Not d.Contains(i) AndAlso
                           (i <> object_index) Then
                            d.Add(object_index)
                            Exit Sub
                        End If
                    Next

                    ' если мы дошли сюда, значит, мы удалили все объекты, и надо удалять весь ключ
                    objects_to_delete.Remove(key)

                    ' delete_key takes the lock on the instance again on the same thread, which
                    ' SyncLock allows.
                    delete_key(key)
                End If
            Else
                ' The first deletion for this key starts its list with just this slot.
                d = New List(Of Integer)
                d.Add(object_index)
                objects_to_delete(key) = d
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Callers hold the lock on the instance. An emptied slot map is removed, so need_save does not
    ''' count it as pending work.
    ''' </summary>
    Private Sub delete_object_from_write(key As String, Optional object_index As record_object_index = record_object_index.important_props)
        Dim t As Dictionary(Of Integer, write_one_entry)
        If write_data.TryGetValue(key, t) Then
            t.Remove(object_index)
            If t.count = 0 Then
                write_data.Remove(key)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Queued writes for the key are dropped and the whole record is freed on the next save; any
    ''' list left in objects_to_delete for it finds no record in save, because the key loop has
    ''' already removed it.
    ''' </summary>
    Public Sub delete_key(key As String)
        make_not_empty(key)
        SyncLock Me
            write_data.Remove(key)
            keys_to_delete.Add(key)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Возвращает байты по ключу
    ''' </summary>
    ''' <param name="key"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function get_bytes(key As String, Optional object_index As record_object_index = record_object_index.important_props) As Byte()
        make_not_empty(key)
        SyncLock Me
            Dim x As Dictionary(Of Integer, write_one_entry)

            Dim y As write_one_entry

            ' A queued write wins over the file, and its array is returned as stored, without a
            ' copy.
            If write_data.TryGetValue(key, x) AndAlso
                    x.TryGetValue(object_index, y) Then

                Return y.data
            Else
                Dim r As record
                Dim e As entry
                Dim bytes As Byte()

                ' Reads the file only for a slot that is not queued for deletion and has a
                ' positive start and length. A start of zero marks an empty slot, since blocks are
                ' placed after the header.
                If Not scheduled_to_delete(key, object_index) AndAlso
                  master.indexer.try_get_record(key, r) AndAlso
                  r.try_get_entry(object_index, e) AndAlso
                  e.start_position > 0 AndAlso
                  e.length > 0 Then


                    ' A failed read falls through to Nothing, the same result as a missing key.
                    If data_stream.try_read_bytes(e.start_position, bytes, e.length) Then
                        Return bytes
                    End If
                End If

            End If

            Return Nothing

        End SyncLock
    End Function

    Public Function get_extended_data(key As String, Optional object_index As record_object_index = record_object_index.important_props) As Byte()
        make_not_empty(key)
        SyncLock Me
            Dim x As Dictionary(Of Integer, write_one_entry)
            Dim y As write_one_entry

            ' A queued write gives its own extended data, which is Nothing when set_bytes did not
            ' get an eight-byte array.
            If write_data.TryGetValue(key, x) AndAlso
                    x.TryGetValue(object_index, y) Then
                Return y.extended_data
            Else
                Dim r As record
                Dim e As entry
            
                ' try_get_entry succeeds for any index from 0 to 2, so an existing record returns
                ' the extended data even of an empty slot.
                If Not scheduled_to_delete(key, object_index) AndAlso
                        master.indexer.try_get_record(key, r) AndAlso
                        r.try_get_entry(object_index, e) Then
                    Return e.extended_data
                End If

            End If

            Return Nothing
        End SyncLock

    End Function

    ''' <summary>
    ''' True when the whole key or this one slot is queued for deletion; callers hold the lock on
    ''' the instance.
    ''' </summary>
    Private Function scheduled_to_delete(key As String, object_index As record_object_index) As Boolean
        Dim i As List(Of Integer) = Nothing

        Return (keys_to_delete.Contains(key)) OrElse
                (objects_to_delete.TryGetValue(key, i) AndAlso
                 i.Contains(object_index))
    End Function
    ''' <summary>
    ''' Lets a new write bring a slot back; the caller holds the lock on the instance.
    ''' </summary>
    Private Function remove_from_plan_to_delete(key As String, object_index As record_object_index) As Boolean
        Dim d As List(Of Integer) = Nothing
        ' A whole-key deletion becomes a deletion of the other two slots. Example: writing slot 1
        ' of a key in keys_to_delete leaves objects_to_delete(key) = {0, 2}.
        If keys_to_delete.Remove(key) Then
            d = New List(Of Integer)
            For i = 0 To 2
                If i <> object_index Then
                    d.Add(i)
                End If
            Next
            objects_to_delete(key) = d
            Return True
        End If
        ' Otherwise only this slot leaves the list, and an emptied list is removed. The result is
        ' always True.
        If objects_to_delete.TryGetValue(key, d) Then
            If d.Contains(object_index) Then
                d.Remove(object_index)
                If d.Count = 0 Then
                    objects_to_delete.Remove(key)
                End If
            End If
        End If
        Return True
    End Function

#Region "Запись в кэш"

    ''' <summary>
    ''' The parameter is ByRef, so the caller's own key variable is replaced with root_key.
    ''' </summary>
    Private Shared Sub make_not_empty(ByRef key As String)
        If [String].IsNullOrEmpty(key) Then
            key = root_key
        End If
    End Sub

    Public Sub set_bytes(key As String, bytes As Byte(), Optional object_index As record_object_index = record_object_index.important_props,
                          Optional extended_data As Byte() = Nothing)
        make_not_empty(key)

        Dim wo As write_one_entry

        ' Extended data is kept only when it has exactly extended_data_length bytes; anything else
        ' is dropped, and the slot is saved with eight zero bytes.
        If (Not extended_data Is Nothing) AndAlso (extended_data.Length = extended_data_length) Then
            wo = New write_one_entry(object_index, bytes, extended_data)
        Else
            wo = New write_one_entry(object_index, bytes)
        End If

        SyncLock Me
            ' Writing a slot takes the key off keys_to_delete, keeping its other slots scheduled,
            ' and this slot off objects_to_delete, so the new data is both visible and saved.
            remove_from_plan_to_delete(key, object_index)
            Dim d As Dictionary(Of Integer, write_one_entry)

            ' A later write to the same slot replaces the earlier queued one.
            If write_data.TryGetValue(key, d) Then
                d(object_index) = wo
            Else
                d = New Dictionary(Of Integer, write_one_entry)
                d.Add(object_index, wo)
                write_data(key) = d
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Сохраняет. Правда.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function save() As Boolean
        SyncLock Me
            ' Deep copies of the free map and the index are taken before any change, so a failed
            ' write can put both back.
            Dim r = master.get_backup
            Dim i = master.indexer.get_backup

            Dim rec As record

            ' Every slot of a deleted key returns its range to the free map before the record
            ' leaves the index.
            For Each ns In keys_to_delete
                If master.indexer.try_get_record(ns, rec) Then '100% потому что только что чистили.
                    For Each entry In rec.entries
                        master.free_data(entry.start_position, entry.length)
                        entry.clear()
                    Next
                    master.indexer.remove(ns)
                End If

            Next

            For Each ns In objects_to_delete
                If master.indexer.try_get_record(ns.Key, rec) Then
                    For Each t2 In ns.Value
                        Dim e As entry
                        If rec.try_get_entry(t2, e) Then
                            master.free_data(e.start_position, e.length)
                            e.clear()
                            ' entry is a structure, so the cleared copy must be stored back into
                            ' the record's array.
                            rec.entries(t2) = e
                        End If
                    Next
                    If rec.is_free() Then
                        master.indexer.remove(ns.Key)
                    End If
                End If
            Next

            Dim sr As Boolean = False

            ' The read stream is closed before the write stream opens on the same file, and it is
            ' reopened below whether or not the save succeeds.
            data_stream.close()

            SyncLock write_lock_object
                Using wst = open_write_stream()

                    Try
                        ' open_write_stream may return Nothing, and then save returns False; an
                        ' exception while writing also leaves sr False.
                        sr = save(wst)
                    Catch ex As Exception										
                    End Try
                End Using
            End SyncLock

            ' Only a successful save empties the queues. On failure they stay, so the next
            ' try_save repeats the whole save against the restored index.
            If sr Then
                keys_to_delete.Clear()
                objects_to_delete.Clear()
                write_data.Clear()
            Else
                master.indexer.set_backup(i)
                master.set_backup(r)
            End If

            open_data_stream()

            Return sr
        End SyncLock

    End Function


    ''' <summary>
    ''' Returns False both when nothing is queued and when the save fails.
    ''' </summary>
    Public Function try_save() As Boolean
        If need_save() Then
            Return save()
        End If
        Return False
    End Function

    ''' <summary>
    ''' Writes the queued blocks, then lets master_map write the index and the header; without a
    ''' stream it returns False.
    ''' </summary>
    Private Function save(write_stream As Stream) As Boolean
        If Not write_stream Is Nothing Then
            ' When the index is empty before the queued writes are added, the old file contents
            ' are discarded by cutting the file to zero length.
            If master.indexer.count = 0 Then
                write_stream.SetLength(0)
            End If

            ' get_record creates an empty record for a key that is written for the first time.
            For Each wd In write_data
                Dim d As record
                d = master.indexer.get_record(wd.Key)


                For Each x In wd.Value
                    ' The slot's old range is freed before the new block is placed, so write_bytes
                    ' may reuse it.
                    With d.entries(x.Key)
                        If .start_position > 0 AndAlso .length > 0 Then
                            master.free_data(.start_position, .length)
                        End If
                    End With
                    d.entries(x.Key) = write_bytes(write_stream, x.Value)

                Next

            Next

            ' The index and the header go last, so they describe the blocks just written.
            Return master.save(write_stream)
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Tries ten times: r counts down from 9 to 0, with a 10 ms pause after each failed attempt
    ''' except the last, after which Nothing is returned.
    ''' </summary>
    Private Function open_write_stream() As FileStream
        Dim r As Integer = 10

        Do
            r -= 1
            Try
                ' Read sharing lets other handles keep the file open for reading while this
                ' instance writes.
                Return New FileStream(data_stream.real_file_name, FileMode.OpenOrCreate, FileAccess.Write, FileShare.Read)
            Catch ex As Exception
                If (r > 0) Then
                    Sleep(10)
                Else
                    Return Nothing
                End If
            End Try
        Loop

    End Function

    ''' <summary>
    ''' The block goes where master_map.get_pointer_for says, either a reused free range or the end
    ''' of the file. The returned entry carries the position, the length and the extended data for
    ''' the index.
    ''' </summary>
    Private Function write_bytes(s As FileStream, write As write_one_entry) As entry
        Dim len As ULong = write.data.Length
        Dim pos As ULong = master.get_pointer_for(s, len)
        s.Seek(pos, SeekOrigin.Begin)
        s.Write(write.data, 0, len)
        Return New entry(pos, len, write.extended_data)
    End Function

    ''' <summary>
    ''' Runs once, and later calls return at once. Pending changes are saved before the read stream
    ''' is closed.
    ''' </summary>
    Friend Sub close()
        SyncLock Me
            If is_closed Then
                Exit Sub
            End If
            is_closed = True
            try_save()

            If Not data_stream Is Nothing Then
                data_stream.close()
            End If
        End SyncLock

    End Sub

    Private disposedValue As Boolean
    ''' <summary>
    ''' Only disposing = True closes the file, and only on the first call.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                close()
            End If

        End If
        disposedValue = True
    End Sub


    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
    End Sub

#End Region
#Region "Обработчики событий"
    ''' <summary>
    ''' Reopens the stream and reloads the index and the free map from the file. If that fails,
    ''' reset also discards all queued writes and deletions.
    ''' </summary>
    Private Sub data_stream_need_re_read(sender As Object, e As EventArgs) Handles data_stream.need_re_read
        SyncLock Me
            open_data_stream()

            If Not master.try_load() Then
                reset()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Removes this file's entry from holders by file name when the stream reports that it was
    ''' closed.
    ''' </summary>
    Private Sub data_stream_need_close(sender As Object, e As EventArgs) Handles data_stream.need_close
        holders.remove(file_name)
    End Sub

#End Region
#Region "Структуры"

#Region "Данные"

    ''' <summary>
    ''' Three slots per key, one for each index from 0 to 2; a serialized record is three entries,
    ''' or 72 bytes.
    ''' </summary>
    Private Class record
        Public entries() As entry = New entry(2) {}
        ''' <summary>
        ''' Each entry is copied with its own extended data array, so backups do not share arrays
        ''' with the live index.
        ''' </summary>
        Public Function clone() As record
            Dim r As New record()
            For i = 0 To entries.Length - 1
                r.entries(i) = entries(i).clone
            Next
            Return r
        End Function

        Public Sub New()

        End Sub

        Public Sub New(bytes() As Byte, ByRef start_index As Integer)
            ' Needs the full 72 bytes (3 × entry.size_bytes) from start_index; start_index is
            ' ByRef, so the caller continues after the record.
            If start_index + 72 > bytes.Length Then
                Throw New Exception("Данных попалось мало")
            End If
            For i = 0 To 2
                entries(i).read(bytes, start_index)
            Next
        End Sub

        ''' <summary>
        ''' Writes the three entries in slot order, matching the reading constructor.
        ''' </summary>
        Public Sub write(m As IO.MemoryStream)
            For i = 0 To 2
                entries(i).write(m)
            Next
        End Sub

        ''' <summary>
        ''' Fails only for an index outside 0 to 2.
        ''' </summary>
        Public Function try_get_entry(index As Integer, ByRef entry As entry) As Boolean
            If (Not entries Is Nothing) AndAlso
             (index >= 0) AndAlso
             (index < entries.Length) Then
                entry = entries(index)
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' A record is free when no slot has both a positive start and a positive length; save then
        ''' removes it from the index.
        ''' </summary>
        Public Function is_free() As Boolean
            For Each e In entries
                If e.start_position > 0 AndAlso
                    e.length > 0 Then
                    Return False
                End If
            Next

            Return True
        End Function

    End Class

    ''' <summary>
    ''' Position and length of one stored block plus its eight extended bytes; as a structure it is
    ''' copied on every assignment.
    ''' </summary>
    Private Structure entry

        ''' <summary>
        ''' 8 bytes of start, 8 bytes of length and 8 extended bytes.
        ''' </summary>
        Public Const size_bytes As Integer = 24

        Public Function clone() As entry
            Dim c = Me
            If Not extended_data Is Nothing Then
                c.extended_data = extended_data.Clone
            End If
            Return c
        End Function

		Public start_position As ULong
		Public length As ULong
		Public extended_data() As Byte

		Public Sub New(sp As Long, ln As Long, ext_data() As Byte)
			start_position = sp
			length = ln
			extended_data = New Byte(7) {}
			' The array is always eight bytes long, and a shorter or missing ext_data leaves it
			' zero.
			If (Not ext_data Is Nothing) AndAlso (ext_data.Length >= extended_data_length) Then
				Array.Copy(ext_data, 0, extended_data, 0, extended_data_length)
			End If
		End Sub

        ''' <summary>
        ''' Reads the same 24-byte layout that write produces.
        ''' </summary>
        Public Sub read(bytes() As Byte, ByRef start_index As Integer)
            start_position = bytes.read_uint64(start_index)
            length = bytes.read_uint64(start_index)

            extended_data = New Byte(7) {}
            Array.Copy(bytes, start_index, extended_data, 0, extended_data_length)
            start_index += extended_data_length

        End Sub

        Public Sub write(m As IO.MemoryStream)
            m.write_uinteger64(start_position)
            m.write_uinteger64(length)
            ' Missing or odd-sized extended data is written as zeros, so each entry takes exactly
            ' size_bytes in the index.
            If extended_data Is Nothing OrElse
                    extended_data.Length <> extended_data_length Then
                For i = 1 To extended_data_length
                    m.WriteByte(0)
                Next
            Else
                m.Write(extended_data, 0, extended_data_length)
            End If
        End Sub

        ''' <summary>
        ''' A zero start and length mark the slot as empty for is_free and for the presence checks.
        ''' </summary>
        Public Sub clear()
            start_position = 0
            length = 0
            extended_data = New Byte(7) {}
        End Sub
    End Structure


#End Region

    ''' <summary>
    ''' Maps keys to records, and every member locks _dict. The serialized form is the signature,
    ''' the count, and then each key string followed by its record.
    ''' </summary>
    Private Class indexer
        Private _dict As New Dictionary(Of String, record)
        Private Const indexer_signature As UInteger = 4294626957UI

        ''' <summary>
        ''' Deep copy taken by save, so that a failed write can restore it through set_backup.
        ''' </summary>
        Friend Function get_backup() As Dictionary(Of String, record)
            Dim r As New Dictionary(Of String, record)
            SyncLock _dict
                For Each x In _dict
                    r.add(x.Key, x.Value.clone)
                Next
                Return r
            End SyncLock
        End Function
        ''' <summary>
        ''' Сохраняет бэкап словаря.
        ''' </summary>
        ''' <param name="new_records"></param>
        ''' <remarks></remarks>
        Friend Sub set_backup(new_records As Dictionary(Of String, record))
            SyncLock _dict
                _dict = new_records
            End SyncLock
        End Sub

        ''' <summary>
        ''' The dictionary is cleared before the signature check, so a failed read leaves it empty.
        ''' </summary>
        Public Function read(bytes() As Byte, ByRef start_index As Integer) As Boolean
            SyncLock _dict
                _dict.clear
                ' start_index is moved past the four signature bytes by hand below.
                If bytes.get_uint32(start_index) = indexer_signature Then
                    start_index += 4
                    Dim c = bytes.read_uint32(start_index)
                    For i As UInteger = 1 To c
                        Dim s = bytes.read_string(start_index)
                        _dict(s) = New record(bytes, start_index)
                    Next
                    Return True
                End If
            End SyncLock
            Return False
        End Function

        ''' <summary>
        ''' The output matches what read expects, and the caller disposes the stream.
        ''' </summary>
        Public Function export() As IO.MemoryStream
            Dim m As New MemoryStream
            SyncLock _dict
                Dim ue = indexer_signature
                m.write_uinteger32(ue)
                m.write_uinteger32(_dict.count)
                For Each n In _dict
                    m.write_string(n.Key)
                    n.Value.write(m)
                Next
            End SyncLock
            Return m
        End Function

        Public Function try_get_record(key As String, ByRef rec As record) As Boolean
            SyncLock _dict
                Return _dict.TryGetValue(key, rec)
            End SyncLock
        End Function

        ''' <summary>
        ''' Unlike try_get_record, this adds an empty record when the key is missing, so save can
        ''' fill in the slots of a new key.
        ''' </summary>
        Public Function get_record(key As String) As record
            SyncLock _dict
                Dim r As record
                If Not _dict.TryGetValue(key, r) Then
                    r = New record
                    _dict(key) = r
                End If
                Return r
            End SyncLock
        End Function

        Public Function contains_key(key As String) As Boolean
            SyncLock _dict
                Return _dict.ContainsKey(key)
            End SyncLock
        End Function

        Public Function keys() As List(Of String)
            SyncLock _dict
                Return _dict.Keys.tolist()
            End SyncLock
        End Function

        Public Function remove(key As String) As Boolean
            SyncLock _dict
                Return _dict.remove(key)
            End SyncLock
        End Function
        Public Sub clear()
            SyncLock _dict
                _dict.Clear()
            End SyncLock
        End Sub

        ''' <summary>
        ''' Существующие объекты
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function count() As Integer
            SyncLock _dict
                Return _dict.Count
            End SyncLock
        End Function

    End Class

    ''' <summary>
    ''' One queued write for a slot: the block and the optional extended data.
    ''' </summary>
    Private Structure write_one_entry
        Public ReadOnly index As Integer
        Public ReadOnly data As Byte()
        Public ReadOnly extended_data() As Byte

        Public Sub New(index As Integer, data As Byte())
            Me.index = index
            Me.data = data
            extended_data = Nothing
        End Sub

        Public Sub New(index As Integer, data As Byte(), extended_data() As Byte)
            Me.New(index, data)
            Me.extended_data = New Byte(7) {}
            ' Extended data is copied into a fresh eight-byte array, so later changes to the
            ' caller's array do not reach the queue.
            Array.Copy(extended_data, Me.extended_data, extended_data_length)
        End Sub
    End Structure

    ''' <summary>
    ''' Owns the file header at offset 0: the version at 0, the index start at 8, the index length
    ''' at 16, and the free map from 24. length is 24 + data_map_array_size = 2072 bytes, and no
    ''' block is placed inside it.
    ''' </summary>
    Private Class master_map
        Public ReadOnly parent As cache_file
        Public ReadOnly indexer As New cache_file.indexer()
        Private indexer_start As ULong
        Private indexer_length As ULong
        ''' <summary>
        ''' The free map has 128 slots, each a start and a length; 128 × 2 × 8 = 2048 bytes in the
        ''' header.
        ''' </summary>
        Private Const data_map_size As Integer = 128
        Private Const data_map_array_size As Integer = 2048
        Private data_map(,) As ULong = New ULong(data_map_size - 1, 1) {}
        Public Const length As Integer = 2072
        Private Const current_version As ULong = 36028799015452674UL
        Private Const indexer_start_position As Integer = 8
        Private Const indexer_length_position As Integer = 16
        Private Const data_map_index As Integer = 24
        Private loaded As Boolean = False
        Private Shared old_versions As Long() = {36028799015452673L}

        Public Sub New(parent As cache_file)
            Me.parent = parent
        End Sub

        Friend Function get_backup() As ULong(,)
            Return data_map.Clone
        End Function

        Friend Sub set_backup(new_data_map As ULong(,))
            data_map = new_data_map
        End Sub

        Private Function get_bytes() As Byte()
            Dim bytes(length - 1) As Byte
            insert_bytes(current_version, bytes, 0)
            insert_bytes(indexer_start, bytes, indexer_start_position)
            insert_bytes(indexer_length, bytes, indexer_length_position)
            ' BlockCopy takes data_map row by row, so each slot's start is followed by its length.
            System.Buffer.BlockCopy(data_map, 0, bytes, data_map_index, data_map_array_size)
            Return bytes
        End Function

        ''' <summary>
        ''' Accepts only a header with current_version. Any other value, including those in
        ''' old_versions, returns False, and try_load then fails.
        ''' </summary>
        Private Function set_bytes(bytes As Byte()) As Boolean
            Dim version As ULong = bytes.get_uint64(0)
            If version > 2 Then
                If version = current_version Then
                    SyncLock Me
                        indexer_start = bytes.get_uint64(indexer_start_position)
                        indexer_length = bytes.get_uint64(indexer_length_position)
                        System.Buffer.BlockCopy(bytes, data_map_index, data_map, 0, data_map_array_size)
                    End SyncLock
                    Return True
                ElseIf old_versions.Contains(CLng(version)) Then
                End If
            End If
            Return False
        End Function

        ''' <summary>
        ''' Reads the header, then reads the index from where the header points. After a good load,
        ''' the index's old range goes back to the free map and its position is forgotten, because
        ''' the next save writes the index at a newly allocated place.
        ''' </summary>
        Public Function try_load() As Boolean
            Dim bytes(length - 1) As Byte
            SyncLock Me
                If parent.data_stream.try_read_bytes(0, bytes, length) AndAlso
                        set_bytes(bytes) AndAlso
                        parent.data_stream.try_read_bytes(indexer_start, bytes, indexer_length) Then
                    If indexer.read(bytes, 0) Then
                        free_data(indexer_start, indexer_length)
                        indexer_start = 0
                        indexer_length = 0
                        loaded = True
                        Return True
                    End If
                End If
                Return False
            End SyncLock
        End Function

        ''' <summary>
        ''' The index is placed first, so the free map written into the header already counts its
        ''' range; the header then goes at offset 0.
        ''' </summary>
        Public Function save(ws As FileStream) As Boolean
            SyncLock Me
                Using m = indexer.export()
                    indexer_length = m.Length
                    indexer_start = _get_pointer_for(ws, indexer_length)
                    ws.Seek(indexer_start, SeekOrigin.Begin)
                    m.WriteTo(ws)
                    ws.Seek(0, SeekOrigin.Begin)
                    Dim bytes = get_bytes()
                    ws.Write(bytes, 0, bytes.Length)
                    Return True
                End Using
            End SyncLock
        End Function

        Public Function get_pointer_for(ws As FileStream, length As ULong) As ULong
            SyncLock Me
                Return _get_pointer_for(ws, length)
            End SyncLock
        End Function

        ''' <summary>
        ''' Picks a start for length bytes, and pos starts at the end of the file, never below the
        ''' header. The first pass takes a free slot that reaches the end of the file, or one of
        ''' exactly the requested size, and empties it. The second pass cuts the request from the
        ''' front of the first larger slot. Otherwise the block is appended at pos.
        ''' </summary>
        Private Function _get_pointer_for(ws As FileStream, length As ULong) As ULong
            Dim pos As ULong = Math.Max(ws.Length, master_map.length)
            For i = data_map.GetLowerBound(0) To data_map.GetUpperBound(0)
                ' Example: with file length 10000 and slot (9800, 200), 9800 + 200 >= 10000, so a
                ' 500-byte block goes at 9800 and grows the file to 10300.
                If data_map(i, 0) + data_map(i, 1) >= pos OrElse data_map(i, 1) = length Then
                    pos = data_map(i, 0)
                    data_map(i, 0) = 0
                    data_map(i, 1) = 0
                    Return pos
                End If
            Next
            For i = data_map.GetLowerBound(0) To data_map.GetUpperBound(0)
                ' Example: slot (5000, 300) and a 100-byte request return 5000 and leave (5100,
                ' 200).
                If data_map(i, 1) > length Then
                    pos = data_map(i, 0)
                    data_map(i, 0) += length
                    data_map(i, 1) -= length
                    Return pos
                End If
            Next
            Return pos
        End Function

        ''' <summary>
        ''' Returns a range to the free map. It merges the range into a slot it touches, or else
        ''' puts it in the smallest slot if that slot is shorter. Zero lengths and ranges that start
        ''' inside the header are ignored.
        ''' </summary>
        Public Sub free_data(start As ULong, length As ULong)
            If length <> 0 AndAlso start >= master_map.length Then
                SyncLock Me
                    Dim min_index As Integer = 0
                    Dim min_length As ULong = data_map(min_index, 1)
                    For i = data_map.GetLowerBound(0) To data_map.GetUpperBound(0)
                        ' Example: with slot (3000, 500), freeing (3500, 200) puts the start
                        ' within 3000 to 3500, so the slot grows to length max(500, 3700 - 3000) =
                        ' 700.
                        If start >= data_map(i, 0) AndAlso start <= data_map(i, 0) + data_map(i, 1) Then
                            data_map(i, 1) = Math.Max(data_map(i, 1), start + length - data_map(i, 0))
                            Exit Sub
                        End If
                        ' Example: with slot (3000, 500), freeing (2800, 200) puts the end, 3000,
                        ' inside the slot, so it becomes start 2800 and length 3500 - 2800 = 700.
                        If start + length >= data_map(i, 0) AndAlso start + length <= data_map(i, 0) + data_map(i, 1) Then
                            Dim slot_end As ULong = data_map(i, 0) + data_map(i, 1)
                            data_map(i, 0) = Math.Min(data_map(i, 0), start)
                            data_map(i, 1) = slot_end - data_map(i, 0)
                            Exit Sub
                        End If
                        If data_map(i, 1) < min_length Then
                            min_index = i
                            min_length = data_map(i, 1)
                        End If
                    Next
                    ' When no slot is shorter than the freed range, the range is not recorded.
                    If min_length < length Then
                        data_map(min_index, 0) = start
                        data_map(min_index, 1) = length
                    End If
                End SyncLock
            End If
        End Sub

        ''' <summary>
        ''' Used by reset; it empties the header fields, the free map and the index.
        ''' </summary>
        Public Sub clear()
            SyncLock Me
                indexer_length = 0
                indexer_start = 0
                For i = data_map.GetLowerBound(0) To data_map.GetUpperBound(0)
                    data_map(i, 0) = 0
                    data_map(i, 1) = 0
                Next
                indexer.clear()
                loaded = False
            End SyncLock
        End Sub
    End Class

#End Region

End Class

#Region "Ключ/значение"

#End Region

End Namespace
