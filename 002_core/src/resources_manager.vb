Option Compare Text

Imports System.IO
Imports System.Globalization
Imports System.Resources
Imports System.Reflection
Imports core.IOF.common
Imports core.extensions

''' <summary>
''' Gathers strings, images, fonts and byte arrays for one culture. The sources are My.Resources
''' types in assemblies under core_dir, .resources or .resx files in core_dir, and *strings*.txt
''' files in culture directories. New keys never replace existing ones, so the constructor's load
''' order sets priority: embedded types first, then resource files, then text files. Option Compare
''' Text makes Like and = comparisons here case-insensitive, while Dictionary keys stay
''' case-sensitive.
''' </summary>
Public Class resources_manager
    ''' <summary>
    ''' Directory of the assembly that defines globals, with a trailing slash. It serves both as the
    ''' prefix that filters assemblies and as the base for resource file paths.
    ''' </summary>
    Private Shared core_dir As String = with_slash(core.IOF.common.path.get_parent(GetType(globals).Assembly.Location))
    Private Const strings_file_mask As String = "*strings*.txt"
    Private Const font_resource_mask As String = "*font*"
    Private Const strings_resource_mask As String = "*strings*"
    Private Shared font_extensions() As String = {"fon", "ttf", "otf", "ttc"}
    Private Shared trim_chars() As Char = {" "c, ControlChars.Cr, ControlChars.Lf, ControlChars.Tab, ControlChars.Cr, ControlChars.NullChar}
    Private cult As CultureInfo
    Private string_resources As New Dictionary(Of String, String)
    Private image_resources As New Dictionary(Of String, Bitmap)
    ''' <summary>
    ''' Created only when the first byte array is stored, so it stays Nothing until then.
    ''' </summary>
    Private binary_resources As Dictionary(Of String, Byte())
    Private _fonts As System.Drawing.Text.PrivateFontCollection
    Private resources_paths As New List(Of String)
    Private resource_name_list As New List(Of String)

    ''' <summary>
    ''' Builds the fallback names from most specific to most general. For de-AT these are "de-AT",
    ''' "de_AT", "de", the culture's LCID, the parent's LCID, then "en" and "1033". The LCIDs become
    ''' strings when added. Earlier entries win in load_from_assemblies and try_load_resources.
    ''' </summary>
    Private Sub update_resource_name_list()
        With resource_name_list
            .Clear()
            .Add(cult.Name)
            If .Last.Contains("-") Then .Add(.Last.Replace("-", "_"))
            If cult.Parent IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(cult.Parent.Name) Then
                .Add(cult.Parent.Name)
                If .Last.Contains("-") Then .Add(.Last.Replace("-", "_"))
            End If
            .Add(cult.LCID)
            If cult.Parent IsNot Nothing AndAlso cult.Parent.LCID <> 0 Then .Add(cult.Parent.LCID)
            .Add("en")
            .Add("1033")
        End With

    End Sub

    ''' <summary>
    ''' The order of calls matters. The name list must exist before both loaders, and
    ''' resources_paths must exist before find_string_resources. A text file that fails to load is
    ''' skipped, and the remaining files still load.
    ''' </summary>
    Friend Sub New(ByVal culture As Globalization.CultureInfo)
        cult = culture
        update_resource_name_list()
        load_from_assemblies()
        try_load_resources()
        update_resources_paths()

        Dim _find_string_resources As IEnumerable(Of String) = find_string_resources()
        If _find_string_resources.Count > 0 Then
            For Each resource_path_name As String In _find_string_resources
                Try
                    load_string_resource(resource_path_name)
                Catch ex As Exception
                End Try
            Next
        End If
    End Sub
    ''' <summary>
    ''' Scans only non-dynamic assemblies located under core_dir. It keeps manifest names with
    ''' exactly three dot-separated parts whose middle part is in the fallback list. For example,
    ''' "Lib.ru.resources" leads to the type "Lib.My.Resources.ru", looked up case-insensitively.
    ''' Types are bucketed by fallback position, so more specific cultures add their properties
    ''' first and keep their keys. Properties that throw are skipped. The method returns the number
    ''' of entries added.
    ''' </summary>
    Private Function load_from_assemblies() As Integer
        Dim added_elem As Integer = 0

        Dim founded_types As Integer = 0
        Dim resource_types_list As New List(Of List(Of Type))
        For i As Integer = 0 To resource_name_list.Count - 1
            resource_types_list.Add(Nothing)
        Next
        Dim s As String
        For Each a As Assembly In AppDomain.CurrentDomain.GetAssemblies()
            If a.IsDynamic = False AndAlso a.Location IsNot Nothing AndAlso a.Location.StartsWith(core_dir) Then
                For Each rn As String In a.GetManifestResourceNames()
                    Dim resource_params() As String = rn.Split(".")
                    If resource_params.Length = 3 Then
                        Dim index_of_resource_name As Integer = resource_name_list.IndexOf(resource_params(1))
                        If index_of_resource_name >= 0 Then
                            s = resource_params(0) & ".My.Resources." & resource_params(1)
                            Dim t As Type = a.GetType(s, False, True)
                            If t IsNot Nothing Then
                                If resource_types_list(index_of_resource_name) Is Nothing Then resource_types_list(index_of_resource_name) = New List(Of Type)
                                resource_types_list(index_of_resource_name).Add(t)
                                founded_types += 1
                            End If
                        End If
                    End If
                Next
            End If
        Next
        If founded_types > 0 Then
            For Each list_of_types As List(Of Type) In resource_types_list
                If list_of_types IsNot Nothing Then
                    For Each tp As Type In list_of_types
                        For Each pr As PropertyInfo In tp.GetProperties(BindingFlags.DeclaredOnly Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.GetProperty)
                            Try
                                Dim key As String = pr.Name
                                Dim value As Object = pr.GetValue(Nothing, New Object() {})
                                If add_element(key, value) Then added_elem += 1
                            Catch ex As Exception
                            End Try
                        Next
                    Next
                End If
            Next
        End If
        Return added_elem
    End Function

    ''' <summary>
    ''' A missing key returns the name itself, so callers always get a displayable string.
    ''' </summary>
    Default Public ReadOnly Property get_text(ByVal name As String) As String
        Get
            Dim _text As String = Nothing
            If try_text(name, _text) Then
                Return _text
            Else
                Return name
            End If
        End Get
    End Property
    Public Function try_text(ByVal name As String, ByRef result As String) As Boolean
        If String.IsNullOrEmpty(name) Then
            Return False
        Else
            ' An entry stored under "_" & name is found as a fallback when no exact key exists.
            Return string_resources.TryGetValue(name, result) OrElse string_resources.TryGetValue("_" & name, result)
        End If
    End Function

    ''' <summary>
    ''' Checks the cache first, then each resource directory in order for name.png. The first file
    ''' found is loaded and cached. default_image is returned without being cached, so a miss is
    ''' looked up on disk again on the next call.
    ''' </summary>
    Public ReadOnly Property image(ByVal name As String, ByVal default_image As Bitmap) As Bitmap
        Get
            Dim _bmp As Bitmap = Nothing
            If image_resources.TryGetValue(name, _bmp) Then
                Return _bmp
            Else
                For Each path_to_resources As String In resources_paths
                    Dim full_name As String = path_to_resources.with_slash & name & ".png"
                    If core.IOF.common.file.exists(full_name) Then
                        _bmp = New Bitmap(full_name)
                        image_resources.Add(name, _bmp)
                        Return _bmp
                    End If
                Next
                Return default_image
            End If
        End Get
    End Property

    Public ReadOnly Property fonts As System.Drawing.Text.PrivateFontCollection
        Get
            ' If add_element already created _fonts from embedded font bytes, this branch is
            ' skipped and font files on disk are never read.
            If _fonts IsNot Nothing Then
                Return _fonts
            Else
                _fonts = New System.Drawing.Text.PrivateFontCollection()
                Dim fonts_list As IEnumerable(Of String) = find_fonts()
                If fonts_list.Count > 0 Then
                    For Each font_name As String In fonts_list
                        _fonts.AddFontFile(font_name)
                    Next
                End If
                Return _fonts
            End If
        End Get
    End Property
    ''' <summary>
    ''' Stops at the first resource directory that yields any file with a listed extension. Fonts
    ''' from later directories are therefore not combined with it.
    ''' </summary>
    Private Function find_fonts() As IEnumerable(Of String)
        Dim result As New List(Of String)
        For Each resource_path As String In resources_paths
            Dim fonts_list As List(Of WIN32_FIND_DATA) = core.IOF.common.file.get_list(resource_path, "*.*", False)
            For Each found_font As WIN32_FIND_DATA In fonts_list
                If font_extensions.Contains(core.IOF.common.path.get_extension(found_font.file_name).without_dot) Then
                    result.Add(found_font.file_name_with_path)
                End If
            Next
            If result.Count > 0 Then Exit For
        Next
        Return result
    End Function
    Private Function try_load_resources() As Integer
        Dim loaded As Integer = 0
        For Each name As String In resource_name_list
            ' A .resx file is tried only when the .resources file is missing or failed to load.
            ' The count is per fallback name, not per entry.
            If Not load_resource_if_exists(core_dir & name & ".resources") Then
                If load_resource_if_exists(core_dir & name & ".resx") Then loaded += 1
            Else
                loaded += 1
            End If
        Next
        Return loaded
    End Function

    Private Function load_resource_if_exists(ByVal resource_name As String) As Boolean
        If core.IOF.common.file.exists(resource_name) Then
            Try
                ' If reading fails partway, the entries already added stay, but the file still
                ' counts as not loaded.
                load_resource(resource_name)
            Catch ex As Exception
                Return False
            End Try
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Adds directories in priority order: the exact name, its underscore form, the LCID, the
    ''' parent name and the parent LCID. After that come sibling folders starting with the parent
    ''' name plus "-" or "_", so for de-AT a de-DE folder is also used. image and the strings files
    ''' search them in this order.
    ''' </summary>
    Private Sub update_resources_paths()
        add_directory_if_exists(core_dir & cult.Name)
        add_directory_if_exists(core_dir & Replace(cult.Name, "-", "_"))
        add_directory_if_exists(core_dir & cult.LCID.ToString)
        Dim correct_name As String = cult.Parent.Name
        If Not String.IsNullOrEmpty(correct_name) Then
            add_directory_if_exists(core_dir & correct_name)
            add_directory_if_exists(core_dir & cult.Parent.LCID.ToString)
            For Each result As WIN32_FIND_DATA In core.IOF.common.directory.get_list(core_dir, correct_name & "-*", False).Concat(core.IOF.common.directory.get_list(core_dir, correct_name & "_*", False))
                add_directory_if_exists(result.file_name_with_path.without_slash)
            Next
        End If
    End Sub
    Private Sub add_directory_if_exists(ByVal directory_name As String)
        ' The duplicate check is an exact, case-sensitive string match.
        If resources_paths.Contains(directory_name) = False AndAlso core.IOF.common.directory.exists(directory_name) Then
            resources_paths.Add(directory_name)
        End If
    End Sub
    Private Function find_string_resources() As IEnumerable(Of String)
        Dim result As New List(Of String)
        For Each directory_name As String In resources_paths
            For Each srf As WIN32_FIND_DATA In core.IOF.common.file.get_list(directory_name, strings_file_mask, False)
                result.Add(srf.file_name_with_path)
            Next
        Next
        Return result
    End Function
    Private Function load_string_resource(ByVal file_name As String) As Integer
        Using sr As Global.System.IO.StreamReader = Global.System.IO.File.OpenText(file_name)
            Return read_stream(sr)
        End Using
    End Function
    Private Function read_stream(ByVal st As StreamReader) As Integer
        Dim added As Integer = 0
        ' Each line has the form key=value and is split at the first "=", so a value may contain
        ' "=". Lines starting with # or ' and lines without "=" are ignored. An existing key is
        ' never overwritten.
        While st.EndOfStream = False
            Dim line As String = st.ReadLine()
            If line.Length > 0 Then
                Select Case line(0)
                    Case "#"c, "'"c 'comment start...
                    Case Else
                        Dim line_params() As String = Split(line, "=", 2)
                        If line_params.Length = 2 Then
                            Dim key As String = process_strings_file_value(line_params(0))
                            Dim value As String = process_strings_file_value(line_params(1))
                            If Not string_resources.ContainsKey(key) Then
                                string_resources.Add(key, value)
                                added += 1
                            End If
                        End If
                End Select
            End If
        End While
        Return added
    End Function
    Private Function process_strings_file_value(ByVal value As String) As String
        ' Trimming happens before Regex.Unescape, so a "\t" or "\n" written in the file becomes a
        ' real tab or newline that survives. For example, "title = A\tB" gives the value A, tab,
        ' B.
        Return System.Text.RegularExpressions.Regex.Unescape(value.Trim(trim_chars))
    End Function

    Private Function load_resource(ByVal file_name As String) As Integer
        Dim loaded As Integer = 0
        Dim reader As Resources.IResourceReader
        ' With Option Compare Text, ".RESX" also selects ResXResourceReader.
        If core.IOF.common.path.get_extension(file_name).without_dot = "resx" Then
            reader = New Resources.ResXResourceReader(file_name)
        Else
            reader = New Resources.ResourceReader(file_name)
        End If

        If reader IsNot Nothing Then
            Using _reader As Resources.IResourceReader = reader
                For Each elem As DictionaryEntry In _reader
                    Dim key As String = elem.Key.ToString()
                    If add_element(key, elem.Value) Then loaded += 1
                Next
            End Using
        End If

        Return loaded
    End Function
    ''' <summary>
    ''' Routes a value by its runtime type and returns True only when a new entry is stored. A
    ''' string whose key matches *strings* is parsed as a whole strings file, and that path returns
    ''' False even when it adds lines. A Bitmap is kept as it is, and any other Image is copied into
    ''' a new Bitmap. Values of other types are ignored.
    ''' </summary>
    Private Function add_element(ByVal key As String, ByVal value As Object) As Boolean
        If TypeOf value Is String Then
            If key Like strings_resource_mask Then
                Dim st As MemoryStream = New MemoryStream(System.Text.Encoding.UTF8.GetBytes(CType(value, String)))
                read_stream(New StreamReader(st))
            ElseIf string_resources.ContainsKey(key) = False Then
                string_resources.Add(key, value)
                Return True
            End If
        ElseIf TypeOf value Is Bitmap Then
            If image_resources.ContainsKey(key) = False Then
                image_resources.Add(key, value)
                Return True
            End If
        ElseIf TypeOf value Is Image Then
            If image_resources.ContainsKey(key) = False Then
                image_resources.Add(key, New Bitmap(CType(value, Image)))
                Return True
            End If
        ElseIf TypeOf value Is Byte() Then
            ' An embedded font's bytes are copied into unmanaged memory that is handed to the font
            ' collection. If that fails, the bytes fall through and are stored as a plain binary
            ' resource.
            If key Like font_resource_mask Then
                If _fonts Is Nothing Then _fonts = New System.Drawing.Text.PrivateFontCollection
                Try
                    Dim font_bytes() As Byte = CType(value, Byte())
                    Dim font_ptr As IntPtr = Runtime.InteropServices.Marshal.AllocCoTaskMem(font_bytes.Length)
                    Runtime.InteropServices.Marshal.Copy(font_bytes, 0, font_ptr, font_bytes.Length)
                    _fonts.AddMemoryFont(font_ptr, font_bytes.Length)
                    Return True
                Catch ex As Exception
                    ' Setting _fonts back to Nothing when the collection is still empty lets the
                    ' fonts property later build it from files.
                    If _fonts.Families.Count = 0 Then _fonts = Nothing
                End Try
            End If
            If binary_resources Is Nothing Then binary_resources = New Dictionary(Of String, Byte())
            If binary_resources.ContainsKey(key) = False Then
                binary_resources.Add(key, CType(value, Byte()))
                Return True
            End If
        End If
        Return False
    End Function
End Class
