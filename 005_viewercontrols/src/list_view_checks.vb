' Draws a grouped, filterable list of name/value rows with a check column onto the face surface,
' and handles mouse and keyboard selection and checking. The add overloads put items into
' all_items; a "group.name" prefix picks or creates the group. end_add, the filter setter and the
' items setter call recreate, which attaches the filtered items to their groups, builds
' showed_items and measures every row. face_paint then draws from the scrollbar's top index and
' records viewed_items, which hit testing and single-row redraws use. Painting and mouse handling
' lock on Me with TryEnter, so another thread's work is skipped rather than waited for. Option
' Compare Text makes the = and Like string tests here case-insensitive.
Option Compare Text
Imports System.ComponentModel
Imports System.Threading
Imports core.extensions
Imports core.globals

Public Class list_view_checks
    ''' <summary>
    ''' The colors_changed handler rebuilds these. back, group_back and item_back hold the same
    ''' brush, and item_sub_line is the same pen as group_underline, so dispose_colors frees only
    ''' the objects it owns.
    ''' </summary>
    Protected Structure interior_colors
        Public back As SolidBrush

        Public group_back As SolidBrush
        Public group_text As Color
        Public group_underline As Pen

        Public item_back As SolidBrush
        Public item_alter_back As SolidBrush
        Public item_checked_back As SolidBrush
        Public item_hover_back As SolidBrush
        Public item_text As Color
        Public item_value As Color
        Public item_value_action As Color
        Public item_sub_line As Pen
        Public item_selected_back As SolidBrush
        Public item_selected_text As Color

        Public item_selected_value_up_back As SolidBrush
        Public item_selected_value_down_back As SolidBrush
    End Structure

    ''' <summary>
    ''' print_item switches on these values. It forces Selected for selected_item, whatever state it
    ''' is given.
    ''' </summary>
    Protected Enum item_state As Integer
        Normal = 0
        MouseHover = 2
        Selected = 3
    End Enum

    ''' <summary>
    ''' Handlers set cancel to veto the change. change_source_is_code is True for checks set through
    ''' the indexer and False for mouse and Space-key toggles.
    ''' </summary>
    Public Class item_select_args
        Inherits EventArgs
        Public item As item
        Public cancel As Boolean = False
        Public change_source_is_code As Boolean = False

        Public Sub New(item As item)
            Me.item = item
        End Sub
    End Class

    ''' <summary>
    ''' Raised once for each item newly added to the selection, before it is committed; a cancelled
    ''' item is left out.
    ''' </summary>
    Public Event item_selection_change As EventHandler(Of item_select_args)
    ''' <summary>
    ''' Raised after the checked flag has already flipped, so handlers see the new state; cancel
    ''' flips it back.
    ''' </summary>
    Public Event item_check_change As EventHandler(Of item_select_args)
    Public Event item_double_click As EventHandler(Of item_select_args)

    ''' <summary>
    ''' Shared by all instances and scaled by _gfx.scale_to_system_dpi. Its size gives the check
    ''' bitmaps their size, and its X offset is added to each row's check position when the mark is
    ''' drawn.
    ''' </summary>
    Protected Shared check_source_rectangle As New Rectangle(2 * _gfx.scale_to_system_dpi, 0, 16 * _gfx.scale_to_system_dpi, 16 * _gfx.scale_to_system_dpi)

    ''' <summary>
    ''' There are two copies so that each can be tinted separately, to item_text and to
    ''' item_selected_text, in the colors handler.
    ''' </summary>
    Protected check_image As New Bitmap(My.Resources.check_64, check_source_rectangle.Size)
    Protected selected_check_image As New Bitmap(My.Resources.check_64, check_source_rectangle.Size)

    ''' <summary>
    ''' Stays empty until the first color change or the first paint; face_paint builds it on demand
    ''' when back is Nothing.
    ''' </summary>
    Protected colors As New interior_colors

    Protected Const group_text_format As TextFormatFlags = TextFormatFlags.ExpandTabs Or TextFormatFlags.NoPrefix Or TextFormatFlags.VerticalCenter Or TextFormatFlags.WordBreak
    Protected Const item_name_format As TextFormatFlags = TextFormatFlags.ExpandTabs Or TextFormatFlags.NoPrefix Or TextFormatFlags.WordBreak
    Protected Const item_value_format As TextFormatFlags = TextFormatFlags.ExpandTabs Or TextFormatFlags.NoPrefix Or TextFormatFlags.WordBreak
    ''' <summary>
    ''' Placeholder Y for freshly measured rectangles; set_y gives the real Y when a row or header
    ''' is printed.
    ''' </summary>
    Protected Const init_y_position As Integer = -1000
    Protected Const border_h As Integer = 1
    ''' <summary>
    ''' Items whose name has no dot go into this group.
    ''' </summary>
    Protected Const default_group_name As String = "ungroup"

    ''' <summary>
    ''' Holds every group created so far, in creation order. group_get_or_add locks on it, and
    ''' recreate empties the groups' item lists but keeps the groups.
    ''' </summary>
    Protected ReadOnly groups As New List(Of group)
    ''' <summary>
    ''' Holds only the non-empty groups from the last recreate. It is Nothing before the first
    ''' recreate and after a new group is generated, and face_paint draws nothing while it is
    ''' Nothing.
    ''' </summary>
    Protected groups_list As List(Of group)

    ''' <summary>
    ''' Stays Nothing until the first add or items assignment; recreate renumbers each item's index
    ''' to its position here.
    ''' </summary>
    Protected all_items As List(Of item)
    ''' <summary>
    ''' Holds the filtered items in group order; an item's position here equals its filtred_index,
    ''' and scrollbar values are indices into this list.
    ''' </summary>
    Protected ReadOnly showed_items As New List(Of item)
    ''' <summary>
    ''' A VB Like pattern; "*" passes everything without testing any fields.
    ''' </summary>
    Protected filter_rule As String = "*"
    ''' <summary>
    ''' Holds the rows drawn by the last full paint, top to bottom. Hit testing and in-place redraws
    ''' rely on their rectangles from that paint.
    ''' </summary>
    Protected ReadOnly viewed_items As New List(Of item)
    Protected mouse_hover_item As item
    ''' <summary>
    ''' The focused item: keyboard moves start from it, and it is painted as selected even when it
    ''' is missing from _selection.
    ''' </summary>
    Protected selected_item As item
    Private _selection As New List(Of item)
    ''' <summary>
    ''' The anchor for Shift range selection; a click without Shift moves it to the clicked item.
    ''' </summary>
    Private _start_selection As item

    Shared Sub New()
        ' Runs once, before the first instance is built or a shared member is used.
        viewer_controls_globals.ensure_loaded()
    End Sub

    Public Sub New()
        InitializeComponent()
        ' The container does no painting or buffering of its own; all drawing is done on the face
        ' surface.
        Me.SetStyle(ControlStyles.Selectable, True)
        Me.SetStyle(ControlStyles.ContainerControl, True)
        Me.SetStyle(ControlStyles.UserPaint, False)
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, False)
        Me.SetStyle(ControlStyles.OptimizedDoubleBuffer, False)
    End Sub

    ''' <summary>
    ''' The header band drawn above a group's first visible row. Height is cached for the find_top
    ''' and find_bottom walks.
    ''' </summary>
    Public Class group
        Friend view_rect As Rectangle
        Friend Height As Integer
        Public ReadOnly parent As list_view_checks
        Public ReadOnly display_name As String
        Public ReadOnly name As String
        Public ReadOnly items As New List(Of item)

        Protected Friend Sub New(name As String, parent As list_view_checks)
            Me.name = name
            Me.parent = parent
            ' Group names are always localized; disable_name_localization applies to item names
            ' only.
            display_name = core.globals.localize(name)
        End Sub

        ''' <summary>
        ''' Keeps the full width and takes the wrapped text height plus 10 pixels of padding; for
        ''' example, 15-pixel-high text gives a 25-pixel header.
        ''' </summary>
        Friend Overridable Sub recalc_heights(width As Integer, font As Font)
            view_rect = New Rectangle(0, init_y_position, width, 10)
            view_rect.Height = TextRenderer.MeasureText(display_name, font, view_rect.Size, group_text_format).Height + 10
            Height = view_rect.Height
        End Sub
    End Class
    ''' <summary>
    ''' One row, laid out left to right as check column, name column and value column, all three
    ''' sharing one height.
    ''' </summary>
    Public Class item
        ''' <summary>
        ''' Not DPI-scaled; it is subtracted from the width when the name and value columns are
        ''' sized.
        ''' </summary>
        Protected Friend Const check_width As Integer = 16

        Friend view_name_rect As Rectangle
        Friend view_value_rect As Rectangle
        Friend view_check_rect As Rectangle
        Friend height As Integer

        ''' <summary>
        ''' Only add(group, name, value) sets this, to "group.name"; the other overloads leave it
        ''' Nothing.
        ''' </summary>
        Public key As String
        Public ReadOnly group As group
        Public ReadOnly name As String
        Public ReadOnly display_name As String
        Public value As String
        Public content As Object

        ''' <summary>
        ''' When set and the row is selected, print_item colors the value background by comparing
        ''' this with value. select_item and Ctrl+A clear it.
        ''' </summary>
        Friend compare_value As String

        ''' <summary>
        ''' Zero marks a group's first row, which gets the header drawn above it and counted in
        ''' height walks; odd values get the alternate background.
        ''' </summary>
        Friend in_group_index As Integer = 0
        Public index As Integer
        ''' <summary>
        ''' index is the position in all_items, and filtred_index is the position in showed_items.
        ''' </summary>
        Public filtred_index As Integer = 0

        ''' <summary>
        ''' Run through BeginInvoke on a single left click in the value column; item_data_click
        ''' accepts only a signature with no parameters or with one item parameter.
        ''' </summary>
        Public click_action As [Delegate]
        Public visible As Boolean

        Public Overridable Property checked As Boolean = False

        ''' <summary>
        ''' The new item is not yet in group.items; recreate calls attach for each item that passes
        ''' the filter.
        ''' </summary>
        Friend Sub New(group As group, name As String)
            Me.group = group
            If group.parent.disable_name_localization Then
                display_name = name
            Else
                display_name = core.globals.localize(name)
            End If
            Me.name = name
        End Sub
        ''' <summary>
        ''' Reads the count before adding, so indexes are zero-based; recreate empties group.items
        ''' first, so numbering restarts on every rebuild.
        ''' </summary>
        Friend Sub attach()
            in_group_index = group.items.Count
            group.items.Add(Me)
        End Sub

        ''' <summary>
        ''' name_width is the shared name column width from reposite_current_items. For example,
        ''' with width 400 and name_width 150 the value column is 400-150-16 = 234.
        ''' </summary>
        Overridable Sub recalc_heights(name_width As Integer, width As Integer, font As Font)
            Dim value_width As Integer = width - name_width - check_width

            view_check_rect = check_source_rectangle
            view_check_rect.Y = init_y_position
            view_check_rect.X = 0
            view_name_rect = New Rectangle(view_check_rect.Right, init_y_position, name_width, 10)
            view_value_rect = New Rectangle(view_name_rect.Right, init_y_position, value_width, 10)

            ' Each column height is its wrapped text height plus 3. The taller one becomes the row
            ' height and is copied to all three rectangles, so hit tests cover the whole row.
            view_name_rect.Height = TextRenderer.MeasureText(display_name, font, view_name_rect.Size, item_name_format).Height + 1 + 1 + 1
            view_value_rect.Height = TextRenderer.MeasureText(Me.value, font, view_value_rect.Size, item_value_format).Height + 1 + 1 + 1

            If view_name_rect.Height > view_value_rect.Height Then
                height = view_name_rect.Height
                view_value_rect.Height = height
            Else
                height = view_value_rect.Height
                view_name_rect.Height = height
            End If
            view_check_rect.Height = height
        End Sub
        ''' <summary>
        ''' Caps the name column at (width-16)/2.4. For example, with width 400 the cap is 160, so a
        ''' name 90 pixels wide gives 90 and a longer one gives 160. Static keeps the measurement
        ''' Graphics for later calls on this item.
        ''' </summary>
        Overridable Function calc_name_width(width As Integer, font As Font) As Integer
            Static gf As Graphics = _gfx.create_measurement_graphics
            Return Math.Min((width - item.check_width) / 2.4, gf.MeasureString(display_name, font).Width)
        End Function
        ''' <summary>
        ''' Moves all three rectangles to a new Y together, keeping X and height.
        ''' </summary>
        Friend Sub set_y(y As Integer)
            view_name_rect.Y = y
            view_value_rect.Y = y
            view_check_rect.Y = y
        End Sub
    End Class

    ''' <summary>
    ''' An overridable factory. Clearing groups_list pauses painting until the next recreate
    ''' includes the new group.
    ''' </summary>
    Protected Overridable Function group_generator(name As String) As group
        groups_list = Nothing
        Return New group(name, Me)
    End Function
    ''' <summary>
    ''' Searches by name, case-insensitively under Option Compare Text. The lock makes
    ''' find-or-create a single step for concurrent callers.
    ''' </summary>
    Protected Function group_get_or_add(name As String) As group
        SyncLock groups
            For Each grp In groups
                If grp.name = name Then Return grp
            Next
            Dim new_group As group = group_generator(name)
            groups.Add(new_group)
            Return new_group
        End SyncLock
    End Function

    ''' <summary>
    ''' Appends the item and gives it its index, without attaching or repainting; end_add must
    ''' follow before the item shows.
    ''' </summary>
    Public Overridable Overloads Function [add](item As item) As item
        If all_items Is Nothing Then all_items = New List(Of item)
        item.index = all_items.Count
        all_items.Add(item)
        Return item
    End Function
    ''' <summary>
    ''' For string values this overload is chosen over the Object one, so the name is split by
    ''' add(name) and key is not set.
    ''' </summary>
    Public Overridable Overloads Function [add](name As String, value As String) As item
        Dim itm As item = add(name)
        itm.value = value
        Return itm
    End Function
    ''' <summary>
    ''' Splits at the first dot only; "a.b.c" gives group "a" and item name "b.c".
    ''' </summary>
    Public Overridable Overloads Function [add](name As String, value As Object) As item
        Dim ss() As String = Split(name, ".", 2)
        If ss.Length = 2 Then
            Return add(ss(0), ss(1), value)
        Else
            Return add(default_group_name, name, value)
        End If
    End Function
    ''' <summary>
    ''' Remeasures the group header on every call, using the current face width.
    ''' </summary>
    Public Overridable Overloads Function [add](name As String) As item
        Dim ss() As String = Split(name, ".", 2)
        Dim grp As group
        Dim itm As item
        If ss.Length = 2 Then
            grp = group_get_or_add(ss(0))
            grp.recalc_heights(face.Width, Me.Font)
            itm = New item(grp, _string.crop_first_null(ss(1)))
        Else
            grp = group_get_or_add(default_group_name)
            grp.recalc_heights(face.Width, Me.Font)
            itm = New item(grp, _string.crop_first_null(name))
        End If
        Return add(itm)
    End Function
    ''' <summary>
    ''' A string value is shown as is. A reference value whose type has a "name" property shows that
    ''' property, read late-bound. Anything else shows ToString. The last two cases also keep the
    ''' value in content.
    ''' </summary>
    Public Overridable Overloads Function [add](group As String, name As String, value As Object) As item
        Dim grp As group = group_get_or_add(group)
        Dim itm As New item(grp, name)
        If TypeOf value Is String Then
            itm.value = value
        ElseIf IsReference(value) AndAlso value.GetType.GetProperty("name") IsNot Nothing Then
            itm.value = value.name
            itm.content = value
        Else
            itm.value = value.ToString
            itm.content = value
        End If

        itm.key = group & "." & name
        Return [add](itm)
    End Function
    ''' <summary>
    ''' Rebuilds under the lock, then repaints outside it; call this after a batch of add calls.
    ''' </summary>
    Public Sub end_add()
        SyncLock Me
            recreate()
        End SyncLock
        face_paint()
    End Sub
    Public Sub clear()
        ' Goes through the items setter, so recreate runs with no items and the next paint shows
        ' the empty message and clears the selection.
        items = Nothing
    End Sub

    <Category("Custom"), Browsable(True), [ReadOnly](False), DefaultValue(True)>
    <Description("Использовать подклюжки разного цвета в четных записях")>
    Property alter_colors As Boolean = True
    <Category("Custom"), Browsable(True), [ReadOnly](False), DefaultValue(True)>
    <Description("Можно выделять несколько элементов")>
    Property multi_select As Boolean = True
    ''' <summary>
    ''' Read only when an item is constructed, so changing it later leaves existing items' display
    ''' names as they were.
    ''' </summary>
    <Category("Custom"), Browsable(True), [ReadOnly](False), DefaultValue(False)>
    <Description("Не пытаться локализовать имена")>
    Property disable_name_localization As Boolean = False

    ''' <summary>
    ''' Setting the same rule again returns early. Otherwise the hover item is dropped because rows
    ''' move, and the list is rebuilt and repainted.
    ''' </summary>
    Public Property filter As String
        Get
            Return filter_rule
        End Get
        Set(rule As String)
            If filter_rule = rule Then Exit Property
            mouse_hover_item = Nothing
            filter_rule = rule
            SyncLock Me
                recreate()
            End SyncLock
            face_paint()
        End Set
    End Property
    ''' <summary>
    ''' The setter keeps the given list itself, and recreate rewrites each item's index to its
    ''' position in it.
    ''' </summary>
    Public Property items As List(Of item)
        Get
            Return all_items
        End Get
        Set(value As List(Of item))
            SyncLock Me
                all_items = value
                recreate()
            End SyncLock
            face_paint()
        End Set
    End Property
    ''' <summary>
    ''' Indexed by position in all_items, not in the filtered list. An out-of-range index reads as
    ''' False, since Nothing converts to False for Boolean.
    ''' </summary>
    Default Public Property item_checked(index As Integer) As Boolean
        Get
            If index >= 0 AndAlso index < all_items.Count Then
                Dim item As item = all_items(index)
                If item IsNot Nothing Then Return item.checked
            End If
            Return Nothing
        End Get
        Set(value As Boolean)
            If index >= 0 AndAlso index < all_items.Count Then
                Dim item As item = all_items(index)
                If item Is Nothing Then Exit Property
                ' Toggles only when the value differs. AndAlso stops at a cancelled toggle, and
                ' the row is redrawn only if it is currently on screen.
                If item.checked <> value AndAlso invert_item_checked(item) AndAlso
                    viewed_items.Contains(item) Then
                    render_item(item, True)
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' Flips first and then raises item_check_change, so a handler sees the new state; on cancel
    ''' the flag is flipped back and False is returned.
    ''' </summary>
    Protected Overridable Function invert_item_checked(itm As item, Optional from_code As Boolean = True) As Boolean
        itm.checked = Not itm.checked
        Dim evt As New item_select_args(itm)
        evt.change_source_is_code = from_code
        RaiseEvent item_check_change(Me, evt)
        If evt.cancel Then
            itm.checked = Not itm.checked
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' The getter reports the selected item's position in showed_items, or 0 when none is selected;
    ''' the setter looks its index up in all_items, so the two differ while a filter hides items.
    ''' </summary>
    Property selected_index As Integer
        Get
            If selected_item IsNot Nothing Then Return selected_item.filtred_index Else Return 0
        End Get
        Set(index As Integer)
            If all_items IsNot Nothing AndAlso index >= 0 AndAlso index < all_items.Count Then
                Dim itm As item = all_items(index)
                If itm IsNot Nothing Then select_item(itm)
            End If
        End Set
    End Property
    Property selected As item
        Get
            Return selected_item
        End Get
        Set(itm As item)
            select_item(itm)
        End Set
    End Property
    ''' <summary>
    ''' The setter keeps only items present in all_items and redraws the symmetric difference with
    ''' the old selection. It raises no selection events; Ctrl+A raises selection_change itself
    ''' after using it.
    ''' </summary>
    Property selection As item()
        Get
            Return _selection.ToArray
        End Get
        Set(items() As item)
            Dim new_selection As New List(Of item)
            Dim need_render As New HashSet(Of item)
            If items IsNot Nothing Then
                For Each itm In items
                    If all_items.Contains(itm) Then
                        new_selection.Add(itm)
                        If Not _selection.Contains(itm) Then
                            need_render.Add(itm)
                        End If
                    End If
                Next
            End If
            For Each itm In _selection
                If Not new_selection.Contains(itm) Then
                    need_render.Add(itm)
                End If
            Next
            _selection = new_selection
            ' If the focused item left the selection, focus moves to the first selected item, or
            ' to Nothing when the selection is empty. A Nothing entry in need_render is never
            ' among the drawn rows, so try_render_items skips it.
            If Not _selection.Contains(selected_item) Then
                need_render.Add(selected_item)
                If _selection.Count = 0 Then
                    selected_item = Nothing
                Else
                    selected_item = _selection.First
                End If
            End If
            try_render_items(need_render, True)
        End Set
    End Property
    Public Event selection_change As EventHandler
    Protected Overridable Sub on_selection_change(e As EventArgs)
        RaiseEvent selection_change(Me, e)
    End Sub
    ''' <summary>
    ''' Clears the caller's list if one is given, and creates one only on the first match.
    ''' keys.Contains compares ordinally, unaffected by Option Compare Text.
    ''' </summary>
    Protected Overridable Function try_find_by_keys(keys As IEnumerable(Of String), ByRef items As List(Of item)) As Boolean
        Dim result As Boolean = False
        If items IsNot Nothing Then items.Clear()
        For Each itm In all_items
            If keys.Contains(itm.key) Then
                If items Is Nothing Then items = New List(Of item)
                items.Add(itm)
                result = True
            End If
        Next
        Return result
    End Function
    ''' <summary>
    ''' Returns the first match; item is left unchanged when nothing matches.
    ''' </summary>
    Protected Overridable Function try_find_by_key(key As String, ByRef item As item) As Boolean
        For Each itm In all_items
            If itm.key = key Then
                item = itm
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' An item passes if any of its six strings matches the Like pattern, case-insensitively; for
    ''' example, "*cpu*" passes an item named "CPU load".
    ''' </summary>
    Protected Overridable Function is_filtred(itm As item) As Boolean
        Return filter_rule = "*" OrElse
            itm.key Like filter_rule OrElse
            itm.value Like filter_rule OrElse
            itm.name Like filter_rule OrElse
            itm.group.name Like filter_rule OrElse
            itm.display_name Like filter_rule OrElse
            itm.group.display_name Like filter_rule
    End Function

    ''' <summary>
    ''' Keeps creation order and drops groups that received no filtered items.
    ''' </summary>
    Protected Overridable Function make_group_list() As List(Of group)
        Dim result As New List(Of group)
        result.AddRange(groups.ToArray)
        For Each grp In groups
            If grp.items.Count = 0 Then result.Remove(grp)
        Next
        Return result
    End Function
    ''' <summary>
    ''' Callers hold the lock on Me. Filtered items are attached in all_items order, then flattened
    ''' group by group. For example, all_items [a.x, b.y, a.z] gives showed_items [a.x, a.z, b.y]
    ''' with filtred_index 0, 1, 2. With no items, groups_list becomes empty and layout and
    ''' scrollbar are left untouched.
    ''' </summary>
    Protected Overridable Sub recreate()
        For Each grp In groups
            grp.items.Clear()
        Next
        showed_items.Clear()
        Dim item_index As Integer = 0
        If all_items Is Nothing OrElse all_items.Count = 0 Then
            groups_list = New List(Of group)
        Else
            For Each itm In all_items
                If is_filtred(itm) Then itm.attach()
                ' Every item is renumbered, including those the filter hides.
                itm.index = item_index
                item_index += 1
            Next

            groups_list = make_group_list()

            item_index = 0
            For Each grp In groups_list
                For Each itm In grp.items
                    showed_items.Add(itm)
                    itm.filtred_index = item_index
                    item_index += 1
                Next
            Next
            reposite_current_items()
            update_scroll_bar()
        End If
    End Sub
    ''' <summary>
    ''' Uses one name column width for all rows, the widest capped name, so the value columns line
    ''' up. Headers and rows are remeasured for the current face width.
    ''' </summary>
    Private Sub reposite_current_items()
        Dim width As Integer
        Dim siz As Drawing.Size = face.Size
        If groups_list IsNot Nothing Then
            For Each itm In showed_items
                width = Math.Max(itm.calc_name_width(siz.Width, Me.Font), width)
            Next
            For Each grp In groups_list
                grp.recalc_heights(siz.Width, Me.Font)
            Next
            For Each itm In showed_items
                itm.recalc_heights(width, siz.Width, Me.Font)
            Next
        End If
    End Sub
    ''' <summary>
    ''' The scroll value is the index of the top row. The maximum is the smallest top index that
    ''' still shows the last row fully; when that is 0 everything fits and the bar is disabled.
    ''' </summary>
    Protected Sub update_scroll_bar()
        Dim sml As Integer = 0
        Dim maxv As Integer = find_top(showed_items.Count - 1)
        If sml = maxv Then
            scrollY.Enabled = False
        Else
            With scrollY
                .maximum_value = maxv
                .minimum_value = sml
                .small_change = 1
                ' Page step is the number of rows that fit by the first row's height, minus 2, and
                ' at least 3; for example, height 300 with 20-pixel rows gives 13.
                If showed_items.Count > 0 Then : .large_change = Math.Max((Me.Height \ showed_items.First.height) - 2, 3)
                Else : .large_change = 3
                End If
                .Enabled = True
            End With
            ' Re-applies the current first visible row, whose filtred_index may have changed, and
            ' repaints.
            If viewed_items.Count > 0 Then scroll_to_top_item(viewed_items.First)
        End If
    End Sub
    Protected Sub scroll_to_bottom_item(item_index As Integer)
        scroll_to_top_index(find_top(item_index))
    End Sub
    Protected Sub scroll_to_top_item(item As item)
        If item Is Nothing Then scroll_to_top_index(0) Else scroll_to_top_index(item.filtred_index)
    End Sub
    ''' <summary>
    ''' Changes the scroll value only when it differs, then repaints; when another thread holds the
    ''' lock the request is dropped.
    ''' </summary>
    Protected Sub scroll_to_top_index(item_index As Integer)
        If Not Monitor.TryEnter(Me) Then Exit Sub
        If scrollY.int_value <> item_index Then scrollY.int_value = item_index
        face_paint()
        Monitor.Exit(Me)
    End Sub
    ''' <summary>
    ''' Walks up from the bottom index, taking away row heights and a header for each group's first
    ''' row. For example, with a 100-pixel face, 30-pixel rows and bottom 9: h goes 70, 40, 10, -20
    ''' and stops at i=5, so top = i+2 = 7, and rows 7 to 9 fit in 90 pixels.
    ''' </summary>
    Protected Function find_top(bottom_item_index As Integer) As Integer
        Dim top As Integer
        Dim i As Integer = Math.Min(bottom_item_index, showed_items.Count - 1)
        Dim h As Integer = face.Height
        While h > 0 AndAlso i >= 0
            With showed_items(i)
                h -= .height
                If .in_group_index = 0 Then h -= .group.Height
            End With
            ' Steps i back by one row.
            Math.Max(System.Threading.Interlocked.Decrement(i), i + 1)
        End While
        ' h > 0 means every row up to the bottom fits, and h = 0 means the last row counted fits
        ' exactly. h < 0 means it overflowed and is skipped.
        If h > 0 Then
            top = 0
        ElseIf h = 0 Then
            top = i + 1
        Else
            top = i + 2
        End If
        Return top
    End Function
    ''' <summary>
    ''' Walks down and includes a partly visible last row; with 100 pixels, 30-pixel rows and top 0
    ''' it returns 3. It returns -1 when nothing is shown.
    ''' </summary>
    Protected Function find_bottom(top_item_index As Integer) As Integer
        If showed_items.Count = 0 Then Return -1
        Dim bottom As Integer
        Dim i As Integer = Math.Min(top_item_index, showed_items.Count - 1)
        Dim h As Integer = face.Height
        While h > 0 AndAlso i < showed_items.Count
            With showed_items(i)
                h -= .height
                If .in_group_index = 0 Then h -= .group.Height
            End With
            i += 1
        End While
        bottom = i - 1
        Return bottom
    End Function

    Private Sub ScrollY_scroll(sender As Object, e As core.controls.scrollbar.scrollbar_event) Handles scrollY.scroll
        ' Repaints only on user scrolling; code that sets the value repaints itself.
        If e.is_code OrElse Not Monitor.TryEnter(Me) Then Exit Sub
        face_paint()
        Monitor.Exit(Me)
    End Sub
    ''' <summary>
    ''' refresh_width remeasures every row, since wrapping changes row heights, and either flag
    ''' recomputes the scrollbar; query_redraw passes them on resize.
    ''' </summary>
    Protected Overridable Sub face_paint(Optional refresh_width As Boolean = False, Optional refresh_height As Boolean = False)
        If face.Width = 0 OrElse face.Height = 0 Then Exit Sub
        Dim shown_groups As List(Of group) = groups_list
        If groups_list Is Nothing Then Exit Sub
        If Not Monitor.TryEnter(Me) Then Exit Sub
        Dim size As Drawing.Size = face.Size
        With face.simple_paint
            If colors.back Is Nothing Then list_view_checks_colors_changed(Me, Nothing)
            .graphics.Clear(colors.back.Color)

            ' With nothing to show, the hover and selection state is reset along with drawing the
            ' empty-list message.
            If shown_groups.Count = 0 Then
                viewed_items.Clear()
                mouse_hover_item = Nothing
                selected_item = Nothing
                _selection.Clear()
                TextRenderer.DrawText(.graphics, core.globals.resources.get_text("no_elements_to_view"), Me.Font, New Rectangle(Point.Empty, size),
                                      colors.group_text, colors.back.Color,
                                      TextFormatFlags.WordBreak Or TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
                If Me.IsHandleCreated AndAlso Me.Visible Then .paint()
                Monitor.Exit(Me)
                Exit Sub
            End If
            If refresh_width Then reposite_current_items()
            If refresh_height OrElse refresh_width Then update_scroll_bar()

            Dim item_index As Integer = 0
            Dim itm As item
            If scrollY.Enabled Then item_index = scrollY.int_value
            Dim offset As Integer = 0
            viewed_items.Clear()
            ' Draws from the scroll top until the face is filled; the last row may be cut off at
            ' the bottom edge.
            Do While offset < size.Height AndAlso item_index < showed_items.Count
                itm = showed_items.Item(item_index)
                ' A header appears only above a group's first row, so when the top row is
                ' mid-group no header is drawn for it.
                If itm.in_group_index = 0 Then offset += print_group(.graphics, itm.group, size.Width, offset)
                offset += print_item(.graphics, itm, size.Width, offset, get_item_state(itm))
                viewed_items.Add(itm)
                ' Advances item_index by one.
                item_index = Math.Min(System.Threading.Interlocked.Add(item_index, 1), item_index)
            Loop
            Monitor.Exit(Me)
            .paint()
        End With
    End Sub
    ''' <summary>
    ''' Moves the header to at_y, fills it, draws an underline on its last pixel row and returns its
    ''' height for the offset.
    ''' </summary>
    Protected Function print_group(g As Graphics, grp As group, width As Integer, at_y As Integer) As Integer
        grp.view_rect.Y = at_y
        g.FillRectangle(colors.group_back, grp.view_rect)
        g.DrawLine(colors.group_underline, 0, grp.view_rect.Bottom - 1, width, grp.view_rect.Bottom - 1)
        TextRenderer.DrawText(g, grp.display_name, Me.Font, grp.view_rect, colors.group_text, colors.group_back.Color, group_text_format)
        Return grp.view_rect.Height
    End Function
    Protected Overridable Function print_item(g As Graphics, itm As item, width As Integer, at_y As Integer, state As item_state) As Integer
        Dim name_color As Color
        Dim value_color As Color
        Dim bck_brush As SolidBrush = colors.item_back
        Dim bottom_line As Pen = colors.item_sub_line
        ' The focused item is painted as selected even in multi-select mode when it is missing
        ' from _selection.
        If selected_item Is itm Then state = item_state.Selected

        itm.set_y(at_y)
        Dim height As Integer = itm.height

        Select Case state
            Case item_state.Selected
                bck_brush = colors.item_selected_back
                name_color = colors.item_selected_text
                value_color = name_color
            Case item_state.MouseHover
                bck_brush = colors.item_hover_back
                name_color = colors.item_text
                value_color = colors.item_value
            ' Only the normal state shows the action value color, the checked background or the
            ' alternate background; checked takes priority over alternating, as the empty branch
            ' below shows.
            Case item_state.Normal
                name_color = colors.item_text
                value_color = colors.item_value
                If itm.click_action IsNot Nothing Then value_color = colors.item_value_action

                If itm.checked Then bck_brush = colors.item_checked_back
                If itm.checked Then
                ElseIf alter_colors AndAlso itm.in_group_index Mod 2 = 1 Then
                    bck_brush = colors.item_alter_back
                End If
        End Select

        g.FillRectangle(bck_brush, New Rectangle(0, at_y, width, height))
        g.DrawLine(bottom_line, 0, at_y + height - 1, width, at_y + height - 1)
        ' A vertical separator 2 pixels left of the name column's right edge.
        g.DrawLine(bottom_line, itm.view_name_rect.Right - 2, at_y, itm.view_name_rect.Right - 2, at_y + height - 1)

        ' Text is drawn 1 pixel lower, and the rectangles are put back at at_y afterwards so hit
        ' tests use the row's true top.
        itm.set_y(at_y + 1)
        TextRenderer.DrawText(g, itm.display_name, Me.Font, itm.view_name_rect, name_color, bck_brush.Color, item_name_format)

        ' When compare_value sorts before value the up brush is used, and when after, the down
        ' brush; the value is then drawn on that background.
        If state = item_state.Selected AndAlso Not String.IsNullOrEmpty(itm.compare_value) Then
            Select Case itm.compare_value.CompareTo(itm.value)
                Case -1 : bck_brush = colors.item_selected_value_up_back
                Case 1 : bck_brush = colors.item_selected_value_down_back
            End Select
        End If
        TextRenderer.DrawText(g, itm.value, Me.Font, itm.view_value_rect, value_color, bck_brush.Color, item_value_format)
        itm.set_y(at_y)

        If itm.checked Then
            If state = item_state.Selected Then
                ' The check sits at the row's check location plus the offset of
                ' check_source_rectangle.
                g.DrawImageUnscaled(selected_check_image, itm.view_check_rect.Location + check_source_rectangle.Location)
            Else
                g.DrawImageUnscaled(check_image, itm.view_check_rect.Location + check_source_rectangle.Location)
            End If
        End If

        Return height
    End Function
    ''' <summary>
    ''' A translucent BackColor is replaced by the nearest opaque ancestor's color, or by the same
    ''' color made opaque. Setting BackColor raises this handler again, which then builds the
    ''' palette, so this call exits.
    ''' </summary>
    Private Sub list_view_checks_colors_changed(sender As Object, e As EventArgs) Handles Me.BackColorChanged, Me.ForeColorChanged
        If BackColor.A < 255 AndAlso Not DesignMode Then
            Dim tmp As Control = Parent
            Do While tmp IsNot Nothing
                If tmp.BackColor.A = 255 Then
                    Me.BackColor = tmp.BackColor
                    Exit Sub
                Else
                    tmp = tmp.Parent
                End If
            Loop
            Me.BackColor = Drawing.Color.FromArgb(&HFF000000 Or BackColor.ToArgb)
            Exit Sub
        End If
        dispose_colors()
        ' A dark, mostly opaque background or a light foreground counts as a dark scheme: the
        ' derived backgrounds are lightened by positive increase steps, and otherwise they are
        ' darkened by the same amounts.
        If (BackColor.A > 128 AndAlso BackColor.GetBrightness < 0.5) OrElse ForeColor.GetBrightness > 0.5 Then
            With colors
                .back = New SolidBrush(BackColor)
                .group_back = .back
                .item_back = .back

                .group_text = _color.fade(BackColor, ForeColor, 160)
                .group_underline = New Pen(_color.fade(BackColor, ForeColor, 21))
                .item_sub_line = .group_underline

                .item_alter_back = New SolidBrush(_color.increase(BackColor, 16))
                .item_checked_back = New SolidBrush(_color.increase(BackColor, 48))
                .item_hover_back = New SolidBrush(_color.increase(BackColor, 53))
                .item_selected_back = New SolidBrush(ForeColor)
                .item_selected_text = BackColor

                .item_text = _color.fade(ForeColor, BackColor, 32)
                .item_value = ForeColor
                .item_value_action = Drawing.Color.FromArgb(-6242049)

                .item_selected_value_up_back = New SolidBrush(_color.fade(ForeColor, Drawing.Color.Green, 37))
                .item_selected_value_down_back = New SolidBrush(_color.fade(ForeColor, Drawing.Color.Red, 37))
            End With
        Else
            With colors
                .back = New SolidBrush(BackColor)
                .group_back = .back
                .item_back = .back

                .group_text = _color.fade(BackColor, ForeColor, 160)
                .group_underline = New Pen(_color.fade(BackColor, ForeColor, 21))
                .item_sub_line = .group_underline

                .item_alter_back = New SolidBrush(_color.increase(BackColor, -16))
                .item_checked_back = New SolidBrush(_color.increase(BackColor, -48))
                .item_hover_back = New SolidBrush(_color.increase(BackColor, -53))
                .item_selected_back = New SolidBrush(ForeColor)
                .item_selected_text = BackColor

                .item_text = _color.fade(ForeColor, BackColor, 32)
                .item_value = ForeColor
                .item_value_action = Drawing.Color.FromArgb(-14655296)

                .item_selected_value_up_back = New SolidBrush(_color.fade(ForeColor, Drawing.Color.Green, 37))
                .item_selected_value_down_back = New SolidBrush(_color.fade(ForeColor, Drawing.Color.Red, 37))
            End With
        End If
        ' Re-tints both check bitmaps to match the new text colors.
        _gfx.overlay_color(check_image, colors.item_text)
        _gfx.overlay_color(selected_check_image, colors.item_selected_text)
    End Sub
    ''' <summary>
    ''' Shared aliases such as group_back, item_back and item_sub_line are left out, so no object is
    ''' disposed twice.
    ''' </summary>
    Private Sub dispose_colors()
        With colors
            If .back IsNot Nothing Then .back.Dispose()
            If .group_underline IsNot Nothing Then .group_underline.Dispose()
            If .item_alter_back IsNot Nothing Then .item_alter_back.Dispose()
            If .item_checked_back IsNot Nothing Then .item_checked_back.Dispose()
            If .item_hover_back IsNot Nothing Then .item_hover_back.Dispose()
            If .item_selected_back IsNot Nothing Then .item_selected_back.Dispose()
            If .item_selected_value_up_back IsNot Nothing Then .item_selected_value_up_back.Dispose()
            If .item_selected_value_down_back IsNot Nothing Then .item_selected_value_down_back.Dispose()
        End With
    End Sub
    Private Sub list_view_checks_GotFocus(sender As Object, e As EventArgs) Handles Me.GotFocus
        ' Passes focus to face, which owns the key handlers.
        face.Focus()
    End Sub
    ''' <summary>
    ''' Tests only rows drawn by the last paint. A click in the name or value column selects the
    ''' row; a click in the check column toggles it as a user change.
    ''' </summary>
    Private Sub face_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles face.MouseDown
        If Not Monitor.TryEnter(Me) Then Exit Sub
        For Each itm In viewed_items
            If itm.view_name_rect.Contains(e.Location) OrElse itm.view_value_rect.Contains(e.Location) Then
                ' Clicking the sole selected item again raises no selection events.
                If _selection.Count <> 1 OrElse itm IsNot selected_item Then select_item(itm)
                ' Only a single left click inside the value column runs the action.
                If e.Button = Windows.Forms.MouseButtons.Left AndAlso e.Clicks = 1 AndAlso
                    itm.view_value_rect.Contains(e.Location) AndAlso itm.click_action IsNot Nothing Then
                    item_data_click(itm)
                End If
                Exit For
            ElseIf itm.view_check_rect.Contains(e.Location) Then
                If invert_item_checked(itm, False) Then render_item(itm, True)
            End If
        Next
        Monitor.Exit(Me)
        face.Focus()
    End Sub
    ''' <summary>
    ''' Redraws one row at the Y stored by the last paint, leaving other rows alone.
    ''' </summary>
    Protected Sub render_item(itm As item, paint As Boolean)
        If face.Width = 0 OrElse face.Height = 0 Then Exit Sub
        With face.simple_paint
            print_item(.graphics, itm, .size.Width, itm.view_name_rect.Y, get_item_state(itm))
            If paint Then .paint()
        End With
    End Sub
    ''' <summary>
    ''' Gets the paint surface only when at least one item is on screen, and pushes it once at the
    ''' end; items not on screen are skipped.
    ''' </summary>
    Protected Sub try_render_items(items As IEnumerable(Of item), paint As Boolean)
        If face.Width = 0 OrElse face.Height = 0 Then Exit Sub
        Dim p As fast_image_output.normal_output = Nothing
        For Each itm In items
            If viewed_items.Contains(itm) Then
                If p Is Nothing Then p = face.simple_paint
                print_item(p.graphics, itm, p.size.Width, itm.view_name_rect.Y, get_item_state(itm))
            End If
        Next
        If paint AndAlso p IsNot Nothing Then p.paint()
    End Sub
    ''' <summary>
    ''' In multi-select mode selection follows _selection; in single mode it follows selected_item.
    ''' Hover comes next.
    ''' </summary>
    Protected Overridable Function get_item_state(itm As item) As item_state
        If multi_select Then
            If _selection.Contains(itm) Then Return item_state.Selected
        Else
            If selected_item Is itm Then Return item_state.Selected
        End If
        If mouse_hover_item Is itm Then Return item_state.MouseHover
        Return item_state.Normal
    End Function
    ''' <summary>
    ''' Returns whether anything needed redrawing. Nothing clears the focus and redraws the old item
    ''' but leaves _selection as it was. An item hidden by the filter empties _selection but stays
    ''' as selected_item.
    ''' </summary>
    Protected Overridable Function select_item(item_to_select As item) As Boolean
        Dim old_selection As item = selected_item
        selected_item = item_to_select

        If selected_item Is Nothing Then
            If old_selection IsNot Nothing Then
                try_render_items({old_selection}, True)
                Return True
            Else
                Return False
            End If
        End If

        If Not showed_items.Contains(selected_item) Then
            Dim need_render() As item = _selection.ToArray
            _selection.Clear()
            try_render_items(need_render, True)
            Return need_render.Count > 0
        End If

        If multi_select Then
            ' Reads the live modifier state, so arrow keys pressed with Shift or Ctrl extend the
            ' selection as clicks do.
            Dim keyboard As New Microsoft.VisualBasic.Devices.Keyboard
            Dim tmp_selection As New List(Of item)

            If keyboard.ShiftKeyDown Then

                ' The anchor falls back to the previous focus, then to the first shown row, and is
                ' reset to the target if the filter now hides it.
                If _start_selection Is Nothing AndAlso old_selection IsNot Nothing Then
                    _start_selection = old_selection
                End If
                If _start_selection Is Nothing Then
                    _start_selection = showed_items.First
                ElseIf Not showed_items.Contains(_start_selection) Then
                    _start_selection = selected_item
                End If

                ' Collects from whichever of anchor and target comes first through to the other,
                ' inclusive. For example, in [a,b,c,d,e] with anchor d and target b this gives
                ' [b,c,d].
                If Not _start_selection Is selected_item Then
                    Dim i As Boolean = False
                    For Each itm In showed_items
                        If i Then
                            If itm Is _start_selection OrElse itm Is selected_item Then
                                tmp_selection.Add(itm)
                                Exit For
                            Else
                                tmp_selection.Add(itm)
                                Continue For
                            End If
                        Else
                            If itm Is _start_selection OrElse itm Is selected_item Then
                                i = True
                                tmp_selection.Add(itm)
                            Else
                                Continue For
                            End If
                        End If
                    Next
                Else
                    tmp_selection.Add(selected_item)
                End If
            Else
                _start_selection = selected_item
                tmp_selection.Add(selected_item)
            End If

            Dim need_render As New HashSet(Of item)
            ' Ctrl adds the current selection to the candidates; clicking an already selected item
            ' keeps it selected.
            If keyboard.CtrlKeyDown Then tmp_selection.AddRange(_selection)
            Dim new_selection As New List(Of item)
            For Each itm In tmp_selection
                If Not new_selection.Contains(itm) Then
                    If _selection.Contains(itm) Then
                        ' Items already selected raise no event; they are redrawn only to remove
                        ' the comparison coloring when compare_value is cleared.
                        If Not String.IsNullOrEmpty(itm.compare_value) Then
                            need_render.Add(itm)
                        End If
                    Else
                        Dim e As New item_select_args(itm)
                        RaiseEvent item_selection_change(Me, e)
                        If e.cancel Then Continue For
                        need_render.Add(itm)
                    End If
                    itm.compare_value = Nothing
                    new_selection.Add(itm)
                End If
            Next
            For Each itm In _selection
                If Not new_selection.Contains(itm) Then
                    need_render.Add(itm)
                End If
            Next
            _selection = new_selection
            ' ensure_visible returns True after scrolling, which repaints everything, so the
            ' partial redraw is needed only otherwise. selection_change is raised on every pass,
            ' even if nothing changed.
            If Not ensure_visible(selected_item) Then try_render_items(need_render, True)
            on_selection_change(New EventArgs)
            Return need_render.Count > 0
        Else
            ' In single mode _selection is not touched. A cancelled change restores the previous
            ' focus.
            Dim e As New item_select_args(selected_item)
            RaiseEvent item_selection_change(Me, e)
            If e.cancel Then
                selected_item = old_selection
                Return False
            Else
                _start_selection = selected_item
                try_render_items({selected_item, old_selection}, True)
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Clamps the scroll value between the top index that shows the item at the bottom and the
    ''' item's own index. For example, scroll 10 and item 3 give 3; item 40 with find_top 35 gives
    ''' 35. Returns True only if it scrolled.
    ''' </summary>
    Protected Function ensure_visible(itm As item) As Boolean
        Dim top As Integer = find_top(itm.filtred_index)
        Dim btm As Integer = itm.filtred_index
        Dim tt As Integer = Math.Min(Math.Max(scrollY.int_value, top), btm)
        If scrollY.int_value <> tt Then
            scroll_to_top_index(tt)
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' BeginInvoke runs the action after the mouse handler returns; a delegate with any other
    ''' signature is ignored.
    ''' </summary>
    Protected Overridable Sub item_data_click(itm As item)
        If itm.click_action Is Nothing Then Exit Sub
        Dim pms() = itm.click_action.Method.GetParameters
        If pms Is Nothing OrElse pms.Length = 0 Then
            BeginInvoke(itm.click_action)
        ElseIf pms.Length = 1 AndAlso pms.First.ParameterType Is GetType(item) Then
            BeginInvoke(itm.click_action, itm)
        Else : Return
        End If
    End Sub
    ''' <summary>
    ''' Drops the hover state and redraws that row, if it is still on screen.
    ''' </summary>
    Private Sub face_MouseLeave(sender As Object, e As System.EventArgs) Handles face.MouseLeave
        If face.Width = 0 OrElse face.Height = 0 OrElse
            mouse_hover_item Is Nothing OrElse Not viewed_items.Contains(mouse_hover_item) Then Exit Sub
        If Not Monitor.TryEnter(Me) Then Exit Sub
        Dim itm As item = mouse_hover_item
        mouse_hover_item = Nothing
        render_item(itm, True)
        Monitor.Exit(Me)
    End Sub
    ''' <summary>
    ''' Hover is tested by Y range only, so the check column counts too. A pointer over a header gap
    ''' clears the hover. Rows are redrawn only when the hover moved.
    ''' </summary>
    Private Sub face_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles face.MouseMove
        If Not Monitor.TryEnter(Me) Then Exit Sub
        Dim itm As item = mouse_hover_item
        mouse_hover_item = Nothing
        For Each i In viewed_items
            If i.view_name_rect.Y <= e.Location.Y AndAlso i.view_value_rect.Bottom >= e.Location.Y Then
                mouse_hover_item = i
                If itm Is i Then Exit For
                try_render_items({mouse_hover_item, itm}, True)
                Exit For
            End If
        Next
        If mouse_hover_item Is Nothing AndAlso itm IsNot Nothing Then render_item(itm, True)
        ' The hand cursor shows only over the value column of a row that has a click action.
        If mouse_hover_item IsNot Nothing AndAlso
            mouse_hover_item.click_action IsNot Nothing AndAlso
            mouse_hover_item.view_value_rect.Contains(e.Location) Then
            face.Cursor = Cursors.Hand
        Else
            face.Cursor = Cursors.Default
        End If
        Monitor.Exit(Me)
    End Sub
    Private Sub face_MouseDoubleClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles face.MouseDoubleClick
        ' Uses the focused item, which the preceding MouseDown of the double click has already
        ' set.
        If selected_item IsNot Nothing Then on_item_double_click(selected_item)
    End Sub
    Protected Overridable Sub on_item_double_click(itm As item)
        Dim e As New item_select_args(itm)
        RaiseEvent item_double_click(Me, e)
        If e.cancel Then Exit Sub
    End Sub
    Private Sub face_MouseWheel(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles face.MouseWheel
        ' Each 30 units of wheel delta scroll one row, so a standard 120-unit notch moves 4 rows;
        ' a positive delta scrolls up.
        If scrollY.Enabled Then scroll_to_top_index(scrollY.int_value - e.Delta \ 30)
    End Sub
    Private Sub face_query_redraw(sender As fast_image_output, width_change As Boolean, height_change As Boolean) Handles face.query_redraw
        ' face raises this when it needs repainting, with flags saying which dimensions changed.
        face_paint(width_change, height_change)
    End Sub
    ''' <summary>
    ''' Marks these keys as input keys so they reach KeyDown instead of being taken for focus
    ''' navigation; Next and Prior are Page Down and Page Up.
    ''' </summary>
    Private Sub first_face_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs) Handles face.PreviewKeyDown
        Select Case e.KeyCode
            Case Keys.A, Keys.Down, Keys.Up, Keys.Space
                e.IsInputKey = True
            Case Keys.End, Keys.Home, Keys.Next, Keys.Prior
                e.IsInputKey = True
            Case Else
        End Select
    End Sub
    Private Sub first_face_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles face.KeyDown
        Select Case e.KeyCode
            ' Up and Down wrap around at the ends of the shown list, and start from the last or
            ' the first row when nothing is focused.
            Case Keys.Up
                If selected_item IsNot Nothing Then
                    Dim index As Integer = showed_items.IndexOf(selected_item)
                    If index > 0 Then
                        select_item(showed_items.Item(index - 1))
                    Else
                        select_item(showed_items.Last)
                    End If
                ElseIf showed_items.Count > 0 Then
                    select_item(showed_items.Last)
                End If
            Case Keys.Down
                If selected_item IsNot Nothing Then
                    Dim index As Integer = showed_items.IndexOf(selected_item)
                    If index >= 0 AndAlso index < showed_items.Count - 1 Then
                        select_item(showed_items.Item(index + 1))
                    Else
                        select_item(showed_items.First)
                    End If
                ElseIf showed_items.Count > 0 Then
                    select_item(showed_items.First)
                End If
            ' Page Down makes the last visible row the top row; Page Up makes the first visible
            ' row the bottom row, using find_top.
            Case Keys.Next
                scroll_to_top_index(viewed_items.Last.filtred_index)
            Case Keys.Prior
                scroll_to_top_index(find_top(viewed_items.First.filtred_index))
            ' With a focused item and no Ctrl, Home and End move the selection; otherwise they
            ' only scroll.
            Case Keys.Home
                If selected_item IsNot Nothing AndAlso Not e.Control Then
                    select_item(showed_items.First)
                Else
                    scroll_to_top_index(0)
                End If
            Case Keys.End
                If selected_item IsNot Nothing AndAlso Not e.Control Then
                    select_item(showed_items.Last)
                Else
                    scroll_to_top_index(CInt(scrollY.maximum_value))
                End If
            ' If any selected item is unchecked, all become checked; otherwise all are unchecked.
            ' The Xor picks items whose state differs from the target; for example, a target of
            ' True and checked False gives True, so the item is toggled.
            Case Keys.Space
                If selected_item Is Nothing OrElse _selection.Count <= 0 Then Exit Sub
                Dim select_governor As Boolean = False
                For Each itm In _selection
                    If Not itm.checked Then
                        select_governor = True
                        Exit For
                    End If
                Next
                Dim need_render As New HashSet(Of item)
                Dim changed As Boolean
                For Each itm In _selection
                    changed = select_governor Xor itm.checked
                    If changed Then
                        invert_item_checked(itm, False)
                        need_render.Add(itm)
                    End If
                Next
                try_render_items(need_render, True)
            Case Keys.A
                ' Selects every shown row through the selection setter, which raises no per-item
                ' events, and then raises selection_change once.
                If e.Control Then
                    Dim new_selection() As item = showed_items.ToArray
                    For Each itm In new_selection
                        itm.compare_value = Nothing
                    Next
                    Me.selection = new_selection
                    on_selection_change(New EventArgs)
                End If
            ' Left and Right are accepted and do nothing.
            Case Keys.Left, Keys.Right
            Case Else
                Exit Sub
        End Select
    End Sub
    ''' <summary>
    ''' These handlers pass face's keyboard and drag events on to the control's own handlers, so
    ''' code subscribed to list_view_checks receives them.
    ''' </summary>
    Private Sub face_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs) Handles face.PreviewKeyDown
        Me.OnPreviewKeyDown(e)
    End Sub
    Private Sub face_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles face.KeyDown
        Me.OnKeyDown(e)
    End Sub
    Private Sub face_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles face.KeyUp
        Me.OnKeyUp(e)
    End Sub
    Private Sub face_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles face.DragDrop
        Me.OnDragDrop(e)
    End Sub
    Private Sub face_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles face.DragEnter
        Me.OnDragEnter(e)
    End Sub
    Private Sub face_DragLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles face.DragLeave
        Me.OnDragLeave(e)
    End Sub
    Private Sub face_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles face.DragOver
        Me.OnDragOver(e)
    End Sub
End Class
