Namespace bookmarks
    ''' <summary>
    ''' A named path.
    ''' </summary>
    Public Class bookmark
        Public ReadOnly name As String
        Public ReadOnly path As String
        Public Sub New(name As String, path As String)
            Me.name = name
            Me.path = path
        End Sub
    End Class

    ''' <summary>
    ''' A named folder of bookmarks and other nodes, kept in the order shown.
    ''' </summary>
    Public Class node
        Public ReadOnly name As String
        Public ReadOnly items As New List(Of Object)
        Public Sub New(name As String)
            Me.name = name
        End Sub

        Public Function get_or_create_child_node(name As String) As node
            SyncLock items
                For Each n In items.OfType(Of node)()
                    If n.name = name Then Return n
                Next
                Dim child As New node(name)
                items.Add(child)
                Return child
            End SyncLock
        End Function

        ''' <summary>
        ''' Puts the bookmark first. An older bookmark of the same path is dropped, and bookmarks
        ''' past max are dropped from the end; child nodes stay.
        ''' </summary>
        Public Sub add_bookmark_to_top(name As String, path As String, max As Integer)
            SyncLock items
                items.RemoveAll(Function(i) TypeOf i Is bookmark AndAlso String.Equals(DirectCast(i, bookmark).path, path, StringComparison.OrdinalIgnoreCase))
                items.Insert(0, New bookmark(name, path))
                Dim marks = items.OfType(Of bookmark)().ToList
                For i = marks.Count - 1 To Math.Max(max, 0) Step -1
                    items.Remove(marks(i))
                Next
            End SyncLock
        End Sub
    End Class

    ''' <summary>
    ''' The bookmark tree, kept as text in settings.bookmarks: one line per entry, "N" and a name
    ''' opens a node, "E" closes it, "B" a name and a path is a bookmark; fields are split by tabs.
    ''' </summary>
    Public Module common
        Private _root As node

        Public ReadOnly Property root As node
            Get
                If _root Is Nothing Then _root = parse(globals.settings.bookmarks)
                Return _root
            End Get
        End Property

        Public Sub save()
            If _root Is Nothing Then Return
            Dim text As New System.Text.StringBuilder
            write(_root, text)
            globals.settings.bookmarks = text.ToString
        End Sub

        Private Sub write(n As node, text As System.Text.StringBuilder)
            SyncLock n.items
                For Each i In n.items
                    If TypeOf i Is bookmark Then
                        With DirectCast(i, bookmark)
                            text.Append("B" & vbTab & .name & vbTab & .path & vbLf)
                        End With
                    ElseIf TypeOf i Is node Then
                        text.Append("N" & vbTab & DirectCast(i, node).name & vbLf)
                        write(DirectCast(i, node), text)
                        text.Append("E" & vbLf)
                    End If
                Next
            End SyncLock
        End Sub

        Private Function parse(text As String) As node
            Dim result As New node("")
            Dim path As New Stack(Of node)
            path.Push(result)
            If String.IsNullOrEmpty(text) Then Return result
            For Each line In text.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
                Dim fields = line.Split(CChar(vbTab))
                Select Case fields(0)
                    Case "B"
                        If fields.Length >= 3 Then path.Peek.items.Add(New bookmark(fields(1), fields(2)))
                    Case "N"
                        If fields.Length >= 2 Then
                            Dim child As New node(fields(1))
                            path.Peek.items.Add(child)
                            path.Push(child)
                        End If
                    Case "E"
                        If path.Count > 1 Then path.Pop()
                End Select
            Next
            Return result
        End Function
    End Module
End Namespace
