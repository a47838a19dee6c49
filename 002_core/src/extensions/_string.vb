' Collects string, array and size helpers, nearly all of them extension methods, covering
' trimming, slash and dot normalisation, bracket extraction and removal, splitting that keeps
' separators, multi-pattern replacement, natural ordering, byte-size formatting and a three-way
' word choice by number. The methods are independent and keep no shared state beyond a few static
' character sets. contains_at_position is the common positional matcher behind
' try_get_from_brackets and the string overload of save_split. push grows an array one element at
' a time and is used by to_array.
Imports System.Runtime.CompilerServices
Imports System.Text

Namespace extensions
Public Module _string
    ''' <summary>
    ''' Copies, in order, each character of value that is not in array, so "a-b_c" with {"-"c, "_"c}
    ''' gives "abc".
    ''' </summary>
    Public Function delete_chars(value As String, array() As Char) As String
        Dim result As New StringBuilder
        For i = 0 To value.Length - 1
            If Not array.Contains(value(i)) Then result.Append(value(i))
        Next
        Return result.ToString
    End Function

    ''' <summary>
    ''' Because toString is ByRef, the caller's variable is replaced; an empty string takes the line
    ''' alone, so the text never starts with a newline.
    ''' </summary>
    <Extension()> Public Sub add_line(ByRef toString As String, line As String)
        If toString.Length = 0 Then toString = line Else toString &= vbNewLine & line
    End Sub

    <Extension()> Public Function trim_br_tab_space(X As String) As String
        ' A Static local is built once and reused on every call; it trims CR, LF, tab, NUL and
        ' space from both ends.
        Static ws As Char() = {CChar(ControlChars.Cr), CChar(ControlChars.Lf), CChar(ControlChars.Tab), CChar(ControlChars.NullChar), " "c}
        Return X.Trim(ws)
    End Function

    ''' <summary>
    ''' Gives the "640x480" form that string_to_size reads back.
    ''' </summary>
    <Extension()> Public Function size_to_string(size As Size) As String
        Return size.Width & "x" & size.Height
    End Function

    <Extension()> Public Function string_to_size(text As String) As System.Drawing.Size
        ' A limit of 2 keeps any extra "x" in the second part, so "640x480x2" gives "640" and
        ' "480x2", and Val reads the leading number 480; text without an "x" yields Size.Empty.
        Dim arr = Split(text, "x", 2)
        If arr.Count = 2 Then
            Return New Size(Val(arr(0)), Val(arr(1)))
        Else
            Return Size.Empty
        End If
    End Function

    ''' <summary>
    ''' The array is ByRef: Nothing becomes a one-element array, otherwise ReDim Preserve copies
    ''' into an array one longer, so adding n items one by one copies O(n²) elements.
    ''' </summary>
    <Extension()> Public Sub push(ByRef our() As String, elm As String)
        If our Is Nothing Then
            ReDim our(0)
            our(0) = elm
        Else
            Dim ub As Integer = our.GetUpperBound(0) + 1
            ReDim Preserve our(ub)
            our(ub) = elm
        End If
    End Sub

    ''' <summary>
    ''' Thresholds switch units at 800 of the smaller unit: below 800 bytes the raw count with "b",
    ''' below 819200 (800×1024) kilobytes, below 838860800 (800×1024²) megabytes, else gigabytes,
    ''' each with one decimal, e.g. 1536 gives "1.5K".
    ''' </summary>
    <Extension()> Public Function format_bytes(inBytes As Long) As String
        Select Case inBytes
            Case < 800
                Return (CStr(inBytes) & "b")
            Case < 819200
                Return Format(inBytes / 1024.0, "#0.0") & "K"
            Case < 819200
                Return Format(inBytes / 1024.0, "#0.0") & "K"
            Case < 838860800
                Return Format(inBytes / 1048576.0, "#0.0") & "М"
            Case Else
                Return Format(inBytes / 1073741824.0, "#0.0") & "G"
        End Select
    End Function

    <Extension()> Public Function crop_first_null(OriginalStr As String) As String
        ' Keeps only the text before the first NUL, so "abc" & vbNullChar & "junk" gives "abc";
        ' text without NUL is returned unchanged.
        Dim i As Integer = OriginalStr.IndexOf(vbNullChar)
        If i >= 0 Then Return Left(OriginalStr, i) Else Return OriginalStr
    End Function

    ''' <summary>
    ''' Takes the first left bracket and the last right bracket, so "a[b]c[d]e" gives "b]c[d".
    ''' Returns "" when either is missing or the right one does not come after the left one.
    ''' </summary>
    <Extension()> Public Function crop_from_brackets(text As String, left_bracket As String, right_bracket As String) As String
        ' InStr and InStrRev are 1-based and return 0 when not found, which the next line treats
        ' as missing.
        Dim left1 As Integer = InStr(text, left_bracket)
        Dim right1 As Integer = InStrRev(text, right_bracket)
        If left1 = 0 OrElse right1 = 0 OrElse right1 < left1 + Len(left_bracket) Then Return ""
        ' For "a[b]c", left1=2 and right1=4, so Mid starts at 3 and takes 4-2-1=1 character,
        ' giving "b".
        Return Mid(text, left1 + Len(left_bracket), right1 - left1 - Len(left_bracket))
    End Function

    ''' <summary>
    ''' Removes every bracketed span, nesting included, using a string as a stack of open brackets;
    ''' left_brackets and right_brackets must be aligned by index, e.g. "a(b[c]d)e" with "([" and
    ''' ")]" gives "ae".
    ''' </summary>
    <Extension()> Public Function delete_from_brackets(text As String, left_brackets As Char(), right_brackets As Char()) As String
        Dim value_out As String = ""
        Dim bracket_stack As String = ""
        For Each c In text
            Dim bracket_index As Integer = Array.IndexOf(left_brackets, c)
            If bracket_index >= 0 Then
                bracket_stack &= c
                Continue For
            End If

            ' Characters are kept only at depth zero; an opening bracket that is never closed
            ' therefore drops the rest of the text.
            If bracket_stack.Length <= 0 Then
                value_out &= c
                Continue For
            End If

            bracket_index = Array.IndexOf(right_brackets, c)
            ' A closer pops only when it matches the last opener, so in "a(b]c)d" the "]" is
            ' simply dropped and the result is "ad".
            If bracket_index >= 0 AndAlso bracket_stack.Last = left_brackets(bracket_index) Then
                If bracket_stack.Length = 1 Then
                    bracket_stack = ""
                Else
                    bracket_stack = bracket_stack.Remove(bracket_stack.Length - 1)
                End If
            End If
        Next
        Return value_out
    End Function

    <Extension()> Public Function remove_over_symbols(value As String, one_symbol As String, Optional second_symbol As String = Nothing) As String
        ' Strips the wrapper from a copy, so the original is returned when the wrapper is absent,
        ' e.g. """x""" with """" gives "x".
        Dim expanded As String = value
        If expand_from(expanded, one_symbol, second_symbol) Then Return expanded
        Return value
    End Function

    <Extension()> Public Function is_overed_symbols(value As String, one_symbol As String, Optional second_symbol As String = Nothing) As Boolean
        ' With no second symbol the same symbol must both start and end the value.
        If second_symbol Is Nothing Then second_symbol = one_symbol
        Return value.StartsWith(one_symbol) AndAlso value.EndsWith(second_symbol)
    End Function

    ''' <summary>
    ''' Strips the wrapper in place through the ByRef value and reports whether it did.
    ''' </summary>
    <Extension()> Public Function expand_from(ByRef value As String, one_symbol As String, Optional second_symbol As String = Nothing) As Boolean
        If second_symbol Is Nothing Then second_symbol = one_symbol
        If is_overed_symbols(value, one_symbol, second_symbol) Then
            value = value.Substring(one_symbol.Length, value.Length - one_symbol.Length - second_symbol.Length)
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Scans from index for the first balanced group and returns its inner text without the outer
    ''' brackets, inner brackets included; it fails when a closer comes before any opener or the
    ''' group never closes. With no_bracket_prefix set, a bracket right after that character counts
    ''' as text, and the prefix stays in the result. Example with "(" and ")": "f(a(b)c)d" gives
    ''' "a(b)c".
    ''' </summary>
    <Extension()> Public Function try_get_from_brackets(text As String, ByRef result As String, left_bracket As String, right_bracket As String, Optional index As Integer = 0, Optional no_bracket_prefix As Char = ControlChars.NullChar) As Boolean
        Dim get_result As String = ""
        Dim bracket_stack As Integer = 0

        If left_bracket.Length > 1 OrElse right_bracket.Length > 1 Then
            ' Multi-character brackets: at depth zero the index jumps past the opener, and the
            ' loop's own increment moves to the next character.
            For i = index To text.Length - 1
                If bracket_stack = 0 Then
                    If contains_at_position(text, left_bracket, i) Then
                        If i = 0 OrElse text(i - 1) <> no_bracket_prefix Then
                            bracket_stack += 1
                            i += left_bracket.Length - 1
                            Continue For
                        End If
                    ElseIf contains_at_position(text, right_bracket, i) Then
                        If i = 0 OrElse text(i - 1) <> no_bracket_prefix Then
                            Return False
                        End If
                    End If
                Else
                    If contains_at_position(text, right_bracket, i) Then
                        If i = 0 OrElse text(i - 1) <> no_bracket_prefix Then
                            bracket_stack -= 1
                            ' Inside the group the first Length-1 characters of a nested bracket
                            ' are appended here and its last one by the append after contin, so
                            ' nested brackets appear whole in the result.
                            If bracket_stack > 0 Then get_result &= text.Substring(i, right_bracket.Length - 1)
                            i += right_bracket.Length - 1
                            GoTo contin
                        End If
                    End If

                    If contains_at_position(text, left_bracket, i) Then
                        If i = 0 OrElse text(i - 1) <> no_bracket_prefix Then
                            bracket_stack += 1
                            get_result &= text.Substring(i, left_bracket.Length - 1)
                            i += left_bracket.Length - 1
                        End If
                    End If

contin:
                    If bracket_stack = 0 Then
                        result = get_result
                        Return True
                    End If

                    get_result &= text(i)
                End If
            Next
        ElseIf no_bracket_prefix <> vbNullChar Then
            ' Single-character brackets with an escape character; with "\" as prefix, "(a\)b)"
            ' gives "a\)b".
            For i = index To text.Length - 1
                If bracket_stack = 0 Then
                    If text(i) = left_bracket Then
                        If i = 0 OrElse text(i - 1) <> no_bracket_prefix Then
                            bracket_stack += 1
                            Continue For
                        End If
                    ElseIf text(i) = right_bracket Then
                        If i = 0 OrElse text(i - 1) <> no_bracket_prefix Then
                            Return False
                        End If
                    End If
                Else
                    If text(i) = right_bracket Then
                        If i = 0 OrElse text(i - 1) <> no_bracket_prefix Then
                            bracket_stack -= 1
                            GoTo contin_prefix
                        End If
                    End If

                    If text(i) = left_bracket Then
                        If i = 0 OrElse text(i - 1) <> no_bracket_prefix Then
                            bracket_stack += 1
                        End If
                    End If

contin_prefix:
                    If bracket_stack = 0 Then
                        result = get_result
                        Return True
                    End If

                    get_result &= text(i)
                End If
            Next
        Else
            ' Plain single-character brackets; the depth test comes before the append, so the
            ' final closer is left out of the result.
            For i = index To text.Length - 1
                If bracket_stack = 0 Then
                    If text(i) = left_bracket Then
                        bracket_stack += 1
                        Continue For
                    ElseIf text(i) = right_bracket Then
                        Return False
                    End If
                Else
                    If text(i) = right_bracket Then
                        bracket_stack -= 1
                    ElseIf text(i) = left_bracket Then
                        bracket_stack += 1
                    End If

                    If bracket_stack = 0 Then
                        result = get_result
                        Return True
                    End If

                    get_result &= text(i)
                End If
            Next
        End If
        Return False
    End Function

    <Extension()> Public Function try_parse_command_string(ByRef cmd_line As String, cmd As String, ByRef cmd_argument As String) As Boolean
        ' The argument is everything after the prefix, possibly empty.
        If cmd_line.StartsWith(cmd) Then
            cmd_argument = cmd_line.Substring(cmd.Length)
            Return True
        End If
        Return False
    End Function

    <Extension()> Public Function try_parse_command_integer(ByRef cmd_line As String, cmd As String, ByRef cmd_argument As Integer) As Boolean
        If cmd_line.StartsWith(cmd) Then
            ' The remainder must parse as a whole integer, so "size=12" with "size=" gives 12
            ' while "size=abc" returns False.
            Return Integer.TryParse(cmd_line.Substring(cmd.Length), cmd_argument)
        End If
        Return False
    End Function

    <Extension()> Public Function with_slash(text As String) As String
        ' Adds at most one backslash; "C:\a\" is returned unchanged.
        If Right(text, 1) = "\" Then Return text
        Return text & "\"
    End Function

    <Extension()> Public Function without_slash(text As String) As String
        ' Recursion removes every trailing backslash, so "C:\a\\" gives "C:\a".
        If Right(text, 1) = "\" Then Return without_slash(Mid(text, 1, Len(text) - 1))
        Return text
    End Function

    <Extension()> Public Function with_dot(text As String) As String
        ' Makes an extension form such as ".txt" from "txt"; an empty input gives ".".
        If Not String.IsNullOrEmpty(text) AndAlso text(0) = "." Then Return text
        Return "." & text
    End Function

    <Extension()> Public Function without_dot(text As String) As String
        ' Recursion strips every leading dot, so "..txt" gives "txt".
        If Not String.IsNullOrEmpty(text) AndAlso text(0) = "." Then Return without_dot(Mid(text, 2))
        Return text
    End Function

    <Extension()> Public Function delete_spaces(text As String) As String
        Return Replace(text, " ", "")
    End Function

    ''' <summary>
    ''' Makes one left-to-right pass; at each position the first Find entry in array order wins, and
    ''' replaced text is never rescanned. Find entries without a matching Replace entry are deleted,
    ''' e.g. "abc" with Find {"ab","b"} and Replace {"X"} gives "Xc", and Find {"b"} with an empty
    ''' Replace gives "ac".
    ''' </summary>
    <Extension()> Public Function replace_array(ByVal text As String, ByVal Find() As String, ByVal [Replace]() As String) As String
        If String.IsNullOrEmpty(text) Then Return text
        Dim bwNewText As New StringBuilder
        For i As Integer = 0 To text.Length - 1
            For j As Integer = 0 To Find.Count - 1
                If Find(j).Length > 0 AndAlso Find(j).Length + i <= text.Length AndAlso replace_array_contents(text, i, Find(j)) Then
                    If [Replace].GetUpperBound(0) >= j Then bwNewText.Append([Replace](j))
                    ' Skips the rest of the match; the loop's Next adds the final 1, and GoTo
                    ' skips appending the original character.
                    i += Find(j).Length - 1
                    GoTo next_pos
                End If
            Next
            bwNewText.Append(text(i))
next_pos:
        Next
        Return bwNewText.ToString
    End Function

    Private Function replace_array_contents(ByVal str_where As String, ByVal str_start As Integer, ByRef str_who As String) As Boolean
        ' Mid is 1-based, hence the +1 on a 0-based position.
        Return Mid(str_where, str_start + 1, Len(str_who)) = str_who
    End Function

    <Extension()> Public Function to_array(collection As Specialized.StringCollection) As String()
        ' Starting from an empty array means an empty collection yields a zero-length array rather
        ' than Nothing.
        Dim result(-1) As String
        Dim enumerator = collection.GetEnumerator
        While enumerator.MoveNext
            push(result, enumerator.Current)
        End While
        Return result
    End Function

    <Extension()> Public Function to_multiline_string(collection As Specialized.StringCollection) As String
        Return Join(to_array(collection), vbNewLine)
    End Function

    <Extension()> Public Function to_int_array(ByRef x() As String) As Integer()
        ' The result has the same length as the input; entries that do not parse become 0 because
        ' TryParse writes 0 on failure.
        Dim result(x.Length - 1) As Integer
        For i = 0 To x.Length - 1
            Integer.TryParse(x(i), result(i))
        Next
        Return result
    End Function

    <Extension()> Public Function to_int_array(ByRef xx As String) As Integer()
        ' Splits on space, comma, semicolon, parentheses and tab and drops empty pieces, so "(1,
        ' 2;x)" gives {1, 2, 0}.
        Static brakets() As Char = " ,;()" & ControlChars.Tab
        Dim x As String() = xx.Split(brakets, StringSplitOptions.RemoveEmptyEntries)
        Return to_int_array(x)
    End Function

    <Extension()> Public Sub trim_array(ByRef x() As String)
        For i = 0 To x.Length - 1
            ' Trims in place inside the caller's array.
            x(i) = Trim(x(i))
        Next
    End Sub

    ''' <summary>
    ''' Values match the -1/0/1 convention of CompareTo.
    ''' </summary>
    Public Enum comparison_result
        меньше = -1
        одинаково = 0
        больше = 1
    End Enum

    'Compares strings that contain numbers in human order
    <Extension()> Public Function nat_compare(X As String, Y As String) As comparison_result
        ' Each string has its own position, because number runs of different lengths advance them
        ' apart.
        Dim p1%, p2%
        Do
            Dim eot1 As Boolean = p1 >= X.Length
            Dim eot2 As Boolean = p2 >= Y.Length

            ' When one string runs out first it orders before the other, so "ab" comes before
            ' "abc".
            If eot1 AndAlso eot2 Then Return comparison_result.одинаково Else If eot1 And Not eot2 Then Return comparison_result.меньше Else If Not eot1 And eot2 Then Return comparison_result.больше

            ' Digit runs are compared as numbers, so "a2" against "a10" compares 2 with 10 and
            ' orders first; "a007" and "a7" compare equal.
            If is_digit(X(p1)) AndAlso is_digit(Y(p2)) Then
                Dim digit1 As Integer = get_digit(X, p1)
                Dim digit2 As Integer = get_digit(Y, p2)

                If digit1 = digit2 Then Continue Do
                Return digit1.CompareTo(digit2)
            End If

            If X(p1) <> Y(p2) Then Exit Do Else p1 += 1 : p2 += 1
        Loop
        ' The first differing non-digit character decides by its character code.
        Return Asc(X(p1)).CompareTo(Asc(Y(p2)))
    End Function

    Public Function is_digit(C As Char) As Boolean
        Return C >= "0" And C <= "9"
    End Function
    ''' <summary>
    ''' Advances Pos past the digit run but stops after 5 digits, so "123456" is read as 12345 and
    ''' the trailing 6 becomes the next run.
    ''' </summary>
    Private Function get_digit(ByRef X As String, ByRef Pos As Integer) As Integer
        Dim beginPos As Integer = Pos
        Do While Pos < X.Length
            If Not is_digit(X(Pos)) Then Exit Do
            Pos += 1
            If Pos - beginPos > 4 Then Exit Do
        Loop
        Return Val(Mid(X, beginPos + 1, Pos - beginPos))
    End Function

    <Extension()> Public Function index_of(mass() As String, value As String) As Integer
        For i = mass.GetLowerBound(0) To mass.GetUpperBound(0)
            ' Uses VB string equality and returns the first match, or -1 when none matches.
            If mass(i) = value Then Return i
        Next
        Return -1
    End Function

    <Extension()> Public Function is_strict_numeric(obj As Object) As Boolean
        ' Concatenating with "" turns Nothing into "", which then returns False.
        Dim s() As Char = Trim("" & obj).ToCharArray
        If s.Length = 0 OrElse (s.Length = 1 AndAlso s(0) = "-"c) Then Return False

        ' Only an optional leading minus followed by digits passes; "1.5", "+3" and "-" give
        ' False.
        For i = If(s(0) = "-", 1, 0) To s.GetUpperBound(0)
            Dim C As Char = s(i)
            If C < "0"c OrElse C > "9"c Then Return False
        Next
        ' The strict bound makes 2147483647 itself return False.
        Return Math.Abs(Val(Convert.ToString(New String(s)))) < 2147483647
    End Function

    ''' <summary>
    ''' Chooses a word form by the last two digits: 11–19 and endings 0 or 5–9 give b5, endings 2–4
    ''' give b2, ending 1 gives b1; for example 21 gives b1, 22 gives b2, 12 and 111 give b5.
    ''' </summary>
    <Extension()> Public Function numback(num As Integer, b1 As String, b2 As String, b5 As String) As String
        num = Math.Abs(num) Mod 100
        If (num > 10 And num < 20) Or (num Mod 10 >= 5) Or (num Mod 10 = 0) Then Return b5
        If num Mod 10 >= 2 Then Return b2
        Return b1
    End Function

    ''' <summary>
    ''' Each separator becomes its own item and text between separators is gathered, so "a,,b" with
    ''' "," gives {"a", ",", ",", "b"} and no empty items.
    ''' </summary>
    <Extension()> Public Function save_split(text As String, split_chars() As Char) As String()
        Dim result As New List(Of String)
        Dim i As Integer
        Dim cached_value As String = ""
        For i = 0 To text.Length - 1
            If split_chars.Contains(text(i)) Then
                If cached_value.Length > 0 Then
                    result.Add(cached_value)
                    cached_value = ""
                End If
                result.Add(text(i))
            Else
                cached_value &= text(i)
            End If
        Next

        If cached_value.Length > 0 Then result.Add(cached_value)
        Return result.ToArray
    End Function

    <Extension()> Public Function save_split(text As String, split_strings() As String) As String()
        Dim result As New List(Of String)
        Dim i As Integer = 0
        Dim cached_value As String = ""
        Do While i < text.Length
            ' The first matching splitter in array order wins, so longer splitters sharing a
            ' prefix must come first.
            For Each splitter In split_strings
                If contains_at_position(text, splitter, i) Then
                    If cached_value.Length > 0 Then
                        result.Add(cached_value)
                        cached_value = ""
                    End If

                    result.Add(text.Substring(i, splitter.Length))
                    i += splitter.Length
                    GoTo line_continue
                End If
            Next

            cached_value &= text(i)
            i += 1
line_continue:
        Loop

        If cached_value.Length > 0 Then result.Add(cached_value)
        Return result.ToArray
    End Function

    <Extension()> Public Function contains_at_position(text As String, compared_text As String, position As Integer) As Boolean
        ' An out-of-range position returns False instead of throwing; characters are compared
        ' exactly, without culture rules.
        If position + compared_text.Length <= text.Length AndAlso position >= 0 Then
            For i = 0 To compared_text.Length - 1
                If compared_text(i).CompareTo(text(i + position)) <> 0 Then Return False
            Next
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Expands each tab to the next multiple of tab_length columns, so "ab" &amp; vbTab &amp; "c"
    ''' with 4 gives "ab  c".
    ''' </summary>
    <Extension()> Public Function tab_to_space(text As String, Optional tab_length As Integer = 4) As String
        Dim result As New StringBuilder
        Dim lengthCounter As Integer = 0

        For Each c In text
            If c = vbTab Then
                Dim needed_length As Integer = tab_length - lengthCounter Mod tab_length
                result.Append(New String(" "c, needed_length))
                ' One less because the shared increment below adds the last column.
                lengthCounter += needed_length - 1
            Else
                result.Append(c)
            End If
            lengthCounter += 1

            ' After a line feed the column restarts at 0, so tabs on each line align on their own.
            If c = vbCrLf OrElse c = vbLf Then lengthCounter = 0
        Next

        Return result.ToString
    End Function

End Module
End Namespace
