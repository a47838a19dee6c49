' Extension helpers for Windows Forms controls: per-monitor DPI rescaling, recursive layout
' suspension, property-copying clones, recursive font scaling and guarded Invoke.
' try_attach_dpi_manager applies the system factor, then in a per-monitor-aware process attaches a
' dpi_change_hook through attach_dpi_manager. dpi_wnd_proc offers the same rescaling to controls
' that forward their own messages, and keeps its state in list_dpi_data. On a DPI change both
' paths scale the control by the new DPI over the old, rescale fonts through scale_font, and store
' the new DPI as the next baseline.
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices

Namespace extensions
Public Module _control
    ''' <summary>
    ''' Hook over one control's handle; proc returns True only after handling the DPI-change
    ''' message, and False otherwise.
    ''' </summary>
    Private Class dpi_change_hook : Inherits core.hook.hook_base
        Public ReadOnly parent As Windows.Forms.Control
        ''' <summary>
        ''' DPI the control was last scaled for: a move from 96 to 144 scales by 1.5, and a later
        ''' move back gives 96/144 ≈ 0.667, which undoes it.
        ''' </summary>
        Private old_dpi As Size

        Public Sub New(ByVal ctl As Windows.Forms.Control, ByVal src_dpi As Size)
            ' Reading ctl.Handle creates the window handle if it does not exist yet, so the base
            ' class receives a real handle.
            MyBase.New(ctl.Handle)
            Me.parent = ctl
            Me.old_dpi = src_dpi
        End Sub

        Protected Overrides Function proc(ByRef msg As Message) As Boolean
            If msg.Msg = &H81 AndAlso globals.os_type >= windows_version.W8 Then
                EnableNonClientDpiScaling(hooked_handle)
            ElseIf msg.Msg = &H2E0 Then 'WM_DPICHANGED 
                Dim r As Rectangle = msg.GetLParam(GetType(Rectangle))
                ' The lParam is a Win32 RECT of left, top, right and bottom, so after marshalling
                ' Width and Height hold right and bottom. Subtracting X and Y gives the real size,
                ' e.g. 100,50,900,650 becomes 800x600.
                r.Width -= r.X : r.Height -= r.Y
                Dim new_dpi As Size = _gfx.dpi(r)

                Dim scale_x! = new_dpi.Width / old_dpi.Width, scale_y! = new_dpi.Height / old_dpi.Height
                ' For a form, Scale runs between SuspendLayout and ResumeLayout, so pending layout
                ' is performed once afterwards; other controls are scaled directly.
                If TypeOf parent Is Form Then
                    parent.SuspendLayout()
                    parent.Scale(New SizeF(scale_x, scale_y))
                    parent.ResumeLayout()
                Else
                    parent.Scale(New SizeF(scale_x, scale_y))
                End If

                ' Control.Scale changes bounds but not fonts, so fonts are rescaled separately,
                ' using the horizontal factor only; old_dpi is updated after that.
                scale_font(parent, scale_x)
                old_dpi = new_dpi

                msg.Result = 0
                Return True
            End If

            Return False
        End Function
    End Class

    ''' <summary>
    ''' Per-control DPI state for dpi_wnd_proc; the weak table does not keep a control alive, and
    ''' its entry goes away with the control.
    ''' </summary>
    Private list_dpi_data As New Runtime.CompilerServices.ConditionalWeakTable(Of Control, add_dpi_data)
    ''' <summary>
    ''' Evaluated once when the module initialises, then checked by dpi_wnd_proc before it calls
    ''' EnableNonClientDpiScaling; the hook path checks the OS version instead.
    ''' </summary>
    Private has_EnableNonClientDpiScaling As Boolean = is_api_present("user32.dll", "EnableNonClientDpiScaling")

    Private Class add_dpi_data
        Public old_dpi As Size
    End Class

    Public Sub clear_event_handlers(ByVal obj_to As Control, ByVal event_name As String)
        ' Reads the static non-public field named event_name from the control's runtime type; its
        ' value is the key under which the event's delegate is stored. If no such field exists,
        ' GetField returns Nothing and GetValue throws.
        Dim field_value As Object = obj_to.GetType.GetField(event_name, Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic) _
            .GetValue(obj_to)

        ' Fetches the protected Events list and removes the whole delegate stored under that key,
        ' so every handler of that event is detached at once.
        Dim pi As Reflection.PropertyInfo = obj_to.GetType.GetProperty("Events", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        Dim list As ComponentModel.EventHandlerList = pi.GetValue(obj_to, Nothing)
        list.RemoveHandler(field_value, list.Item(field_value))
    End Sub

    ''' <summary>
    ''' Удаляет объект, если тот не null.
    ''' </summary>
    <Extension()> _
    Public Sub try_dispose(ByVal obj As IDisposable)
        If obj IsNot Nothing Then obj.Dispose()
    End Sub

    ''' <summary>
    ''' Suspends the parent before its children, depth first; pair each call with resume_all_layout
    ''' on the same tree.
    ''' </summary>
    <Extension()> _
    Public Sub suspend_all_layout(ByVal start As Control)
        start.SuspendLayout()

        For Each sub_obj As Control In start.Controls
            suspend_all_layout(sub_obj)
        Next
    End Sub

    ''' <summary>
    ''' Children resume before their parent, so the parent's own layout, when performLayout is True,
    ''' runs after its subtree is resumed.
    ''' </summary>
    <Extension()> _
    Public Sub resume_all_layout(ByVal start As Control, Optional ByVal performLayout As Boolean = True)
        For Each sub_obj As Control In start.Controls
            resume_all_layout(sub_obj, performLayout)
        Next

        start.ResumeLayout(performLayout)
    End Sub


    ''' <summary>
    ''' Создает сверхточную копию объекта CheckBox.
    ''' В том числе включающую Visual Parameters.
    ''' </summary>
    <Extension()> _
    Public Function Clone(ByVal Source As CheckBox) As CheckBox
        ' Copies only the properties assigned below; Name, Tag, event handlers and everything else
        ' stay at their defaults.
        Dim store As New CheckBox

        store.PerformLayout()
        With Source
            store.Appearance = .Appearance
            store.Anchor = .Anchor
            store.AutoCheck = .AutoCheck
            store.AutoEllipsis = .AutoEllipsis
            store.AutoSize = .AutoSize
            store.CheckAlign = .CheckAlign
            store.BackColor = .BackColor
            store.Bounds = .Bounds
            store.Checked = .Checked
            store.CheckState = .CheckState
            store.Dock = .Dock
            store.Enabled = .Enabled
            store.FlatStyle = .FlatStyle
            store.Font = .Font
            store.ForeColor = .ForeColor
            store.Image = .Image
            store.ImageAlign = .ImageAlign
            store.Padding = .Padding
            store.Visible = .Visible
            store.TextImageRelation = .TextImageRelation
            store.TextAlign = .TextAlign
            store.Text = .Text
            store.UseVisualStyleBackColor = .UseVisualStyleBackColor

            ' Source.Parent must not be Nothing here. The copy is placed in the same parent at the
            ' source's z-order index, so with the copied Bounds it covers the source exactly.
            store.Parent = .Parent
            With .Parent.Controls
                .Add(store)
                .SetChildIndex(store, .GetChildIndex(Source))
            End With
        End With
        store.ResumeLayout()

        Return store
    End Function

    '''<summary>
    ''' Создает сверхточную копию заданного объекта.
    '''</summary>
    <Extension()> _
    Public Function Clone(ByVal Source As Control) As Control
        ' Creates the instance by invoking the first constructor from GetConstructors with no
        ' arguments, so that constructor has to be parameterless.
        Dim destin As Control = Source.GetType.GetConstructors.First.Invoke(Nothing)
        destin.SuspendLayout()

        With Source
            destin.Anchor = .Anchor
            destin.AutoSize = .AutoSize

            ' Colours are copied only when they differ from the parent's or there is no parent, so
            ' a clone that matched keeps following the parent's colours; Font is copied only when
            ' a parent exists and the font differs.
            If .Parent Is Nothing OrElse Not .BackColor = .Parent.BackColor Then destin.BackColor = .BackColor
            destin.Enabled = .Enabled
            If .Parent IsNot Nothing AndAlso Not .Font.Equals(.Parent.Font) Then destin.Font = .Font
            If .Parent Is Nothing OrElse Not .ForeColor = .Parent.ForeColor Then destin.ForeColor = .ForeColor
            destin.Padding = .Padding
            destin.Margin = .Margin
            destin.Dock = .Dock
            destin.Text = .Text

            ' Only with a parent is the clone inserted at the source's z-order index and given its
            ' Bounds; without one it is returned detached.
            If .Parent IsNot Nothing Then
                With .Parent
                    .SuspendLayout()
                    With .Controls
                        .Add(destin)
                        .SetChildIndex(destin, .GetChildIndex(Source))
                    End With

                    ' Visible is forced to True whatever the source's value, and Dock is
                    ' reassigned after Bounds so the source's Dock is the last value applied.
                    destin.Visible = True
                    destin.Bounds = Source.Bounds
                    destin.Dock = Source.Dock   'Set explicitly!
                    .ResumeLayout()
                End With
            End If
        End With
        destin.ResumeLayout()

        Return destin
    End Function

    '''<summary>
    ''' Устанавливает dpi hook.
    ''' </summary>
    '''<param name="ctl">Объект</param>
    ''' <remarks>Система может вызвать WM_DPICHANGED уже после проверки Is_DpiAware и/или установки нашего хука.</remarks>
    <Extension()> _
    Public Function try_attach_dpi_manager(ByVal ctl As Control) As Boolean
        Dim size = New SizeF(scale_to_system_dpi, scale_to_system_dpi)

        ' Containers whose AutoScaleMode is anything but None are left to WinForms autoscaling;
        ' only None gets this manual scale.
        If TypeOf ctl Is ContainerControl AndAlso CType(ctl, ContainerControl).AutoScaleMode = Windows.Forms.AutoScaleMode.None Then
            'Dpi scaling для ContainerControl зависит от .AutoScaleMode. http://windowsitpro.com/systems-management/what-s-dpi-windows
            If TypeOf ctl Is Form Then
                Dim sz = ctl.Size
                ctl.Scale(size)
                ' Shifts the form by half its size change so it stays centred: 400x300 at 1.25
                ' becomes 500x375 and moves by (-50, -37), since integer division truncates -75\2
                ' to -37.
                ctl.Location += New Point((sz.Width - ctl.Width) \ 2, (sz.Height - ctl.Height) \ 2)
            Else
                ctl.Scale(size)
            End If
        End If

        ' Only a per-monitor-aware process gets the hook and the per-window correction; otherwise
        ' False is returned after the initial scaling.
        If _gfx.dpi_awareness(IntPtr.Zero) = _gfx.PROCESS_DPI_AWARENESS.PROCESS_PER_MONITOR_DPI_AWARE Then
            attach_dpi_manager(ctl, _gfx.dpi(Rectangle.Empty))

            If TypeOf ctl Is controls.popup_window Then
                CType(ctl, controls.popup_window).Scale(size)

                'При перетаскивании формы между мониторами приходит Message WM_DPICHANGED
            End If

            ' Corrects the gap between the window's own DPI and the system factor: a window at 144
            ' gives 1.5, and with scale_to_system_dpi at 1.25 the control is scaled by 1.2.
            Dim new_dpi = _gfx.dpi(ctl.Handle) : Dim sz = New SizeF(new_dpi.Width / 96, new_dpi.Height / 96)
            Dim scale = New SizeF(sz.Width / scale_to_system_dpi, sz.Height / scale_to_system_dpi)
            If scale.Width <> 1 OrElse scale.Height <> 1 Then   'Сравнение на равенство использовать здесь можно.
                Dim sz_prev = ctl.Size
                ctl.Scale(scale)

                If TypeOf ctl Is Form Then
                    ctl.Location += New Point((sz_prev.Width - ctl.Width) \ 2, (sz_prev.Height - ctl.Height) \ 2)
                End If
            End If

            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' For controls that call this from their own WndProc instead of using the hook; it rescales
    ''' the same way, but leaves to the caller whether the message goes on to base processing.
    ''' </summary>
    <Extension()>
    Public Sub dpi_wnd_proc(ByVal ctl As Control, ByRef m As Message)
        If m.Msg = &H81 AndAlso has_EnableNonClientDpiScaling Then
            EnableNonClientDpiScaling(m.HWnd)
            Return
        ElseIf m.Msg = &H2E0 Then 'WM_DPICHANGED 
            Dim r As Rectangle = m.GetLParam(GetType(Rectangle))
            r.Width -= r.X : r.Height -= r.Y
            Dim new_dpi As Size = _gfx.dpi(r)

            Dim info As add_dpi_data
            ' On the first DPI change for this control, the baseline comes from _gfx.dpiX and
            ' _gfx.dpiY and is stored; later changes reuse the updated old_dpi.
            If Not list_dpi_data.TryGetValue(ctl, info) Then
                info = New add_dpi_data
                info.old_dpi = New Size(_gfx.dpiX, _gfx.dpiY)
                list_dpi_data.Add(ctl, info)
            End If

            Dim scale_x! = new_dpi.Width / info.old_dpi.Width, scale_y! = new_dpi.Height / info.old_dpi.Height
            If TypeOf ctl Is Form Then
                ctl.SuspendLayout()
                ctl.Scale(New SizeF(scale_x, scale_y))
                ctl.ResumeLayout()
            Else
                ctl.Scale(New SizeF(scale_x, scale_y))
            End If

            scale_font(ctl, scale_x)
            info.old_dpi = new_dpi

            m.Result = 0
        End If
    End Sub

    ''' <summary>
    ''' Reapplies scaling once from the window's current DPI. For autoscaling containers the factor
    ''' is that DPI over CurrentAutoScaleDimensions, e.g. 144 over 120x120 scales by 1.2; ToSize
    ''' truncates fractional dimensions first.
    ''' </summary>
    <Extension()>
    Public Sub dpi_start_repair(ByVal ctl As Control)
        Dim size = New SizeF(scale_to_system_dpi, scale_to_system_dpi)
        Dim new_dpi = _gfx.dpi(ctl.Handle)

        If TypeOf ctl Is ContainerControl Then
            With CType(ctl, ContainerControl)
                If .AutoScaleMode <> Windows.Forms.AutoScaleMode.None Then
                    Dim asd As Size = .CurrentAutoScaleDimensions.ToSize 'Основные предположения:
                    ' - Windows только масштабирует текст (.Font)
                    ' - масштабирует в соответствии с масштабированием для AutoScaleMode режима dpi.
                    'Значит вычисляем на сколько была изменена размерность и помечаем.
                    Dim cur_dpi As New SizeF((new_dpi.Width / asd.Width), (new_dpi.Height / asd.Height))
                    Dim sz = ctl.Size
                    ctl.Scale(cur_dpi)
                    If TypeOf ctl Is Form Then
                        ctl.Location += New Point((sz.Width - ctl.Width) \ 2, (sz.Height - ctl.Height) \ 2)
                    End If
                End If
            End With
        End If

        ' In a per-monitor-aware process only popup_window is touched: at 144 DPI with
        ' scale_to_system_dpi at 1.25 it is scaled by 1.5 and its fonts by 1.2.
        If _gfx.dpi_awareness(IntPtr.Zero) = _gfx.PROCESS_DPI_AWARENESS.PROCESS_PER_MONITOR_DPI_AWARE Then
            Dim cur_dpi As New SizeF((new_dpi.Width / 96), (new_dpi.Height / 96))

            Dim font_scale As New SizeF(cur_dpi.Width / scale_to_system_dpi, cur_dpi.Height / scale_to_system_dpi)

            If TypeOf ctl Is controls.popup_window Then
                With CType(ctl, controls.popup_window)
                    .Scale(cur_dpi) 'Не забыть, как работает Scale
                    scale_font(ctl, font_scale.Width)
                End With
            End If
        End If
    End Sub
    ''' <summary>
    ''' Устанавливает dpi hook.
    ''' </summary>
    ''' <remarks>Только для скрытых контрола.
    ''' Система может вызвать WM_DPICHANGED уже после проверки Is_DpiAware и/или установки нашего хука.</remarks>
    <Extension()>
    Public Sub attach_dpi_manager(ByVal ctl As Control, ByVal current_dpi As Size)
        ' Static table shared by every call; it holds each hook for as long as its control is
        ' alive. Add throws if the control already has an entry, so attach once per control.
        Static cc As New System.Runtime.CompilerServices.ConditionalWeakTable(Of Windows.Forms.Control, dpi_change_hook)
        cc.Add(ctl, New dpi_change_hook(ctl, current_dpi))
    End Sub

    ''' <summary>
    ''' см. scale_font(ByVal ctl As Control, ByVal scale_value As Single)
    ''' </summary>
    ''' <param name="ctl">Контрол, подлежащий изменению font.</param>
    <Extension()>
    Public Sub scale_font_dpi(ByVal ctl As Control)
        ' Factor is 96/dpiY times the window's dpi_scale height: with dpiY at 120 and a height of
        ' 1.5, fonts grow by 1.2.
        scale_font(ctl, 96.0F / _gfx.dpiY * _gfx.dpi_scale(ctl.Handle).Height)
    End Sub

    ''' <summary>
    ''' Изменяет согласно scale_value размер Font для объекта и его дочерних объектов.
    ''' Размер, полученный вычитанием системного dpi и dpi окна, применяется в в работе Scale(размера(что потом) или SizeF(маркер масштаба)).
    ''' </summary>
    ''' <param name="ctl">Контрол, подлежащий изменению font.</param>
    ''' <param name="scale_value">Значение, на которое нужно изменить Font.</param>
    ''' <remarks>Для не dpi aware-контроля применяется dpi масштаб монитора, Automatically_scale_with_OS_same_as_dpi_scale</remarks>
    <Extension()>
    Public Sub scale_font(ByVal ctl As Control, ByVal scale_value As Single)
        'http://blogs.msdn.com/b/nettest/archive/2006/12/14/winforms-dpi-or-yes-you-should-set-autoscalemode-to-font-explicitly.aspx
        If scale_value <> CSng(1) Then
            scale_sub_fonts(ctl, scale_value)
            ctl.Font = _gfx.scale(ctl.Font, scale_value)
        End If
    End Sub

    Private Sub scale_sub_fonts(ByVal ctl As Control, ByVal scale_value As Single)
        For Each c As Windows.Forms.Control In ctl.Controls
            ' A child whose Font is the very object its parent returns is skipped and keeps
            ' sharing the parent's font; recursion still descends into it.
            If c.Font IsNot ctl.Font Then
                c.Font = _gfx.scale(c.Font, scale_value)
            End If

            scale_sub_fonts(c, scale_value)
        Next
    End Sub

    <Extension()>
    Public Sub convert_font(ByVal ctl As Control)
        ' Same walk as scale_font: children with their own Font object are converted through
        ' _gfx.convert_to_pixel_units, then ctl's own font.
        convert_sub_fonts(ctl)
        ctl.Font = _gfx.convert_to_pixel_units(ctl.Font)
    End Sub

    Private Sub convert_sub_fonts(ByVal ctl As Control)
        For Each c As Windows.Forms.Control In ctl.Controls
            If c.Font IsNot ctl.Font Then
                c.Font = _gfx.convert_to_pixel_units(c.Font)
            End If

            convert_sub_fonts(c)
        Next
    End Sub

    ''' <summary>
    ''' Безопасное исполнение синхронных делегатов. Отлавливает все ошибки.
    ''' </summary>
    ''' <param name="ctl">Объект, в контексте которого исполняется делегата</param>
    ''' <param name="d">Делегат</param>
    ''' <returns>В случае ошибки false</returns>
    ''' <remarks>Безопасность при закрытии объекта и остановки основного управляющего потока приложения.</remarks>
    <Extension()>
    Public Function try_invoke(ByVal ctl As Control, ByVal d As [Delegate]) As Boolean
        ' Runs the delegate only when the handle exists and the control is visible; otherwise, or
        ' on any exception, including one thrown by the delegate, returns False. Invoke waits for
        ' the UI thread.
        If ctl.IsHandleCreated AndAlso ctl.Visible Then
            Try
                ctl.Invoke(d)
                Return True
            Catch ex As Exception
            End Try
        End If

        Return False
    End Function

    ''' <summary>
    ''' Безопасное исполнение асинхронных делегатов. Отлавливает все ошибки.
    ''' </summary>
    ''' <param name="ctl">Объект, в контексте которого исполняется делегата</param>
    ''' <param name="d">Делегат</param>
    ''' <returns>В случае ошибки false</returns>
    ''' <remarks>Безопасность при закрытии объекта и остановки основного управляющего потока приложения.</remarks>
    <Extension()>
    Public Function try_begin_invoke(ByVal ctl As Control, ByVal d As [Delegate]) As Boolean
        ' BeginInvoke only queues the delegate, so True means it was posted; exceptions the
        ' delegate throws later on the UI thread are not caught here.
        If ctl.IsHandleCreated AndAlso ctl.Visible Then
            Try
                ctl.BeginInvoke(d)
                Return True
            Catch ex As Exception
            End Try
        End If

        Return False
    End Function


    <Extension()>
    Public Function try_invoke(ByVal ctl As Control, ByVal d As Action) As Boolean
        If ctl.IsHandleCreated AndAlso ctl.Visible Then
            Try
                ctl.Invoke(d)
                Return True
            Catch ex As Exception
            End Try
        End If

        Return False
    End Function

    <Extension()>
    Public Function try_begin_invoke(ByVal ctl As Control, ByVal d As Action) As Boolean
        If ctl.IsHandleCreated AndAlso ctl.Visible Then
            Try
                ctl.BeginInvoke(d)
                Return True
            Catch ex As Exception
            End Try
        End If

        Return False
    End Function

    Private Declare Function EnableNonClientDpiScaling Lib "user32.dll" (ByVal hwnd As IntPtr) As IntPtr
End Module
End Namespace
