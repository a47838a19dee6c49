' Reads and writes per-file records, property blobs and an image thumbnail, in the cache file of
' the file's directory, obtained through holders. Thumbnails carry an 8-byte extended record with
' the source resolution and the stored dimensions. That record decides whether a new image beats
' the cached one and reports the stored size without reading the image bytes. Read paths use
' try_get and return early when no cache exists, while the save paths and delete_bitmap use get,
' which creates one.
Imports core.extensions
Imports System.Collections.Concurrent
Imports core.IOF
Imports System.Drawing

Namespace cache
Public Module common

	Public Const settings_tag As String = "*GS*"

	Public Const cache_file_extension As String = ".speed_cache"

	''' <summary>
	''' Returns True when no cached thumbnail exists to compare. Otherwise it compares the cached
	''' resampled_from, e.g. cached 1000 against a new image resampled from 2000 gives True. A new
	''' image that was not resampled (0) wins when its max_side is above 1000.
	''' </summary>
	Friend Function is_my_image_better_than_cached(file_name As String, img As image.universal) As Boolean
		Dim cf As cache_file = Nothing
		If Not holders.try_get(file_name, cf) Then Return True ' кеша нет
		Dim ext_data As Byte() = cf.get_extended_data(core.IOF.common.path.get_file_name(file_name), record_object_index.image_thumbnail)
		If ext_data Is Nothing Then Return True
		Dim size As Integer, x As Integer, y As Integer
		image_data_from_extended_data(ext_data, size, x, y)
		' просчет размеров
		Return size < img.info.resampled_from OrElse img.info.resampled_from = 0 AndAlso size < img.max_side
	End Function

	Friend Function get_extended_data(img As image.universal) As Byte()
		' Layout: unsigned 32-bit resampled_from at offset 0, 16-bit width at 4 and height at 6.
		' CUInt and CUShort throw OverflowException for negative values or sides above 65535.
		Dim ext_data(7) As Byte
		_array.insert_bytes(CUInt(img.info.resampled_from), ext_data, 0)
		_array.insert_bytes(CUShort(img.width), ext_data, 4)
		_array.insert_bytes(CUShort(img.height), ext_data, 6)
		Return ext_data
	End Function

	Friend Function get_extended_data(date_time As Date) As Byte()
		Dim ext_data(7) As Byte
		' Stores the UTC file time as a 64-bit value in the same 8-byte slot that image records
		' use.
		_array.insert_bytes(date_time.ToFileTimeUtc(), ext_data, 0)
		Return ext_data
	End Function

	Friend Sub image_data_from_extended_data(ext_data As Byte(), ByRef resampled_from As Integer, ByRef width As Integer, ByRef height As Integer)
		' Inverse of the image overload of get_extended_data, and it needs at least 8 bytes.
		resampled_from = CInt(_array.get_uint32(ext_data, 0))
		width = _array.get_uint16(ext_data, 4)
		height = _array.get_uint16(ext_data, 6)
	End Sub

	Friend Sub time_from_extended_data(ext_data As Byte(), ByRef date_time As Date)
		date_time = Date.FromFileTimeUtc(_array.get_int64(ext_data, 0))
	End Sub

	''' <summary>
	''' Сохраняем параметры. файл закрывать после этого НЕ НАДО !!!
	''' </summary>
	''' <remarks>Файл обязательно должен быть закрыт при последнем закрытии</remarks>
	Public Sub save_properties(files As IEnumerable(Of [file]))
		' собираем все кеш-файлы
		Dim cache_files As New HashSet(Of cache_file)
		' A file that already carries the marker property is skipped, so each file is written once
		' even across repeated calls.
		For Each f As [file] In files
			' отсечка
			If f Is Nothing OrElse f.properties.contains_key("viewer_general.cached") Then Continue For
			' помечаем
			f.properties("viewer_general.cached") = CStr(f.properties.count)
			' пихаем свойства в буфер
			Dim cf As cache_file = holders.get(f.path)
			' The HashSet keeps each directory's cache once, so files sharing a directory lead to
			' a single try_save.
			cache_files.Add(cf)
			' No extended data is passed here, unlike save_important_properties and
			' save_properties(file), which stamp the file's last write time.
			cf.set_bytes(f.file_info.name, f.properties.convert_important_data_to_bytes(), record_object_index.important_props, Nothing)
			cf.set_bytes(f.file_info.name, f.properties.convert_data_to_bytes(), record_object_index.properties, Nothing)
			f.properties.call_saved()
		Next
		' сохраняем файл
		For Each c As cache_file In cache_files
			c.try_save()
		Next
		' закрываем файл
		close_unused_caches()
	End Sub

	Friend Sub save_important_properties(file As [file])
		holders.get(file.path).set_bytes(file.file_info.name, file.properties.convert_important_data_to_bytes(), record_object_index.important_props, get_extended_data(file.file_info.last_write_time))
	End Sub

	Friend Sub save_properties([file] As [file])
		holders.get(file.path).set_bytes(file.file_info.name, file.properties.convert_data_to_bytes(), record_object_index.properties, get_extended_data(file.file_info.last_write_time))
	End Sub

	' основные проверки идут в файл_свойств.проверить_актуальность
	Friend Sub close_unused_caches()
		' Nothing is closed while the queue is processing; otherwise each cache whose directory
		' the queue no longer reports valid is removed and closed.
		If queue.is_process() Then Return
		For Each file_name As String In holders.keys()
			If Not queue.is_path_valid(core.IOF.common.path.get_directory_name(file_name)) Then holders.remove(file_name)
		Next
	End Sub

	Public Sub delete_cached_objects(file_name As String)
		Dim cf As cache_file = Nothing
		If Not holders.try_get(file_name, cf) Then Exit Sub
		' Deletes every record stored under this file name, whatever its kind, and does not create
		' a missing cache.
		cf.delete_key(core.IOF.common.path.get_file_name(file_name))
	End Sub

#Region " Свойства "

	Public Function load_properties(file As [file]) As Boolean
		Dim cf As cache_file = Nothing
		If Not holders.try_get(file.path, cf) Then Return False
		Dim ba As Byte() = cf.get_bytes(file.file_info.name, record_object_index.properties)
		If ba Is Nothing Then Return False
		' After the update, size-updated and filled notifications are raised;
		' load_important_properties raises neither.
		file.properties.update_from_byte_array(ba, 0)
		file.properties.call_size_updated()
		file.properties.call_filled()
		Return True
	End Function

	Public Function load_important_properties(ByRef file As [file]) As Boolean
		Dim cf As cache_file = Nothing
		If Not holders.try_get(file.path, cf) Then Return False
		Dim ba As Byte() = cf.get_bytes(file.file_info.name, record_object_index.important_props)
		If ba Is Nothing Then Return False
		file.properties.update_from_byte_array(ba, 0)
		Return True
	End Function

#End Region

#Region " универсальная картинка "

	Public Function load_bitmap(original_path As String) As image.universal
		Dim cf As cache_file = Nothing
		If Not holders.try_get(original_path, cf) Then Return Nothing
		Dim ba As Byte() = cf.get_bytes(core.IOF.common.path.get_file_name(original_path), record_object_index.image_thumbnail)
		If ba Is Nothing Then Return Nothing
		Dim bin As New image.binary(ba)
		' Returns Nothing when image.extension cannot use the stored bytes, just as when no cache
		' or no record exists.
		If Not image.extension.can_use(bin) Then Return Nothing
		Return New image.universal(bin)
	End Function

	Public Sub save_bitmap(bm As image.universal, original_path As String)
		' The extended data written here is what is_my_image_better_than_cached and
		' try_get_saved_bitmap_size read back.
		holders.get(original_path).set_bytes(core.IOF.common.path.get_file_name(original_path), bm.binary().convert_to_bytes(), record_object_index.image_thumbnail, get_extended_data(bm))
	End Sub

	Public Function try_get_saved_bitmap_size(original_path As String, ByRef size As Size) As Boolean
		Dim cf As cache_file = Nothing
		If Not holders.try_get(original_path, cf) Then Return False
		Dim ed As Object = cf.get_extended_data(core.IOF.common.path.get_file_name(original_path), record_object_index.image_thumbnail)
		If ed Is Nothing OrElse Not TypeOf ed Is Byte() Then Return False
		Dim i As Integer, x As Integer, y As Integer
		image_data_from_extended_data(DirectCast(ed, Byte()), i, x, y)
		' Rejected only when both sides are zero or less, e.g. stored (0,300) is returned as
		' Size(0,300).
		If x <= 0 AndAlso y <= 0 Then Return False
		size = New Size(x, y)
		Return True
	End Function

	Public Sub delete_bitmap(original_path As String)
		' Uses get, so calling this for a directory without a cache still registers a cache_file
		' entry.
		holders.get(original_path).delete_object(core.IOF.common.path.get_file_name(original_path), record_object_index.image_thumbnail)
	End Sub

	Public Function is_bitmap_present(original_path As String) As Boolean
		Dim cf As cache_file = Nothing
		If Not holders.try_get(original_path, cf) Then Return False
		' Unlike delete_bitmap, it does not register a cache when none exists.
		Return cf.is_object_present(core.IOF.common.path.get_file_name(original_path), record_object_index.image_thumbnail)
	End Function

#End Region

End Module
End Namespace
