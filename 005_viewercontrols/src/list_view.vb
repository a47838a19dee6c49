''' <summary>
''' The elements of a queue as a list of names, one line each, from the cursor down. The cursor is
''' the queue's current element.
''' </summary>
Public Class list_view
    Inherits Control

    Public Class queue_cursor
        Public ReadOnly element As viewer_core.queue.store.element
        Friend Sub New(element As viewer_core.queue.store.element)
            Me.element = element
        End Sub
    End Class

    Private WithEvents _queue As viewer_core.queue

    Public Sub New()
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint, True)
    End Sub

    Public Property queue As viewer_core.queue
        Get
            Return _queue
        End Get
        Set(value As viewer_core.queue)
            _queue = value
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Without a queue the cursor holds no element.
    ''' </summary>
    Public Function current_cursor() As queue_cursor
        Dim q = _queue
        If q Is Nothing Then Return New queue_cursor(Nothing)
        Return New queue_cursor(q.current_item)
    End Function

    ''' <summary>
    ''' Puts the cursor on element, which becomes the queue's current element. False without a queue
    ''' or an element.
    ''' </summary>
    Public Function try_show_cursor(element As viewer_core.queue.store.element) As Boolean
        Dim q = _queue
        If q Is Nothing OrElse element Is Nothing Then Return False
        q.current_item = element
        Invalidate()
        Return True
    End Function

    Private Sub _queue_changed(sender As Object, e As EventArgs) Handles _queue.current_item_changed, _queue.queue_refreshed
        If IsHandleCreated Then BeginInvoke(New MethodInvoker(AddressOf Invalidate))
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        e.Graphics.Clear(BackColor)
        Dim q = _queue
        Dim current = If(q Is Nothing, Nothing, q.current_item)
        If current Is Nothing Then Return
        Dim line_height As Integer = Font.Height + 4
        Dim rows As Integer = Math.Max(1, ClientSize.Height \ line_height)
        Dim shown As New List(Of viewer_core.queue.store.element) From {current}
        If rows > 1 Then
            Dim following = q.next_items(current, rows - 1, False)
            If following IsNot Nothing Then shown.AddRange(following)
        End If
        Dim y As Integer = 0
        For Each element In shown
            Dim line As New Rectangle(0, y, ClientSize.Width, line_height)
            Dim fore As Color = ForeColor
            If element Is current Then
                e.Graphics.FillRectangle(SystemBrushes.Highlight, line)
                fore = SystemColors.HighlightText
            End If
            TextRenderer.DrawText(e.Graphics, element.name, Font, line, fore, TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix)
            y += line_height
        Next
    End Sub
End Class
