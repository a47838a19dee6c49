' Collects every extension the viewer can open into one checked list and lets the user turn its
' file associations on or off. Sources are read in a fixed order (built-in decoders, tested RAW
' formats, WIC codecs, then each image-loading plug-in), and each extension appears only once.
' Group buttons cloned from a template toggle a whole family, and each button's progress shows the
' share of that family that is checked. Current checks are compared with each entry's
' is_associated snapshot to enable the apply button. Applying goes through the shared association
' helper when the process has admin rights; otherwise the executable is relaunched elevated with
' an associations= argument, and the state is read again afterwards.
Imports System.ComponentModel
Partial Public Class _file_assoc
	''' <summary>
	''' One list row: the extension, the group that first claimed it, a display name, the
	''' association state read at the last refresh, and its position in entries, which also serves
	''' as its row index in the list view.
	''' </summary>
	Private Class file_accos_entry
		Public group As String
		Public ext As String
		Public name As String
		Public is_associated As Boolean = False
		Public index As Integer
		Public Sub New(group As String, ext As String)
			Me.ext = ext
			Me.group = group
			' Display name comes from the shared extension-to-format map; if the extension is not
			' there, TryGetValue leaves name as Nothing.
			ext_name.TryGetValue(ext, Me.name)
		End Sub
		Public Sub New(group As String, ext As String, name As String)
			Me.ext = ext
			Me.group = group
			Me.name = name
		End Sub
		Public Overrides Function ToString() As String
			Return name
		End Function
    End Class
	''' <summary>
	''' Win32 LoadImage, used below with uType 1 (IMAGE_ICON) and default load flags.
	''' </summary>
	Private Declare Function LoadImage Lib "user32.dll" Alias "LoadImage" _
		 (ByVal hInst As IntPtr, ByVal lpszName As String, ByVal uType As UInt32,
		 ByVal cxDesired As Integer, ByVal cyDesired As Integer, ByVal fuLoad As UInt32) As IntPtr
	Private Shared ext_name As Dictionary(Of String, String) = viewer_core.formats.common.extension_format_name
	''' <summary>
	''' Evaluated once for the type: the product name, or the assembly name without extension when
	''' the product name is blank, with spaces turned into underscores and lowercased; for example
	''' "Image Viewer" gives "image_viewer.association".
	''' </summary>
	Private Shared app_file_key As String = (Function() As String
												 Dim product As String
												 If Not String.IsNullOrWhiteSpace(My.Application.Info.ProductName) Then
													 product = My.Application.Info.ProductName
												 Else
													 product = IO.Path.GetFileNameWithoutExtension(My.Application.Info.AssemblyName)
												 End If
												 Return LCase(Replace(product, " ", "_")) & ".association"
											 End Function)()
	''' <summary>
	''' Shared by all instances; the four callbacks are passed in order: extension added, extension
	''' removed, class added, class removed.
	''' </summary>
	Public Shared file_assoc_helper As New viewer_core.formats.file_associations(AddressOf file_append, AddressOf file_remove, AddressOf cls_append, AddressOf cls_remove)
	''' <summary>Добавляем расширение</summary>
	Private Shared Sub file_append(s As viewer_core.formats.file_associations, e As viewer_core.formats.file_associations.file_associations_ext_event)
		' Thumbnail registration takes a dotted extension, so "jpg" becomes ".jpg".
		viewer_core.explorer.thumbnail_provider.append_thumbnail_provider("." & e.extension)
	End Sub
	''' <summary>Удаляем расширение</summary>
	Private Shared Sub file_remove(s As viewer_core.formats.file_associations, e As viewer_core.formats.file_associations.file_associations_ext_event)
		viewer_core.explorer.thumbnail_provider.remove_thumbnail_provider("." & e.extension)
	End Sub
	''' <summary>Добавляем расширение</summary>
	Private Shared Sub cls_append(s As viewer_core.formats.file_associations, e As viewer_core.formats.file_associations.file_associations_cls_event)
		' Class events pass the registered type name unchanged, with no dot added.
		viewer_core.explorer.thumbnail_provider.append_thumbnail_provider(e.application_associated_type)
	End Sub
	''' <summary>Удаляем расширение</summary>
	Private Shared Sub cls_remove(s As viewer_core.formats.file_associations, e As viewer_core.formats.file_associations.file_associations_cls_event)
	End Sub
	''' <summary>Добавляем новыйе в список, если есть такой, то пропускаем</summary>
	Private Sub add_new_to(ByVal lst As List(Of String), ByVal rng As String())
		' Items already in lst are skipped, so earlier entries keep their order and no duplicates
		' are added.
		For Each s In rng
			If Not lst.Contains(s) Then lst.Add(s)
		Next
	End Sub
	''' <summary>Добавляем кнопку выбора группы на основе шаблона</summary>
	Private Sub add_group_button(name As String, exts As String())
		' Cloned from the template button, with size, layout and colour copied explicitly; the Tag
		' holds the extension array that do_invert_checks and update_buttons_progress read.
		Dim nb As core.controls.button = assoc_selector_base.clone()
		nb.Text = name
		nb.size = assoc_selector_base.size
		nb.AutoSize = assoc_selector_base.AutoSize
		nb.Dock = assoc_selector_base.Dock
		nb.BackColor = assoc_selector_base.BackColor
		nb.Margin = assoc_selector_base.Margin
		nb.tag = exts
		AddHandler nb.Click, AddressOf do_invert_checks
		With assoc_selector_base.Parent.Controls
			.add(nb)
			' Giving the clone the template's child index places it where the template sits in the
			' docking order, so buttons appear in the order they are created.
			.SetChildIndex(nb, .IndexOf(assoc_selector_base))
		End With
		' Set explicitly because the template itself is hidden once loading finishes.
		nb.visible = True
	End Sub
	''' <summary>
	''' Order matters here: the fixed group buttons come first, then update_associations fills the
	''' list and adds one button per plug-in, and only then is the template hidden and tab order
	''' assigned in control-collection order.
	''' </summary>
	Private Sub _file_assoc_Load(sender As Object, e As EventArgs) Handles Me.Load
		If Me.DesignMode Then Exit Sub
		add_group_button("embeded decoders", viewer_core.formats.common.embeded_decoders)
		add_group_button("RAW image file", viewer_core.formats.common.raw)
		add_group_button("video", viewer_core.formats.common.video)
		update_associations()
		assoc_selector_base.visible = false
        ' Without admin rights, apply relaunches the program elevated, so the button shows the
        ' shield icon; with rights it becomes a plain centred push button.
        If Not core.globals.has_admin_rights Then
            apply_assoc.image = load_UAC_icon_image(New Size(24, 24))
            apply_assoc.image_color_overlay = False
        Else
            apply_assoc.can_be_checked = False
            apply_assoc.content_align = Drawing.ContentAlignment.MiddleCenter
        End If
        core.globals.localize(assoc_bottom_toolbar)
        Dim index As Integer = 0
        For Each s As Control In assoc_selector_base.Parent.Controls
            s.TabIndex = index
            index += 1
        Next
        ' Attached after the first fill, so the checks set inside update_associations do not reach
        ' this handler.
        AddHandler assoc_list_view.item_check_change, AddressOf assoc_list_view_item_check_change
		' Starts disabled because the checks have only just been copied from the current
		' association state.
		apply_assoc.Enabled = False
		update_buttons_progress()
	End Sub
	''' <summary>Словарь расширения зарегеных кладов</summary>
    Private extensions_dict As Dictionary(Of String, file_accos_entry)
	Private groups As List(Of core.controls.button)
	''' <summary>Добавляем новое расширение</summary>
	''' <param name="group">группа</param>
	Private Function add_extension(ByVal group As String, ByVal ext As String, Optional ByVal name As String = Nothing) As file_accos_entry
		' Returns Nothing for a duplicate; callers then skip it and do not advance index, so
		' entry.index stays equal to the entry's position in entries.
		If extensions_dict.ContainsKey(ext) Then Return Nothing ' уже содержится
		Dim entr As file_accos_entry
		' A blank name falls back to the shared format-name map in the two-argument constructor.
		If String.IsNullOrWhiteSpace(name) Then
			entr = New file_accos_entry(group, ext)
		Else
			entr = New file_accos_entry(group, ext, name)
		End If
		extensions_dict(ext) = entr
		Return entr
	End Function
    Private entries As List(Of file_accos_entry)
	''' <summary>
	''' The first call builds entries and extensions_dict and creates the plug-in group buttons;
	''' later calls keep those entries and only ask the helper to refresh. Every call rebuilds the
	''' rows in entries order and checks them from the helper's cached state, so row i always
	''' matches entries(i).
	''' </summary>
	Public Sub update_associations()
        If entries Is Nothing Then
            extensions_dict = New Dictionary(Of String, file_accos_entry)
            entries = New List(Of file_accos_entry)
            Dim index As Integer = 0
            Dim category As String
            ' встроенные декодеры
            category = "embeded_decoder"
            For Each s As String In viewer_core.formats.common.embeded_decoders
                Dim entry As file_accos_entry = add_extension(category, s, Nothing)
                If Not entry Is Nothing Then
                    entry.index = index
                    entries.Add(entry)
                    index += 1
                End If
            Next
            ' raw декодеры
            category = "tested_raws"
            For Each s As String In viewer_core.formats.common.tested_raws
                Dim entry As file_accos_entry = add_extension(category, s, Nothing)
                If Not entry Is Nothing Then
                    entry.index = index
                    entries.Add(entry)
                    index += 1
                End If
            Next
            ' виндовые декодеры
            category = "WIC_codecs"
            For Each s As String In viewer_core.formats.common.WIC_codecs
                Dim entry As file_accos_entry = add_extension(category, s, Nothing)
                If Not entry Is Nothing Then
                    entry.index = index
                    entries.Add(entry)
                    index += 1
                End If
            Next
            For Each pg In viewer_core.plug_in.common.all.load_image
                ' Group label is the localized word "plugin" followed by the plug-in's name.
                category = core.globals.localize("plugin") & " " & pg.name
                ' Only extensions that are new for this plug-in go into its button, so one already
                ' claimed by an earlier group is not toggled by the plug-in's button.
                Dim extensions As New List(Of String)
                ' load_image_2 plug-ins can supply their own display names; an extension without
                ' one gets Nothing and falls back to the shared map.
                If TypeOf pg Is viewer_core.plug_in.load_image_2 Then
                    Dim ep As viewer_core.plug_in.load_image_2 = pg
                    Dim ext_dic As Dictionary(Of String, String) = ep.file_extensions_names
                    For Each s In pg.file_extensions
                        Dim name As String = Nothing
                        ext_dic.TryGetValue(s, name)
                        Dim entry As file_accos_entry = add_extension(category, s, name)
                        If Not entry Is Nothing Then
                            extensions.Add(s)
                            entry.index = index
                            entries.Add(entry)
                            index += 1
                        End If
                    Next
                Else
                    For Each s In pg.file_extensions
                        Dim entry As file_accos_entry = add_extension(category, s, Nothing)
                        If Not entry Is Nothing Then
                            extensions.Add(s)
                            entry.index = index
                            entries.Add(entry)
                            index += 1
                        End If
                    Next
                End If
                add_group_button(pg.name, extensions.ToArray)
            Next
        Else
            file_assoc_helper.refresh()
        End If
        assoc_list_view.clear()
        For Each s In entries
            assoc_list_view.add(s.group, s.ext, s)
        Next
        For Each s In entries
            ' This snapshot is the baseline that update_apply_button_enable and
            ' do_apply_associations compare the checks against.
            s.is_associated = file_assoc_helper.is_extension_assoced_cache(s.ext)
        Next
        For index As Integer = 0 To assoc_list_view.items.Count - 1
            ' Relies on the rows having been added in entries order just above.
            assoc_list_view(index) = entries(index).is_associated
        Next
        assoc_list_view.end_add()
	End Sub
	''' <summary>
	''' The Static value is cached once it is non-empty, so the file check runs only once per
	''' process. It prefers image.ico next to the executable; otherwise it uses the "path,0" form,
	''' meaning the executable's first icon resource.
	''' </summary>
	Private Shared Function get_image_icon_file() As String
        Static value As String = Nothing
        If String.IsNullOrEmpty(value) Then
            Dim path As String = core.extensions._string.with_slash(Application.StartupPath) & "image.ico"
            If core.IOF.common.file.exists(path) Then
                value = path
            Else
                value = System.Windows.Forms.Application.ExecutablePath & ",0"
            End If
        End If
        Return value
    End Function
	''' <summary>Все ли выделены из списка расширений?</summary>
	Private Function is_all_checked(ByVal exts_array As String()) As Boolean
		For Each it In assoc_list_view.items
			Dim ext As String = CType(it.content, file_accos_entry).ext
			If exts_array.Contains(ext) Then ' по одному нашему расширению делаем
				If Not assoc_list_view(it.index) Then Return False
			End If
		Next
		Return True
	End Function
	''' <summary>Возвращает количество отмеченных расширений по списку</summary>
	Private Function checks_count(ByVal exts_array As String()) As Integer
		Dim r As Integer = 0
		For Each it In assoc_list_view.items
			Dim ext As String = CType(it.content, file_accos_entry).ext
			If exts_array.Contains(ext) Then ' по одному нашему расширению делаем
				If assoc_list_view(it.index) Then r += 1
			End If
		Next
		Return r
	End Function
	''' <summary>Возвращаем расширения отмеченное в списке</summary>
	Private Function checked_exts() As String()
		Dim r As New List(Of String)
		For Each it In assoc_list_view.items
			If assoc_list_view(it.index) Then
				r.Add(CType(it.content, file_accos_entry).ext)
			End If
		Next
		Return r.ToArray
	End Function
	''' <summary>Инвертируем выделеные пункты</summary>
	Private Sub check_invert(ByVal exts_array As String())
		' If the whole group is checked, every row in it is cleared; otherwise every row in it is
		' checked. For example, with 3 of 5 checked all 5 become checked, and a second click
		' clears all 5.
		Dim value As Boolean = is_all_checked(exts_array)
		' Stops per-row updates during the batch, so the apply state and progress are recalculated
		' once afterwards.
		assoc_list_view_item_check_change_stop_update = True
		For Each it In assoc_list_view.items
			Dim ext As String = CType(it.content, file_accos_entry).ext
			If exts_array.Contains(ext) Then ' по одному нашему расширению делаем
				assoc_list_view(it.index) = Not value
			End If
		Next
		assoc_list_view_item_check_change_stop_update = False
		assoc_list_view_item_check_change()
		update_buttons_progress()
	End Sub
	''' <summary>Переключаем галочки в списке</summary>
	Private Sub do_invert_checks(ByVal sender As Object, ByVal e As EventArgs)
		' Only controls whose Tag is a String() (the group buttons) trigger the toggle.
		If TypeOf sender Is Control AndAlso TypeOf CType(sender, Control).Tag Is String() Then
			check_invert(CType(CType(sender, Control).Tag, String()))
		End If
	End Sub
	''' <summary>Обновляем прогрессы по кнопкам</summary>
	Private Sub update_buttons_progress()
		' HashSet gives constant-time lookups while each group is counted.
		Dim exts As New HashSet(Of String)(checked_exts)
		For Each c As Control In assoc_selector_base.Parent.Controls
			If TypeOf c Is core.controls.button AndAlso TypeOf c.Tag Is String() Then
				Dim b As core.controls.button = c
				Dim group As String() = c.Tag
				Dim counter As Integer = 0
				For Each s In group
					If exts.Contains(s) Then counter += 1
				Next
				' VB's / on integers yields a Double, so 2 checked out of 8 gives 0.25.
				b.progress = counter / group.Length
			End If
		Next
	End Sub
	''' <summary>Выбиарем все</summary>
	Private Sub do_assoc_all(ByVal sender As Object, ByVal e As EventArgs) Handles assoc_all.Click
		For index As Integer = 0 To assoc_list_view.items.Count - 1 ' выделяем все 
			assoc_list_view(index) = True
		Next
	End Sub
	''' <summary>Очищаем список</summary>
	Private Sub do_assoc_delete_all(ByVal sender As Object, ByVal e As EventArgs) Handles assoc_delete_all.Click
		For index As Integer = 0 To assoc_list_view.items.Count - 1 ' снимаем все 
			assoc_list_view(index) = False
		Next
	End Sub
    ''' <summary>Применяет измененя к файловым ассоциациям</summary>
    Private Sub do_apply_associations(ByVal sender As Object, ByVal e As EventArgs) Handles apply_assoc.Click
        ' Builds the difference between the snapshot and the current checks: associated but
        ' unchecked rows are removed, and unassociated but checked rows are appended.
        Dim append_exts As New List(Of String)
        Dim remove_exts As New List(Of String)
        For Each itm In assoc_list_view.items
            Dim entry As file_accos_entry = itm.content
            If entry.is_associated Then ' сейчас ассоцировано
                ' entry.index is used as the row index, which holds because rows follow entries
                ' order.
                If Not assoc_list_view(entry.index) Then
                    remove_exts.Add(entry.ext)
                End If
            Else
                If assoc_list_view(entry.index) Then
                    append_exts.Add(entry.ext)
                End If
            End If
        Next
        If (append_exts.Count > 0) OrElse (remove_exts.Count > 0) Then
            ' Removals run before additions; the system is notified once after both.
            If core.globals.has_admin_rights Then
                For Each s In remove_exts
                    file_assoc_helper.remove(s)
                Next
                For Each s In append_exts
                    file_assoc_helper.append(s)
                Next
                viewer_core.formats.file_associations.send_update_to_system()
            Else
                Dim ps_start As New ProcessStartInfo
                With ps_start
                    .UseShellExecute = True
                    .WorkingDirectory = Environment.CurrentDirectory
                    .FileName = Application.ExecutablePath
                    .Verb = "runas"
                    ' For example, appending jpg and png and removing gif gives
                    ' "associations=+jpg+png-gif"; with nothing to append it gives
                    ' "associations=+-gif".
                    .Arguments = "associations=+" & Join(append_exts.ToArray, "+") & "-" & Join(remove_exts.ToArray, "-")
                End With
                Try
                    Dim proc As Process = Process.Start(ps_start)
                    ' Blocks until the elevated process exits, so the refresh below sees its
                    ' changes; if the elevation prompt is declined, Process.Start throws and the
                    ' message box reports it.
                    proc.WaitForExit()
                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.Critical, "Какая то ошибка странная")
                End Try
            End If
            ' Re-reads association state in both branches, so the snapshot and the checks match
            ' again.
            update_associations()
        End If
    End Sub
	''' <summary>Применяемый фильтр</summary>
	Private Sub filter_TextChanged(sender As Object, e As EventArgs) Handles filter.TextChanged
		' A blank filter shows every row; otherwise the text is prepared by the search helper and
		' prefixed with "*.".
		If String.IsNullOrWhiteSpace(filter.Text) Then
			assoc_list_view.filter = "*"
			filter_cancel_action.Enabled = False
		Else
			assoc_list_view.filter = "*." & form_list_view_search.PrepareSearchString(filter.Text)
			filter_cancel_action.Enabled = True
		End If
	End Sub
	''' <summary>Сброс фильтра</summary>
	Private Sub filter_cancel_action_Click(sender As Object, e As EventArgs) Handles filter_cancel_action.Click
		filter.Text = ""
	End Sub
	Private Sub assoc_list_view_item_double_click(sender As Object, e As list_view_checks.item_select_args) Handles assoc_list_view.item_double_click
        ' Double-clicking a row flips its check.
        assoc_list_view(e.item.index) = Not assoc_list_view(e.item.index)
    End Sub
	Private Sub assoc_refresh_Click(sender As Object, e As EventArgs) Handles assoc_refresh.Click
		update_associations()
	End Sub
	''' <summary>
	''' Set by check_invert to suppress recalculation while it changes many rows.
	''' </summary>
	Private assoc_list_view_item_check_change_stop_update As Boolean = False
	Private Sub assoc_list_view_item_check_change()
		If Not assoc_list_view_item_check_change_stop_update Then
			update_apply_button_enable()
			update_buttons_progress()
		End If
	End Sub
	''' <summary>Обновляем возможность нажатия кнопки "применить"</summary>
	Private Sub update_apply_button_enable()
		For Each itm In assoc_list_view.items
			Dim entry As file_accos_entry = itm.content
			' The first row whose check differs from its snapshot enables apply; if none differs,
			' apply is disabled.
			If entry.is_associated <> assoc_list_view(entry.index) Then
				apply_assoc.Enabled = True
				Exit Sub
			End If
		Next
		apply_assoc.Enabled = False
	End Sub
    ''' <summary>Загружаем иконку щита.</summary>
    Public Shared Function load_UAC_icon_image(size As Size) As Image
        ' hInst is zero and the resource is named by a "#" ordinal; the icon is drawn at the
        ' requested size into a new 32bpp ARGB bitmap, the icon is disposed while the bitmap is
        ' returned, and a failed load returns Nothing.
        Dim hImageIcon As IntPtr = LoadImage(IntPtr.Zero, "#106", 1, size.Width, size.Height, &H0)
        If Not hImageIcon = IntPtr.Zero Then
            Using uacIcon As Icon = Icon.FromHandle(hImageIcon)
                Dim b As New Bitmap(size.Width, size.Height, Imaging.PixelFormat.Format32bppArgb)
                Using g As Graphics = Graphics.FromImage(b)
                    g.DrawIcon(uacIcon, New Rectangle(Point.Empty, size))
                End Using
                Return b
            End Using
        End If
        Return Nothing
    End Function
	Private Sub _file_assoc_ClientSizeChanged(sender As Object, e As EventArgs) Handles Me.ClientSizeChanged
		' BeginInvoke needs a window handle, and posting PerformLayout defers the layout until the
		' current resize message has finished.
		If Me.IsHandleCreated Then
			Me.BeginInvoke(Sub()
								   Me.PerformLayout()
							   End Sub)
		End If
	End Sub
End Class
