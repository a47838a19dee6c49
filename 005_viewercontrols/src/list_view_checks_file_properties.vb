' Shows a file's metadata as a checkable list of key/value items, grouped by the part of each key
' before the first dot. Checked keys live in one shared set that is mirrored into the settings, so
' every instance shows the same checks and re-renders when one changes. A selection change in one
' instance is passed to the other visible instances, which select the same keys and store the
' sender's values as compare values. set_properties fills the list from the file's properties and
' embedded images, and on refresh re-reads the metadata and plugin results before rebuilding the
' view.
Option Compare Text
Imports plugin = viewer_core.plug_in
Imports viewer_core
Imports viewer_core.properties
Imports viewer_core.interfaces
Imports core.extensions

Public Class list_view_checks_file_properties
  Inherits list_view_checks
  ''' <summary>
  ''' Property keys starting with this prefix are skipped by set_properties; plugin results are
  ''' added without this check.
  ''' </summary>
  Private Const INVISIBLE_PREFIX = "$"

#Region "properties"
  Dim current As viewer_core.file
  Public ReadOnly Property file As viewer_core.file
    Get
      Return current
    End Get
  End Property

#End Region

  ''' <summary>
  ''' Groups with these names are placed first, in this order, by make_group_list; all other groups
  ''' follow.
  ''' </summary>
  Shared top_groups() As String = {"viewer_general",
                                   "Composite",
                                   "File",
                                   "ExifIFD",
                                   "IFD0",
                                   "IFD1",
                                   "IFD2",
                                   "IFD3",
                                   "IFD4"}
  ''' <summary>
  ''' Registry of live controls, used to spread check and selection changes; entries are removed in
  ''' Dispose.
  ''' </summary>
  Public Shared ReadOnly instances As New Generic.HashSet(Of list_view_checks_file_properties)
#Region "checks"


  ''' <summary>
  ''' Shared by all instances and filled from the settings on the first construction; item.checked
  ''' reads and writes it.
  ''' </summary>
  Private Shared checks_collection As Generic.HashSet(Of String) = Nothing
  Sub New()
    instances.Add(Me)
    SyncLock instances
      ' Only the first construction seeds the set, and an empty settings collection is created
      ' when none is stored.
      If checks_collection Is Nothing Then
        checks_collection = New Generic.HashSet(Of String)
        If viewer_controls_globals.settings.property_selected_checks Is Nothing Then
          viewer_controls_globals.settings.property_selected_checks = New Specialized.StringCollection
        Else
          For Each itm As String In viewer_controls_globals.settings.property_selected_checks
            checks_collection.Add(itm)
          Next
        End If
      End If
    End SyncLock
  End Sub
  Protected Overrides Sub Dispose(disposing As Boolean)
    If disposing Then
      ' Once removed from the registry, this control no longer receives selection or check updates
      ' from the others.
      instances.Remove(Me)
    End If
    MyBase.Dispose(disposing)
  End Sub
  Public Overrides Function add(name As String) As list_view_checks.item
    ' The limit of 2 splits only at the first dot, so "EXIF.Make.Model" gives group "EXIF" and
    ' item "Make.Model"; a key with no dot goes to the default group.
    Dim names() = Split(name, ".", 2)
    Dim grp As list_view_checks.group
    Dim itm As item
    If names.Length = 2 Then
      grp = group_get_or_add(names(0).crop_first_null)
      grp.recalc_heights(Me.face.Width, Me.Font)
      itm = New item(grp, names(1).crop_first_null)
    Else
      grp = group_get_or_add(default_group_name)
      grp.recalc_heights(Me.face.Width, Me.Font)
      itm = New item(grp, name.crop_first_null)
    End If
    ' The full dotted key is kept, because checks, cross-instance selection and filtering all
    ' match on it.
    itm.key = name
    Return add(itm)
  End Function
  Public Shared Sub clear_checks()
    ' The keys are copied before clearing, so the instances can still find and re-render the items
    ' that were checked.
    Dim keys() As String = checks_collection.ToArray
    checks_collection.Clear()
    viewer_controls_globals.settings.property_selected_checks.Clear()
    update_item_in_all_instances(keys)
  End Sub
  Protected Overrides Sub on_selection_change(e As System.EventArgs)
    MyBase.on_selection_change(e)

    Dim tmp_keys As New Generic.List(Of String)
    Dim tmp_val As New Generic.List(Of String)
    ' Keys and values are collected in the same order, so index i of each list refers to the same
    ' item.
    For Each itm As list_view_checks.item In selection
      tmp_keys.Add(itm.key)
      tmp_val.Add(itm.value)

    Next
    Dim so_k As String = Nothing
    If selected_item IsNot Nothing Then so_k = selected_item.key
    ' The focused item's key is passed so the other instances can focus and scroll to the same
    ' entry.
    set_all_selection(tmp_keys, tmp_val, so_k)
  End Sub

  Private Function select_item_compare(keys As Generic.List(Of String), compare_values As Generic.List(Of String), ensure_key As String) As Boolean
    Dim tmp_sel As Generic.List(Of list_view_checks.item) = Nothing
    If try_find_by_keys(keys, tmp_sel) AndAlso tmp_sel.Count > 0 Then
      For Each itm As list_view_checks.item In tmp_sel
        ' Values are paired with items by index: with keys {"A.x","B.y"} and values {"1","2"}, the
        ' item keyed "B.y" gets compare value "2".
        Dim index = keys.IndexOf(itm.key)
        If compare_values IsNot Nothing AndAlso index >= 0 AndAlso index < compare_values.Count Then
          itm.compare_value = compare_values(index)
        Else
          itm.compare_value = Nothing
        End If
      Next
      Dim tmp_sel_v As list_view_checks.item = Nothing
      ' The requested item gets the focus only if it is currently shown; otherwise the first
      ' matching item is focused and nothing is scrolled.
      If try_find_by_key(ensure_key, tmp_sel_v) AndAlso showed_items.Contains(tmp_sel_v) Then
        selected_item = tmp_sel_v
        selection = tmp_sel.ToArray
        ensure_visible(tmp_sel_v)
      Else
        selected_item = tmp_sel.First
        selection = tmp_sel.ToArray
      End If
      Return True
    Else
      ' When none of the keys exist in this list, the selection is cleared.
      selection = Nothing
      Return False
    End If
  End Function
  Private Sub set_all_selection(keys As Generic.List(Of String), value As Generic.List(Of String), ensure_key As String)
    ' Works on a snapshot, so an instance disposed during the loop cannot change the set being
    ' enumerated. The sender is skipped because it already holds the selection.
    For Each inst As list_view_checks_file_properties In instances.ToArray
      If inst IsNot Me Then
        If inst IsNot Nothing Then
          If inst.Visible Then
            inst.select_item_compare(keys, value, ensure_key)
          End If
        End If
      End If
    Next
  End Sub
  Private Shared Sub update_item_in_all_instances(keys As IEnumerable(Of String))
    For Each inst As list_view_checks_file_properties In instances.ToArray
      If inst IsNot Nothing Then
        If inst.Visible Then
          Dim tmp_sel As Generic.List(Of list_view_checks.item) = Nothing
          With inst
            If .try_find_by_keys(keys, tmp_sel) Then
              .try_render_items(tmp_sel, True)
            End If
          End With
        End If
      End If
    Next
  End Sub

  Private Sub face_MDC(sender As Object, e As MouseEventArgs) Handles face.MouseDoubleClick

  End Sub
#Region "base mod"

  Public Class item
    Inherits list_view_checks.item
    Public Sub New(group As group, name As String)
      MyBase.New(group, name)
    End Sub
    Public Overrides Sub recalc_heights(name_width As Integer, width As Integer, font As System.Drawing.Font)
      ' The incoming name width is replaced by a value derived from the full width: for a width of
      ' 256 the name column gets (256-16)/2.4 = 100.
      name_width = CInt((width - 16) / 2.4)
      MyBase.recalc_heights(name_width, width, font)
    End Sub
    Public Overrides Property [checked] As Boolean
      Get
        ' The check state is not stored on the item. It is looked up by key in the shared set, so
        ' the same key reads as checked in every instance.
        Return list_view_checks_file_properties.checks_collection.Contains(key)
      End Get
      Set(value As Boolean)
        ' Acting only on a real change keeps duplicates out of the settings collection and avoids
        ' needless re-rendering.
        If value <> list_view_checks_file_properties.checks_collection.Contains(key) Then
          If value = True Then
            list_view_checks_file_properties.checks_collection.Add(key)
            viewer_controls_globals.settings.property_selected_checks.Add(key)
          Else
            list_view_checks_file_properties.checks_collection.Remove(key)
            viewer_controls_globals.settings.property_selected_checks.Remove(key)
          End If
          ' Every visible instance re-renders the item with this key so that its check box
          ' matches.
          list_view_checks_file_properties.update_item_in_all_instances({key})
        End If
      End Set
    End Property
  End Class
  Protected Overrides Function make_group_list() As System.Collections.Generic.List(Of group)
    Dim tmp_list = New Generic.List(Of group)
    For Each itm In top_groups
      For Each g As group In groups
        ' Because Option Compare Text is on, names match regardless of case. Empty groups are
        ' dropped both here and in the second pass.
        If g.items.Count > 0 AndAlso g.name = itm Then
          tmp_list.Add(g)

        End If
      Next
    Next
    ' Groups not named in top_groups are appended in their existing order, e.g. "Composite",
    ' "MakerNotes", "File" comes out as "Composite", "File", "MakerNotes".
    For Each g As group In groups
      If g.items.Count > 0 AndAlso Not tmp_list.Contains(g) Then
        tmp_list.Add(g)

      End If
    Next
    Return tmp_list
  End Function

  Protected Overrides Function is_filtred(itm As list_view_checks.item) As Boolean
    ' With only_checked on, an item must also be checked to count as filtered.
    Return MyBase.is_filtred(itm) AndAlso (Not current_only_check OrElse checks_collection.Contains(itm.key))
  End Function

#End Region
  Dim current_only_check As Boolean = False
  Public Property only_checked As Boolean
    Get
      Return current_only_check
    End Get
    Set(value As Boolean)
      If current_only_check = value Then Return
      ' The hover reference is reset before rebuilding, since the hovered item may be hidden by
      ' the new filter.
      mouse_hover_item = Nothing
      current_only_check = value
      SyncLock Me
        recreate()
      End SyncLock
      face_paint(False, False)
    End Set
  End Property

  Public Sub set_properties(file As viewer_core.file, Optional refresh As Boolean = False)
    If file IsNot Nothing AndAlso Not file.is_disposed Then
      SyncLock Me
        ' all_items is reset before the keys are added again. With refresh, the cached properties
        ' are cleared and read again from the file first.
        all_items = Nothing
        If refresh Then
          file.properties.clear()
          exif_internal.read_metadata(file)
        End If
        For Each kvp As KeyValuePair(Of String, String) In file.properties.get_sort_by_key
          If Not kvp.Key.StartsWith(INVISIBLE_PREFIX) Then
            add(kvp.Key, kvp.Value)
          End If
        Next
        For Each kvp As KeyValuePair(Of String, meta_images.image) In file.properties.meta_images.get_sort_by_length
          ' Each embedded image becomes an item that opens a viewer window when clicked.
          add(kvp.Key, kvp.Value).click_action = Sub(ii As list_view_checks.item) show_meta_image(ii, kvp.Key, kvp.Value)
        Next

        current = file

        ' On refresh, plugin metadata is loaded as well, and do_load_from_plugins rebuilds the
        ' view itself.
        If refresh Then
          do_load_from_plugins()
        Else
          recreate()
        End If
      End SyncLock
    End If
    face_paint(False, False)
  End Sub
  Private Sub show_meta_image(ii As list_view_checks.item, name As String, metaimage As meta_images.image)
    Dim pic As pic_loader.pic = pic_loader.load(metaimage)
    If pic_loader.can_use(pic) Then
      Dim img = pic.extract.First
      If viewer_core.image.[extension].can_use(img) Then
        Dim fbform As New form_bitmap_view
        With fbform
          .view_control.open(img)
          .Text = file.file_info.name & "/" & name

          .StartPosition = FormStartPosition.Manual
          Dim sa = Screen.GetWorkingArea(Me)
          .Location = sa.Location
          ' The handle is created before Show so that the frame size and DPI scale below are read
          ' from a real window.
          Dim a = GetType(Form).GetMethod("CreateHandle", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
          a.Invoke(fbform, Nothing)
          Dim bnd = RectangleToScreen(ii.view_value_rect)
          ' SizeFromClientSize (Mono has no ComputeWindowSize) with an empty client size gives the size the window frame adds
          ' around the client area.
          Dim ssize As Size = CType(GetType(Form).GetMethod("SizeFromClientSize", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic, Nothing, {GetType(Size)}, Nothing).Invoke(fbform, {Size.Empty}), Size)

          ' The minimum content size at scale 1 plus the frame size, scaled by the window's DPI
          ' and divided by the system DPI factor.
          Dim window_size = .view_control.get_min_control_size_with_scale(1) + ssize.multiply(.Handle.dpi_scale).multiply(1 / scale_to_system_dpi)
          window_size.union(.MinimumSize)
          ' The window opens beside the clicked value cell and is centered vertically on the
          ' cell's top edge: with Top 400 and height 300, the window's top is at 250.
          Dim pos As New Point(bnd.Right, bnd.Top - (window_size.Height \ 2))
          .Bounds = New Rectangle(pos, window_size).place_to_rect(sa)
          .Show(Me.FindForm)
        End With
      End If
    End If
  End Sub

#End Region

  Public Sub do_load_from_plugins()
    SyncLock Me
      For Each itm As plugin.load_metadata In plugin.common.ond.load_metadata
        ' Each registered plugin is queried by file path. Only dictionary and key/value-list
        ' results are used; Nothing and any other type are ignored.
        Dim res = itm.load_metadata(file.path)
        If res IsNot Nothing Then
          If TypeOf res Is Generic.Dictionary(Of String, String) Then
            For Each kvp As KeyValuePair(Of String, String) In DirectCast(res, Generic.Dictionary(Of String, String))
              add(kvp.Key, kvp.Value)
            Next
          ElseIf TypeOf res Is Generic.List(Of KeyValuePair(Of String, String)) Then
            For Each kvp As KeyValuePair(Of String, String) In DirectCast(res, Generic.List(Of KeyValuePair(Of String, String)))
              add(kvp.Key, kvp.Value)
            Next
          End If
        End If
      Next
      recreate()
    End SyncLock

  End Sub
  Public Sub refresh_properties()
    If current IsNot Nothing AndAlso Not current.is_disposed Then
      ' Rereads everything from the file for the file currently shown; nothing happens when no
      ' file is set or it has been disposed.
      set_properties(current, True)
    End If
  End Sub

End Class
