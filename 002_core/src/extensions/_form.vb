Imports System.Drawing
Imports System.Windows.Forms
Namespace extensions
    Public Module _form
        ''' <summary>
        ''' Устанавливает позицию и размер окна, подстроенные к имеющимся мониторам
        ''' </summary>
        ''' <param name="to_form">Целевая форма</param>
        ''' <param name="X">новая позиция X окна</param>
        ''' <param name="Y">новая позиция Y окна</param>
        ''' <param name="Width">новая ширина окна</param>
        ''' <param name="Height">новая высота окна</param>
        <Runtime.CompilerServices.Extension()> Public Sub set_form_bounds(ByVal to_form As Form, ByVal X As Integer, ByVal Y As Integer, ByVal Width As Integer, ByVal Height As Integer)
            Call to_form.set_form_bounds(New Rectangle(X, Y, Width, Height))
        End Sub

        ''' <summary>
        ''' Устанавливает позицию и размер окна, подстроенные к имеющимся мониторам
        ''' </summary>
        ''' <param name="to_form">Целевая форма</param>
        ''' <param name="new_bounds">Новые позиция X окна, позиция Y окна, ширина окна, высота окна</param>
        <Runtime.CompilerServices.Extension()> Public Sub set_form_bounds(ByVal to_form As Form, Optional ByVal new_bounds As Rectangle = Nothing)
            ' A null form is ignored.
            If to_form Is Nothing Then Exit Sub
            ' A Rectangle parameter left as Nothing is Rectangle.Empty, so an omitted or all-zero
            ' rectangle means the form's current bounds are re-fitted as they stand.
            If new_bounds = Nothing OrElse new_bounds = Rectangle.Empty Then new_bounds = to_form.Bounds
            Dim top_left_monitor_wa As Rectangle, bottom_left_monitor_wa As Rectangle, _
                top_right_monitor_wa As Rectangle, bottom_right_monitor_wa As Rectangle
            ' Each corner of the rectangle gets the working area of the monitor holding, or
            ' nearest to, that corner. Every change below moves a corner, so these four areas are
            ' fetched again each time.
            get_screens(new_bounds, top_left_monitor_wa, bottom_left_monitor_wa, top_right_monitor_wa, bottom_right_monitor_wa)
            Dim max_bottom As Integer
            'проверка заполнения основных экранов
            While True
                If new_bounds.Right > top_right_monitor_wa.Right Then
                    new_bounds.X = top_right_monitor_wa.Right - new_bounds.Width
                    get_screens(new_bounds, top_left_monitor_wa, bottom_left_monitor_wa, top_right_monitor_wa, bottom_right_monitor_wa)
                    Continue While
                End If
                max_bottom = Math.Max(bottom_left_monitor_wa.Bottom, bottom_right_monitor_wa.Bottom)
                If new_bounds.Bottom > max_bottom Then
                    new_bounds.Y = max_bottom - new_bounds.Height
                    get_screens(new_bounds, top_left_monitor_wa, bottom_left_monitor_wa, top_right_monitor_wa, bottom_right_monitor_wa)
                    Continue While
                End If
                Exit While
            End While
            'проверка заполнения экранов сверху 
            While True
                If new_bounds.X < top_left_monitor_wa.Left Then
                    new_bounds.X = top_left_monitor_wa.Left
                    get_screens(new_bounds, top_left_monitor_wa, bottom_left_monitor_wa, top_right_monitor_wa, bottom_right_monitor_wa)
                    Continue While
                End If
                Dim min_top As Integer = top_left_monitor_wa.Top
                ' When percent_overlay with the top-right monitor is above 0.85, the higher of the
                ' two top edges is allowed.
                If new_bounds.percent_overlay(top_right_monitor_wa) > 0.85 Then min_top = Math.Min(top_left_monitor_wa.Top, top_right_monitor_wa.Top)
                If new_bounds.Y < min_top Then
                    new_bounds.Y = min_top
                    get_screens(new_bounds, top_left_monitor_wa, bottom_left_monitor_wa, top_right_monitor_wa, bottom_right_monitor_wa)
                    Continue While
                End If
                Exit While
            End While
            'проверяем заполнение экранов снизу
            While True
                Dim max_right As Integer = Math.Max(top_right_monitor_wa.Right, bottom_right_monitor_wa.Right)
                If new_bounds.Right > max_right Then
                    new_bounds.Width = max_right - new_bounds.X
                    get_screens(new_bounds, top_left_monitor_wa, bottom_left_monitor_wa, top_right_monitor_wa, bottom_right_monitor_wa)
                    Continue While
                End If
                ' The bottom limit comes from the bottom monitor whose percent_overlay is above
                ' 0.65, checking the left one first. Otherwise the lower of the two bottoms is
                ' used.
                If new_bounds.percent_overlay(bottom_left_monitor_wa) > 0.65F Then
                    max_bottom = bottom_left_monitor_wa.Bottom
                ElseIf new_bounds.percent_overlay(bottom_right_monitor_wa) > 0.65F Then
                    max_bottom = bottom_right_monitor_wa.Bottom
                Else
                    max_bottom = Math.Max(bottom_left_monitor_wa.Bottom, bottom_right_monitor_wa.Bottom)
                End If
                If new_bounds.Bottom > max_bottom Then
                    new_bounds.Height = max_bottom - new_bounds.Y
                    get_screens(new_bounds, top_left_monitor_wa, bottom_left_monitor_wa, top_right_monitor_wa, bottom_right_monitor_wa)
                    Continue While
                End If
                Exit While
            End While
            ' An unchanged rectangle leaves the form untouched, including its StartPosition.
            If new_bounds = to_form.Bounds Then Exit Sub
            ' Without Manual, a form not yet shown would have its position recomputed when shown,
            ' and the new bounds would be lost.
            to_form.StartPosition = FormStartPosition.Manual
            to_form.Bounds = new_bounds
        End Sub

        Private Sub get_screens(ByVal bounds As Rectangle, ByRef warc_top_left As Rectangle, ByRef warc_bottom_left As Rectangle, ByRef warc_top_right As Rectangle, ByRef warc_bottom_right As Rectangle)
            warc_top_left = Screen.GetWorkingArea(bounds.Location)
            warc_bottom_left = Screen.GetWorkingArea(New Point(bounds.Left, bounds.Bottom))
            warc_top_right = Screen.GetWorkingArea(New Point(bounds.Right, bounds.Top))
            warc_bottom_right = Screen.GetWorkingArea(New Point(bounds.Right, bounds.Bottom))
        End Sub

        ''' <summary>
        ''' формирует строку из информации о позиции окна
        ''' </summary>
        ''' <param name="from_form">форма, свойства из которой заполняются в строку</param>
        ''' <returns>строка формата: состояние(число FormWindowState) и позиции Х, Y, ширина, высота</returns>
        <Runtime.CompilerServices.Extension()> Public Function get_position_string(ByVal from_form As Form) As String
            ' RestoreBounds keeps the normal-state bounds even while the form is maximized or
            ' minimized. Example: "2<tab>100<tab>50<tab>800<tab>600" is a maximized form whose
            ' normal bounds are 100,50,800,600.
            Dim wstate As FormWindowState = from_form.WindowState, bounds As Rectangle = from_form.RestoreBounds
            Return wstate & vbTab & bounds.Left & vbTab & bounds.Top & vbTab & bounds.Width & vbTab & bounds.Height
        End Function

        ''' <summary>
        ''' устанавливает позицию формы на основе строки с данными
        ''' </summary>
        ''' <param name="to_form">форма с позицией</param>
        ''' <param name="position_string">строка с координатами (см. get_position_string)</param>
        <Runtime.CompilerServices.Extension()> _
        Public Sub set_position_string(ByVal to_form As Form, ByVal position_string As String)
            Dim val() As String = Split(position_string, vbTab)
            ' Any other field count, an empty string included, is ignored silently. A non-numeric
            ' field makes CInt throw.
            If val.Count <> 5 Then
                Exit Sub
            End If
            to_form.StartPosition = FormStartPosition.Manual
            ' Bounds are applied before the state, so they become the restore bounds when the form
            ' is then maximized.
            Call to_form.set_form_bounds(CInt(val(1)), CInt(val(2)), CInt(val(3)), CInt(val(4)))
            to_form.WindowState = CInt(val(0))
        End Sub

        ''' <summary>
        ''' В зависимости от параметров, подготавливает окно для отображения
        ''' </summary>
        ''' <param name="frm">окно,готовое к отображению</param>
        ''' <param name="saved_location">сохраненная позиция окна</param>
        ''' <param name="saved_size">сохраненный размер окна</param>
        ''' <param name="saved_state">сохраненное состояние окна</param>
        ''' <remarks>сохраненный размер и расположение будут переустановлены для переданной формы</remarks>
        <Runtime.CompilerServices.Extension()> Public Sub prepare_form _
            (ByVal frm As Form, Optional ByVal saved_location As Point = Nothing, Optional ByVal saved_size As Size = Nothing, Optional ByVal saved_state As FormWindowState = FormWindowState.Normal)
            ' Point.Empty and Size.Empty are the defaults, so a location of exactly 0,0 or a size
            ' of 0x0 counts as not saved.
            If Not saved_location.IsEmpty AndAlso Not saved_size.IsEmpty Then
                Call frm.set_form_bounds(New Rectangle(saved_location, saved_size))
            ElseIf Not saved_location.IsEmpty Then
                Call frm.set_form_bounds(New Rectangle(saved_location, frm.Size))
            ElseIf Not saved_size.IsEmpty Then
                Call frm.set_form_bounds(New Rectangle(frm.Location, saved_size))
            Else
                ' With nothing saved, the form's current bounds are only fitted to the monitors.
                Call frm.set_form_bounds()
            End If
            ' Only Maximized is restored. Any other saved state leaves WindowState as it is.
            If saved_state = FormWindowState.Maximized Then frm.WindowState = FormWindowState.Maximized
        End Sub

        ''' <summary>
        ''' Уменьшает форму до размера, наиболее подходящего для заданного прямоугольника, или экрана, к которому относится форма
        ''' </summary>
        ''' <param name="frm">Изменяемая форма</param>
        ''' <param name="rect">Прямоугольник, которому в дальнейшем должна соответствовать форма. Если не задано, прямоугольник будет соответствовать экрану с формой</param>
        <Runtime.CompilerServices.Extension()> Public Sub posite_in_rect(ByVal frm As Form, Optional ByVal rect As Rectangle = Nothing)

            Dim new_bounds As Rectangle
            ' An empty rectangle means the working area of the screen holding the form.
            If rect.IsEmpty Then
                new_bounds = _rectangle.place_to_rect(frm.Bounds, Screen.GetWorkingArea(frm))
            Else
                new_bounds = _rectangle.place_to_rect(frm.Bounds, rect)
            End If
            ' Bounds are set only when the size changes, Location only when just the position
            ' changes, and nothing otherwise.
            If new_bounds.Size <> frm.Size Then
                frm.StartPosition = FormStartPosition.Manual
                frm.Bounds = new_bounds
            ElseIf new_bounds.Location <> frm.Location Then
                frm.StartPosition = FormStartPosition.Manual
                frm.Location = new_bounds.Location
            End If
        End Sub

        <Runtime.CompilerServices.Extension()> Public Sub view_params_scale(ByVal frm As Form, ByVal factor As SizeF)
            With frm
                Call _padding.scale(.Padding, factor)
                Call _padding.scale(.Margin, factor)
                Call _size.scale(.MinimumSize, factor)
                Call _size.scale(.MaximumSize, factor)
            End With
        End Sub

    End Module
End Namespace
