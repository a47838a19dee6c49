' Backs a settings panel for the viewer queue. On load it copies the queue's extension filter,
' sort order and grouping, the custom recycle-bin path and the thumbnail-cache setting into its
' controls. Grouping, the recycle-bin path and the thumbnail flag are written back as soon as
' their controls change. Sort order and the extension filter are written back only when the panel
' is disposed.
Imports core.controls
Imports core.objects
Imports System.Windows.Forms

Imports viewer_core

Public Class _core
    Private Sub _core_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim sortby As String = Nothing
        Dim sort As Integer = Nothing
        Dim assoced() As String = queue.allowed_extensions

        ' A lone "*" entry marks showing every file, and Disposed writes that same one-element
        ' array back when show_all is chosen.
        If assoced.Length = 1 AndAlso assoced(0) = "*" Then
            Me.show_all.checked = True
        Else
            ' Except keeps the allowed extensions that are not associated, so a count of zero
            ' means every allowed extension is associated; an empty allowed list also lands here.
            If assoced.Except(_file_assoc.file_assoc_helper.assoced_exts).Count = 0 Then
                Me.show_assoced.checked = True
            Else
                Me.show_support.checked = True
            End If
        End If

        ' get_sort fills both ByRef locals; a sort of -1 selects descending, and any other value
        ' leaves ascending.
        viewer_core.queue.get_sort(sortby, sort)

        If sort = -1 Then
            Me.sort_desc.checked = True
        End If

        Select Case sortby
            Case "date"
                Me.sort_by_date.checked = True
            Case "size"
                Me.sort_by_size.checked = True
            Case "type"
                Me.sort_by_type_name.checked = True
            ' An unrecognised or missing sort key falls back to sorting by name.
            Case Else
                Me.sort_by_name.checked = True
        End Select

        Dim custom_recyle_bin_path As String = Nothing

        ' If no custom bin is configured, the path box is cleared and disabled to match the
        ' unchecked option.
        If viewer_core.IOS.shell.try_get_custom_recycle_bin(custom_recyle_bin_path) Then
            Me.recycle_bin_path.path = custom_recyle_bin_path
        Else
            Me.recycle_bin_path.path = Nothing
            Me.use_custom_recycle_bin.checked = False
            Me.recycle_bin_path.Enabled = False
        End If

        Me.enable_grouping.checked = viewer_core.queue.grouping

        Me.save_thumbs_to_cache.checked = globals.settings.make_cached_thumbnails
    End Sub

    Private Sub refresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' Sends the key of the checked sort option with direction -1 or 1; if no option is checked,
    ''' the queue's sort is left unchanged.
    ''' </summary>
    Private Sub apply_sort(ByVal refresh As Boolean)
        Dim sort As SByte = If(Me.sort_desc.checked, -1, 1)

        If Me.sort_by_date.checked Then
            viewer_core.queue.set_sort("date", sort, refresh)
        ElseIf Me.sort_by_name.checked Then
            viewer_core.queue.set_sort("name", sort, refresh)
        ElseIf Me.sort_by_type_name.checked Then
            viewer_core.queue.set_sort("type", sort, refresh)
        ElseIf Me.sort_by_size.checked Then
            viewer_core.queue.set_sort("size", sort, refresh)
        End If
    End Sub

    Private Sub _core_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        ' Sort is stored without a refresh, then the filter is rebuilt, with associations re-read
        ' before they are assigned.
        apply_sort(False)
        If show_assoced.checked Then
            _file_assoc.file_assoc_helper.refresh()
            queue.allowed_extensions = _file_assoc.file_assoc_helper.assoced_exts
        ElseIf show_all.checked Then
            queue.allowed_extensions = {"*"}
        Else
            ' Neither the all-files nor the associated option is checked, so the supported-types
            ' option applies.
            queue.update_allowed_extensions_with_avalible()
        End If
    End Sub

    Private Sub recycle_bin_path_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles recycle_bin_path.TextChanged
        ' Each text change tries to store the path, and the checkbox shows whether the shell
        ' accepted it.
        If viewer_core.IOS.shell.try_set_custom_recycle_bin(Me.recycle_bin_path.path) Then
            Me.use_custom_recycle_bin.checked = True
        Else
            Me.use_custom_recycle_bin.checked = False
        End If
    End Sub

    Private Sub enable_grouping_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles enable_grouping.check_change
        queue.grouping = Me.enable_grouping.checked
    End Sub

    Private Sub use_custom_recycle_bin_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles use_custom_recycle_bin.check_change
        recycle_bin_path.Enabled = Me.use_custom_recycle_bin.checked
        ' Unchecking passes Nothing, which clears the custom bin setting.
        viewer_core.IOS.shell.try_set_custom_recycle_bin(If(Me.use_custom_recycle_bin.checked, Me.recycle_bin_path.path, Nothing))
    End Sub

    Private Sub save_thumbs_to_cache_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub save_thumbs_to_cache_check_change(ByVal sender As System.Object, ByVal e As EventArgs) Handles save_thumbs_to_cache.check_change
        globals.settings.make_cached_thumbnails = save_thumbs_to_cache.checked
    End Sub
End Class
