Namespace controls
''' <summary>
''' A panel that lays its visible controls out in rows, in Controls order. A control flagged
''' flow_new_line starts a new row, one flagged flow_right_align goes to the right end of its row,
''' and a row that runs out of width wraps. Docked controls take a whole row. toolbar_entry_control
''' keeps the flags itself; other controls get them through this extender.
''' </summary>
<ComponentModel.ProvideProperty("flow_new_line", GetType(Control))>
<ComponentModel.ProvideProperty("flow_right_align", GetType(Control))>
Public Class panel_toolbar
    Inherits Panel
    Implements ComponentModel.IExtenderProvider

    ''' <summary>
    ''' These flags are for ordinary controls only, because a toolbar_entry_control keeps its own.
    ''' OnControlRemoved clears a control's entries, so a removed control is neither held here nor
    ''' laid out by an old flag.
    ''' </summary>
    Private ReadOnly new_lines As New HashSet(Of Control)
    Private ReadOnly right_aligns As New HashSet(Of Control)

    ''' <summary>
    ''' A toolbar_entry_control is left out here. The Get and Set methods below read and write its
    ''' own new_line and right_align properties instead.
    ''' </summary>
    Public Function CanExtend(extendee As Object) As Boolean Implements ComponentModel.IExtenderProvider.CanExtend
        Return TypeOf extendee Is Control AndAlso Not TypeOf extendee Is toolbar_entry_control
    End Function

    <ComponentModel.DefaultValue(False)>
    Public Function Getflow_new_line(ctl As Control) As Boolean
        If TypeOf ctl Is toolbar_entry_control Then Return DirectCast(ctl, toolbar_entry_control).new_line
        Return new_lines.Contains(ctl)
    End Function
    ''' <summary>
    ''' The flag goes to the entry control's property or into the set. PerformLayout then rebuilds
    ''' the rows at once.
    ''' </summary>
    Public Sub Setflow_new_line(ctl As Control, value As Boolean)
        If TypeOf ctl Is toolbar_entry_control Then
            DirectCast(ctl, toolbar_entry_control).new_line = value
        ElseIf value Then
            new_lines.Add(ctl)
        Else
            new_lines.Remove(ctl)
        End If
        PerformLayout()
    End Sub

    <ComponentModel.DefaultValue(False)>
    Public Function Getflow_right_align(ctl As Control) As Boolean
        If TypeOf ctl Is toolbar_entry_control Then Return DirectCast(ctl, toolbar_entry_control).right_align
        Return right_aligns.Contains(ctl)
    End Function
    Public Sub Setflow_right_align(ctl As Control, value As Boolean)
        If TypeOf ctl Is toolbar_entry_control Then
            DirectCast(ctl, toolbar_entry_control).right_align = value
        ElseIf value Then
            right_aligns.Add(ctl)
        Else
            right_aligns.Remove(ctl)
        End If
        PerformLayout()
    End Sub

    ''' <summary>
    ''' The controls are added in one call, in the sequence's order. Controls order is the row order
    ''' that make_rows walks.
    ''' </summary>
    Public Sub AddRange(controls As IEnumerable(Of Control))
        Me.Controls.AddRange(controls.ToArray)
    End Sub

    Protected Overrides Sub OnControlRemoved(e As ControlEventArgs)
        new_lines.Remove(e.Control)
        right_aligns.Remove(e.Control)
        MyBase.OnControlRemoved(e)
    End Sub

    ''' <summary>
    ''' Splits the visible controls into rows for a width (Integer.MaxValue wraps only at new_line).
    ''' </summary>
    Private Function make_rows(width As Integer) As List(Of List(Of Control))
        Dim rows As New List(Of List(Of Control))
        Dim row As List(Of Control) = Nothing
        Dim row_width As Integer = 0
        For Each c As Control In Controls
            If Not c.Visible Then Continue For
            Dim w As Integer = item_size(c).Width + c.Margin.Horizontal
            ' AndAlso binds tighter than OrElse, so a new row starts either when there is no row
            ' yet, or when the row already holds a control and one of these is true: c is flagged
            ' new_line, c is docked, c would overflow, or the row began with a docked control. The
            ' first control of a row never wraps, even if it is wider than width. For example,
            ' with width 100 and widths 40, 40 and 30 (margins included), the running widths are
            ' 40 and 80, then 110 > 100, so the third control starts row two.
            If row Is Nothing OrElse row.Count > 0 AndAlso (Getflow_new_line(c) OrElse c.Dock <> DockStyle.None OrElse row_width + w > width OrElse row(0).Dock <> DockStyle.None) Then
                row = New List(Of Control)
                rows.Add(row)
                row_width = 0
            End If
            row.Add(c)
            row_width += w
        Next
        Return rows
    End Function

    ''' <summary>
    ''' Docked and auto-sized controls are measured by their preferred size, the rest by their size.
    ''' </summary>
    Private Shared Function item_size(c As Control) As Size
        ' A docked control is stretched across the row by layout_rows. It is measured at its
        ' preferred width and its current height.
        If c.Dock <> DockStyle.None Then
            Dim s As Size = c.GetPreferredSize(Size.Empty)
            Return New Size(s.Width, c.Height)
        End If
        If c.AutoSize Then Return c.GetPreferredSize(Size.Empty)
        Return c.Size
    End Function

    Public Overrides Function GetPreferredSize(proposedSize As Size) As Size
        ' Integer.MaxValue means rows break only at flags and docked controls. A panel docked Top,
        ' Bottom or Fill wraps at the offered width less padding. A proposed width of 0 or 1
        ' counts as no limit.
        Dim width As Integer = Integer.MaxValue
        If Dock = DockStyle.Top OrElse Dock = DockStyle.Bottom OrElse Dock = DockStyle.Fill Then
            If proposedSize.Width > 1 Then width = proposedSize.Width - Padding.Horizontal
        End If
        Dim result As New Size(0, 0)
        For Each row In make_rows(width)
            Dim w As Integer = 0, h As Integer = 0
            For Each c In row
                Dim s As Size = item_size(c)
                w += s.Width + c.Margin.Horizontal
                h = Math.Max(h, s.Height + c.Margin.Vertical)
            Next
            result.Width = Math.Max(result.Width, w)
            result.Height += h
        Next
        result += Padding.Size
        ' When a width was used, the offered width is reported rather than the widest row.
        If width <> Integer.MaxValue Then result.Width = proposedSize.Width
        Return New Size(Math.Max(result.Width, MinimumSize.Width), Math.Max(result.Height, MinimumSize.Height))
    End Function

    Private Class rows_engine
        Inherits Layout.LayoutEngine
        Public Overrides Function Layout(container As Object, layoutEventArgs As LayoutEventArgs) As Boolean
            Dim panel As panel_toolbar = DirectCast(container, panel_toolbar)
            panel.layout_rows()
            ' The return value tells the parent whether it must lay out again. It does this only
            ' for an auto-sized panel, whose preferred size may have changed.
            Return panel.AutoSize
        End Function
    End Class
    ''' <summary>
    ''' The engine holds no state, so every panel shares this one instance. The panel arrives as
    ''' container.
    ''' </summary>
    Private Shared ReadOnly engine As New rows_engine

    Public Overrides ReadOnly Property LayoutEngine As Layout.LayoutEngine
        Get
            Return engine
        End Get
    End Property

    Private Sub layout_rows()
        ' DisplayRectangle leaves out Padding, so the rows start inside it.
        Dim area As Rectangle = DisplayRectangle
        Dim y As Integer = area.Top
        For Each row In make_rows(area.Width)
            Dim h As Integer = 0
            For Each c In row
                h = Math.Max(h, item_size(c).Height + c.Margin.Vertical)
            Next
            Dim left As Integer = area.Left
            Dim right As Integer = area.Right
            For Each c In row
                ' An auto-sized control is resized first, so that its Width matches the width
                ' make_rows measured for it.
                If c.Dock = DockStyle.None AndAlso c.AutoSize Then c.Size = item_size(c)
                If c.Dock <> DockStyle.None Then
                    ' A docked control spans the area less its margins, and is at least 1 pixel
                    ' wide. It keeps its own height.
                    c.SetBounds(area.Left + c.Margin.Left, y + c.Margin.Top, Math.Max(area.Width - c.Margin.Horizontal, 1), c.Height)
                ElseIf Not Getflow_right_align(c) Then
                    c.Location = New Point(left + c.Margin.Left, y + c.Margin.Top)
                    left += c.Width + c.Margin.Horizontal
                End If
            Next
            ' Right-aligned controls keep their order, packed against the right edge.
            For i As Integer = row.Count - 1 To 0 Step -1
                Dim c As Control = row(i)
                If c.Dock = DockStyle.None AndAlso Getflow_right_align(c) Then
                    ' For example, with area.Right 200 and right-aligned A (width 30) then B
                    ' (width 20), both with no margin: B goes to x 180, then A to x 150.
                    right -= c.Width + c.Margin.Horizontal
                    c.Location = New Point(right + c.Margin.Left, y + c.Margin.Top)
                End If
            Next
            ' The next row starts below the tallest item of this one, margins included.
            y += h
        Next
    End Sub
End Class
End Namespace
