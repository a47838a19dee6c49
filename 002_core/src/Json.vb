Imports core.extensions

''' <summary>
''' Holds one parsed object or array as raw member text. name_list keeps the insertion order for
''' positional lookup, and name_value maps each trimmed key to its trimmed raw value. Nested values
''' stay as text and are parsed again each time J or A is read. The constructor is private, so
''' instances come only from parse.
''' </summary>
Public Class json
    Private name_list As New List(Of String)
    Private name_value As New Dictionary(Of String, String)
    Private Shared json_trim_around() As Char = {ControlChars.Cr, ControlChars.Lf, ControlChars.Tab, " "}
    ''' <summary>
    ''' open_symbol and close_symbol use the same index for the same kind of mark: 0 is the quote, 1
    ''' is braces, 2 is square brackets. smart_split_values uses that index to pick a counter in its
    ''' brakets array. The quote sits at index 0 in both arrays, so it toggles instead of nesting.
    ''' </summary>
    Private Shared open_symbol() As Char = {""""c, "{"c, "["c}
    Private Shared close_symbol() As Char = {""""c, "}"c, "]"c}

    Private Sub New()
    End Sub
    ''' <summary>
    ''' Dictionary.Add throws ArgumentException on a repeated key, so an object with a duplicate
    ''' member name makes parse throw rather than return False.
    ''' </summary>
    Private Sub add(ByVal name As String, ByVal value As String)
        Dim key As String = name.Trim(json.json_trim_around).remove_over_symbols("""")
        Dim _value As String = value.Trim(json.json_trim_around)
        name_list.Add(key)
        name_value.Add(key, _value)
    End Sub

    ''' <summary>
    ''' IsReference is True for a String argument, which is looked up as a name. A value type such
    ''' as an Integer is first used as a position in name_list. For example, item(0) returns the
    ''' first value added. An unknown name or an out-of-range index throws.
    ''' </summary>
    Default Public ReadOnly Property item(ByVal index_or_name As Object) As String
        Get
            If IsReference(index_or_name) Then
                Return name_value(index_or_name)
            Else
                Dim name As String = name_list(index_or_name)
                Return name_value(name)
            End If
        End Get
    End Property
    ''' <summary>
    ''' parse accepts both {...} and [...] text, so J also succeeds on an array value.
    ''' </summary>
    Public ReadOnly Property J(ByVal name As String) As json
        Get
            Dim result As json = Nothing
            If json.parse(name_value(name), result) Then
                Return result
            Else
                Throw New Exception("Запрашиваемое значение не является JSON объектом")
            End If
        End Get
    End Property
    Public ReadOnly Property A(ByVal name As String) As json
        Get
            Dim array_value As String = name_value(name)
            Dim result As json = Nothing
            ' This check is stricter than J: the stored text must also pass is_overed_symbols with
            ' "[" and "]" before it is parsed.
            If array_value.is_overed_symbols("[", "]") AndAlso json.parse(array_value, result) Then
                Return result
            Else
                Throw New Exception("Запрашиваемое значение не является Array объектом")
            End If
        End Get
    End Property
    Public ReadOnly Property S(ByVal name As String) As String
        Get
            Dim result As String = name_value(name)
            ' The result is the stored text as it stands after the expand_from call. When
            ' expand_from returns False, the getter throws.
            If result.expand_from("""") = False Then
                Throw New Exception("Значение не является строкой")
            Else
                Return result
            End If
        End Get
    End Property
    Public ReadOnly Property I(ByVal name As String) As Long
        Get
            Dim result As String = name_value(name)
            ' After IsNumeric accepts the text, it is parsed with the invariant culture and
            ' NumberStyles.Float, and the fraction is dropped by Decimal.Truncate. For example,
            ' "12.9" gives 12, "-3.7" gives -3 and "1e3" gives 1000. CLng throws when the value is
            ' outside the Long range.
            If IsNumeric(result) = False Then
                Throw New Exception("Значение не является числом")
            Else
                Return CLng(Decimal.Truncate(Decimal.Parse(result, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture)))
            End If
        End Get
    End Property

    Public Shared Function parse(ByVal json_data As String, ByRef result As json) As Boolean
        ' A first attempt uses the trimmed text. Only if that fails is a second attempt run on the
        ' text returned by crop_from_brackets("(", ")"). A Nothing json_data throws at Trim before
        ' try_parse's own Nothing check is reached.
        If try_parse(json_data.Trim(json.json_trim_around), result) = False Then
            Return try_parse(json_data.crop_from_brackets("(", ")").Trim(json.json_trim_around), result)
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' In the object branch, members are split on top-level commas and each member on top-level
    ''' colons. A member that does not yield exactly two parts is skipped silently. In the array
    ''' branch, values get the keys "0", "1", and so on. The method returns False when neither
    ''' branch applies.
    ''' </summary>
    Private Shared Function try_parse(ByVal json_data As String, ByRef json As json) As Boolean
        If json_data Is Nothing OrElse json_data.Length = 0 Then Return False

        If json_data.expand_from("{", "}") Then
            Dim cols_values As List(Of String) = json.smart_split_values(json_data, ",")
            If cols_values IsNot Nothing Then
                Dim result As New json()
                For Each value As String In cols_values
                    ' разделение по символу ":" - только по первому! значения могут содержать этот символ в себе, поэтому 
                    Dim name_value_pair As List(Of String) = json.smart_split_values(value, ":")
                    If name_value_pair IsNot Nothing AndAlso name_value_pair.Count = 2 Then
                        result.add(name_value_pair(0), name_value_pair(1))
                    End If
                Next
                json = result
                Return True
            End If
        ElseIf json_data.expand_from("[", "]") Then
            Dim values As List(Of String) = json.smart_split_values(json_data, ",")
            Dim result As New json()
            For Each value As String In values
                ' The key is the count before this add, so the first element gets the key "0" and
                ' the third gets "2".
                result.add(result.name_list.Count.ToString, value.Trim(json.json_trim_around))
            Next
            json = result
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Scans the text one character at a time with one counter per mark kind and splits only where
    ''' every counter is zero. The splitter text itself is dropped. A trailing piece is kept only if
    ''' it is non-empty, so "a,b," gives ["a", "b"] and empty input gives an empty list.
    ''' </summary>
    Private Shared Function smart_split_values(ByVal text_data As String, ByVal splitter As String) As List(Of String)
        Dim result As New List(Of String)
        ' для одного результата есть только три сценария - просто число (положительное или отрицательное с точкой или без) или слово null, или в кавычках или в скобках
        ' минусы пустой строки - сложно будет отличить пустую строку в кавычках от разделителя в конце json_data. 
        ' Плюсы - ситуаций, когда присутствует запятая в конце ("sdgdgsgsg", или {}, или [...],) быть не может,
        ' то есть Ничего страшного, если предположительно пустая строка окажется пробелом или Nothing...

        Dim brakets(open_symbol.Length - 1) As Integer 'массив счетчиков скобок. Скобки парные, поэтому одновременно не могут быть открытыми или закрытыми... []{}" сначала "" затем {}, затем []
        Dim value_as_string As New Text.StringBuilder()
        For i As Integer = 0 To text_data.Length - 1
            Dim chr As Char = text_data(i)
            If brakets(0) = 1 AndAlso chr = "\" AndAlso i < text_data.Length - 1 Then
                If text_data(i + 1) = "u" Then
                    value_as_string.Append(text_data.Substring(i, 6))
                    i += 5
                Else
                    value_as_string.Append(text_data.Substring(i, 2))
                    i += 1
                End If
            Else
                Dim openIndex As Integer = Array.IndexOf(json.open_symbol, chr)
                Dim closeIndex As Integer = Array.IndexOf(json.close_symbol, chr)
                ' Inside a string, braces and square brackets are plain text. Only another quote
                ' can change a counter.
                If brakets(0) > 0 AndAlso chr <> """"c Then
                    openIndex = -1
                    closeIndex = -1
                End If
                'англ. счастье, что открывающие символы в начале а закрывающие в конце, и у одного типа - одинаковые. Иначе бы запутался!

                If openIndex >= 0 AndAlso closeIndex < 0 Then
                    brakets(openIndex) += 1
                ElseIf openIndex = closeIndex AndAlso openIndex >= 0 Then
                    If brakets(openIndex) > 0 Then
                        brakets(openIndex) -= 1
                    Else
                        brakets(openIndex) += 1
                    End If
                ElseIf openIndex < 0 AndAlso closeIndex >= 0 Then
                    brakets(closeIndex) -= 1
                    ' A closer with no matching opener drives its counter below zero and throws.
                    ' Because of this, counters never stay negative.
                    If brakets(closeIndex) < 0 Then
                        Throw New Exception("Закрыли скобку не открывая :-(")
                    End If
                End If

                ' The closing mark is counted before this test, so in {"a":1},2 the brace counter
                ' is back to 0 when the comma arrives. That gives the two pieces {"a":1} and 2.
                If brakets.Max() <= 0 AndAlso text_data.Substring(i, splitter.Length) = splitter Then
                    result.Add(value_as_string.ToString())
                    value_as_string = New Text.StringBuilder()
                    ' Together with the loop's own step, this moves i to the first character after
                    ' the splitter.
                    i += (splitter.Length - 1) '... сразу дальше по строке за разделителем
                Else
                    value_as_string.Append(chr)
                End If
            End If
        Next
        If value_as_string.Length > 0 Then
            result.Add(value_as_string.ToString)
        End If
        Return result
    End Function

End Class
