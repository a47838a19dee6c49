''' <summary>
''' The Plugins settings page: every plug-in plug_in.common found, grouped by kind, checked while it
''' is not blocked. Unchecking blocks it and checking unblocks it; the block list lives in
''' viewer_core's settings. Refresh reloads the plugins folder.
''' </summary>
Public Class _plugins
    ''' <summary>
    ''' Set while the list is filled, so the initial checks block or unblock nothing.
    ''' </summary>
    Private filling As Boolean

    Private Sub _plugins_Load(sender As Object, e As EventArgs) Handles Me.Load
        If DesignMode Then Exit Sub
        fill_list()
    End Sub

    Private Sub fill_list()
        filling = True
        plugins_list_view.clear()
        Dim kinds As New List(Of Object)
        For Each pg In viewer_core.plug_in.common.all.load_image
            plugins_list_view.add("load_image", pg.name, viewer_core.plug_in.common.object_name(pg)).content = pg
            kinds.Add(pg)
        Next
        For Each pg In viewer_core.plug_in.common.all.filter
            plugins_list_view.add("filter", pg.name, viewer_core.plug_in.common.object_name(pg)).content = pg
            kinds.Add(pg)
        Next
        For Each pg In viewer_core.plug_in.common.all.load_metadata
            plugins_list_view.add("load_metadata", pg.name, viewer_core.plug_in.common.object_name(pg)).content = pg
            kinds.Add(pg)
        Next
        ' Rows follow the order they were added in, so row N belongs to kinds(N).
        For index As Integer = 0 To kinds.Count - 1
            plugins_list_view(index) = Not viewer_core.plug_in.common.is_block(kinds(index))
        Next
        plugins_list_view.end_add()
        filling = False
    End Sub

    Private Sub plugins_list_view_item_check_change(sender As Object, e As list_view_checks.item_select_args) Handles plugins_list_view.item_check_change
        If filling Then Return
        If e.item.checked Then
            viewer_core.plug_in.common.unblock(e.item.content)
        Else
            viewer_core.plug_in.common.block(e.item.content)
        End If
    End Sub

    Private Sub plugins_refresh_Click(sender As Object, e As EventArgs) Handles plugins_refresh.Click
        viewer_core.plug_in.common.refresh()
        fill_list()
    End Sub
End Class
