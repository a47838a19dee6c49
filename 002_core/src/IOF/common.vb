Option Compare Text

Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Runtime.InteropServices
Imports core.extensions

Namespace IOF
Partial Module common

#Region " Global Structs "

    ''' <summary>
    ''' The native fields come first, in the order the native find record uses. The nested attribute
    ''' structure covers its leading attribute, time and size fields.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1, CharSet:=CharSet.Auto)>
    Public Structure WIN32_FIND_DATA
        Public attribute As WIN32_FILE_ATTRIBUTE_DATA
        Public reserved0 As Integer
        Public reserved1 As Integer
        <MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=260)> _
        Public file_name As String
        <MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=14)> _
        Public alternate_file_name As String
        ''' <summary>
        ''' This is not part of the native record, and the native call does not fill it. Only
        ''' get_list sets it; after try_find_file it stays Nothing.
        ''' </summary>
        Public file_name_with_path As String 'добавленное поле!
    End Structure

    Public Structure WIN32_FILE_ATTRIBUTE_DATA
        Public fileAttributes As FILE_ATTRIBUTE
        Public CreationTime As FILE_TIME
        Public LastAccessTime As FILE_TIME
        Public LastWriteTime As FILE_TIME
        ''' <summary>
        ''' The high part comes before the low part. Size = high * 2^32 + low, both read unsigned. A
        ''' low part of 2^31 or more shows as a negative Integer.
        ''' </summary>
        Public fileSizeHigh As Integer
        Public fileSizeLow As Integer

        ''' <summary>
        ''' The size in bytes from the two unsigned parts: high 1 and low -1 give 8589934591.
        ''' </summary>
        Public ReadOnly Property lenght As Long
            Get
                Return ((CLng(fileSizeHigh) And &HFFFFFFFFL) << 32) Or (CLng(fileSizeLow) And &HFFFFFFFFL)
            End Get
        End Property
    End Structure

    Public Enum FILE_ATTRIBUTE As UInt32
        FILE_ATTRIBUTE_READONLY = &H1
        FILE_ATTRIBUTE_HIDDEN = &H2
        FILE_ATTRIBUTE_SYSTEM = &H4
        FILE_ATTRIBUTE_DIRECTORY = &H10
        FILE_ATTRIBUTE_ARCHIVE = &H20
        FILE_ATTRIBUTE_TEMPORARY = &H100
        FILE_ATTRIBUTE_NORMAL = &H80
        FILE_ATTRIBUTE_REPARSE_POINT = &H400
    End Enum

    <StructLayout(LayoutKind.Sequential, Size:=8)>
    Public Structure FILE_TIME
        Public time_low As UInteger
        Public time_high As UInteger

        Public Sub New(ByVal file_time As Int64)
            Me.New()
            ' For example, file_time &H100000002 splits into time_low 2 and time_high 1. The masks
            ' keep 32 bits even for negative input.
            time_low = CUInt(file_time And &HFFFFFFFFL)
            time_high = CUInt(CLng(file_time >> 32) And &HFFFFFFFFL)
        End Sub

        Public Function get_long() As Long
            ' This reverses the split: (1 << 32) + 2 = 4294967298.
            Return (CLng(time_high) << 32) + time_low
        End Function

        Public Function to_date() As DateTime
            Dim local_ft As New FILE_TIME
            ' The conversion works on a copy, so this value stays in UTC. If the call fails,
            ' local_ft stays zero and the result is the epoch itself.
            Dim cloned As FILE_TIME = Me
            FileTimeToLocalFileTime(cloned, local_ft)
            ' Both the epoch and the file time count 100 ns units, so their sum is DateTime ticks.
            Return New DateTime(w32file_epoch + local_ft.get_long, DateTimeKind.Local)
        End Function
    End Structure

#End Region

    ''' <summary>
    ''' Добавим префикс extended path, только если нужно
    ''' </summary>
    ''' <param name="file_name">Путь к файлу</param>
    ''' <returns>Путь с префиксом extended path</returns>
    Private Function AddLongPathPrefix(ByVal file_name As String) As String
        ' The long prefix is checked first because it also starts with two slashes. "C:\a" becomes
        ' "\\?\C:\a", and "\\srv\sh" becomes "\\?\UNC\srv\sh".
        If file_name.StartsWith(LongPathPrefix, StringComparison.Ordinal) Then
            ' Если путь начинается с префикса, значит это уже расширенный путь и ничего делать не нужно
            Return file_name
        ElseIf file_name.StartsWith(UNCPathPrefix, StringComparison.Ordinal) Then
            ' Для сетевых путей (UNC) нужно использовать другой префикс
            Return file_name.Insert(2, UNCLongPathPrefixToInsert)
        Else
            ' В противном случае мы используем обычный префикс
            Return LongPathPrefix & file_name
        End If
    End Function

    ''' <summary>
    ''' Ремувает префикс extended path
    ''' </summary>
    ''' <param name="file_name">Путь, который начинается с символов "\\?\"</param>
    ''' <returns>Путь, начинающийся с символа, отличного от "\"</returns>
    ''' <remarks>Если вход не был расширенным путем, то результат не будет изменен</remarks>
    Private Function RemoveLongPathPrefix(ByVal file_name As String) As String
        If Not file_name.StartsWith(LongPathPrefix, StringComparison.Ordinal) Then
            Return file_name
        Else
            ' "\\?\UNC\srv\sh" loses "?\UNC\" at index 2 and becomes "\\srv\sh". "\\?\C:\a" loses
            ' its first four characters and becomes "C:\a".
            If file_name.StartsWith(UNCLongPathPrefix, StringComparison.OrdinalIgnoreCase) Then
                Return file_name.Remove(2, 6)
            Else
                Return file_name.Substring(4)
            End If
        End If
    End Function

    Private Function FillAttributeInfo(ByVal path As String, ByRef data As WIN32_FILE_ATTRIBUTE_DATA, Optional ByVal try_again As Boolean = False, Optional ByVal returnErrorOnNotFound As Boolean = False) As Boolean
        If try_again Then
            ' Вернуть INVALID_FILE_ATTRIBUTES, если GetLastError показывает любую из ошибок ниже
            ' Также, вернуть INVALID_FILE_ATTRIBUTES, если элемент - подключение к сети, а не файл  или папка
            Dim findFileData As New WIN32_FIND_DATA
            Dim handle As IntPtr = find_first_file(path, findFileData)
            ' A value of -1 means the search failed, and zero is treated the same way.
            Dim found As Boolean = (handle <> CType(-1, IntPtr) AndAlso handle <> IntPtr.Zero)
            If (found) Then
                data = findFileData.attribute
                find_close(handle)
                Return True
            Else
                If returnErrorOnNotFound Then
                    ' This throws only when the caller asked for it; otherwise a miss returns
                    ' False.
                    Throw New Exception("Файл не найден :-(")
                Else
                    Return False
                End If
            End If
        Else
            ' Info level 0 fills WIN32_FILE_ATTRIBUTE_DATA. If it fails, the search call is tried
            ' instead. Because the search takes a pattern, wildcards in path yield the first
            ' match.
            If Not GetFileAttributesEx(path, 0, data) Then
                Return FillAttributeInfo(path, data, True, returnErrorOnNotFound)
            Else
                Return True
            End If
        End If
    End Function

#Region " IOO "


    Public NotInheritable Class directory

        Public Shared Function exists(ByVal file_name As String) As Boolean
            Dim data As WIN32_FILE_ATTRIBUTE_DATA
            If FillAttributeInfo(file_name, data) Then
                ' True only for folders; a file with this name gives False.
                Return (data.fileAttributes And &H10&) <> 0UI
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Returns subfolders only, without "." and "..". Hidden ones are included only when
        ''' gets_hidden is set. A missing folder or no match gives an empty list.
        ''' </summary>
        Public Shared Function get_list(ByVal path As String, Optional ByVal pattern As String = "*.*", Optional ByVal gets_hidden As Boolean = False) As List(Of WIN32_FIND_DATA)
            Dim in_o As WIN32_FIND_DATA = Nothing
            Dim out As New List(Of WIN32_FIND_DATA)
            Dim ret_val As IntPtr
            Dim file_name As String
            ret_val = find_first_file(path.with_slash & pattern, in_o)
            If ret_val <> CType(-1, IntPtr) Then
                Do
                    file_name = in_o.file_name.crop_first_null
                    If file_name <> "." AndAlso file_name <> ".." Then
                        If (in_o.attribute.fileAttributes And FILE_ATTRIBUTE.FILE_ATTRIBUTE_DIRECTORY) <> 0 Then
                            If gets_hidden OrElse (in_o.attribute.fileAttributes And FILE_ATTRIBUTE.FILE_ATTRIBUTE_HIDDEN) = 0 Then
                                in_o.file_name_with_path = (path.with_slash & file_name)
                                out.Add(in_o)
                            End If
                        End If
                    End If
                Loop While find_next_file(ret_val, in_o)
                find_close(ret_val)
            End If
            Return out
        End Function

    End Class

    ''' <summary>
    ''' Функции, связанные с буквенной/строковой форматацией путей
    ''' </summary>
    Public NotInheritable Class path
        Public Shared ReadOnly invalid_name_chars As Char() = System.IO.Path.GetInvalidFileNameChars
        Private Shared ReadOnly path_separators As Char() = New Char() {"\"c, "/"c}
        Private Shared ReadOnly path_separators_with_space As Char() = New Char() {"\"c, "/"c, " "c}
        Private Shared ReadOnly path_separators_with_lf As Char() = New Char() {"\"c, "/"c, ControlChars.Lf}

        ''' <summary>
        ''' Функция, позволяющая проверить наличие папки, а при отсутствии - создать ее
        ''' </summary>
        Public Shared Function check_create_directory(ByVal path As String) As Boolean
            ' A file with this name makes CreateDirectory throw, which returns False.
            If directory.exists(path) Then
                Return True
            Else
                Try
                    System.IO.Directory.CreateDirectory(path)
                    Return True
                Catch ex As Exception
                    Return False
                End Try
            End If
        End Function

        ''' <summary>
        ''' "C:\a\b.txt" gives "C:\a", and "C:\a" gives "C:\". A root or a path with no root gives
        ''' "". The root comparison ignores case under Option Compare Text.
        ''' </summary>
        Public Shared Function get_parent(ByVal file_name As String) As String
            ' Получить корень
            Dim root As String = get_root(file_name)
            ' Если корень пустой:
            If String.IsNullOrWhiteSpace(root) Then
                ' Вернуть пустую строку
                Return ""
            ElseIf root = file_name Then
                ' Если строка эквивалент корню, значит пытаются получить путь к корневой папке, а у нее родителей нет
                Return ""
            End If
            ' Получить часть строки слева от правого элемента
            Dim result As String = get_left_string_of_right_symbol(file_name, path_separators_with_lf)
            ' Вернуть результат
            ' Если результат - символ, за которым следует двоеточие
            If result.Length = 2 AndAlso result Like "?:" Then
                ' Вернуть строку, дополненную слешем (путь к корню)
                Return result & "\"
            Else
                ' Иначе вернуть строку
                Return result
            End If
        End Function

        Public Shared Function get_extension(ByVal file_name As String) As String
            ' The result keeps the dot and is lowercased: "a\b.TXT" gives ".txt". A dot before the
            ' last separator, or at index 0, gives "".
            Return LCase(get_right_string_of_right_symbol_or_empty(file_name, New Char() {"."c}, path_separators_with_lf))
        End Function

        ''' <summary>
        ''' Получить папку для временных файлов
        ''' </summary>
        Public Shared Function get_temp_path() As String
            Return System.IO.Path.GetTempPath()
        End Function

        Public Shared Function get_random_file_name() As String
            Return System.IO.Path.GetRandomFileName()
        End Function

        Public Shared Function get_file_name_without_extension(ByVal full_path As String) As String
            Return without_extension(get_file_name(full_path))
        End Function

        Public Shared Function get_file_name(ByVal full_path As String) As String
            ' Mid is 1-based, so index + 2 starts after the separator: "C:\a\b.txt" gives "b.txt".
            Return get_right_string_of_right_symbol(full_path, path_separators_with_lf)
        End Function

        ''' <summary>
        ''' Имя файла без расширения
        ''' </summary>
        ''' <param name="full_path"></param>
        ''' <returns></returns>
        Public Shared Function without_extension(ByVal full_path As String) As String
            ' Separators are not checked, so pass a bare file name. "C:\d.v\f" would give "C:\d".
            Return get_left_string_of_right_symbol(full_path, New Char() {"."c})
        End Function

        ''' <summary>
        ''' Вернуть строку слева от первого вхождения символа с последнего поиска
        ''' </summary>
        Public Shared Function get_left_string_of_right_symbol(ByVal value As String, ByVal symbols As Char()) As String
            Dim index As Int32 = value.LastIndexOfAny(symbols)
            ' A symbol at index 0, or none at all, leaves value unchanged. For example, "\a" stays
            ' "\a".
            If index > 0 Then
                Return Left(value, index)
            Else
                Return value
            End If
        End Function

        ''' <summary>
        ''' Вернуть строку справа от последнего вхождения символа
        ''' </summary>
        Public Shared Function get_right_string_of_right_symbol(ByVal value As String, ByVal symbols As Char()) As String
            Dim index As Int32 = value.LastIndexOfAny(symbols)
            If index > 0 Then
                Return Mid(value, index + 2)
            Else
                Return value
            End If
        End Function

        ''' <summary>
        ''' Вернуть строку справа от последнего вхождения символа, но только, если правые "исключающие" символы находятся левее нужного. В противном случае вернуть пустую строку
        ''' </summary>
        Private Shared Function get_right_string_of_right_symbol_or_empty(ByVal value As String, ByVal symbols As Char(), ByVal off_symbols As Char()) As String
            Dim index As Int32 = value.LastIndexOfAny(symbols)
            Dim off_index As Int32 = value.LastIndexOfAny(off_symbols)
            If index > 0 AndAlso index > off_index Then
                Return Mid(value, index + 1)
            Else
                Return ""
            End If
        End Function

        ''' <summary>
        ''' Очищает содержимое строки от символов, не разрешенных в системе
        ''' </summary>
        ''' <param name="text">Строка, содержимое которой будет очищено</param>
        ''' <returns>Строка, очищенная от символов Path.InvalidNameChars</returns>
        Public Shared Function delete_no_file_system_chars(ByVal text As String) As String
            Return delete_chars(text, invalid_name_chars)
        End Function

        Public Shared Function check_path_symbols(ByVal value As String) As Boolean
            Return (value.IndexOf(New String(invalid_name_chars)) = -1)
        End Function

        Public Shared Function get_temp_file_name(ByVal OriginalFileName As String, ByVal prefix As String, ByVal Extension As String) As String
            ' Invalid name characters include the separators, so the whole original path becomes
            ' one name. "C:\a\b.txt" gives "Cab". Extension is given without the dot.
            Return get_temp_path.with_slash & prefix & " " &
                   get_file_name_without_extension(delete_no_file_system_chars(OriginalFileName)) & "." & Extension
        End Function

        ''' <summary>
        ''' Вернуть имя папки, в которой лежит файл
        ''' </summary>
        ''' <param name="full_path">Полный путь</param>
        ''' <returns>Строка содержащая путь без имени конечного файла и без последнего слеша</returns>
        Public Shared Function get_directory_name(ByVal full_path As String) As String
            ' Unlike get_parent there is no root handling: "C:\a" gives "C:".
            Return get_left_string_of_right_symbol(full_path, path_separators)
        End Function

        ''' <summary>
        ''' Получить корень
        ''' </summary>
        Public Shared Function get_root(ByVal full_path As String) As String
            Dim ltrimed_str As String = LTrim(full_path)
            ' Any drive letter form, "C:" included, gives "C:\"; a single character is no drive.
            If Mid(ltrimed_str, 2, 1) = ":" Then 'до ":" будет изменный путь
                Return ltrimed_str.Chars(0) & ":\"
            ElseIf path_separators.Contains(ltrimed_str.Chars(0)) Then 'либо будет адрес сетевого пути (\\URI\path...)
                ' Only the first two non-blank segments are kept. "\\srv\sh\x" gives "\\srv\sh",
                ' always with backslashes.
                Dim content() As String = remove_first_two_space_entries(ltrimed_str.Split(path_separators, System.StringSplitOptions.RemoveEmptyEntries))
                'Нужно осуществить проверку на наличие более 1 записи в маccиве
                ' Если записей больше 1, значит это сетевой путь
                ' \\URI\path...
                If content.Length > 1 Then
                    ' Получить индекс того места, где указан URI
                    Dim index As Integer = ltrimed_str.IndexOf(content(0))
                    ' Все, что находится слева от URI до двух слешей нужно проверить
                    Dim before_root As String = Microsoft.VisualBasic.Left(ltrimed_str, index)
                    ' Проверить в строке наличие хотя бы одного из этих символов.
                    If before_root.IndexOf(path_separators(0) & path_separators(0)) >= 0 OrElse
                        before_root.IndexOf(path_separators(1) & path_separators(1)) >= 0 Then
                        ' Вернуть регулярный путь
                        Return UNCPathPrefix & content(0) & "\" & content(1)
                    Else
                        Return "\"
                    End If
                Else 'иначе - путь не был указан
                    Return ""
                End If
            Else
                Return ""
            End If
        End Function

        ''' <summary>
        ''' Удаляет root из пути
        ''' </summary>
        Public Shared Function without_root(ByVal path As String) As String
            ' Empty input is handled here because get_root reads the second character.
            If Len(path) = 0 Then
                Return ""
            End If
            Dim root As String = get_root(path).with_slash()
            If Not String.IsNullOrEmpty(root) AndAlso path.StartsWith(root) Then
                Return Mid(path, Len(root) + 1)
            Else
                ' A path that does not begin with its root text is returned unchanged.
                Return path
            End If
        End Function

        ''' <summary>
        ''' Метод для преобразования массива строк для проверки
        ''' </summary>
        Private Shared Function remove_first_two_space_entries(ByVal mass As String()) As String()
            ' Создаем обобщённый список строк
            Dim result As New List(Of String)
            ' В цикле перебираем элементы массива
            For Each entry As String In mass
                ' Проверяем на длину
                If Len(Trim(entry)) > 0 Then
                    result.Add(entry)
                    ' Stops after two entries, since get_root uses only the server and share.
                    If result.Count = 2 Then
                        Return result.ToArray
                    End If
                End If
            Next
            ' а это чисто перестраховка
            Return result.ToArray
        End Function

        Public Shared Function combine_file_name(ByVal original_path As String, ByVal cache_destination As String, ByVal filename As String) As String
            ' cache_destination and filename are joined with no separator, so cache_destination
            ' must end with one.
            Return get_root(original_path).with_slash & cache_destination & filename
        End Function

    End Class


    Public NotInheritable Class file

        ''' <summary>
        ''' Получить имя файла в том виде, в каком его берет файловая система
        ''' </summary>
        Public Shared Function get_fs_name(ByVal file_name As String) As String
            Dim out As WIN32_FIND_DATA
            ' Only the last part takes the file system's spelling; the folder part is kept as
            ' given. A miss returns Nothing.
            If try_find_file(file_name, out) Then
                If String.IsNullOrEmpty(path.get_parent(file_name)) Then
                    Return out.file_name
                Else
                    Return path.get_directory_name(file_name).with_slash & out.file_name
                End If
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Проверка наличия файла
        ''' </summary>
        ''' <param name="file_name">Путь к файлу</param>
        ''' <returns>Возвращает True, если файл существует</returns>
        Public Shared Function exists(ByVal file_name As String) As Boolean
            Dim data As WIN32_FILE_ATTRIBUTE_DATA
            If FillAttributeInfo(file_name, data) Then
                ' True for anything found that is not a folder.
                Return Not (data.fileAttributes And &H10&) <> 0UI
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Получить атрибуты файла или папки
        ''' </summary>
        Public Shared Function try_get_attributes(ByVal file_name As String, ByRef output As WIN32_FILE_ATTRIBUTE_DATA) As Boolean
            Return FillAttributeInfo(file_name, output)
        End Function

        ''' <summary>
        ''' Определяет наличeние файла с расширением как есть.
        ''' Если файла нет, то возвращается путь к файлу.
        ''' Если файл есть - переименовывает файл, добавляя число в скобках в конец, а после снова проверяет путь на наличие.
        ''' </summary>
        ''' <param name="file_name"></param>
        ''' <returns></returns>
        Public Shared Function detect_free_name(ByVal file_name As String) As String
            Dim directory As String = path.get_parent(file_name)
            Dim name As String = path.get_file_name_without_extension(file_name)
            Dim ex As String = path.get_extension(file_name)
            Return detect_free_name(directory, name, ex)
        End Function

        ''' <summary>
        ''' Определяет наличeние файла с расширением как есть.
        ''' Если файла нет, то возвращается путь к файлу.
        ''' Если файл есть - переименовывает файл, добавляя число в скобках в конец, а после снова проверяет путь на наличие.
        ''' </summary>
        ''' <param name="directory">Папка расположения файла</param>
        ''' <param name="name">Имя файла (без расширения)</param>
        ''' <param name="extension">Расширение файла</param>
        ''' <returns></returns>
        Public Shared Function detect_free_name(ByVal directory As String, ByVal name As String, ByVal extension As String) As String
            ' Увереться, что в конце пути стоит слешь
            directory = directory.with_slash
            Dim ex As String = extension.with_dot
            ' Попробовать найти запись с таким расширением
            Dim final_name As String = directory & name & ex
            ' Если файла нет, то формируем результат 
            If Not exists(final_name) Then
                Return final_name
            Else ' Если файл уже существует, попробовать придумать ему другое имя 
                Dim i As Int32 = 1
                ' An existing "(n)" suffix restarts counting at n. "rep(3)" with "rep(3).txt"
                ' taken tries "rep(3)", then "rep(4)". "a(b)" keeps its name and gets "(1)" added.
                If name Like "*(*)" Then
                    Dim s() As String = Split(name, "(")
                    Dim number As Int32
                    If Int32.TryParse(s.Last.TrimEnd(")"c), number) Then
                        i = number
                        ' Only the last "(" segment is dropped, so "a(1)(2)" becomes "a(1)" with
                        ' the count at 2.
                        ReDim Preserve s(s.Length - 2)
                        name = Join(s, "(")
                    End If
                End If
                ' The name is only checked, not reserved. Another process can take it before the
                ' caller uses it.
                Do
                    ' Сформировать новое имя файла 
                    final_name = directory & name & "(" & i & ")" & ex
                    ' Увеличить счетчик
                    i += 1
                    ' И проверить полученное имя на наличие
                Loop While exists(final_name)
                ' Вернуть имя файла
                Return final_name
            End If
        End Function

        Public Shared Function detect_free_name(ByVal directory As String, ByVal file_name As String) As String
            Dim name As String = path.get_file_name_without_extension(file_name)
            Dim ex As String = path.get_extension(file_name)
            Return detect_free_name(directory, name, ex)
        End Function

#Region "Разные виды открытия"

        Public Shared Function get_list(ByVal path As String, Optional ByVal pattern As String = "*.*", Optional ByVal gets_hidden As Boolean = False) As List(Of WIN32_FIND_DATA)
            Dim in_o As WIN32_FIND_DATA = Nothing
            Dim out As New List(Of WIN32_FIND_DATA)
            Dim ret_val As IntPtr
            Dim file_name As String
            ret_val = find_first_file(path.with_slash & pattern, in_o)
            If ret_val <> CType(-1, IntPtr) Then
                Do
                    file_name = in_o.file_name.crop_first_null
                    If file_name <> "." AndAlso file_name <> ".." Then
                        ' This is the same walk as directory.get_list with the folder test
                        ' inverted, so only files are returned. Keep the two in step.
                        If Not (in_o.attribute.fileAttributes And FILE_ATTRIBUTE.FILE_ATTRIBUTE_DIRECTORY) <> 0 Then
                            If gets_hidden OrElse (in_o.attribute.fileAttributes And FILE_ATTRIBUTE.FILE_ATTRIBUTE_HIDDEN) = 0 Then
                                in_o.file_name_with_path = (path.with_slash & file_name)
                                out.Add(in_o)
                            End If
                        End If
                    End If
                Loop While find_next_file(ret_val, in_o)
                find_close(ret_val)
            End If
            Return out
        End Function

        Public Shared Function try_find_file(ByVal file_name As String, ByRef out As WIN32_FIND_DATA) As Boolean
            Dim result As IntPtr = find_first_file(file_name, out)
            If result <> CType(-1, IntPtr) Then
                find_close(result)
                Return True
            Else
                Return False
            End If
        End Function

        Public Shared Function try_open_read(ByVal file_name As String, <Out()> ByRef stream As FileStream) As Boolean
            Try
                stream = New FileStream(file_name, FileMode.Open, FileAccess.Read, FileShare.Read)
            Catch ex As Exception
                Dim errnum As Integer = Err.Number
                Return False
            End Try
            Return True
        End Function

        ''' <summary>
        ''' Открытие записи на чтение, но с ожиданием выхода файла из режима записи
        ''' </summary>
        Public Shared Function try_open_read_with_write_wait(ByVal file_name As String, <Out()> ByRef stream As FileStream) As Boolean
            Dim data As WIN32_FILE_ATTRIBUTE_DATA
            ' If the attributes cannot be read, the function falls through and returns False.
            If FillAttributeInfo(file_name, data) Then
                'если не вошло в записавание
                If Now.Subtract(data.CreationTime.to_date).TotalSeconds < 3 Then
                    'и сейчас просто ожидание активного входа
                    Dim i As Int32 = 0
                    Do While is_lock_to_write(file_name)
                        Thread.Sleep(10)
                        i += 1
                        ' 500 rounds of 10 ms give up after about 5 seconds. The file is then
                        ' opened anyway.
                        If i >= 500 Then
                            Exit Do
                        End If
                    Loop

                End If
                Try 'открывание, то
                    stream = New FileStream(file_name, FileMode.Open, FileAccess.Read, FileShare.Read)
                    Return True
                Catch ex As Exception
                    Dim errnum As Integer = Err.Number
                    Return False
                End Try
            End If
        End Function

        Public Shared Function is_lock_to_write(ByVal file_name As Object) As Boolean
            Try
                ' Any failure to open for read and write counts as locked, including a missing
                ' file or denied access.
                Using fl = New FileStream(file_name, FileMode.Open, FileAccess.ReadWrite, FileShare.Read)
                    Return False
                End Using
            Catch ex As Exception
            End Try
            Return True
        End Function


        Public Shared Function try_read_utf8(ByVal file_name As String, ByRef reader As StreamReader) As Boolean
            Try
                ' This constructor still detects a byte order mark, so UTF-16 files are read
                ' correctly. The caller owns the reader.
                reader = New StreamReader(file_name, System.Text.Encoding.UTF8)
            Catch ex As Exception
                Dim errnum As Integer = Err.Number
                Return False
            End Try
            Return True
        End Function

        ''' <summary>
        ''' Открытие на чтение с наиполнейшим доступом к файлу на ресурсах системы
        ''' </summary>
        ''' <param name="file_name">Путь к файлу</param>
        ''' <param name="stream">Книга</param>
        Public Shared Function try_open_free_read(ByVal file_name As String, ByRef stream As FileStream) As Boolean
            Try
                ' Others may keep writing to the file or delete it, so its length can change
                ' during the read.
                stream = New FileStream(file_name, FileMode.Open, FileAccess.Read, FileShare.Read Or FileShare.Write Or FileShare.Delete)
            Catch ex As Exception
                Dim errnum As Integer = Err.Number
                Return False
            End Try
            Return True
        End Function

        Public Shared Function try_open_write(ByVal file_name As String, ByRef stream As FileStream) As Boolean
            Try
                stream = New FileStream(file_name, FileMode.Open, FileAccess.Write, FileShare.None)
            Catch ex As Exception
                Dim errnum As Integer = Err.Number
                Return False
            End Try
            Return True
        End Function

        Public Shared Function try_open_create_write(ByVal file_name As String, ByRef stream As FileStream) As Boolean
            Try
                ' OpenOrCreate does not truncate. Writing fewer bytes than the file holds leaves
                ' the old tail in place.
                stream = New FileStream(file_name, FileMode.OpenOrCreate, FileAccess.Write, FileShare.None)
            Catch ex As Exception
                Dim errnum As Integer = Err.Number
                Return False
            End Try
            Return True
        End Function

#End Region

        ''' <summary>
        ''' Запись строки
        ''' </summary>
        Public Shared Function try_write(ByVal file_name As String, ByVal data As String) As Boolean
            Dim stream As FileStream = Nothing
            If try_open_create_write(file_name, stream) Then
                ' UTF-16 LE with no byte order mark: "ab" becomes 4 bytes.
                Dim myByteArray As Byte() = System.Text.Encoding.Unicode.GetBytes(data)
                stream.Write(myByteArray, 0, myByteArray.Length)
                stream.Close()
                Return True
            Else
                Return False
            End If
        End Function

        Public Shared Function try_read_bytes(ByVal file_name As String, ByVal start As Integer, ByVal length As Integer, ByRef output As Byte()) As Boolean
            Try
                Dim stream As FileStream = Nothing
                If try_open_read(file_name, stream) Then
                    Using stream
                        ' If start + length is past the end, the result is False and output is
                        ' untouched. Overflow of the sum is caught and also gives False. A length
                        ' of 0 yields an empty array.
                        If stream.Length >= start + length Then
                            ReDim output(length - 1)
                            stream.Seek(start, SeekOrigin.Begin)
                            stream.Read(output, 0, length)
                            Return True
                        End If
                    End Using
                End If
            Catch ex As Exception

            End Try
            Return False
        End Function

        Public Shared Function read_all(ByVal file_name As String) As Byte()
            Dim stream As FileStream = Nothing
            If try_open_free_read(file_name, stream) Then
                Using stream
                    ' An empty file gives an empty array. A file longer than Int32 range throws
                    ' here.
                    Dim output(CInt(stream.Length - 1)) As Byte
                    stream.Read(output, 0, CInt(stream.Length))
                    Return output
                End Using
            Else
                Return Nothing
            End If
        End Function

    End Class


#End Region

    Public Function to_string_list(ByVal list As List(Of WIN32_FIND_DATA)) As List(Of String)
        Dim out As New List(Of String)
        For Each fle As WIN32_FIND_DATA In list
            ' Only get_list fills this; entries from elsewhere give Nothing.
            out.Add(fle.file_name_with_path)
        Next
        Return out
    End Function

End Module
End Namespace
